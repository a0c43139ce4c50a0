/*
 * Builds a report of purchase proposal batches that shows which products were proposed and which
 * sales order or production order positions each proposal refers to. The host calls the caption,
 * header, page count and body methods. The header and the body both check the PPS edition, so the
 * optional production-order column stays in step. The body and the page count share msGetTables
 * and msGetClause, so they see the same joins and filters. After a page is fetched, repeated
 * product rows within a batch are blanked, so each product's stock and proposal values show once
 * above its references.
 */
using System;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.PurchaseDispo
{
    public class DispoReferences: wfIRptInterface.IRptInterface
    {
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams) 
        {
            string sRetVal;
            sRetVal = Dictionary.gsTranslate(oClientInfo, "Dispositionsreferenzen");
            return sRetVal;
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString) 
        {
            string sRetVal = "";
            int lBatch;
            // RptGroupValue is read as the BatchID of the current group. When it converts to 0, no
            // lookup is made and an empty string is returned.
            lBatch = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue"));
            if (lBatch != 0)
            {
                sRetVal = DataMethods.gsGetDBValue(oClientInfo, "BatchDesc", "tdPurchaseProposalBatches", "BatchID=" + lBatch, "");
                sRetVal += "$entityPurchaseProposalBatches$";
                // The batch stores a user value in UserName. It is matched against
                // tsUsers.UserInitials, and the user name from the data source wfDataSourceData is
                // shown.
                sRetVal = sRetVal + " " + DataMethods.gsGetDBValue(oClientInfo, "UserName", "tsUsers", "UserInitials=" + DataMethods.gsGetDBValue(oClientInfo, "UserName", "tdPurchaseProposalBatches", "BatchID=" + lBatch, "").gs2Sql(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                sRetVal = sRetVal + " " + DataMethods.gsGetDBValue(oClientInfo, "CreationDate", "tdPurchaseProposalBatches", "BatchID=" + lBatch, "");
            }
            return sRetVal;
        }

        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRetVal = new clsRptHeader();
            // The column order follows the body's displayed fields: ProductNumber, MatchCode,
            // Stock, StockNotification, OrderNumber, the optional PPSOrderNumber, Quantity,
            // DispoQuantity and BaseUnit.
            oRetVal.gAddItem("50", "ArtikelNr.", wfIRptInterface.PublicEnums.wfEnumAligns.taL, "", 0);
            oRetVal.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.taL, "", 0);
            oRetVal.gAddItem("50", "Lagerbestand", wfIRptInterface.PublicEnums.wfEnumAligns.taR, "", 4);
            oRetVal.gAddItem("50", "Meldebestand", wfIRptInterface.PublicEnums.wfEnumAligns.taR, "", 4);
			oRetVal.gAddItem("80", "Verkaufsbeleg", wfIRptInterface.PublicEnums.wfEnumAligns.taL, "", 0);
			//PPS Spalten nur anzeigen falls PPS lizensiert ist
			if (Editions.gbCheckDBEditions(oClientInfo, "PPS"))
				oRetVal.gAddItem("80", "Produktionsauftrag", wfIRptInterface.PublicEnums.wfEnumAligns.taL, "", 0);
			oRetVal.gAddItem("50", "Referenzmenge", wfIRptInterface.PublicEnums.wfEnumAligns.taR, "", 4);
            oRetVal.gAddItem("50", "Dispomenge", wfIRptInterface.PublicEnums.wfEnumAligns.taR, "", 4);
            oRetVal.gAddItem("50", "ME", wfIRptInterface.PublicEnums.wfEnumAligns.taR, "", 0);
            // All captions added above are translated in one pass.
            oRetVal.gbTranslateDescriptions(oClientInfo, "", "*");
            return oRetVal;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage) 
        {
            Recordset rsSource;
            Recordset rsRetVal;
            string sSQL;
            string sClause;
            string sProductID;
            int lPageSize;
			// The same edition check decides the optional column in goGetRptHeader. If the two
			// checks disagree, the header and body columns shift against each other.
			var blnPPSLizenz = Editions.gbCheckDBEditions(oClientInfo, "PPS");

			//PageSize auslesen
			lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

			//SQL zusammenstellen
			//.....SELECT
			sSQL = "SELECT PPB.BatchID AS RptGroupBatch,P.ProductID AS EntityProducts,P.ProductNumber,P.MatchCode,P.Stock,P.StockNotification,SOP.OrderID AS EntitySalesOrders,SO.OrderNumber,";
			if (blnPPSLizenz)
				sSQL = sSQL + "ppso.PPSOrderID AS EntityPPSOrders, ppso.PPSOrderNumber, ";
			sSQL = sSQL + "PP.Quantity,PPROP.BaseQuantity AS [DispoQuantity], P.BaseUnit, p.BaseDecimals as HiddenDecimals ";
			//.....FROM        
			sSQL = sSQL + "FROM " + msGetTables(oClientInfo, sParams);
			//.....WHERE
			sClause = msGetClause(oClientInfo, sParams);
			if (sClause.bIsNotNullOrEmpty()) sSQL = sSQL + " WHERE " + sClause;
			// Ordering by batch and then product number puts all references of one product in a
			// batch next to each other. The blanking loop below relies on this.
			sSQL = sSQL + " ORDER BY PPB.BatchID,P.ProductNumber ";
			//Recordset abfragen
			rsSource = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);
            // Field values are changed on the recordset returned by grsCopyRecordset, not on
            // rsSource.
            rsRetVal = DataTools.grsCopyRecordset(rsSource);

            //Mehrfachzeilen entfernen
            sProductID = "";
            // The key is the batch plus the product number, so batch 7 with product A100 gives
            // "7A100". The first row with a key keeps its values. Each following row with the same
            // key has its product, stock and DispoQuantity fields cleared and keeps only its own
            // reference document and Quantity. sProductID starts empty on every page, so a product
            // that continues onto the next page shows its values again there.
            while (rsRetVal.EOF == false)
            {
                //Artikelveränderung
                if (sProductID != rsRetVal.get_Fields("RptGroupBatch").sValue + rsRetVal.get_Fields("ProductNumber").sValue)
                {
                    //Wert merken
                    sProductID = rsRetVal.get_Fields("RptGroupBatch").sValue + rsRetVal.get_Fields("ProductNumber").sValue;
                }
                else
                {
                    //DS teilweise löschen
                    rsRetVal.get_Fields("ProductNumber").Value = "";
                    rsRetVal.get_Fields("MatchCode").Value = "";
                    rsRetVal.get_Fields("Stock").Value = null;
                    rsRetVal.get_Fields("StockNotification").Value = null;
                    rsRetVal.get_Fields("DispoQuantity").Value = null;
                    rsRetVal.get_Fields("EntityProducts").Value = null;
                }
                rsRetVal.MoveNext();
            }

            // Rewinds so the host reads the page from its first row.
            rsRetVal.MoveFirst();
            return rsRetVal;

        }

        /// <summary>
        /// Builds a recordset with the same fields as rsSource and copies every row into it. A
        /// field without a name is called fld1, fld2 and so on, and the counter advances only for
        /// unnamed fields. Numeric values are written as text formatted to two decimals by
        /// gsFormatNumber, and other values are copied as they are. The result is returned as
        /// object.
        /// </summary>
        private object mrsCopyRecordset(ref Recordset rsSource)
        {
            Recordset rsRetVal = new Recordset();
            int i = 1;
            string sColumn;

            //Felder anlegen (Fehlende Spaltenbezeichnungen sind nicht zulässig)
            foreach (Field fld in rsSource.Fields)
            {
                //Feldname prüfen
                if (fld.Name.bIsNullOrEmpty())
                {
                    sColumn = "fld" + i.ToString();
                    i++;
                }
                else
                {
                    sColumn = fld.Name;
                }

                //Neues Feld anlegen
                Field fldNew = new Field(rsRetVal, -1, sColumn, fld.Size, fld.Type);

                //Feld der Sammlung hinzufügen
                rsRetVal.AddField(fldNew);

            }

            //Dateiende des Reports vorbereiten
            try
            { rsSource.MoveFirst(); }
            catch
            {
            }

            while (!(rsSource.EOF))
            {
                //Neuen datensatz hinzufügen
                rsRetVal.AddNew();

                //Daten hinzufügen
                int j = rsSource.Fields.Count() - 1;
                i = 0;
                while (!(i > j)) 
                {
                    //Numerische Daten in Textfelder schreiben
                    if (rsSource.get_Fields(i).Type == DataTypeFunctions.wfEnumDataTypes.wfDataTypeNumber)
                    {
                        rsRetVal.get_Fields(i).Value = DataTypeFunctions.gsFormatNumber(rsSource.get_Fields(i).cValue, 2);
                    }
                    else
                    {
                        rsRetVal.get_Fields(i).Value = rsSource.get_Fields(i).Value;
                    }

                    i++;
                }

                //nächster Satz
                rsSource.MoveNext();
            }
            //DAtensatzpositionen anpassen
            try
            { rsSource.MoveFirst(); }
            catch
            {
            }
            try
            { rsRetVal.MoveFirst(); }
            catch
            {
            }

            return rsRetVal;
        }


        /// <summary>
        /// This report has no report footer and no group footers.
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        /// <summary>
        /// Counts the rows of the same joins and filter as the body and rounds up to whole pages.
        /// For example, 101 rows at a page size of 50 give (101-1)/50+1 = 3. No rows give 0.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lRecCount;
            int lPageSize;

            //Clause ermitteln
            string sClause;
            sClause = msGetClause(oClientInfo, sParams);

            //Datensätze ermitteln
            string sTables;
            sTables = msGetTables(oClientInfo, sParams);
            lRecCount = DataMethods.glGetDBCount(oClientInfo, sTables, sClause, "*");

            //Datensätze dividieren
            if (lRecCount > 0)
            {
                //PageSize auslesen
                lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                //Datensätze dividieren
                return (lRecCount - 1) / lPageSize + 1;
            }
            else
            {
                return 0;
            }
        }

        private string msGetTables(ClientInfo oClientInfo, string sParams)
        {
			// Each reference row joins its planning row, product, proposal and batch. Sales order
			// positions join only for PlanningType 0, and PPS order positions only for
			// PlanningType 6, so at most one of the two optional branches matches a row.
			return
				"tdPurchaseProposalReferences PPR " +
						" INNER JOIN tdProductPlanning PP ON PPR.ReferenceID=PP.OrderPosID " +
						" INNER JOIN tdProducts P ON PP.ProductID=P.ProductID " +
						" INNER JOIN tdPurchaseProposals PPROP ON PPR.ProposalID=PPROP.ProposalID " +
						" INNER JOIN tdPurchaseProposalBatches PPB ON PPROP.BatchID=PPB.BatchID " +
						" LEFT JOIN tdSalesOrderPos SOP ON PPR.ReferenceID=SOP.OrderPosID AND pp.PlanningType=0 " +
						" LEFT JOIN tdSalesOrders SO ON SOP.OrderID=SO.OrderID" +

						//PPS-Aufträge als zusätzliche Bezüge einbauen
						" LEFT JOIN tdPPSOrderPositions ppsop ON pp.OrderPosID=ppsop.PPSOrderPosID AND pp.PlanningType=6 " +
						" LEFT JOIN tdPPSOrders ppso ON ppsop.PPSOrderID=ppso.PPSOrderID "
						;

        }

		/// <summary>
		/// Each mapping entry pairs an XML parameter name with a condition in which $1 stands for
		/// the parameter's value. The pieces are joined with AND by gsClauseAnd. The not-processed
		/// checkbox adds PPB.Completed&lt;&gt;-1 only when no txtDispositionBatch is given.
		/// </summary>
		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
			string sClause = "";
			string sParamMapping;

			//Selektion: Lieferant
			sParamMapping = "txtSupplierFrom:PPROP.SupplierID>='$1';" +
							"txtSupplierTo:PPROP.SupplierID<='$1' ;" +
							"txtProductFrom:PP.ProductID>='$1';" +
							"txtProductTo:PP.ProductID<='$1'"
							;
			sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sParamMapping, sParams));

			//Selektion: Disposition/User
			sParamMapping = "txtDispositionBatch:PPB.BatchID='$1';" +
							"txtUser:PPB.UserName='$1'"
							;
			sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sParamMapping, sParams));

			//Checkbox: Nicht bearbeilet
			if (XmlFunctions.gsGetXMLText(sParams, "chkNonProcessed").bIsNotNullOrEmpty() && XmlFunctions.gsGetXMLText(sParams, "txtDispositionBatch").bIsNullOrEmpty())
				sClause = sClause.gsClauseAnd("PPB.Completed<>-1");

			//Artikelgruppe (abhängig von Chkbox: Inkl. Untergruppen)
			string rptReferencedProductGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup");
			if (rptReferencedProductGroup.bIsNotNullOrEmpty())
			{
				// Without chkSubGroups, only the exact product group matches.
				if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups").bIsNullOrEmpty())
				{
					//OHNE Untergruppen
					sClause = sClause.gsClauseAnd("P.ProductGroup=" + rptReferencedProductGroup.gs2Sql());
				}
				else
				{
					//MIT Untergruppen
					//ProductGroupName ---> ProductGroupTree (ID des Datensatzes ins Clause einbauen)
					string rptReferencedProductGroupTree;
					// With subgroups, the group's ProductGroupTree is used as a LIKE prefix. For
					// example, a tree of "0102" matches "0102" and every path that starts with it.
					// If the group has no tree value, the exact match is used instead.
					rptReferencedProductGroupTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + rptReferencedProductGroup.gs2Sql(), "");
					if (rptReferencedProductGroupTree.bIsNotNullOrEmpty())
						sClause = sClause.gsClauseAnd("P.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (rptReferencedProductGroupTree + "%").gs2Sql() + ")");
					else
						sClause = sClause.gsClauseAnd("P.ProductGroup=" + rptReferencedProductGroup.gs2Sql());
				}
			}
			
			string permissionsClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "PurchaseProposalBatchesNotProcessed", "");
			if (permissionsClause.bIsNotNullOrEmpty()) {
				// The permission clause refers to the table name tdPurchaseProposalBatches, but
				// the query aliases that table as PPB. The prefix is therefore rewritten so that
				// the condition refers to the alias.
				permissionsClause = StringFunctions.Replace(permissionsClause,
						"tdPurchaseProposalBatches.", "PPB.", false);
				sClause = sClause.gsClauseAnd(permissionsClause);
			}

			return sClause;
		}
	}
}
