/*
 * Builds a paged contract report like ContractDocuments, filtered by the XML parameters in sParams
 * and called through IRptInterface. It adds who last changed, and when, the contract, the
 * customer's address and each contact of that address. The body query joins tdContacts and, row by
 * row, replaces the stored change-user IDs with user descriptions. msGetClause supplies the one
 * WHERE used by both the body and the page count. The caption, header and body follow the same
 * chkShowActive and chkShowGroups flags, and the class keeps no state between calls.
 */
using System.Collections.Generic;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.SalesContracts
{
	public class ContractDocumentsAbo : IRptInterface
	{

		#region IRptInterface Member

		/// <summary>
		/// An empty chkShowActive gives the inactive caption, in step with the Active = 0 filter in
		/// msGetClause.
		/// </summary>
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			string functionReturnValue = null;

			if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkShowActive")))
			{
				functionReturnValue = Dictionary.gsTranslate(oClientInfo, "Vertragsliste (inaktive)");
			}
			else
			{
				functionReturnValue = Dictionary.gsTranslate(oClientInfo, "Vertragsliste (aktiv)");
			}

			return functionReturnValue;
		}

		/// <summary>
		/// Only the group title is answered, as "name; description" of the contract type held in
		/// RptGroupValue; every other request gets an empty string.
		/// </summary>
		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{

			if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle) {
				Recordset rsLabel = default(Recordset);
				string sSQL = "SELECT ContractTypeName, ContractTypeDesc FROM tdSalesOrderContractTypes WHERE ContractTypeName=" + XmlFunctions.gsGetXMLText(sParams, "RptGroupValue").gs2Sql();
				rsLabel = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
				string functionReturnValue = rsLabel.get_Fields("ContractTypeName").sValue + "; " + rsLabel.get_Fields("ContractTypeDesc").sValue;
				//Gruppen-Label wird zusammengestellt aus Kürzel und Vertragsart


				return functionReturnValue;
			}


			return "";

		}

		/// <summary>
		/// The column order follows the body's displayed fields, including the change and contact
		/// columns appended at the end.
		/// </summary>
		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{

			clsRptHeader oRptHeader = new clsRptHeader();

			oRptHeader.gAddItem("50", "VertragsNr", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);
			oRptHeader.gAddItem("120", "Beschreibung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);
			oRptHeader.gAddItem("50", "BelegNr", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);
			oRptHeader.gAddItem("50", "KundenNr", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);
			oRptHeader.gAddItem("*", "Matchcode", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);
			// The type column appears only without grouping, since grouped rows carry the type as
			// rptGroupName instead.
			if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkShowGroups")))
			{
				oRptHeader.gAddItem("50", "Vertragskreis", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);
			}
			oRptHeader.gAddItem("50", "Beginn", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);
			oRptHeader.gAddItem("50", "Ende", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);
			oRptHeader.gAddItem("50", "Status", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);
			oRptHeader.gAddItem("50", "Versendet", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);
			oRptHeader.gAddItem("50", "Erhalten", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);
			// These change, address and contact columns correspond to the extra fields this
			// report's body selects beyond ContractDocuments.
			oRptHeader.gAddItem("50", "Geändert Am", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);
			oRptHeader.gAddItem("50", "Geändert Von", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);
			oRptHeader.gAddItem("50", "AdressNr", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);
			oRptHeader.gAddItem("50", "Adr-Änderung Am", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);
			oRptHeader.gAddItem("50", "Adr-Änderung Von", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);
			oRptHeader.gAddItem("50", "Ansprechpartner", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);
			oRptHeader.gAddItem("50", "Asp-Änderung Am", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);
			oRptHeader.gAddItem("50", "Asp-Änderung Von", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);

			oRptHeader.gbTranslateDescriptions(oClientInfo);

			return oRptHeader;

		}

		/// <summary>
		/// Fetches one page: it builds the SELECT with change data, appends the shared WHERE and
		/// the sort, then fills the state column and resolves user names row by row.
		/// </summary>
		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{

			string sSQLBase = null;
			string sOrderBy = "";
			int lPageSize = 0;
			Recordset rsBody = default(Recordset);

			// This reporting page size is also used by glGetRptPageCount, so page numbers line up.
			lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

			if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkShowGroups")))
			{
				sSQLBase = "SELECT ";
			}
			else
			{
				sSQLBase = "SELECT tdSalesOrderContracts.ContractTypeName as rptGroupName, ";
			}

			// The FROM part appended below also inner-joins tdContacts, so a contract appears once
			// per contact of its customer's address, and a contract whose address has no contact
			// does not appear.
			sSQLBase += "tdSalesOrderContracts.ContractID AS EntityContracts, tdSalesOrderContracts.ContractNumber, " +
						"tdSalesOrderContracts.ContractDesc, tdSalesOrderContracts.OrderID AS EntitySalesOrders, tdSalesOrders.OrderNumber, " +
						"tdSalesOrderContracts.CustomerID AS EntityCustomers, tdCustomers.CustomerNumber, tdAddresses.Matchcode, ";

			// Without grouping, ContractTypeName is selected as an ordinary column; with grouping
			// it is already the first field, rptGroupName.
			if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkShowGroups")))
			{
				sSQLBase += "tdSalesOrderContracts.ContractTypeName, ";
			}



			//Änderungsdaten hinzugefügt
			//    Im ChangeUser steht die ClientID des Users
			sSQLBase += "tdSalesOrderContracts.StartDate, tdSalesOrderContracts.EndDate, '' AS DocumentsState, " +
						"tdSalesOrderContracts.DocumentsSent, tdSalesOrderContracts.DocumentsReceived, " +
						"tdSalesOrderContracts.ChangeDate, tdSalesOrderContracts.ChangeUser AS SOCChangeUser, " +
						//Vertrag zu Adresse
						"tdAddresses.AddressID AS EntityAddresses, tdAddresses.AddressNumber, " +
						"tdAddresses.ChangeDate, tdAddresses.ChangeUser AS AChangeUser, " +
						//Adresse zu Ansprechpartner "3-Tiefe Verknüpfung"
						"tdContacts.ContactID AS EntityContacts, tdContacts.ContactNumber, " +
						"tdContacts.ChangeDate, tdContacts.ChangeUser AS CChangeUser " +
						"FROM tdSalesOrderContracts INNER JOIN tdCustomers ON tdSalesOrderContracts.CustomerID = tdCustomers.CustomerID " +
						"INNER JOIN tdSalesOrders ON tdSalesOrderContracts.OrderID = tdSalesOrders.OrderID " +
						"INNER JOIN tdAddresses ON tdCustomers.AddressID = tdAddresses.AddressID " +
						"INNER JOIN tdContacts ON tdAddresses.AddressID = tdContacts.AddressID ";



			//OrderBy zusammenstellen
			//Sortierungen jetzt  über /@cboSort
			switch (XmlFunctions.gsGetXMLText(sParams, "cboSort"))
			{
				// Sort keys 0 to 5 are those of ContractDocuments; 6 to 8 sort by the change dates
				// of the contract, the address or the contact.
				case "0":
					sOrderBy = "tdSalesOrderContracts.ContractNumber ";
					break;
				case "1":
					sOrderBy = "tdSalesOrders.OrderNumber ";
					break;
				case "2":
					sOrderBy = "tdCustomers.CustomerNumber ";
					break;
				case "3":
					sOrderBy = "tdAddresses.Matchcode ";
					break;
				case "4":
					sOrderBy = "tdSalesOrderContracts.StartDate ";
					break;
				case "5":
					sOrderBy = "tdSalesOrderContracts.EndDate ";
					break;
				//folgende drei zusätzlich angelegt
				case "6":
					sOrderBy = "tdSalesOrderContracts.ChangeDate ";
					break;
				case "7":
					sOrderBy = "tdAddresses.ChangeDate";
					break;
				case "8":
					sOrderBy = "tdContacts.ChangeDate";
					break;

			}


			// The WHERE comes from msGetClause, the same condition glGetRptPageCount counts with.
			sSQLBase = sSQLBase + " WHERE " + msGetClause(oClientInfo, sParams) + " ORDER BY " + sOrderBy;

			// Only page lPage is loaded, so the user lookups below run only for the rows on that
			// page.
			rsBody = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQLBase);

			//Jetzt noch Textfeld "Versendet"-Status sinnvoll belegen
			while ((!rsBody.EOF))
			{
				// A received date beats a sent date when deciding between "vollständig",
				// "versendet" and "offen", matching the states msGetClause can filter on.
				if (DataTypeFunctions.gbDate(rsBody.get_Item("DocumentsReceived").dtValue)) {
					rsBody.get_Item("DocumentsState").Value = Dictionary.gsTranslate(oClientInfo, "vollständig");
				} else if (DataTypeFunctions.gbDate(rsBody.get_Item("DocumentsSent").dtValue)) {
					rsBody.get_Item("DocumentsState").Value = Dictionary.gsTranslate(oClientInfo, "versendet");
				} else {
					rsBody.get_Item("DocumentsState").Value = Dictionary.gsTranslate(oClientInfo, "offen");
				}
				
				//Userproperties auslesen!
				string sChangeUserSOC = rsBody.get_Item("SOCChangeUser").sValue;
				// The ChangeUser column holds a user's ClientID; it is overwritten in place with
				// that user's description, and the aliases SOCChangeUser, AChangeUser and
				// CChangeUser keep the three sources apart.
				string sChangeUserNameSOC = dorrador.Sys.Main.User.gsGetUserDesc(oClientInfo, sChangeUserSOC);
				rsBody.get_Item("SOCChangeUser").Value = sChangeUserNameSOC;

				//Zu Adresse
				string sChangeUserA = rsBody.get_Item("AChangeUser").sValue;
				// The same lookup for the user who last changed the address.
				string sChangeUserNameA = dorrador.Sys.Main.User.gsGetUserDesc(oClientInfo, sChangeUserA);
				rsBody.get_Item("AChangeUser").Value = sChangeUserNameA;

				//Zu Ansprechpartner
				string sChangeUserC = rsBody.get_Item("CChangeUser").sValue;
				// The same for the contact; three lookups are made for every row on the page.
				string sChangeUserNameC = dorrador.Sys.Main.User.gsGetUserDesc(oClientInfo, sChangeUserC);
				rsBody.get_Item("CChangeUser").Value = sChangeUserNameC;

				//weiterlaufen
				rsBody.MoveNext();

			}

			return rsBody;

		}

		/// <summary>
		/// This report has no footer.
		/// </summary>
		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			return null;


		}

		/// <summary>
		/// Reachable only through IRptInterface, and it returns no group footer.
		/// </summary>
		clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}

		/// <summary>
		/// Counts the matching rows and converts the count into a number of pages.
		/// </summary>
		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int lPageSize = 0;
			int lCount = 0;


			lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

			//Query für zusätzliche Einträge angepasst. (siehe grsGetRptBody)
			string sSQLBase = "SELECT tdSalesOrderContracts.ContractID " +
							"FROM tdSalesOrderContracts INNER JOIN tdCustomers ON tdSalesOrderContracts.CustomerID = tdCustomers.CustomerID " +
							"INNER JOIN tdSalesOrders ON tdSalesOrderContracts.OrderID = tdSalesOrders.OrderID " +
							"INNER JOIN tdAddresses ON tdCustomers.AddressID = tdAddresses.AddressID " +
							"INNER JOIN tdContacts ON tdAddresses.AddressID = tdContacts.AddressID ";

			// The joins above include tdContacts like the body query, so each contact row is
			// counted and the page count matches the rows the body can page through.
			sSQLBase = sSQLBase + " WHERE " + msGetClause(oClientInfo, sParams);

			// The count query is closed once RecordCount has been read.
			Recordset rsCount = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQLBase);
			lCount = rsCount.RecordCount;
			rsCount.Close();
			rsCount = null;

			if (lCount > 0)
			{
				// Ceiling division: 21 rows at page size 10 give (20 / 10) + 1 = 3 pages, and 0
				// rows give 0.
				return (((lCount - 1) / lPageSize) + 1);
			}
			else
			{
				return 0;
			}
		}

		#endregion

		/// <summary>
		/// Builds the AND-joined filter from sParams, the same as in ContractDocuments, and returns
		/// it without the WHERE keyword.
		/// </summary>
		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
			string sClause = "";

			// Entries are parameter:condition pairs, with $1 taking the parameter's value, and
			// they bound the customer-number range.
			string sClauseExtCustomers = "txtCustomerFromExt:tdCustomers.CustomerNumber>='$1';" + "txtCustomerToExt:tdCustomers.CustomerNumber<='$1'";
			sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sClauseExtCustomers, sParams));

			// Bounds the contract-number range in the same way.
			string sClauseExContracts = "txtContractFromExt:tdSalesOrderContracts.ContractNumber>='$1';" + "txtContracToExt:tdSalesOrderContracts.ContractNumber<='$1'";
			sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sClauseExContracts, sParams));

			string sContractTypeName = XmlFunctions.gsGetXMLText(sParams, "cboContractTypeName");
			// A contract type is filtered on only when one is chosen.
			if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sContractTypeName))
			{
				sClause = DataTools.gsClauseAnd(sClause, "tdSalesOrderContracts.ContractTypeName = " + sContractTypeName.gs2Sql());
			}

			// Exactly one Active condition is always added, so active and inactive contracts are
			// never listed together.
			if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkShowActive")))
			{
				sClause = DataTools.gsClauseAnd(sClause, "tdSalesOrderContracts.Active = 0");
			}
			else
			{
				sClause = DataTools.gsClauseAnd(sClause, "tdSalesOrderContracts.Active <> 0");
			}

			// Only values 1 to 3 restrict by documents state, and anything else leaves the state
			// unfiltered.
			int iDocumentsState = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboDocumentsState"));
			switch (iDocumentsState)
			{
				case 1: //offen
					sClause = DataTools.gsClauseAnd(sClause, "tdSalesOrderContracts.DocumentsSent IS NULL AND tdSalesOrderContracts.DocumentsReceived IS NULL");
					break;
				case 2: //versendet
					sClause = DataTools.gsClauseAnd(sClause, "tdSalesOrderContracts.DocumentsSent IS NOT NULL AND tdSalesOrderContracts.DocumentsReceived IS NULL");
					break;
				case 3: //vollständig
					sClause = DataTools.gsClauseAnd(sClause, "tdSalesOrderContracts.DocumentsReceived IS NOT NULL");
					break;
			}

			return sClause;
		}



	} // class ContractDocumentsAbo
} // namespace dorrador.BusinessTasks.Reporting.SalesContracts
