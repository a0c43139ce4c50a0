using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate
{
	/// <summary>
	/// Save plug-in of a base-data dialog page: validates and writes the submitted values.
	/// Returning false stops the save; the reason stands in oClientInfo.oErrors.
	/// </summary>
	public interface IBaseUpdate
	{
		bool gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate);
	}

	/// <summary>
	/// The save of one dialog page: its values before and after the edit (dialog XML), the
	/// record (empty for a new one), and what the plug-ins hand back (new ID, reload).
	/// </summary>
	public class BaseUpdateInfo
	{
		public string sEditName = "";
		public int lPageIndex;
		public string sAppPath = "";
		public string sRecordID = "";
		public string sNewRecordID = "";
		public string sParentID = "";
		public string sNewParentID = "";
		public string sCopySourceID = "";
		public string sXmlOrigValues = "";
		public string sXmlNewValues = "";
		public bool bReload;
	}

	public class BaseUpdateData
	{
		/// <summary>
		/// The save of a dialog page: runs the plug-ins that tsBaseEditUpdates names for the
		/// edit and page (BusinessComponent = assembly, BusinessTask = class) in UpdateIndex order,
		/// inside one transaction: the first that refuses rolls back what the ones before it wrote.
		/// An edit and page that no row names is refused.
		/// </summary>
		public static bool gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
		{
			Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "BusinessComponent,BusinessTask", "tsBaseEditUpdates",
				"BaseEditName=" + DataTools.gsStr2Sql(oUpdate.sEditName) + " AND PageIndex=" + oUpdate.lPageIndex, "", "UpdateIndex",
				Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (rs.EOF)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Speichern (keine Speicherroutine für diesen Dialog) !") + " (" + oUpdate.sEditName + ")");
				return false;
			}
			oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
			try
			{
				while (!rs.EOF)
				{
					var oPlugIn = (IBaseUpdate)BasicFunctions.CreateObject(rs["BusinessComponent"].sValue, rs["BusinessTask"].sValue);
					if (!oPlugIn.gbBaseUpdate(oClientInfo, oUpdate))
					{
						oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
						// A plug-in that refuses without a reason is named in the answer.
						if (oClientInfo.oErrors.lCount() == 0)
							oClientInfo.oErrors.bAdd(gsGetUpdateErrorMessage(oClientInfo, oUpdate.sEditName, rs["BusinessTask"].sValue));
						return false;
					}
					rs.MoveNext();
				}
				return oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
			}
			catch
			{
				if (oClientInfo.oDataConn.get_gbInTrans(oClientInfo)) oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
				throw;
			}
		}

		/// <summary>The message of a save into sTable that failed with sMsg.</summary>
		public static string gsGetUpdateErrorMessage(ClientInfo oClientInfo, string sTable, string sMsg)
		{
			return Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern") + " (" + sTable + "): " + sMsg;
		}
	}
}
