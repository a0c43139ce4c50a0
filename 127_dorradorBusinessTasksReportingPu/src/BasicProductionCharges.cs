/*
 * Builds the batch-tracing report that pairs each production result's main-article batch with the
 * batches of the component articles used in it. Every member gets the client context and an XML
 * parameter string. msGetTables and msGetClause supply the join and the filter, and both
 * grsGetRptBody and glGetRptPageCount use them, so the page count matches the rows that get paged.
 * grsGetRptBody reads one page ordered by order and production date. It then blanks the
 * main-article columns on rows that repeat the order of the row before.
 */
using System;
using System.Collections.Generic;

using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using DataMethods = dorrador.Sys.Data.DataMethods;

namespace dorrador.BusinessTasks.Reporting.PurchaseDispo
{
    /// <summary>
    /// Implements IRptInterface. The caption and header do not depend on sParams, while the body,
    /// page count and filter read their criteria from the XML tags in it.
    /// </summary>
    public class BasicProductionCharges : IRptInterface
    {
        //===============================================================================
        ///<summary>
        ///Rückgabe des Reportnamens
        ///</summary>
        //===============================================================================
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            // The German text is the lookup key that Dictionary.gsTranslate translates for the
            // client.
            return Dictionary.gsTranslate(oClientInfo, "Chargennachweis Stücklistenfertigung");
        }

        //===============================================================================
        ///<summary>
        ///Rückgabe eines Kurztext zu dem Report z.B. wenn nur eine Charge gedruckt werden soll
        ///</summary>
        ///<param name="oClientInfo">Information über den ClientInfo</param>
        ///<param name="sParams">Parameter die für die Methodenaufrufe des Reports benötigt werden</param>
        ///<param name="nInfoString">Kennzeichnung welcher Info String zu dem Report zurück gegben werden soll</param>
        //===============================================================================
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // The report has no info string, so every nInfoString value gives an empty string.
            return "";
        }

        //===============================================================================
        ///<summary>
        ///Rückgabe des Reportheaders
        ///</summary>
        ///<param name="oClientInfo">Information über den ClientInfo</param>
        ///<param name="sParams">Parameter die für die Methodenaufrufe des Reports benötigt werden</param>
        //===============================================================================
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            // Twelve columns: six for the main article (number, short text, batch, date, quantity,
            // unit), then six of the same kind for the component, in the order the readable fields
            // are selected in grsGetRptBody.
            clsRptHeader oRptHeader = new clsRptHeader();

            oRptHeader.gAddItem("70", "Hauptartikel");
            oRptHeader.gAddItem("100", "Kurzbezeichnung");
            oRptHeader.gAddItem("70", "Charge");
            oRptHeader.gAddItem("70", "Datum");
            clsRptHeaderItem oItem;
            oItem= oRptHeader.goAddItem("70", "Menge");
            // Read as a .NET custom format, "#0.####" shows at least one integer digit and at most
            // four decimals, so 3 prints as 3 and 2.5 as 2.5.
            oItem.sNumberFormat = "#0.####";
            oRptHeader.gAddItem("70", "ME");
            oRptHeader.gAddItem("70", "Bestandteil");
            oRptHeader.gAddItem("100", "Kurzbezeichnung");
            oRptHeader.gAddItem("70", "Charge");
            oRptHeader.gAddItem("70", "Datum");
            oItem = oRptHeader.goAddItem("70", "Menge");
            oItem.sNumberFormat = "#0.####";
            oRptHeader.gAddItem("70", "ME");

            // Runs after every column is added, so all descriptions, including both
            // Kurzbezeichnung columns, are translated in one pass.
            oRptHeader.gbTranslateDescriptions(oClientInfo);
            return oRptHeader;
        }

        //===============================================================================
        ///<summary>
        ///Rückgabe des Rptdatasets
        ///</summary>
        ///<param name="oClientInfo">Information über den ClientInfo</param>
        ///<param name="sParams">Parameter die für die Methodenaufrufe des Reports benötigt werden</param>
        ///<param name="lPage">aktuelle Seite die gedruck wird</param>
        //===============================================================================
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rsRptBody;
            string sClause, sFields, sTables;
            int lResultID;
            
            // Uses the same reporting page size as glGetRptPageCount, so page numbers from the
            // count are valid for lPage here.
            int PageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            // ProductNumber, Matchcode, ChargeNumber, Quantity and Unit are each selected twice,
            // first for the main article (pm, cm, bprv, bpo) and then for the component (ps, cs,
            // bprpv, bprp). The loop below changes the first ProductNumber and Matchcode by name.
            sFields = " pm.ProductID AS EntityProducts, pm.ProductNumber, pm.Matchcode, " +
                " cm.ChargeNumber, bpo.DeliveryDate, bpo.OrderID AS hiddenBasicProductionOrders, " +
                " bprv.Quantity, bpo.Unit, " +
                " ps.ProductID AS EntityProducts_$_2, ps.ProductNumber, ps.Matchcode, " +
                " cs.ChargeNumber, bpr.ProductionDate, bprpv.Quantity, bprp.Unit ";

            sTables = msGetTables(oClientInfo, sParams);
            sClause = msGetClause(oClientInfo, sParams);

            // Sorting by OrderID right after DeliveryDate keeps the rows of one order together.
            // The loop below needs this, because it compares each row only with the one before it.
            string Order = "bpo.DeliveryDate,bpo.OrderID,bpr.ProductionDate,ps.ProductID";
            rsRptBody = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, PageSize,
                sFields, sTables, sClause, "", Order);

            //Wenn mehrere Chargen des Hauptartikels gedruckt werden, soll er nur beim 1. Artikel gedruckt werden
            //sonst erfolgt Aufsteiger
            lResultID = -1;
            // Example: if the order IDs on the page are 7, 7, 9, the second row gets
            // EntityProducts 0 and empty ProductNumber and Matchcode, and the row for 9 keeps its
            // values. lResultID starts at -1 on every call, so the first row of each page always
            // shows its main article.
            while (!rsRptBody.EOF)
            {
                if (rsRptBody.get_Item("hiddenBasicProductionOrders").lValue == lResultID)
                {
                    rsRptBody.get_Item("EntityProducts").Value = 0;
                    rsRptBody.get_Item("ProductNumber").Value = "";
                    rsRptBody.get_Item("Matchcode").Value = "";
                }
                else
                    lResultID = rsRptBody.get_Item("hiddenBasicProductionOrders").lValue;

                // The recordset is returned after this loop has moved through all of its rows.
                rsRptBody.MoveNext();
            }
            return rsRptBody;
        }

        //===============================================================================
        ///<summary>
        ///Rückgabe des Reportfooters
        ///</summary>
        ///<param name="oClientInfo">Information über den ClientInfo</param>
        ///<param name="sParams">Parameter die für die Methodenaufrufe des Reports benötigt werden</param>
        ///<param name="sRepeatParam">true, bei wiederholtem Aufruf dieses Reports</param>
        //===============================================================================
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            // The report has no footer.
            return null;
        }

        //===============================================================================
        ///<summary>
        ///Rückgabe des Rochfooters einer Gruppe
        /// für die Aufsteiger
        ///</summary>
        ///<param name="oClientInfo">Information über den ClientInfo</param>
        ///<param name="sParams">Parameter die für die Methodenaufrufe des Reports benötigt werden</param>
        ///<param name="vntGroupValue">Gruppenwert</param>
        //===============================================================================
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            // The report has no group footers.
            return null;
        }

        //===============================================================================
        ///<summary>
        ///Rückgabe der Seitenzahl die der Report hat
        ///</summary>
        ///<param name="oClientInfo">Information über den ClientInfo</param>
        ///<param name="sParams">Parameter die für die Methodenaufrufe des Reports benötigt werden</param>
        //===============================================================================
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lCount;
            string sTables;

            sTables= msGetTables(oClientInfo, sParams);
            // Counts rows with the same tables and filter the body uses, so the count covers
            // exactly the rows the pages are cut from.
            lCount = DataMethods.glGetDBCount(oClientInfo, sTables, msGetClause(oClientInfo, sParams), "*");

            if (lCount > 0)
            {
                int PageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                // Rounds the page count up. With a page size of 50, 100 rows give 99/50+1 = 2
                // pages and 101 rows give 100/50+1 = 3.
                return (lCount - 1) / PageSize + 1;
            }
            else
                return 0;
        }
        //===============================================================================
        private string msGetTables(ClientInfo oClientInfo, string sParams)
        {
            // The join has two chains from the same production result. The main chain goes through
            // result variants to the product variant, its dimension combinations and the matching
            // batch (DimensionID plus DimensionValueID = ChargeID). The component chain does the
            // same through result positions and their variants. Both chains join on bpr.ResultID,
            // so one result yields one row for each pairing of a main variant with a component
            // position variant.
            string sTables;

            //  die Charge kann auf Ebenen verteilt sein:
            sTables =
	            " tdBasicProductionOrders bpo " +
	            "   LEFT JOIN tdBasicProductionResults bpr ON bpr.OrderID=bpo.OrderID " +
	            "   LEFT JOIN tdBasicProductionResultVariants bprv ON bpr.ResultID=bprv.ResultID " +
	            "   LEFT JOIN tdProducts pm ON bpo.ProductID=pm.ProductID  " +
	            "   LEFT JOIN tdProductVariants pvm ON bprv.VariantID=pvm.VariantID " +
	            "   LEFT JOIN tdDimensionCombinations dcm ON dcm.VariantID=pvm.VariantID " +
	            "   LEFT JOIN tdCharges cm ON dcm.DimensionID=cm.DimensionID AND dcm.DimensionValueID=cm.ChargeID " +

	            "   LEFT JOIN tdBasicProductionResultPos bprp ON bpr.ResultID=bprp.ResultID " +
	            "   LEFT JOIN tdBasicProductionResultPosVariants bprpv ON bprp.OrderPosID=bprpv.OrderPosID " +
	            "   LEFT JOIN tdProducts ps ON bprp.ProductID=ps.ProductID  " +
	            "   LEFT JOIN tdProductVariants pvs ON bprpv.VariantID=pvs.VariantID " +
	            "   LEFT JOIN tdDimensionCombinations dcs ON dcs.VariantID=pvs.VariantID " +
                "   LEFT JOIN tdCharges cs ON dcs.DimensionID=cs.DimensionID AND dcs.DimensionValueID=cs.ChargeID ";

            return sTables; 
        }
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            int lValue;
            string sClause="";
            string sValue;

            //  Hauptartikel
            sClause = "cm.ChargeID IS NOT NULL AND cs.ChargeID IS NOT NULL";
            // The base condition requires a batch on both sides, so rows with no batch in either
            // chain are dropped even though the joins are LEFT JOINs. A product ID of 0 adds no
            // product filter.
            lValue = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtMainProductID", ""));
            if (lValue != 0)
                sClause = DataTools.gsClauseAnd(sClause, "pm.ProductID=" + lValue.ToString());

            //  Unterartikel
            lValue = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtSubProductID", ""));
            if (lValue != 0)
                sClause = DataTools.gsClauseAnd(sClause, "ps.ProductID=" + lValue.ToString());

            //  Hauptartikel Charge
            sValue = XmlFunctions.gsGetXMLText(sParams, "txtMainCharge", "");
            if (sValue.bIsNotNullOrEmpty())
            {
                // The batch value is passed through glCInt before it goes into the SQL, so only
                // its integer form is compared with ChargeID.
                sClause = DataTools.gsClauseAnd(sClause, "cm.ChargeID=" + DataTypeFunctions.glCInt(sValue).ToString());
            }

            // Hauptartikel Chargennummer
            sValue = XmlFunctions.gsGetXMLText(sParams, "txtMainChargeNumber", "");
            if (sValue.bIsNotNullOrEmpty())
            {
                // Turns the user's wildcards into SQL wildcards and adds a trailing one, so the
                // input matches as a prefix. Example: "A*7" becomes the pattern "A%7%".
                sValue = StringFunctions.Replace(sValue, "*", "%", true);
                sValue += "%";
                sClause = DataTools.gsClauseAnd(sClause, "cm.ChargeNumber Like " + DataTools.gsStr2Sql(sValue));
            }

            //  Unterartikel Charge
            sValue = XmlFunctions.gsGetXMLText(sParams, "txtSubCharge", "");
            if (sValue.bIsNotNullOrEmpty())
            {
                sClause = DataTools.gsClauseAnd(sClause, "cs.ChargeID=" + DataTypeFunctions.glCInt(sValue).ToString());
            }

            // Unterartikel Chargennummer
            sValue = XmlFunctions.gsGetXMLText(sParams, "txtSubChargeNumber", "");
            if (sValue.bIsNotNullOrEmpty())
            {
                sValue = StringFunctions.Replace(sValue, "*", "%", true);
                sValue += "%";
                sClause = DataTools.gsClauseAnd(sClause, "cs.ChargeNumber Like " + DataTools.gsStr2Sql(sValue));
            }


            //  alle Divisions
            sValue = XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "");
            // If the chkAllDivisions tag is empty or missing, the rows are limited to the client's
            // current division. Any value in it lifts that limit.
            if (sValue.bIsNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "BPO.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());

            return sClause;
        }

    }
}
