/*
 * Builds an HR report that lists employees whose BfaNumber is empty or shared with another
 * employee, as an implementation of the reporting interface. Filters for entry date, surname range
 * and PSA are read from the XML parameter string and appended to an SQL join of employees,
 * addresses and agencies. grsGetRptBody and glGetRptPageCount build this filter the same way and
 * must be changed together. Each fetched row is then checked: an empty number becomes a translated
 * marker, a shared one becomes the IDs of the other holders found by msCheckUnique, and rows with
 * a unique number are removed. gsGetRptInfoString produces group titles by looking up an agency by
 * its ID.
 */
using System;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;


namespace dorrador.BusinessTasks.Reporting.HRM
{
    /// <summary>
    /// Report class called through IRptInterface for the caption, header, body rows, group title,
    /// footers and page count.
    /// </summary>
    public class EmployeeCheck : IRptInterface
    {
        #region Interfaces

        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string ret;
            ret = Dictionary.gsTranslate(oClientInfo, "Personalmanagement - Mitarbeiter Plausibilitätskontrolle: Bfa-Nummer leer oder doppelt vergeben"); //==MLHIDE
            return ret;
        }
        /// <summary>
        /// Returns markup only for the group title request, and an empty string for every other
        /// info string kind.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            if(nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                // The group value is treated as a PSAID and converted with glCInt before it is put
                // into both lookup clauses.
                string sPSAID = XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "");
                // Name and number are read with two separate single-value queries against the
                // agency table, both keyed on the same PSAID.
                string sPSAName = DataMethods.gsGetDBValue(oClientInfo, "PSAName", "tdHRMPersonalServiceAgencies", "PSAID=" + DataTypeFunctions.glCInt(sPSAID), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                string sPSANumber = DataMethods.gsGetDBValue(oClientInfo, "PSANumber", "tdHRMPersonalServiceAgencies", "PSAID=" + DataTypeFunctions.glCInt(sPSAID), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                return "<table style='border:none'><tr><td width=200px style='border:none'><b>" + Dictionary.gsTranslate(oClientInfo, "PSA-Name") + ":&nbsp;" + sPSAName + "</b></td><td width=200px style='border:none'><b>" + Dictionary.gsTranslate(oClientInfo, "PSA-Nummer") + ":&nbsp;" + sPSANumber + "</b></td></TR></table>"; //==MLHIDE
            }
            else
            {
                return "";
            }
        }
        /// <summary>
        /// The six header items match, in order, the six result columns without a Hidden or ENTITY
        /// prefix: Name2, Name1, City, PSANumber, EmployeeNumber and BfaNumber.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oHeader = new clsRptHeader();
            oHeader.gAddItem("120", "Nachname", wfIRptInterface.PublicEnums.wfEnumAligns.alH_Left, "", 0);
            oHeader.gAddItem("120", "Vorname", wfIRptInterface.PublicEnums.wfEnumAligns.alH_Left, "", 0);
            oHeader.gAddItem("120", "Ort", wfIRptInterface.PublicEnums.wfEnumAligns.alH_Left, "", 0);
            oHeader.gAddItem("90", "PSA-Nummer", wfIRptInterface.PublicEnums.wfEnumAligns.alH_Left, "", 0);
            oHeader.gAddItem("90", "MA-Nummer", wfIRptInterface.PublicEnums.wfEnumAligns.alH_Left, "", 0);
            oHeader.gAddItem("*", "Bfa-Nummer ist leer oder doppelt", wfIRptInterface.PublicEnums.wfEnumAligns.alH_Left, "", 0);
            oHeader.gbTranslateDescriptions(oClientInfo, "", "*");
            return oHeader;
        }

        /// <summary>
        /// Fetches one page of rows, then rewrites or removes each row in memory. Because filtering
        /// runs after paging, a returned page can hold fewer than nPageSize rows.
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset oRS;
            string sSQL;
            string sOrderBy = "";
            int nPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            short nGroupby, nOrderby;
            string sDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", "");
            string sDateTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo", "");
            // A To date without a colon gets 23:59:59 appended, so the bound covers the whole day.
            // A value that already holds a time is used as given.
            if (sDateTo.bIsNotNullOrEmpty() && StringFunctions.InStr(1, sDateTo, ":", true) == 0) sDateTo += " 23:59:59";
            string sNameFrom = XmlFunctions.gsGetXMLText(sParams, "txtNameFrom", "");
            string sNameTo = XmlFunctions.gsGetXMLText(sParams, "txtNameTo", "");
            string sPSAID = XmlFunctions.gsGetXMLText(sParams, "txtPSAID", "");
            // cboGroup and cboOrder are converted with Convert.ToInt16, so both parameters must
            // hold numeric text.
            nGroupby = System.Convert.ToInt16(XmlFunctions.gsGetXMLText(sParams, "cboGroup", ""));

            nOrderby = System.Convert.ToInt16(XmlFunctions.gsGetXMLText(sParams, "cboOrder", ""));
            // Any positive nGroupby adds PSAID as RptGroupPlanning before the other columns. Each
            // optional filter is added only when its parameter is non-empty, and strings and dates
            // go through the DataTools SQL formatters.
            sSQL = "SELECT " +
                BasicFunctions.IIf(nGroupby > 0, " tdEmployees.PSAID as RptGroupPlanning, ", "") +
        @" 
             tdHRMPersonalServiceAgencies.PSAName as HiddenPSAName, " +
        @" tdHRMPersonalServiceAgencies.PSANumber as HiddenPSANumber, " +
       @" tdAddresses.Name2," +
       @"tdAddresses.Name1, " +
       @" tdAddresses.City, " +
        @"    tdHRMPersonalServiceAgencies.PSAID AS ENTITYPersonalServiceAgencies,  " +
        @"    tdHRMPersonalServiceAgencies.PSANumber, " +
        @"tdEmployees.EmployeeID AS ENTITYHRMEmployees, " +
        @" tdEmployees.EmployeeNumber, " +
       @" tdEmployees.EmployeeID" +
       @"  AS HIDDENEmployeeID, " +
       @" tdEmployees.BfaNumber " +
       @" FROM tdEmployees,tdAddresses,tdHRMPersonalServiceAgencies " +
       @" WHERE " +
       @" tdEmployees.AddressID=tdAddresses.AddressID " +
       @" AND tdHRMPersonalServiceAgencies.PSAID=tdEmployees.PSAID " +
              BasicFunctions.IIf(sDateFrom.bIsNotNullOrEmpty(), " AND tdEmployees.EntryDate >=" + DataTools.gsDateTime2Sql(sDateFrom), "") +
               BasicFunctions.IIf(sDateTo.bIsNotNullOrEmpty(), " AND tdEmployees.EntryDate <=" + DataTools.gsDateTime2Sql(sDateTo), "") +


                       BasicFunctions.IIf(sPSAID.bIsNotNullOrEmpty(), " AND tdEmployees.PSAID =" + DataTypeFunctions.glCInt(sPSAID), "") +

                BasicFunctions.IIf(sNameFrom.bIsNotNullOrEmpty(), " AND tdAddresses.Name2 >=" + DataTools.gsStr2Sql(sNameFrom), "") +
               BasicFunctions.IIf(sNameTo.bIsNotNullOrEmpty(), " AND tdAddresses.Name2 <=" + DataTools.gsStr2Sql(sNameTo), "");

            // Gruppierung
            switch (nGroupby)
            {
                // A GROUP BY is added only for the value 1. It lists the selected columns together
                // with PostalCode.
                case 1:
                    // Planung
                    sSQL += " Group BY " +
            @" tdEmployees.PSAID, " +
       @" tdHRMPersonalServiceAgencies.PSAID, " +
            @" tdHRMPersonalServiceAgencies.PSAName," +
             @" tdHRMPersonalServiceAgencies.PSANumber," +
              @" tdAddresses.Name2," +
      @"tdAddresses.Name1, " +
      @" tdAddresses.PostalCode, " +
      @" tdAddresses.City, " +
       @" tdEmployees.EmployeeNumber, " +
       @" tdEmployees.EmployeeID, " +
       @" tdEmployees.BfaNumber ";
                    break;
                case 0:

                    break;
            }

            // Sortierung
            switch (nOrderby)
            {
                case 1:
                    // PSAName
                    sOrderBy = "tdHRMPersonalServiceAgencies.PSAName,tdAddresses.Name2,tdAddresses.Name1";
                    break;
                case 2:
                    // PSANumber
                    sOrderBy = "tdHRMPersonalServiceAgencies.PSANumber,tdAddresses.Name2,tdAddresses.Name1";
                    break;
                case 3:
                default:
                    // AddrName2
                    sOrderBy = "tdAddresses.Name2,tdAddresses.Name1";
                    break;

            }

            sSQL = sSQL + " ORDER BY " + sOrderBy;

            // The paged query returns only page lPage, sized by the reporting page size.
            oRS = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, nPageSize, sSQL);
            while (!oRS.EOF)
            {
                // An empty BfaNumber is flagged in place and the row is kept.
                if(oRS["BfaNumber"].sValue.bIsNullOrEmpty())
                     oRS["BfaNumber"].Value= Dictionary.gsTranslate(oClientInfo, "Leer !"); //==MLHIDE
                else
                {
                    //Prüfen auf eindeutigkeit
                    string sResult = msCheckUnique(oClientInfo, "tdEmployees", "EmployeeID", oRS["HIDDENEmployeeID"].lValue, "BfaNumber", oRS["BfaNumber"].sValue, false);
                    // An empty result means no other employee shares the number, so the row is
                    // dropped from the report.
                    if (sResult.bIsNullOrEmpty())
                    {
                        // DeletePos leaves the row that followed in the current place.
                        oRS.DeletePos();
                        // The skipped MoveNext is intentional here.
                        continue;
                    }
                    else
                        oRS["BfaNumber"].Value = Dictionary.gsTranslate(oClientInfo, "gleich mit") + ":" + sResult;
                }
                       
                oRS.MoveNext();
            }
            // Rewinds the recordset so the caller reads from the first remaining row.
            oRS.MoveFirst();
            return oRS;
        }

        /// <summary>
        /// Looks for other rows in sTableName with the same check value, excluding the row whose ID
        /// is lIDValue. It returns their IDs joined by semicolons, or an empty string when there
        /// are none.
        /// </summary>
        private string msCheckUnique(ClientInfo oClientinfo, string sTableName, string sIDFieldName, int lIDValue,
           string sCheckFieldName, string sCheckValue, bool bNumericCheck)
        {
            string sSQL;
            Recordset oRS;
            string sExceptionClause;
            string sRetVal = "";
            try
            {
                // Excluding the current ID keeps the employee from matching its own number.
                sExceptionClause = " AND " + sIDFieldName + "<>" + lIDValue;
                // With bNumericCheck the value is compared as an integer from glCInt. Otherwise it
                // is compared as a quoted SQL string.
                sSQL = " SELECT * FROM " + sTableName + " WHERE " + sCheckFieldName +
                    BasicFunctions.IIf(bNumericCheck, "=" + DataTypeFunctions.glCInt(sCheckValue), "=" + DataTools.gsStr2Sql(sCheckValue)) + sExceptionClause; 
                oRS = DataMethods.grsGetDBRecordsetDirect(oClientinfo, sSQL);

                while (!oRS.EOF)
                {
                    // A separator is added only before the second and later IDs, so one match
                    // gives just that ID.
                    sRetVal += BasicFunctions.IIf(sRetVal.bIsNullOrEmpty(), "", ";") + oRS[sIDFieldName].sValue;
                    oRS.MoveNext();
                }

            }
            catch
            {

            }
            // Any exception is caught, and whatever had been collected before it is returned.
            return sRetVal;
        }


        /// <summary>
        /// No report footer is produced, and sRepeatParam is left unchanged.
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;            
        }

        /// <summary>
        /// No group footers are produced.
        /// </summary>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        /// <summary>
        /// Repeats the body's filter and per-row duplicate check over the whole unpaged result, so
        /// the count includes only the rows the report would show.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lRecCount;
            int lPageSize;
            string sSQL;
            Recordset oRS;

            string sDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", "");
            string sDateTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo", "");
            if (sDateTo.bIsNotNullOrEmpty() && StringFunctions.InStr(1, sDateTo, ":", true) == 0) sDateTo += " 23:59:59";
            string sNameFrom = XmlFunctions.gsGetXMLText(sParams, "txtNameFrom", "");
            string sNameTo = XmlFunctions.gsGetXMLText(sParams, "txtNameTo", "");
            string sPSAID = XmlFunctions.gsGetXMLText(sParams, "txtPSAID", "");
            // The clauses here must stay equal to those in grsGetRptBody, or the page count and
            // the body pages will disagree. Grouping and ordering are left out because they do not
            // change which rows match.
            sSQL = "SELECT " +
            
        @" 
            tdEmployees.EmployeeID ," +
       @" tdEmployees.BfaNumber " +
       @" FROM tdEmployees,tdAddresses,tdHRMPersonalServiceAgencies " +
       @" WHERE " +
       @" tdEmployees.AddressID=tdAddresses.AddressID " +
       @" AND tdHRMPersonalServiceAgencies.PSAID=tdEmployees.PSAID " +
              BasicFunctions.IIf(sDateFrom.bIsNotNullOrEmpty(), " AND tdEmployees.EntryDate >=" + DataTools.gsDateTime2Sql(sDateFrom), "") +
               BasicFunctions.IIf(sDateTo.bIsNotNullOrEmpty(), " AND tdEmployees.EntryDate <=" + DataTools.gsDateTime2Sql(sDateTo), "") +

 BasicFunctions.IIf(sPSAID.bIsNotNullOrEmpty(), " AND tdEmployees.PSAID =" + DataTypeFunctions.glCInt(sPSAID), "") +


                BasicFunctions.IIf(sNameFrom.bIsNotNullOrEmpty(), " AND tdAddresses.Name2 >=" + DataTools.gsStr2Sql(sNameFrom), "") +
               BasicFunctions.IIf(sNameTo.bIsNotNullOrEmpty(), " AND tdAddresses.Name2 <=" + DataTools.gsStr2Sql(sNameTo), "");
           
                        // The whole result set is loaded unpaged, and msCheckUnique runs one extra
                        // query for each non-empty number.
                        oRS = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
            while (!oRS.EOF)
            {
                if (oRS["BfaNumber"].sValue.bIsNullOrEmpty())
                    oRS["BfaNumber"].Value = Dictionary.gsTranslate(oClientInfo, "Leer !"); //==MLHIDE
                else
                {
                    //Prüfen auf eindeutigkeit
                    string sResult = msCheckUnique(oClientInfo, "tdEmployees", "EmployeeID", oRS["EmployeeID"].lValue, "BfaNumber", oRS["BfaNumber"].sValue, false);
                    if (sResult.bIsNullOrEmpty())
                    {
                        oRS.DeletePos();
                        continue;
                    }
                    else
                        oRS["BfaNumber"].Value = Dictionary.gsTranslate(oClientInfo, "gleich mit") + ":" + sResult;
                }
                oRS.MoveNext();
            }

            oRS.MoveFirst();

            // RecordCount is read after the unique rows have been deleted.
            lRecCount = oRS.RecordCount;
            
            if (lRecCount > 0)
            {
                lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                // This is a ceiling division. For example, 45 rows with a page size of 20 give (44
                // / 20) + 1 = 3 pages, and exactly 40 rows give 2.
                return ((lRecCount - 1) / lPageSize) + 1;
            }
            else
            {
                // Zero pages is returned when no employee has an empty or duplicated number.
                return 0;
            }
        }
        #endregion

        /// <summary>
        /// Returns an empty string whatever the parameters.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            return "";
        }

        public EmployeeCheck()
        {
        }
    }
}
