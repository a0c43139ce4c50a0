/*
 * Builds a paged report that lists sales contracts with their order, customer and documents state,
 * filtered by parameters read from the XML string sParams. The host calls it through
 * IRptInterface. The caption, header and body all follow the same flags, chkShowActive and
 * chkShowGroups, so their output stays consistent. msGetClause builds the one WHERE condition used
 * by both grsGetRptBody and glGetRptPageCount, which keeps the page count in step with the rows
 * shown. Each call reads its settings from ClientInfo and sParams again, and the class keeps no
 * state between calls.
 */
using System.Collections.Generic;

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.SalesContracts
{
	public class ContractDocuments : IRptInterface
	{


		#region IRptInterface Member

		/// <summary>
		/// An empty chkShowActive selects the inactive caption, matching msGetClause, which then
		/// filters on Active = 0.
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
		/// Only the group-title request is answered; it turns the current group value into a
		/// readable label.
		/// </summary>
		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{

			if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle) {
				Recordset rsLabel = default(Recordset);
				// RptGroupValue carries the ContractTypeName value the body returns as
				// rptGroupName, so a group of type "X" with description "Y" gets the label "X; Y".
				string sSQL = "SELECT ContractTypeName, ContractTypeDesc FROM tdSalesOrderContractTypes WHERE ContractTypeName=" + XmlFunctions.gsGetXMLText(sParams, "RptGroupValue").gs2Sql();
				rsLabel = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
				string functionReturnValue = rsLabel.get_Fields("ContractTypeName").sValue + "; " + rsLabel.get_Fields("ContractTypeDesc").sValue;
				//Gruppen-Label wird zusammengestellt aus Kürzel und Vertragsart

				return functionReturnValue;
			}


			// Every other info string kind gets an empty string.
			return "";

		}

		/// <summary>
		/// Columns are added in the order of the body's displayed fields, and "*" lets the
		/// short-name column take the remaining width.
		/// </summary>
		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{

			clsRptHeader oRptHeader = new clsRptHeader();

			oRptHeader.gAddItem("50", "VertragsNr", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);
			oRptHeader.gAddItem("120", "Beschreibung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);
			oRptHeader.gAddItem("50", "BelegNr", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);
			oRptHeader.gAddItem("50", "KundenNr", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);
			oRptHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);
			// The contract-type column appears only when grouping is off, because the body then
			// selects ContractTypeName as a plain column instead of rptGroupName.
			if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkShowGroups")))
			{
				oRptHeader.gAddItem("50", "Vertragskreis", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);
			}
			oRptHeader.gAddItem("50", "Beginn", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);
			oRptHeader.gAddItem("50", "Ende", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);
			oRptHeader.gAddItem("50", "Status", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);
			oRptHeader.gAddItem("50", "Versendet", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);
			oRptHeader.gAddItem("50", "Erhalten", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlNone);

			oRptHeader.gbTranslateDescriptions(oClientInfo);

			return oRptHeader;

		}

		/// <summary>
		/// Returns one page of rows: it builds the SELECT, appends the shared WHERE and the chosen
		/// sort, fetches page lPage, then fills the computed state column.
		/// </summary>
		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{

			string sSQLBase = null;
			string sOrderBy = "";
			int lPageSize = 0;
			Recordset rsBody = default(Recordset);

			// The reporting page size set for the client is used here and in glGetRptPageCount, so
			// page numbers agree.
			lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

			// With grouping on, the type is selected first under the alias rptGroupName for the
			// group logic, and is not repeated later as a plain column.
			if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkShowGroups")))
			{
				sSQLBase = "SELECT ";
			}
			else
			{
				sSQLBase = "SELECT tdSalesOrderContracts.ContractTypeName as rptGroupName, ";
			}

			sSQLBase += "tdSalesOrderContracts.ContractID AS EntityContracts, tdSalesOrderContracts.ContractNumber, " +
						"tdSalesOrderContracts.ContractDesc, tdSalesOrderContracts.OrderID AS EntitySalesOrders, tdSalesOrders.OrderNumber, " +
						"tdSalesOrderContracts.CustomerID AS EntityCustomers, tdCustomers.CustomerNumber, tdAddresses.Matchcode, ";

			if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkShowGroups")))
			{
				sSQLBase += "tdSalesOrderContracts.ContractTypeName, ";
			}

			// DocumentsState is selected as an empty placeholder so each row has a field that the
			// loop below can fill.
			sSQLBase += "tdSalesOrderContracts.StartDate, tdSalesOrderContracts.EndDate, '' AS DocumentsState, " +
						"tdSalesOrderContracts.DocumentsSent, tdSalesOrderContracts.DocumentsReceived " +
						"FROM tdSalesOrderContracts INNER JOIN tdCustomers ON tdSalesOrderContracts.CustomerID = tdCustomers.CustomerID " +
						"INNER JOIN tdSalesOrders ON tdSalesOrderContracts.OrderID = tdSalesOrders.OrderID " +
						"INNER JOIN tdAddresses ON tdCustomers.AddressID = tdAddresses.AddressID ";

			//OrderBy zusammenstellen
			//Sortierungen jetzt  über /@cboSort
			switch (XmlFunctions.gsGetXMLText(sParams, "cboSort"))
			{
				// cboSort picks the ORDER BY column, 0 through 5.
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
			}


			// The same clause as glGetRptPageCount is used, so the page count matches this query.
			sSQLBase = sSQLBase + " WHERE " + msGetClause(oClientInfo, sParams) + " ORDER BY " + sOrderBy;

			rsBody = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQLBase);

			//Jetzt noch Textfeld "Versendet"-Status sinnvoll belegen
			while ((!rsBody.EOF))
			{
				// A received date takes precedence over a sent date: both set gives "vollständig",
				// sent only gives "versendet", neither gives "offen", the same split msGetClause
				// filters on.
				if (DataTypeFunctions.gbDate(rsBody.get_Item("DocumentsReceived").dtValue))
				{
					rsBody.get_Item("DocumentsState").Value = Dictionary.gsTranslate(oClientInfo, "vollständig");
				}
				else if (DataTypeFunctions.gbDate(rsBody.get_Item("DocumentsSent").dtValue))
				{
					rsBody.get_Item("DocumentsState").Value = Dictionary.gsTranslate(oClientInfo, "versendet");
				}
				else
				{
					rsBody.get_Item("DocumentsState").Value = Dictionary.gsTranslate(oClientInfo, "offen");
				}
				rsBody.MoveNext();

			}

			return rsBody;

		}

		/// <summary>
		/// No report footer is produced.
		/// </summary>
		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			return null;


		}

		/// <summary>
		/// Implemented explicitly, so it is callable only through IRptInterface; it returns no
		/// group footer.
		/// </summary>
		clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}

		/// <summary>
		/// Counts the rows matching the same joins and WHERE as the body and turns that count into
		/// pages.
		/// </summary>
		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int lPageSize = 0;
			int lCount = 0;


			lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

			string sSQLBase = "SELECT tdSalesOrderContracts.ContractID " +
							"FROM tdSalesOrderContracts INNER JOIN tdCustomers ON tdSalesOrderContracts.CustomerID = tdCustomers.CustomerID " +
							"INNER JOIN tdSalesOrders ON tdSalesOrderContracts.OrderID = tdSalesOrders.OrderID " +
							"INNER JOIN tdAddresses ON tdCustomers.AddressID = tdAddresses.AddressID ";
			sSQLBase = sSQLBase + " WHERE " + msGetClause(oClientInfo, sParams);

			Recordset rsCount = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQLBase);
			lCount = rsCount.RecordCount;
			rsCount.Close();
			rsCount = null;

			if (lCount > 0)
			{
				// Rounds up: 25 rows at page size 10 give (24 / 10) + 1 = 3 pages, 20 rows give 2
				// pages, and 0 rows give 0.
				return (((lCount - 1) / lPageSize) + 1);
			}
			else
			{
				return 0;
			}
		}

		#endregion

		/// <summary>
		/// Joins every filter from sParams with AND and returns the condition text without the
		/// WHERE keyword.
		/// </summary>
		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
			string sClause = "";

			// Each entry has the form parameter:condition, with $1 taking the parameter's value;
			// the From and To entries give the lower and upper bounds of a customer-number range.
			string sClauseExtCustomers = "txtCustomerFromExt:tdCustomers.CustomerNumber>='$1';" + "txtCustomerToExt:tdCustomers.CustomerNumber<='$1'";
			sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sClauseExtCustomers, sParams));

			// The same kind of range, here on contract numbers.
			string sClauseExContracts = "txtContractFromExt:tdSalesOrderContracts.ContractNumber>='$1';" + "txtContracToExt:tdSalesOrderContracts.ContractNumber<='$1'";
			sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sClauseExContracts, sParams));

			string sContractTypeName = XmlFunctions.gsGetXMLText(sParams, "cboContractTypeName");
			if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sContractTypeName))
			{
				sClause = DataTools.gsClauseAnd(sClause, "tdSalesOrderContracts.ContractTypeName = " + sContractTypeName.gs2Sql());
			}

			// There is always an Active condition, so a report lists either active or inactive
			// contracts and never both together.
			if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkShowActive")))
			{
				sClause = DataTools.gsClauseAnd(sClause, "tdSalesOrderContracts.Active = 0");
			}
			else
			{
				sClause = DataTools.gsClauseAnd(sClause, "tdSalesOrderContracts.Active <> 0");
			}

			// Values 1 to 3 narrow by documents state, and any other value adds no condition.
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

	} // class ContractDocuments


} // namespace dorrador.BusinessTasks.Reporting.SalesContracts
