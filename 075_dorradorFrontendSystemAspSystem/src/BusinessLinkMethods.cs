using System;
using System.Diagnostics;

using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Extensions = dorrador.Sys.Data.Extensions;

#region FTU

namespace dorrador.FrontendSystem.AspSystem
{
	/// <summary>
	/// Business-Link-Methoden an andere Systeme weitermelden.
	/// </summary>
	public class BusinessLinkMethods
	{
		/// <summary>
		/// Eine übertragene Methode für den angegebenen Zugang starten.
		/// Die von dorrador.BusinessLink bereitgestellte Schnittstelle.
		/// </summary>
		/// <param name="sAccessArea">Application-Area für den Aufruf</param>
		/// <param name="sAppName">Application-Name für den Aufruf</param>
		/// <param name="sCustomerNumber">Die Kundenreferenz</param>
		/// <param name="sPassword">Das von uns erwartete Kennwort</param>
		/// <param name="sMethod">Der Methodenname</param>
		/// <param name="sParams">Die Methoden-Parameter</param>
		/// <param name="sResult">Das Ergebnis der Transaktion</param>
		/// <returns>Ob der Aufruf erfolgreich war.</returns>
		public static bool gbCallCustomerBusinessLinkMethod(string sAccessArea, string sAppName, string sCustomerNumber, string sPassword, string sMethod, string sParams, ref string sResult)
		{
			return gbCallBusinessLinkMethod(sAccessArea, sAppName, sCustomerNumber, (int) wfEnumEntityTypes.Customers, sPassword, sMethod, sParams, ref sResult);
		}

		/// <summary>
		/// Eine übertragene Methode für den angegebenen Zugang starten.
		/// Die von dorrador.BusinessLink bereitgestellte Schnittstelle.
		/// </summary>
		/// <param name="sAccessArea">Application-Area für den Aufruf</param>
		/// <param name="sAppName">Application-Name für den Aufruf</param>
		/// <param name="sCustomerNumber">Die Kundenreferenz</param>
		/// <param name="sPassword">Das von uns erwartete Kennwort</param>
		/// <param name="sMethod">Der Methodenname</param>
		/// <param name="sParams">Die Methoden-Parameter</param>
		/// <param name="sResult">Das Ergebnis der Transaktion</param>
		/// <param name="sAppPath">Verzeichnis der Anwendung</param>
		/// <param name="sDocPath">Optionales Dokumentverzeichnis</param>
		/// <param name="sWebPageRoot">ASP-Pfad auf die aktuelle Anwendung</param>
		/// <returns>Ob der Aufruf erfolgreich war.</returns>
		public static bool gbCallCustomerBusinessLinkMethod(string sAccessArea, string sAppName, string sCustomerNumber, string sPassword, string sMethod, string sParams, ref string sResult, string sAppPath, string sDocPath, string sWebPageRoot)
		{
			return gbCallBusinessLinkMethod(sAccessArea, sAppName, sCustomerNumber, (int) wfEnumEntityTypes.Customers, sPassword, sMethod, sParams, ref sResult, sAppPath, sDocPath, sWebPageRoot);
		}

		/// <summary>
		/// Eine übertragene Methode für den angegebenen Zugang starten.
		/// Die von dorrador.BusinessLink bereitgestellte Schnittstelle.
		/// </summary>
		/// <param name="sAccessArea">Application-Area für den Aufruf</param>
		/// <param name="sAppName">Application-Name für den Aufruf</param>
		/// <param name="sCallerNumber">Die Kundenreferenz</param>
		/// <param name="lCallerType">0: Organisation, 100: Kunde, 110: Lieferant, 120: Bewerber, 130: Mitarbeiter</param>
		/// <param name="sPassword">Das von uns erwartete Kennwort</param>
		/// <param name="sMethod">Der Methodenname</param>
		/// <param name="sParams">Die Methoden-Parameter</param>
		/// <param name="sResult">Das Ergebnis der Transaktion</param>
		/// <returns>Ob der Aufruf erfolgreich war.</returns>
		public static bool gbCallBusinessLinkMethod(string sAccessArea, string sAppName, string sCallerNumber, int lCallerType, string sPassword, string sMethod, string sParams, ref string sResult)
		{
			return gbCallBusinessLinkMethod(sAccessArea, sAppName, sCallerNumber, lCallerType, sPassword, sMethod, sParams, ref sResult, "", "", "");
		}

		/// <summary>
		/// Eine übertragene Methode für den angegebenen Zugang starten.
		/// Die von dorrador.BusinessLink bereitgestellte Schnittstelle.
		/// </summary>
		/// <param name="sAccessArea">Application-Area für den Aufruf</param>
		/// <param name="sAppName">Application-Name für den Aufruf</param>
		/// <param name="sCallerNumber">Die Kundenreferenz</param>
		/// <param name="sPassword">Das von uns erwartete Kennwort</param>
		/// <param name="sMethod">Der Methodenname</param>
		/// <param name="sParams">Die Methoden-Parameter</param>
		/// <param name="sResult">Das Ergebnis der Transaktion</param>
		/// <param name="sAppPath">Verzeichnis der Anwendung</param>
		/// <param name="sDocPath">Optionales Dokumentverzeichnis</param>
		/// <param name="sWebPageRoot">ASP-Pfad auf die aktuelle Anwendung</param>
		/// <returns>Ob der Aufruf erfolgreich war.</returns>
		public static bool gbCallBusinessLinkMethod(string sAccessArea, string sAppName, string sCallerNumber, int lCallerType, string sPassword, string sMethod, string sParams, ref string sResult, string sAppPath, string sDocPath, string sWebPageRoot)
		{
			ClientInfo oClientInfo = null;
			
			oClientInfo = Tools.goBusinessLinkAccess(sAccessArea, sAppName);
			if (oClientInfo == null)
			{
				sResult = "Der angegebene Zugang ist nicht freigegeben.";
				return false;
			}

			oClientInfo.sAppPath = sAppPath;
			oClientInfo.sDocPath = sDocPath;
			oClientInfo.sWebPageRoot = sWebPageRoot;

			bool bResult = gbCallBusinessLinkMethod(oClientInfo, sCallerNumber, lCallerType, sPassword, sMethod, sParams, ref sResult);
			ClientLogin.gbLogoff(oClientInfo);
			return bResult;
		}

		/// <summary>
		/// Die Schritte nach der Anmeldung: Zugang, Kennwort und Methodenberechtigung prüfen, den Aufruf
		/// im Journal führen und verarbeiten, im angemeldeten oClientInfo (es bleibt angemeldet).
		/// </summary>
		public static bool gbCallBusinessLinkMethod(ClientInfo oClientInfo, string sCallerNumber, int lCallerType, string sPassword, string sMethod, string sParams, ref string sResult)
		{
			string sPW = null;
			string sPWInternal = null;

			int lRequestID = 0;
			int lID = 0;
			bool bResult = false;

 			lRequestID = BusinessLinks.glWriteRequestJournal(oClientInfo, sMethod, sCallerNumber, lCallerType, sParams);
			
			//--- Prüfe den Auswählten Zugang ---
			switch (lCallerType)
			{
				case (int)wfEnumEntityTypes.Customers:
					lID = DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdCustomers", "CustomerNumber=" + DataTools.gsStr2Sql(sCallerNumber), 0, wfEnumDataSources.wfDataSourceData);
					break;
				case (int)wfEnumEntityTypes.Suppliers:
					lID = DataMethods.glGetDBValue(oClientInfo, "SupplierID", "tdSuppliers", "SupplierNumber=" + DataTools.gsStr2Sql(sCallerNumber), 0, wfEnumDataSources.wfDataSourceData);
					break;
				case (int)wfEnumEntityTypes.Employees:
					lID = DataMethods.glGetDBValue(oClientInfo, "EmployeeID", "tdEmployees", "EmployeeNumber=" + DataTools.gsStr2Sql(sCallerNumber), 0, wfEnumDataSources.wfDataSourceData);
					break;
				case (int) wfEnumEntityTypes.Partners:
					lID = DataMethods.glGetDBValue(oClientInfo, "PartnerID", "tdPartners", "PartnerNumber=" + DataTools.gsStr2Sql(sCallerNumber), 0, wfEnumDataSources.wfDataSourceData);
					break;
				default :
					DynamicObject oData = new DynamicObject();
					oData.set_Prop("CallerType", lCallerType);
					oData.set_Prop("CallerNumber", sCallerNumber);

					SysEvents.gbRaiseBeforeEventObject(oClientInfo, "CallBusinessLink", "GetCaller", "", oData);
					lID = oData.get_lProp("CallerID", 0);

					if (lID == 0)
					{
						sResult = Dictionary.gsTranslate(oClientInfo, "Der angegebene Zugang ist nicht freigegeben.");
						BusinessLinks.gbUpdateRequestJournal(oClientInfo, lRequestID, "Message", sResult + Dictionary.gsTranslate(oClientInfo, "(Fehlerhafter Zugangstyp)"));
						return false;
					}
					break;
			}

			//--- Falsche Zugangsnummer ---
			if (lID == 0)
			{
				sResult = Dictionary.gsTranslate(oClientInfo, "Der angegebene Zugang ist nicht freigegeben.");
				BusinessLinks.gbUpdateRequestJournal(oClientInfo, lRequestID, "Message", sResult + Dictionary.gsTranslate(oClientInfo, "(Zugangsnummer unbekannt)"));
				return false;
			}

			BusinessLinks.gbUpdateRequestJournal(oClientInfo, lRequestID, "RecordID", DataTypeFunctions.gsCStr(lID));


			//--- Prüfe das eingegebene Kennwort ---
			Recordset rsAccess = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdBusinessLinkPasswords", "RecordID="+lID.ToString()+" AND EntityID="+lCallerType.ToString(),"","", wfEnumDataSources.wfDataSourceData);

			//--- Falsche Zugangsnummer ---
			if (rsAccess.EOF)
			{
				sResult = Dictionary.gsTranslate(oClientInfo, "Der angegebene Zugang ist nicht freigegeben.");
				BusinessLinks.gbUpdateRequestJournal(oClientInfo, lRequestID, "Message", sResult + Dictionary.gsTranslate(oClientInfo, "(Zugangsberechtigung nicht eingerichtet)"));
				return false;
			}

			sPW = rsAccess["InPassword"].sValue;
			sPWInternal = StringFunctions.gsDecryptString(sPW);
			if ((sPW != sPassword) && (sPWInternal != sPassword))
			{
				sResult = Dictionary.gsTranslate(oClientInfo, "Der angegebene Zugang ist nicht freigegeben.");
				BusinessLinks.gbUpdateRequestJournal(oClientInfo, lRequestID, "Message", sResult +  Dictionary.gsTranslate(oClientInfo, "(Kennwort falsch)"));
				return false;
			}

			//--- Nicht freigegeben ---
			if (!rsAccess["Accept"].bValue)
			{
				sResult = Dictionary.gsTranslate(oClientInfo, "Der angegebene Zugang ist nicht freigegeben.");
				BusinessLinks.gbUpdateRequestJournal(oClientInfo, lRequestID, "Message", sResult +  Dictionary.gsTranslate(oClientInfo, "(Zugangsberechtigung nicht vergeben)"));
				return false;
			}

			//--- Prüfe die Methodenberechtigung ---
			string sSQL = "";
			if (rsAccess["OwnPermissions"].bValue)
				sSQL = "RecordID=" + lID.ToString() + " AND EntityID=" + lCallerType.ToString();
			else
				sSQL = "RecordID=0 AND EntityID=0";

			sSQL += " AND MethodName=" + DataTools.gsStr2Sql(sMethod);
			sSQL += " AND PermissionName='*'";
			rsAccess = DataMethods.grsGetDBRecordset(oClientInfo, "Accept,Process,TaskUser", "tdBusinessLinkAccess", sSQL,"","", wfEnumDataSources.wfDataSourceData);

			//--- Falsche Zugangsnummer ---
			if (rsAccess.EOF)
			{
				sResult = Dictionary.gsTranslate(oClientInfo, "Der angegebene Zugang ist nicht freigegeben.");
				BusinessLinks.gbUpdateRequestJournal(oClientInfo, lRequestID, "Message", sResult + Dictionary.gsTranslate(oClientInfo, "(Methodenberechtigung fehlt)"));
				return false;
			}

			//--- Nicht freigegeben ---
			if (!rsAccess["Accept"].bValue)
			{
				sResult = Dictionary.gsTranslate(oClientInfo, "Der angegebene Zugang ist nicht freigegeben.");
				BusinessLinks.gbUpdateRequestJournal(oClientInfo, lRequestID, "Message", sResult + Dictionary.gsTranslate(oClientInfo, "(Methodenberechtigung nicht vergeben)"));
				return false;
			}

			//--- Status (Durchgeführt) ---
			BusinessLinks.gbUpdateRequestJournal(oClientInfo, lRequestID, "Result", "2");
			bool bDirectProcess = false;
			bDirectProcess = DataMethods.gbGetDBValue(oClientInfo, "DirectProcess", "tsBusinessLinkMethods", "MethodName=" + DataTools.gsStr2Sql(sMethod), false, wfEnumDataSources.wfDataSourceData);
			if (bDirectProcess)
				bDirectProcess = rsAccess["Process"].bValue;
			else
				bDirectProcess = true;

			//--- Synchrone Verarbeitung ---
			if (bDirectProcess)
			{
				oClientInfo.oSessionCache.gbClearValue("BusinessLink", "Task", "EntityName");
				oClientInfo.oSessionCache.gbClearValue("BusinessLink", "Task", "RecordID");
				oClientInfo.oSessionCache.gbClearValue("BusinessLink", "Task", "TaskDesc");
				bResult = gbProcessBusinessLinkMethod(oClientInfo, lRequestID, true, ref sResult);
			//--- Asynchrone Verarbeitung ---
			} else {
				sResult = Dictionary.gsTranslate(oClientInfo, "Der Aufruf wurde entgegengenommen.");
				bResult = true;
			}

			DateTime dtNow = DateTime.Now;
			if (Extensions.bIsNotNullOrEmpty(rsAccess["TaskUser"].sValue))
			{
				string sEntityName = oClientInfo.oSessionCache.gsGetValue("BusinessLink", "Task", "EntityName", "");
				string sRecordID = oClientInfo.oSessionCache.gsGetValue("BusinessLink", "Task", "RecordID", "");
				string sTaskDesc = oClientInfo.oSessionCache.gsGetValue("BusinessLink", "Task", "TaskDesc", "");
				if (Extensions.bIsNullOrEmpty(sEntityName)) sEntityName = "BusinessLink";
				if (Extensions.bIsNullOrEmpty(sRecordID)) sRecordID = DataTypeFunctions.gsCStr(lRequestID);
				if (Extensions.bIsNullOrEmpty(sTaskDesc)) sTaskDesc = Dictionary.gsTranslate(oClientInfo, "Neuer Business-Link Eingang");

				string sSQL2 = "INSERT INTO tsTasks(TaskID,TaskDesc,UserName,CreatorName,TaskDate,TaskDueDate,TaskCycle,TaskType,TaskCommand,CreationDate) VALUES( " +
					RecordID.glGetNextRecordID(oClientInfo,"tsTasks").ToString() + "," +
					DataTools.gsStr2Sql(sTaskDesc) + "," +
					DataTools.gsStr2Sql(rsAccess["TaskUser"].sValue) + "," +
					DataTools.gsStr2Sql(rsAccess["TaskUser"].sValue) + "," +
					DataTools.gsDateTime2Sql(dtNow) + "," +
					DataTools.gsDateTime2Sql(dtNow) + ",0,2," +
					DataTools.gsStr2Sql(sEntityName+";"+sRecordID) + "," +
					DataTools.gsDateTime2Sql(dtNow) + ")";
				
				DataMethods2.glDBExecute(oClientInfo,sSQL2);
			}

			return bResult;
		}

		/// <summary>
		/// Eine BusinessLink-Methode für den angegebenen Zugang starten.
		/// Die von dorrador.BusinessLink bereitgestellte Schnittstelle.
		/// </summary>
		/// <param name="oClientInfo">Info über den Benutzer im Client</param>
		/// <param name="bDirectProcess">Ob die Methode sofort verarbeitet wird.</param>
		/// <param name="lRequestID">ID im RequestJournal</param>
		/// <param name="sResult">Das Ergebnis der Transaktion</param>
		/// <returns>Ob der Aufruf erfolgreich war.</returns>
		public static bool gbProcessBusinessLinkMethod(ClientInfo oClientInfo, int lRequestID, bool bDirectProcess, ref string sResult)
		{
			Recordset rsAccess = null;

			string sResult1 = "";
			string sResult2 = "";
			string sResult3 = "";
			string sResult4 = "";


			DynamicObject oData = new DynamicObject();

			string sMethodName = "";
			string sMethodParams = "";
			bool bEventResult2 = false;
			bool bImpersonated = false;
			ClientInfo oInternalClientInfo = oClientInfo;

			//--- Prüfe die Übergabeparameter ---
			rsAccess = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdBusinessLinkRequestJournal", "RequestID=" + lRequestID.ToString(),"","", wfEnumDataSources.wfDataSourceData);

			//--- Falsche Zugangsnummer ---
			if (rsAccess.EOF)
			{
				sResult = Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Verarbeiten.");
				return false;
			}

			if (bDirectProcess)
			{
				// switch to another client info, if this client is configured to do so
				if (DataMethods.gbGetDBValue(oClientInfo, "Impersonate", "tdBusinessLinkPasswords", "RecordID=" + rsAccess["RecordID"].lValue.ToString() + " AND EntityID=" + rsAccess["EntityID"].lValue.ToString(), false, wfEnumDataSources.wfDataSourceData))
				{
					if (rsAccess["EntityID"].lValue == (int)wfEnumEntityTypes.Employees)
					{
						string sEmployeeInitials = DataMethods.gsGetDBValue(oClientInfo, "UserAccount", "tdEmployees", "EmployeeID=" + rsAccess["RecordID"].lValue.ToString(), "", wfEnumDataSources.wfDataSourceData);
						if (Extensions.bIsNotNullOrEmpty(sEmployeeInitials))
						{
							string sInSQL = "UserInitials=" + DataTools.gsStr2Sql(sEmployeeInitials);
							sEmployeeInitials = DataMethods.gsGetDBValue(oClientInfo, "UserName", "tsUsers", sInSQL, "", wfEnumDataSources.wfDataSourceData);
							string sUserPWD = DataMethods.gsGetDBValue(oClientInfo, "UserPWD", "tsUsers", sInSQL, "", wfEnumDataSources.wfDataSourceData);
							if (Extensions.bIsNotNullOrEmpty(sEmployeeInitials))
							{
								oInternalClientInfo = Tools.goLoginUser(sEmployeeInitials, sUserPWD, oClientInfo.oClientProperties.get_sCurrentDatabase(false), oClientInfo.sAppName, oClientInfo.oClientProperties.lDivisionNr, DataTypeFunctions.dtNull, 0, true);

								// fallback, if login user not works(i.e. not enough licenses, change psw in tdEmployees)
								if (oInternalClientInfo == null) oInternalClientInfo = oClientInfo;
								else
								{
									bImpersonated = true;
									oInternalClientInfo.sAppPath = oClientInfo.sAppPath;
									oInternalClientInfo.sDocPath = oClientInfo.sDocPath;
									oInternalClientInfo.sWebPageRoot = oClientInfo.sWebPageRoot;
								}
							}
						}
					}
				}
			}


			sMethodName = rsAccess["RequestMethod"].sValue;
			sMethodParams = rsAccess["RequestData"].sValue;
			oData.set_Prop("Params", sMethodParams);
			if (rsAccess["EntityID"].lValue == (int)wfEnumEntityTypes.Customers)
				oData.set_Prop("CustomerNumber", rsAccess["RecordNumber"].sValue);
			oData.set_Prop("CallerNumber", rsAccess["RecordNumber"].sValue);
			oData.set_Prop("RequestID", lRequestID);
			oData.set_Prop("RecordID", rsAccess["RecordID"].lValue);
			oData.set_Prop("EntityID", rsAccess["EntityID"].lValue);
			sResult = "";

			// old api
			bEventResult2 = SysEvents.gbRaiseBeforeEvent(oInternalClientInfo, "BusinessLink", sMethodName, sMethodParams, ref sResult1);
			if (bEventResult2)
				bEventResult2 = SysEvents.gbRaiseBeforeEventObject(oInternalClientInfo, "BusinessLink2", sMethodName, "", oData, ref sResult2);
			// old api
			if (bEventResult2)
				bEventResult2 = SysEvents.gbRaiseAfterEvent(oInternalClientInfo, "BusinessLink", sMethodName, sMethodParams, ref sResult3);
			if (bEventResult2)
				bEventResult2 = SysEvents.gbRaiseAfterEventObject(oInternalClientInfo, "BusinessLink2", sMethodName, "", oData, ref sResult4);

			// close impersonated client info
			if (bImpersonated)
				ClientLogin.gbLogoff(oInternalClientInfo.sClientID, oInternalClientInfo.sAppName);

			oInternalClientInfo = null;

			sResult = sResult1+sResult2+sResult3+sResult4;
			if (!bEventResult2)
			{
				BusinessLinks.gbUpdateRequestJournal(oClientInfo, lRequestID, "Message", sResult);
				BusinessLinks.gbUpdateRequestJournal(oClientInfo, lRequestID, "Result", "0");
			}
			else
				BusinessLinks.gbUpdateRequestJournal(oClientInfo, lRequestID, "Result", "-1");

			return bEventResult2;
		}

	}
}
#endregion
