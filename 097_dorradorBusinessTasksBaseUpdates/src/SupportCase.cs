using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Base.Updates.BaseData
{
	/// <summary>
	/// A support case (tdSupportCases) as the save of its dialog handles it: a new one with the next
	/// CaseID, or one loaded by its ID, its columns in oMembers; the dialog's values (an element per
	/// column) set into it; written back, each column that oMembers holds as a parameter.
	/// </summary>
	public class SupportCase
	{
		public DynamicObject oMembers = new DynamicObject();
		private bool mbNew;

		public bool gbNew(ClientInfo oClientInfo)
		{
			int lCaseID = RecordID.glGetNextRecordID(oClientInfo, "tdSupportCases");
			if (lCaseID == 0) return false;
			oMembers.gbClear();
			oMembers.set_Prop("CaseID", lCaseID);
			mbNew = true;
			return true;
		}

		/// <summary>False, with no error, when there is no case with this ID.</summary>
		public bool gbLoad(ClientInfo oClientInfo, int lCaseID)
		{
			Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", "tdSupportCases", "CaseID=@CaseID", new QueryParams("CaseID", lCaseID), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (rs.EOF) return false;
			DynamicObjectTools.gbInit(oMembers, rs);
			mbNew = false;
			return true;
		}

		/// <summary>The values of a &lt;Values&gt; document; the case's ID stays.</summary>
		public bool gbSetXml(ClientInfo oClientInfo, string sXml)
		{
			var oXml = new XmlDocument();
			if (!oXml.loadXML(sXml))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehlerhafte Werte des Supportfalles"));
				return false;
			}
			foreach (XmlNode oNode in oXml.documentElement.childNodes())
				if (!string.Equals(oNode.nodeName, "CaseID", StringComparison.OrdinalIgnoreCase)) oMembers.set_Prop(oNode.nodeName, oNode.text);
			return true;
		}

		public bool gbSave(ClientInfo oClientInfo)
		{
			Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSupportCases", "1=0", "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			var oParams = new QueryParams();
			string sColumns = "", sValues = "", sSet = "";
			foreach (Field oField in rs.Fields)
			{
				if (!oMembers.bPropExists(oField.Name)) continue;
				string sValue = oMembers.get_sProp(oField.Name, "");
				switch (oField.Type)
				{
					case DataTypeFunctions.wfEnumDataTypes.wfDataTypeInt:
					case DataTypeFunctions.wfEnumDataTypes.wfDataTypeLong:
						oParams.AddParamInt(oField.Name, DataTypeFunctions.glCInt(sValue)); break;
					case DataTypeFunctions.wfEnumDataTypes.wfDataTypeNumber:
						oParams.AddParamCurr(oField.Name, DataTypeFunctions.gcCCur(sValue)); break;
					case DataTypeFunctions.wfEnumDataTypes.wfDataTypeDate:
					case DataTypeFunctions.wfEnumDataTypes.wfDataTypeDateTime:
						if (sValue.bIsNullOrEmpty()) continue;
						oParams.AddParamDate(oField.Name, DataTypeFunctions.gdtCDate(sValue)); break;
					default:
						oParams.AddParamString(oField.Name, sValue); break;
				}
				sColumns += "," + oField.Name;
				sValues += ",@" + oField.Name;
				if (!string.Equals(oField.Name, "CaseID", StringComparison.OrdinalIgnoreCase)) sSet += "," + oField.Name + "=@" + oField.Name;
			}
			string sSQL;
			if (mbNew) sSQL = "INSERT INTO tdSupportCases (" + sColumns.Substring(1) + ") VALUES (" + sValues.Substring(1) + ")";
			else if (sSet == "") return true;
			else sSQL = "UPDATE tdSupportCases SET " + sSet.Substring(1) + " WHERE CaseID=@CaseID";
			if (DataMethods2.glDBExecutePQ(oClientInfo, sSQL, oParams) != 1)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern des Supportfalles"));
				return false;
			}
			mbNew = false;
			return true;
		}
	}
}
