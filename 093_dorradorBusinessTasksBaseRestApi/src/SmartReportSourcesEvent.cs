/*
 * Answers the WebApiConfig GetRegisteredClasses event by registering one SmartReportDataClass per
 * SmartReport source flagged UseForApi=-1. The type and controller names carry the prefix that
 * oGetRecordset strips off again. OnBefore and OnInfo do nothing.
 */
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.RestApi
{
	public class SmartReportSourcesEvent : ISysEvents2
	{
		public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
		{
			if (sPublisher == "WebApiConfig" && sEventName == "GetRegisteredClasses")
			{
				mGetRegisteredClasses(oClientInfo, (DynamicObject)oParam);
			}
		}

		private void mGetRegisteredClasses(ClientInfo oClientInfo, DynamicObject oDyn)
		{
			// The caller must store a HashSet of IDataAccess under EdmEntities. If the entry is
			// missing, the set is null and the first Add throws.
			System.Collections.Generic.HashSet<IDataAccess> colClasses = (System.Collections.Generic.HashSet<IDataAccess>)oDyn.get_oProp("EdmEntities", null);

			FastRecordset rsSR = DataMethods.gfrsGetFastRecordset(oClientInfo, "SourceName,SourceDesc,InfoText", "tdSmartReportSQLDataSource"
				, "UseForApi=-1", "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

			while (!rsSR.EOF)
			{
				string sSourceName = rsSR[0].sValue;

				SmartReportDataClass oSR = new SmartReportDataClass();
				// InfoText becomes the data set's summary through gsGetSummary.
				oSR.sTypeName = "SmartReportDataClass_" + sSourceName;
				oSR.sSourceDesc = rsSR[1].sValue;
				oSR.sInfoText = rsSR[2].sValue;

				oSR.sControllerName = "SmartReportDataClass_" + sSourceName;

				colClasses.Add(oSR);

				rsSR.MoveNext();
			}


		}

		public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
		{
		}

		public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
		{
		}
	}
}
