/*
 * Builds a purchase-proposal batch report for the reporting framework, with a caption, an info
 * line, column headers, a paged recordset body and a page count. The caption, header and body all
 * change shape on whether the "chkCompare" parameter is set. In that mode each proposal row gains
 * the product's most recent stock purchase for comparison. The body and the page count share one
 * WHERE clause, built from the XML parameters by msGetClause. The body is post-processed row by
 * row: values are converted to the internal currency and variant lines are appended to the product
 * text.
 */
using System.Text.RegularExpressions;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using static dorrador.Sys.Data.DataTools;

namespace dorrador.BusinessTasks.Reporting.PurchaseDispo
{
	public class DispoBatch : IRptInterface
    {
		/// <summary>
		/// Any non-empty "chkCompare" value selects the comparison caption; both captions pass
		/// through the dictionary translation.
		/// </summary>
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			if (XmlFunctions.gsGetXMLText(sParams, "chkCompare", "").bIsNotNullOrEmpty())
			{
				return Dictionary.gsTranslate(oClientInfo, "Dispostapel mit Vergleichswerten");
			}
			else
			{
				return Dictionary.gsTranslate(oClientInfo, "Dispostapel");
			}
		}

		/// <summary>
		/// Returns an empty string when no batch is given in "RptGroupValue". Otherwise it joins
		/// the batch description, the marker "$entityPurchaseProposalBatches$", the creator's user
		/// name and the creation date.
		/// </summary>
		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			string sRetVal = "";
			string sBatchID = XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "");
			if (sBatchID.bIsNotNullOrEmpty())
			{
				sRetVal = DataMethods.gsGetDBValue(oClientInfo, "BatchDesc", "tdPurchaseProposalBatches", "BatchID=" + DataTypeFunctions.glCInt(sBatchID), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				sRetVal += "$entityPurchaseProposalBatches$";
				// The batch's UserName column is matched against tsUsers.UserInitials, and the
				// UserName found there is what gets shown.
				sRetVal += (" " + DataMethods.gsGetDBValue(oClientInfo, "UserName", "tsUsers", "UserInitials=" + DataMethods.gsGetDBValue(oClientInfo, "UserName", "tdPurchaseProposalBatches", "BatchID=" + DataTypeFunctions.glCInt(sBatchID), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData).gs2Sql(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData));
				sRetVal += (" " + DataMethods.gsGetDBValue(oClientInfo, "CreationDate", "tdPurchaseProposalBatches", "BatchID=" + DataTypeFunctions.glCInt(sBatchID), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData));
				return sRetVal;
			}
			else
			{
				return "";
			}
		}

		/// <summary>
		/// Widths are strings, and "*" columns take whatever space is left. The plain layout has
		/// eight columns; the comparison layout has fourteen, the last seven describing the latest
		/// purchase.
		/// </summary>
		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oRetHeader = new clsRptHeader();
			if (XmlFunctions.gsGetXMLText(sParams, "chkCompare", "").bIsNullOrEmpty())
			{
				oRetHeader.gAddItem("50", "ArtikelNr.", wfIRptInterface.PublicEnums.wfEnumAligns.eaLeft);
				oRetHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.eaLeft);
				oRetHeader.gAddItem("50", "Termin", wfIRptInterface.PublicEnums.wfEnumAligns.eaLeft);
				oRetHeader.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.eaRight);
				oRetHeader.gAddItem("40", "ME", wfIRptInterface.PublicEnums.wfEnumAligns.eaLeft);
				oRetHeader.gAddItem("50", "Lieferant", wfIRptInterface.PublicEnums.wfEnumAligns.eaLeft);
				oRetHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.eaLeft);
				// Translation runs before the value column is added, because that caption is
				// already translated and carries the internal currency unit of the current period.
				oRetHeader.gbTranslateDescriptions(oClientInfo, "", "*");
                oRetHeader.gAddItem("80", Dictionary.gsTranslate(oClientInfo, "Wert") + "(" + Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod) + ")", wfIRptInterface.PublicEnums.wfEnumAligns.eaRight);
            }
			else
			{
				oRetHeader.gAddItem("50", "ArtikelNr.", wfIRptInterface.PublicEnums.wfEnumAligns.eaLeft);
				oRetHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.eaLeft);
				oRetHeader.gAddItem("50", "Termin", wfIRptInterface.PublicEnums.wfEnumAligns.eaLeft);
				oRetHeader.gAddItem("60", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.eaRight);
				oRetHeader.gAddItem("30", "ME", wfIRptInterface.PublicEnums.wfEnumAligns.eaLeft);
				oRetHeader.gAddItem("50", "Lieferant", wfIRptInterface.PublicEnums.wfEnumAligns.eaLeft);
				oRetHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.eaLeft);
				oRetHeader.gAddItem("60", "Einzelwert", wfIRptInterface.PublicEnums.wfEnumAligns.eaRight);
				oRetHeader.gAddItem("60", "Letzter EK", wfIRptInterface.PublicEnums.wfEnumAligns.eaLeft);
				oRetHeader.gAddItem("60", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.eaRight);
				oRetHeader.gAddItem("30", "ME", wfIRptInterface.PublicEnums.wfEnumAligns.eaLeft);
				oRetHeader.gAddItem("50", "Lieferant", wfIRptInterface.PublicEnums.wfEnumAligns.eaLeft);
				oRetHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.eaLeft);
				oRetHeader.gAddItem("70", "Einzelwert", wfIRptInterface.PublicEnums.wfEnumAligns.eaRight);
				oRetHeader.gbTranslateDescriptions(oClientInfo, "", "*");
			}
			return oRetHeader;
		}

		/// <summary>
		/// Returns one page of proposal rows, with lPage selecting the page and the reporting page
		/// size setting its length. The cursor is moved back to the first row before returning.
		/// </summary>
		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
            Recordset oRetRst;
            Recordset oTmpRst;
			string sSQL;
			string sClause;
			bool bCompare;
			int lPageSize;
			bCompare = XmlFunctions.gsGetXMLText(sParams, "chkCompare", "").bIsNotNullOrEmpty();
			lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			sSQL = "SELECT PPB.BatchID as RptGroupBatch,P.ProductID AS EntityProducts,P.ProductNumber,P.Matchcode,  PP.DeliveryDate,PP.Quantity,PP.Unit,PP.SupplierID AS EntitySuppliers,SUP.SupplierNumber,ADR.Matchcode [MatchcodeSUP],PP.CurrUnit AS hiddenCurUnit, PP.HasVariants AS hiddenVariants, PP.ProposalID AS hiddenProposalID, ";
			if (bCompare)
			{
				// In comparison mode wfSum is the net unit price. Price 20 with Discount 10 gives
				// 20 - 2 = 18. The empty Last* columns are placeholders that the loop below fills
				// in.
				sSQL += "PP.Price-((PP.Price*PP.Discount)/100) [wfSum], '' AS LastDate, '' AS LastQuantity, '' AS LastUnit, '' AS LastSupplier, '' AS LastMatchcode, '' AS LastValue";
			}
			else
			{
				// Otherwise wfSum is the net line value, with a PriceUnit of 0 treated as 1.
				// Quantity 10, PriceUnit 5, Price 20 and Discount 10 give 2 * 20 = 40, less 4, for
				// 36.
				sSQL += "((PP.Quantity/(CASE PP.PriceUnit WHEN 0 THEN 1 ELSE PP.PriceUnit END))*PP.Price)-((((PP.Quantity/(CASE PP.PriceUnit WHEN 0 THEN 1 ELSE PP.PriceUnit END))*PP.Price)*PP.Discount)/100) [wfSum]";
			}
			sSQL += ", PPB.CreationDate";
			sSQL += " FROM tdPurchaseProposalBatches PPB" +
					" INNER JOIN tdPurchaseProposals PP ON PP.BatchID=PPB.BatchID" +
					" INNER JOIN tdProducts P ON PP.ProductID=P.ProductID" +
					" LEFT JOIN tdSuppliers SUP ON PP.SupplierID=SUP.SupplierID" +
					" LEFT JOIN tdAddresses ADR ON SUP.AddressID = ADR.AddressID";
			sClause = msGetClause(oClientInfo, sParams);
			if (sClause.bIsNotNullOrEmpty())
			{
				sSQL = sSQL + " WHERE " + sClause;
			}
            string tmpStr7 = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
            // The sort must be a comma-separated list of column names made of word characters,
            // dots or brackets, each with an optional ASC or DESC. "PP.DeliveryDate DESC,
            // P.ProductNumber" passes, while anything with quotes, semicolons or parentheses falls
            // back to PPB.BatchID.
            if (!Regex.IsMatch(tmpStr7, @"^\s*[\w\.\[\]]+(\s+(ASC|DESC))?(\s*,\s*[\w\.\[\]]+(\s+(ASC|DESC))?)*\s*$", RegexOptions.IgnoreCase))
            {
                tmpStr7 = "PPB.BatchID";
            }
            oRetRst = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL + " ORDER BY " + tmpStr7);
			while (!oRetRst.EOF)
			{
				//umrechnung des Wertes aus der Artikelwährung
				oRetRst.get_Fields("wfSum").Value = Currencies.gcCurrConvert(oClientInfo, oRetRst.get_Fields("wfSum").cValue, oClientInfo.oClientProperties.dtBookingDate, oRetRst.get_Fields("hiddenCurUnit").sValue, 0, Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod), 0, true);
				if (bCompare)
				{
					// Only orders whose order type has WarehouseStock=1 are read, newest booking
					// date first, so only the first row (the latest such purchase) is used.
					oTmpRst = DataMethods.grsGetDBRecordset(oClientInfo, "p.InternalTurnover, p.BaseQuantity, p.Quantity, p.Unit, o.BookingDate, o.SupplierID, o.SupplierNumber, o.Matchcode", 
										  "tdPurchaseOrders o " +
										  " INNER JOIN tdPurchaseOrderPos p ON o.OrderID=p.OrderID " +
										  " INNER JOIN tdPurchaseOrderTypes t ON o.OrderType=t.OrderType ",
										  "p.ProductID="+oRetRst.get_Item("EntityProducts").lValue+" AND t.WarehouseStock=1",
										  "", "BookingDate DESC", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					if (!oTmpRst.EOF){
						// LastDate is set only when the booking date is a valid date, otherwise it
						// stays empty.
						if (DataTypeFunctions.gbDate(oTmpRst.get_Item("BookingDate").dtValue)) {
							//lieferdatum nehmen...
							oRetRst.get_Item("LastDate").Value = oTmpRst.get_Item("BookingDate").dtValue.ToShortDateString();
						}
						oRetRst.get_Item("LastQuantity").Value = DataTypeFunctions.gsFormatNumber(oTmpRst.get_Item("Quantity").sValue, 2);
						oRetRst.get_Item("LastUnit").Value = oTmpRst.get_Item("Unit").sValue;
						// The last unit value is internal turnover divided by base quantity, to
						// two decimals. Turnover 150 over base quantity 12 gives 12.50, and a zero
						// base quantity shows "-" instead of dividing.
						if (oTmpRst.get_Item("BaseQuantity").cValue != 0) {
							oRetRst.get_Item("LastValue").Value = DataTypeFunctions.gsFormatNumber((oTmpRst.get_Item("InternalTurnover").cValue/oTmpRst.get_Item("BaseQuantity").cValue), 2);
						} else 
                        {
							oRetRst.get_Item("LastValue").Value = "-";
						}
						oRetRst.get_Item("LastSupplier").Value = oTmpRst.get_Item("SupplierNumber").sValue;
						oRetRst.get_Item("LastMatchcode").Value = oTmpRst.get_Item("Matchcode").sValue;
					}
					oTmpRst.Close();
				}

				// Each variant description is appended to Matchcode on a new HTML line.
				if (oRetRst.get_Item("hiddenVariants").bValue) {
					//varianten auflegen
					oTmpRst = DataMethods.grsGetDBRecordset(oClientInfo, "pv.VariantDesc, pp.Quantity", 
														  "tdPurchaseProposalVariants pp " + 
														  "   INNER JOIN tdProductVariants pv on pp.VariantID=pv.VariantID", 
														  "pp.ProposalID = " + oRetRst.get_Item("hiddenProposalID").lValue, 
														  "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					while (!oTmpRst.EOF) {
						oRetRst.get_Item("Matchcode").Value = oRetRst.get_Item("Matchcode").sValue + "<br>" + oTmpRst.get_Item("VariantDesc").sValue;
						// The variant quantity and the proposal's unit are added only when the
						// proposal has more than one variant row, because a single variant carries
						// the whole proposal quantity.
						if (oTmpRst.RecordCount > 1) {
							oRetRst.get_Item("Matchcode").Value = oRetRst.get_Item("Matchcode").sValue + " " + oTmpRst.get_Item("Quantity").sValue + " " + oRetRst.get_Item("Unit").sValue;
						}
						oTmpRst.MoveNext();
					}
				}
				oRetRst.MoveNext();
			}
			oRetRst.MoveFirst();
			return oRetRst;
        }

		/// <summary>
		/// Returns null, so the report has no footer.
		/// </summary>
		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			return null;
		}

		/// <summary>
		/// Returns null, so batch groups have no footer.
		/// </summary>
		public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}

		/// <summary>
		/// Counts rows with the same clause as the body. Only the batch, proposal and product
		/// tables are joined, which are the tables the clause refers to.
		/// </summary>
		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int lRecords;
			int lPageSize;
			string sTable = "tdPurchaseProposalBatches PPB" +
					" INNER JOIN tdPurchaseProposals PP ON (PPB.BatchID=PP.BatchID)" +
					" INNER JOIN tdProducts P ON (PP.ProductID=P.ProductID)";
			lRecords = DataMethods.glGetDBCount(oClientInfo, sTable, msGetClause(oClientInfo, sParams), "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (lRecords > 0)
			{
				lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
				// This is a ceiling division. For example, 45 rows at page size 20 give 44 / 20 +
				// 1 = 3 pages, and 40 rows give 39 / 20 + 1 = 2.
				return (lRecords-1) / lPageSize + 1;
			}
			else
			{
				return 0;
			}
		}

		/// <summary>
		/// Each entry in the clause data has the form parameter:condition, with $1 standing for the
		/// parameter's value. The resulting conditions are ANDed onto the clause, and an empty
		/// result means no filter.
		/// </summary>
		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
			string sClause = "";
			string sClauseData;
			//Rastergrenzen Ausw. Parameter
			sClauseData = "txtSupplierFrom:PP.SupplierID>='$1';" +
                      "txtSupplierTo:PP.SupplierID<='$1' ;" +
                      "txtProductFrom:PP.ProductID>='$1';" +
                      "txtProductTo:PP.ProductID<='$1'";
			sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sClauseData, sParams));
			//Checkbuttons und Comboselect
			sClauseData = "txtDispositionBatch:PPB.BatchID='$1';" +
						   "txtUser:PPB.UserName='$1'";
			sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sClauseData, sParams));
			//bereits bearbeitete stapel laut config weglassen
			if (XmlFunctions.gsGetXMLText(sParams, "chkNonProcessed", "").bIsNotNullOrEmpty())
			{
				// With "chkNonProcessed" set, batches whose Completed flag is -1 are excluded.
				sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "PPB.Completed<>-1");
			}

			//Produktgruppe des Artikels muss angegeben werden, ganzen Zweig anpruefen
			string sTmpClause;
			string sProdGroup;
			string sGroupCaption;
			sProdGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
			if (sProdGroup.bIsNotNullOrEmpty())
			{
				//alle produktgruppen?
				if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
				{
					sTmpClause = "P.ProductGroup=" + sProdGroup.gs2Sql();
				}
				else
				{
					sGroupCaption = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sProdGroup.gs2Sql(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					//gibt es den zweig? ansonsten nur die artikelgruppe sonst untergeordnete auch
					if (sGroupCaption.bIsNotNullOrEmpty())
					{
						// With a tree path, every group whose ProductGroupTree starts with it
						// matches, so a path "01.03" also takes in "01.03.02". When the group has
						// no path, the filter falls back to the exact group.
						sTmpClause = "P.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sGroupCaption + "%").gs2Sql() + ")";
					}
					else
					{
						sTmpClause = "P.ProductGroup=" + sProdGroup.gs2Sql();
					}
				}
				sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, sTmpClause);
			}
			return sClause;
		}
    }
}
