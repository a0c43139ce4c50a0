/*
 * Supplies a report of cash paying-ins and paying-outs through the report interface: a caption,
 * seven header columns, a page count and page bodies. glGetRptPageCount and grsGetRptBody both
 * build their queries from msGetTables and msGetClause, so the page count and the pages cover the
 * same rows. Filters are read from the XML in sParams: date range, direction, closing state, point
 * of sale and employee. Each page of rows is post-processed to fill in the direction label and
 * make paying-out amounts negative. The report has no footers and no info strings.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Sales.POS
{
    /// <summary>
    /// 
    /// </summary>
    public class PayingInOutReport : IRptInterface
    {
        /// <summary>
        /// 
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <returns></returns>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            // The caption is the translated text for paying-ins and paying-outs.
            string sRet = Dictionary.gsTranslate(oClientInfo, "Ein-/Auszahlungen");

            return sRet;
        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <param name="nInfoString"></param>
        /// <returns></returns>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
        {
            // Returns an empty string for every info-string kind.
            return "";
        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <returns></returns>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            //Header-Konfiguration Tabellenbeschriftung
            clsRptHeader oItems = new clsRptHeader();

            // The seven headers follow the order of the body's visible columns; the last body
            // column, HiddenIsPayingOut, has no header.
            oItems.gAddItem("150", "Datum", wfEnumAligns.wfAlignLeft, "", 32);
            oItems.gAddItem("100", "Kasse");
            oItems.gAddItem("100", "Mitarbeiter");
            oItems.gAddItem("100", "Art");
            oItems.gAddItem("*", "Beschreibung");
            oItems.gAddItem("100", "Betrag", wfEnumAligns.wfAlignRight);
            oItems.gAddItem("50", "Währung");

            // Translates the header descriptions for the client.
            oItems.gbTranslateDescriptions(oClientInfo, "", "*");

            return oItems;
        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <param name="lPage"></param>
        /// <returns></returns>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            string sColumns, sDataSource, sWhereClause, sOrderClause;
            // Uses the same large page size as glGetRptPageCount, so the page numbers match.
            int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfLargePageSize);

            // PayingInOutText is a placeholder filled in the loop below. COALESCE uses the manual
            // description when it is not null and the type's description otherwise.
            sColumns = "pio.CreationDate, pos.PointOfSaleDesc, " +
            //Wir sehen uns mit Mitarbeitern alle Zahlungsannahmen an
            "a.Matchcode, " +
            "'' AS PayingInOutText, " +
            //Prio: 1. Manuelle Description; 2. Description des rechnungs(in)ausgleichstyps
            "COALESCE(pio.ManualDescription, piot.PayingInOutTypeDesc) AS PayingInOutDesc, " +
            "pio.Amount, pio.CurrUnit, " +
            "pio.IsPayingOut AS HiddenIsPayingOut";




            sDataSource = msGetTables(oClientInfo, sParams);
            sWhereClause = msGetClause(oClientInfo, sParams);
            sOrderClause = "pio.CreationDate";
            // sDepositText holds the paying-in label and sPayInText holds the paying-out label.
            string sDepositText = Dictionary.gsTranslate(oClientInfo, "Einzahlung");
            string sPayInText = Dictionary.gsTranslate(oClientInfo, "Auszahlung");

            // Fetches only page lPage of the filtered rows, ordered by creation date.
            Recordset oRS = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sColumns,
                                                                  sDataSource, sWhereClause, "", sOrderClause,
                                                                  Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!oRS.EOF)
            {
                // A paying-out row gets the paying-out label and its amount negated, so a stored
                // 50.00 is shown as -50.00. Paying-in rows keep their sign.
                if (oRS.get_Item("HiddenIsPayingOut").bValue)
                {
                    oRS.get_Item("PayingInOutText").Value = sPayInText;
                    //Wert umdrehen, Auszahlungen im Report negativ:
                    oRS.get_Item("Amount").Value = oRS.get_Item("Amount").cValue * -1;
                }
                else
                {
                    oRS.get_Item("PayingInOutText").Value = sDepositText;
                }
                oRS.MoveNext();
            }
            return oRS;

        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <param name="sRepeatParam"></param>
        /// <returns></returns>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            // The report has no footer.
            return null;
        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <param name="vntGroupValue"></param>
        /// <returns></returns>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            // The report has no group footers.
            return null;
        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <param name="sInfoText"></param>
        /// <returns></returns>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lCount;
            int lPageSize;
            string sDataSource = msGetTables(oClientInfo, sParams);
            string sWhereClause = msGetClause(oClientInfo, sParams);

            // Counts rows over the same join and filter that the body uses.
            lCount = DataMethods.glGetDBCount(oClientInfo, sDataSource, sWhereClause, "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (lCount > 0)
            {
                lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfLargePageSize);
                // Ceiling division: 101 rows with page size 50 gives (100)/50+1 = 3 pages, and
                // exactly 100 rows gives 99/50+1 = 2. With no rows the count stays 0.
                lCount = (lCount - 1) / lPageSize + 1;
            }
            return lCount;
        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <returns></returns>
        private string msGetTables(ClientInfo oClientInfo, string sParams)
        {
            // LEFT JOINs keep entries whose type, point of sale or employee is missing; the
            // related columns are then NULL.
            string sDataSource = "tdPOSPayingInOut pio " +
              " LEFT JOIN tdPOSPayingInOutTypes piot ON piot.PayingInOutTypeID=pio.PayingInOutTypeID " +
              " LEFT JOIN tdPOSPointOfSales pos ON pos.PointOfSaleID=pio.PointOfSaleID " +
              " LEFT JOIN tdEmployees e ON e.EmployeeID=pio.EmployeeID " +
              " LEFT JOIN tdAddresses a ON a.AddressID=e.AddressID";
            return sDataSource;
        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <returns></returns>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            // Starts empty; with no filters set, the report covers all entries.
            string sReturn = string.Empty;

            string sDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", "");
            string sDateTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo", "");
            // A date bound applies only when its text parses as a date. The upper bound is
            // exclusive on the following day, so a To date of day D gives CreationDate < D+1 at
            // midnight and includes all of day D.
            if (DataTypeFunctions.IsDate(sDateFrom))
            {
                sReturn = DataTools.gsClauseAnd(sReturn, "pio.CreationDate>=" + DataTools.gsDate2Sql(sDateFrom));
            }
            if (DataTypeFunctions.IsDate(sDateTo))
            {
                sReturn = DataTools.gsClauseAnd(sReturn, "pio.CreationDate<" + DataTypeFunctions.gdtCDate(sDateTo).AddDays(1).gs2Sql());
            }

            // The value is cast to POSFilterPayingInOut. All adds nothing, PayingIn requires
            // IsPayingOut=0 and PayingOut requires -1; a value that matches no member adds no
            // condition.
            int lPayingInOutFilter = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboPayingInOutFilter", ""));
            switch ((POSFilterPayingInOut)lPayingInOutFilter)
            {
                case POSFilterPayingInOut.All: break;
                case POSFilterPayingInOut.PayingIn:
                    sReturn = DataTools.gsClauseAnd(sReturn, "pio.IsPayingOut=0");
                    break;
                case POSFilterPayingInOut.PayingOut:
                    sReturn = DataTools.gsClauseAnd(sReturn, "pio.IsPayingOut=-1");
                    break;
            }

            // NotClosedBefore keeps entries not yet linked to a booking session
            // (BookingSessionPosID IS NULL), and ClosedBefore keeps the linked ones.
            int lState = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboState", ""));
            switch ((POSPayingInOutFilterState)lState)
            {
                case POSPayingInOutFilterState.All: break;
                case POSPayingInOutFilterState.NotClosedBefore:
                    sReturn = DataTools.gsClauseAnd(sReturn, "pio.BookingSessionPosID IS NULL");
                    break;
                case POSPayingInOutFilterState.ClosedBefore:
                    sReturn = DataTools.gsClauseAnd(sReturn, "pio.BookingSessionPosID IS NOT NULL");
                    break;
            }
            // Point-of-sale and employee filters are added only for IDs greater than 0.
            int lPOSID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtPointOfSaleID", ""));
            if (lPOSID > 0)
            {
                sReturn = DataTools.gsClauseAnd(sReturn, "pio.PointOfSaleID=" + lPOSID.ToString());
            }
            int lEmployeeID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtEmployeeID", ""));
            if (lEmployeeID > 0)
            {
                sReturn = DataTools.gsClauseAnd(sReturn, "pio.EmployeeID=" + lEmployeeID.ToString());
            }

            return sReturn;
        }
    }
}
