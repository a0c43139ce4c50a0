/*
 * Builds a report of time-recording entries through the report interface: caption, column header,
 * paged body, group titles, group footers and page count. Body, group footer and page count all
 * take their FROM text from msGetTables and their WHERE text from msGetClause, both driven by XML
 * values in sParams, so rows, totals and page count see the same filters. The body fetches one
 * page and then fills the weekday column row by row. When grouping by employee is chosen, each row
 * carries RptGroupValue, which the group title and group footer read back to look up the employee
 * name and to sum the amounts. No fields are kept, so each call stands on its own.
 */
using System;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using System.Collections.Generic;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;

using dorrador.Sys.Tools;
using dorrador.FrontendSystem.Calendar;



namespace dorrador.BusinessTasks.Reporting.HRM
{


    public class HiringTimes : IRptInterface
    {

        public string gsGetRptCaption(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {

            string sRet;



            // The caption is fixed and does not depend on sParams; only the client language
            // changes it.
            sRet = Dictionary.gsTranslate(oClientInfo, "Zeiteingaben aus der Zeiterfassung");

            return sRet;
        }





        public string gsGetRptInfoString(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // Only the group title is answered; every other info string request yields an empty
            // string.
            if (nInfoString == dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {

                string sEmployeeID;
                int lAddID;
                string sRet;

                // RptGroupValue holds tdHiringTimes.RecordID, which msGetTables joins to
                // tdEmployees.EmployeeID, so it is read back here as an employee ID.
                sEmployeeID = XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "");
                // Two lookups: employee to AddressID (0 if not found), then AddressID to the
                // address Matchcode (empty if not found).
                lAddID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdEmployees", "EmployeeID=" + DataTypeFunctions.glCInt(sEmployeeID), 0);
                sRet = DataMethods.gsGetDBValue(oClientInfo, "Matchcode", "tdAddresses", "AddressID=" + lAddID,"");

                return sRet;


            }

            return "";
        }


        public clsRptHeader goGetRptHeader(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oHeaderInfo = new clsRptHeader();


            // The labels follow the order of the body fields from EmployeeNumber to the status
            // flag, so a new body column needs a header item at the same position.
            oHeaderInfo.gAddItem("60", "Mitarbeiter");
            oHeaderInfo.gAddItem("200", "Mitarbeitername");
            oHeaderInfo.gAddItem("20", "Tag");
            oHeaderInfo.gAddItem("60", "Datum");
            oHeaderInfo.gAddItem("120", "Zeittyp");
            oHeaderInfo.gAddItem("40", "von");
            oHeaderInfo.gAddItem("40", "bis");
            oHeaderInfo.gAddItem("60", "Menge",wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight);
            oHeaderInfo.gAddItem("20", "ME");
            oHeaderInfo.gAddItem("*", "Beschreibung");
            oHeaderInfo.gAddItem("30", "Lohnabr.");
            oHeaderInfo.gAddItem("30", "Kundenabr.");
            oHeaderInfo.gAddItem("30", "Status");
            oHeaderInfo.gbTranslateDescriptions(oClientInfo);


            return oHeaderInfo;
        }



        public dorrador.Sys.Data.Recordset grsGetRptBody(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
        {
         
            Recordset oRS;
          

            short nOrder;
            short nGroup;
            string sTables;
            string sFields;
            string sOrder;
            Day oDay = new Day();

          
            // The same reporting page size is used in glGetRptPageCount, so page numbers passed in
            // here match the count reported there.
            int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            // Both values must parse as Int16; Convert.ToInt16 throws FormatException on an empty
            // or non-numeric string.
            nGroup = System.Convert.ToInt16(XmlFunctions.gsGetXMLText(sParams, "cboGroup", ""));
            nOrder = System.Convert.ToInt16(XmlFunctions.gsGetXMLText(sParams, "cboOrder", ""));
            sTables = this.msGetTables(oClientInfo, sParams);
                       

            // WorkingDay comes back as a constant and is overwritten per row in the loop below.
            // CONVERT style 8 gives the time as hh:mi:ss. The flag columns treat -1 as true, and
            // their Yes/No and open/settled texts are translated before being quoted into the SQL.
            sFields = " tdHiringTimes.RecordID as EntityHRMEmployees,"
            + " tdEmployees.EmployeeNumber,"
            + " tdAddresses.Matchcode AS EmployeeName,"
            + " 'xx' as WorkingDay,"
            + " tdHiringTimes.WorkingDate,"
            + " tdHiringTimeTypes.TimeTypeDesc,"
            + " CONVERT(nvarchar,tdHiringTimes.StartTime,8) as StartTime,"
            + " CONVERT(nvarchar,tdHiringTimes.EndTime,8) as EndTime,"
            + " tdHiringTimes.Amount,"
            + " CASE tdHiringTimes.IsDayToDay WHEN -1 THEN 'Tage' ELSE 'h' END,"
            + " tdHiringTimes.EntryDesc,"
            + " CASE tdHiringTimes.UseForPayroll WHEN -1 THEN " + Dictionary.gsTranslate(oClientInfo, "Ja").gs2Sql() + " ELSE " + Dictionary.gsTranslate(oClientInfo, "Nein").gs2Sql() + " END,"
            + " CASE tdHiringTimes.UseForCustomerSales WHEN -1 THEN " + Dictionary.gsTranslate(oClientInfo, "Ja").gs2Sql() + " ELSE " + Dictionary.gsTranslate(oClientInfo, "Nein").gs2Sql() + " END,"
            + " CASE tdHiringTimes.IsCalculated WHEN -1 THEN " + Dictionary.gsTranslate(oClientInfo, "abgerechnet").gs2Sql() +  " ELSE " + Dictionary.gsTranslate(oClientInfo, "offen").gs2Sql() + " END,"
            + " tdHiringTimes.TimeTypeID AS hiddenTimeTypeID";

           

            // Sortierung.
            switch (nOrder)
            {
                // Orders 1 and 2 sort by employee (name or number) and then by date and start
                // time; order 3 sorts by date first.
                case 1:
                    sOrder = "tdAddresses.Matchcode,tdHiringTimes.WorkingDate,tdHiringTimes.StartTime";
                    break;

                case 2:
                    sOrder = "tdEmployees.EmployeeNumber,tdHiringTimes.WorkingDate,tdHiringTimes.StartTime";
                    break;

                case 3:
                    sOrder = "tdHiringTimes.WorkingDate,tdHiringTimes.StartTime,tdEmployees.EmployeeNumber";

                    break;

                default:
                    // Any other order value leaves the sort empty, so the database decides the row
                    // order.
                    sOrder = "";
                    break;
            }

          

            //Gruppierung.
            switch (nGroup)
            {
                // Group 0 adds nothing, so rows carry no RptGroupValue and no group titles or
                // group footers can be tied to them.
                case 0:
                    break;

                case 1:
                  
                    // The group key is the employee RecordID; this must stay the same value that
                    // gsGetRptInfoString and moGetRptFooters read back.
                    sFields = sFields + ",tdHiringTimes.RecordID AS RptGroupValue ";
                 
                    break;

            }



            oRS = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields,
                                       sTables, this.msGetClause(oClientInfo, sParams), "", sOrder);


            while (!oRS.EOF)
            {
                // Each row's WorkingDate is turned into a day description through Day, replacing
                // the constant in WorkingDay.
                oDay.bInit(oClientInfo, oRS["WorkingDate"].dtValue,"");
                oRS.get_Fields("WorkingDay").Value = oDay.get_sDayDesc(oClientInfo);
                oRS.MoveNext();
            }

            // The loop leaves the recordset at EOF; rewinding lets the caller read the page from
            // its first row.
            oRS.MoveFirst();

            return oRS;
        }



        public clsRptFooter goGetRptFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
           



            // No overall report footer is produced, and sRepeatParam is left unchanged.
            return null;

        }


        public clsRptFooter goGetRptGroupFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {

            
           

            // The group value passed in is the RptGroupValue of the group, i.e. the employee
            // RecordID.
            return this.moGetRptFooters(oClientInfo, sParams, vntGroupValue);
        }



        private clsRptFooter moGetRptFooters(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {

            clsRptFooter oFooterInfo;
        
            Recordset oRS;
         
         
            string sFields;
            string sTables;
            string sClause;
            decimal cAmountSum;



            cAmountSum = 0;

  
         
            // The total uses the full filter set from msGetClause, not just the current page, so a
            // group spanning several pages still shows its whole sum.
            sFields = "SUM(tdHiringTimes.Amount) AS AmountSum";
            sClause =  this.msGetClause(oClientInfo, sParams);

            // The group condition narrows the shared clause to the one employee of this group.
            sClause = sClause + "AND tdHiringTimes.EntityID=1300 AND tdHiringTimes.RecordID=" + DataTypeFunctions.glCInt(vntGroupValue);


            sTables = this.msGetTables(oClientInfo, sParams);
            oRS = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sClause, "", "");

            // A SUM without GROUP BY returns one row, so the loop takes that single value.
            while (!oRS.EOF)
            {
                cAmountSum = oRS["AmountSum"].cValue;
                oRS.MoveNext();
            }

           

            // The footer items fill the columns from the left, placing "Sum" under the time type
            // and the total under the amount column; later columns get no item.
            oFooterInfo = new clsRptFooter();
            //Leerspalte (Mitarbeiter)
            oFooterInfo.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight);
            //Leerspalte (Mitarbeitername)
            oFooterInfo.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight);
            //Leerspalte (Tag)
            oFooterInfo.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight);
            //Leerspalte (Datum)
            oFooterInfo.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight);
            //Summe (Zeittyp)
            oFooterInfo.gAddItem(Dictionary.gsTranslate(oClientInfo,"Summe"));
            //Leerspalte (von)
            oFooterInfo.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight);
            //Leerspalte (bis)
            oFooterInfo.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight);
            // Format "#.00" drops the leading zero below one: 12.5 gives "12.50", 0.75 gives
            // ".75", 0 gives ".00".
            oFooterInfo.gAddItem(cAmountSum.ToString("#.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight);

          

            return oFooterInfo;
        }






        public int glGetRptPageCount(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lCount;


            int lPageSize;

         
            lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
          

            // The count uses the same tables and clause as the body, so it counts exactly the rows
            // the body pages through.
            lCount = DataMethods.glGetDBCount(oClientInfo, this.msGetTables(oClientInfo, sParams), this.msGetClause(oClientInfo, sParams), "*");

            if (lCount > 0)
            {
              
                // Rounds up to whole pages: 101 rows at page size 50 give (100 / 50) + 1 = 3,
                // while 100 rows give (99 / 50) + 1 = 2.
                return ((lCount - 1) / lPageSize) + 1;
            }
            else
            {
                return 0;
            }
        }



        private string msGetClause(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {

            string sRet;
            string sValue;

            // The base condition keeps entries with a positive EntryID and EntityID 1300; every
            // filter below is ANDed onto it, and empty parameters add nothing.
            sRet = "tdHiringTimes.EntryID>0 AND tdHiringTimes.EntityID=1300 ";



            sValue = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", "");
            if (sValue.bIsNotNullOrEmpty()) sRet = DataTools.gsClauseAnd(sRet, "tdHiringTimes.WorkingDate>=" + DataTools.gsDate2Sql(sValue));

            sValue = XmlFunctions.gsGetXMLText(sParams, "txtDateTo", "");
            if (sValue.bIsNotNullOrEmpty()) sRet = DataTools.gsClauseAnd(sRet, "tdHiringTimes.WorkingDate<=" + DataTools.gsDate2Sql(sValue));

            sValue = XmlFunctions.gsGetXMLText(sParams, "cboPeriod", "");
            // A period number becomes a date range from the two dates that Period.gdtPeriod2Date
            // returns for true and false; it combines with the from/to dates instead of replacing
            // them.
            if (sValue.bIsNotNullOrEmpty())sRet = DataTools.gsClauseAnd(sRet, "tdHiringTimes.WorkingDate BETWEEN " + DataTools.gsDate2Sql(Sys.Main.Period.gdtPeriod2Date(oClientInfo, DataTypeFunctions.glCInt(sValue), true)) + " AND "
                                                 + DataTools.gsDate2Sql(Sys.Main.Period.gdtPeriod2Date(oClientInfo, DataTypeFunctions.glCInt(sValue), false)));

            sValue = XmlFunctions.gsGetXMLText(sParams, "txtPSAID", "");
            if (sValue.bIsNotNullOrEmpty()) sRet = DataTools.gsClauseAnd(sRet, "tdEmployees.PSAID=" + DataTypeFunctions.glCInt(sValue));

            sValue = XmlFunctions.gsGetXMLText(sParams, "txtEmployeeID", "");
            // The employee filter checks RecordID, the same column used as the group key.
            if (sValue.bIsNotNullOrEmpty()) sRet = DataTools.gsClauseAnd(sRet, "tdHiringTimes.RecordID=" + DataTypeFunctions.glCInt(sValue));

            sValue = XmlFunctions.gsGetXMLText(sParams, "cboStatus", "");
            // Status "1" keeps open entries, treating NULL as 0, and "2" keeps settled ones (-1);
            // any other value applies no status filter.
            switch (sValue)
            {
                case "1":
                    sRet = DataTools.gsClauseAnd(sRet, "ISNULL(tdHiringTimes.IsCalculated,0)=0");
                    break;
                case "2":
                    sRet = DataTools.gsClauseAnd(sRet, "ISNULL(tdHiringTimes.IsCalculated,0)=-1");
                    break;
            }

            sValue = XmlFunctions.gsGetXMLText(sParams, "cboTimeTypeID", "");
            
            if (sValue.bIsNotNullOrEmpty()) sRet = DataTools.gsClauseAnd(sRet, "tdHiringTimes.TimeTypeID=" + DataTypeFunctions.glCInt(sValue));



            return sRet;
        }




        private string msGetTables(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            string sRet;

            // LEFT JOINs keep time entries that lack an employee, address or time type, leaving
            // those columns NULL. The EntityID test in the employee join stops RecordID from
            // matching employees for other entity values.
            sRet = "tdHiringTimes"
                + " LEFT JOIN tdEmployees ON tdHiringTimes.RecordID=tdEmployees.EmployeeID AND tdHiringTimes.EntityID=1300 "
                 + " LEFT JOIN tdAddresses ON tdEmployees.AddressID=tdAddresses.AddressID "
                 + " LEFT JOIN tdHiringTimeTypes ON tdHiringTimes.TimeTypeID=tdHiringTimeTypes.TimeTypeID "
                ;

            return sRet;
        }





    }



}
