/*
 * Builds a report that sets the hiring times booked per employee and working day (tdHiringTimes
 * rows with EntityID 1300) against the hours that the employee's time model makes available.
 * msGetClause and msGetTables supply the shared WHERE and FROM parts, so the body, the group
 * footer and the page count all filter the same bookings. The body fetches one page of grouped
 * rows, fills in the weekday, the model hours and the difference for each row, and copies each row
 * into an empty recordset with the same columns. The group title and the group footer total the
 * model hours over the selected date range by querying Resources.TimeModel once per calendar day.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using static dorrador.Sys.Main.Period;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.HRM
{
   // Interface-Klasse Zeiteingaben nach Zeitmodell
   public class HiringTimesTimeModel : IRptInterface
    {
      // AddInfos zurückgeben
      public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
      {
         return Dictionary.gsTranslate(oClientInfo, "Tages-Differenz Zeiteingaben und Zeitmodell");
      }

      // Infos zurückgeben
      public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams,
         PublicEnums.wfEnumRptInfoStrings nInfoString)
      {
         // Only the group-title request gets text; every other info string comes back empty.
         if (nInfoString == PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
         {
            decimal cAmount = 0;

            // The group value is the tdHiringTimes.RecordID that the body exposes as RptGroupValue
            // when cboGroup is 1, and it is read here as an EmployeeID.
            string sEmployeeID = XmlFunctions.gsGetXMLText(sParams, "RptGroupValue");
            // Two lookups, EmployeeID to AddressID and then AddressID to Matchcode, give the name
            // shown in the title.
            int lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdEmployees", "EmployeeID=" + DataTypeFunctions.glCInt(sEmployeeID).ToString());

            var sName = DataMethods.gsGetDBValue(oClientInfo, "Matchcode", "tdAddresses", "AddressID=" + lAddressID);
            string sClause = " EmployeeID=" + DataTypeFunctions.glCInt(sEmployeeID).ToString();
            // This model ID is used only for the description; the same lookup is repeated below to
            // decide whether hours are summed.
            int lTimeModelID = DataMethods.glGetDBValue(oClientInfo, "EmployeeTimeModelID", "tdEmployees", sClause);
            string sTimeModelDesc = DataMethods.gsGetDBValue(oClientInfo, "TimeModelDesc", "tdTimeModels", "TimeModelID=" + lTimeModelID);
            //----------------------

            System.DateTime dtFrom = default, dtTo = default;

            string sDate = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom");
            // A date field left empty keeps default(DateTime) here, and the fallback and loop
            // below test for that.
            if (sDate.bIsNotNullOrEmpty()) dtFrom = DataTypeFunctions.gdtCDate(sDate);

            sDate = XmlFunctions.gsGetXMLText(sParams, "txtDateTo");
            if (sDate.bIsNotNullOrEmpty()) dtTo = DataTypeFunctions.gdtCDate(sDate);

            // Periode übernimmt Datum
            sDate = XmlFunctions.gsGetXMLText(sParams, "cboPeriod");
            // A selected period replaces both dates. The call with true sets the start and the
            // call with false sets the end.
            if (sDate.bIsNotNullOrEmpty())
            {
               dtFrom = gdtPeriod2Date(oClientInfo, DataTypeFunctions.glCInt(sDate), true);
               dtTo = gdtPeriod2Date(oClientInfo, DataTypeFunctions.glCInt(sDate), false);
            }
            //----------------------

            System.DateTime dtDateFrom = dtFrom == default ? dtTo : dtFrom;

            // Verfügbarkeit vom MA aus Zeitmodell holen (Stunden)
            sClause = " EmployeeID=" + DataTypeFunctions.glCInt(sEmployeeID).ToString();
            lTimeModelID = DataMethods.glGetDBValue(oClientInfo, "EmployeeTimeModelID", "tdEmployees", sClause);

            // Without an assigned model (ID 0 or less), cAmount stays 0 and no hours are computed.
            if (lTimeModelID > 0)
            {
               // The loop includes dtTo and queries once per calendar day, so a seven-day range
               // makes seven queries. If only a from-date is given, dtTo is the default minimum,
               // so the loop never runs and the total is 0.
               while (!(dtDateFrom > dtTo))
               {
                  // DayOfWeek cast to int gives Sunday as 0 through Saturday as 6, and the
                  // model-day lookup receives it along with the date.
                  Recordset rsTimeModelDays = Resources.TimeModel.grsGetAvailablesOfTimeModelDay(oClientInfo, lTimeModelID, (int)dtDateFrom.DayOfWeek, dtDateFrom, true);
                  while (!rsTimeModelDays.EOF)
                  {
                     // Each available slot adds its length in seconds. Two slots from 08:00 to
                     // 12:00 and 13:00 to 17:00 add 14400 + 14400 = 28800 s, which is later shown
                     // as 28800 / 3600 = 8.00 hours.
                     cAmount += DataTypeFunctions.DateDiff("s", rsTimeModelDays["FromTime"].dtValue, rsTimeModelDays["ToTime"].dtValue);
                     rsTimeModelDays.MoveNext();
                  }
                  dtDateFrom = dtDateFrom.AddDays(1);
               }
            }

            // Infozeile zusammenbauen
            return sName + BasicFunctions.IIf(sTimeModelDesc.bIsNotNullOrEmpty(), ", " + sTimeModelDesc + "(" + (cAmount / 3600).ToString("#.00") + " " + Dictionary.gsTranslate(oClientInfo, "Stunden verfügbar im Zeitraum") + ")",
               Dictionary.gsTranslate(oClientInfo, ", Kein Zeitmodell hinterlegt! "));
            //------------------------
         }

         return "";
      }

      // Kopfzeile zurückgeben
      public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
      {
         clsRptHeader oRptHeader = new clsRptHeader();
         // The header columns are defined here; gbTranslateDescriptions below translates their
         // captions for the client.
         oRptHeader.gAddItem("*", "Mitarbeiter", PublicEnums.wfEnumAligns.alignLeft);
         oRptHeader.gAddItem("20", "Tag", PublicEnums.wfEnumAligns.alignLeft);
         oRptHeader.gAddItem("60", "Datum", PublicEnums.wfEnumAligns.alignLeft);
         oRptHeader.gAddItem("60", "Summe pro Tag", PublicEnums.wfEnumAligns.alignRight);
         oRptHeader.gAddItem("60", "Verfügbar laut Zeitmodell", PublicEnums.wfEnumAligns.alignRight);
         oRptHeader.gAddItem("60", "Differenz zu erfassten Zeiten", PublicEnums.wfEnumAligns.alignRight);
         oRptHeader.gAddItem("60", "Differenz  zu Zeitmodell gesamt, in Periode oder Zeitraum", PublicEnums.wfEnumAligns.alignRight);

         oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");
         return oRptHeader;
      }

      // Body zurückgeben
      public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
      {
         Recordset? rsBody;
         string sOrderFieldname = "";

         // Seitenanzahl vorher ermitteln
         int lRptPageSize;
         // The same reporting page size is used in glGetRptPageCount, so the page numbers
         // requested here match the computed page count.
         lRptPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

         // Sortierung erzeugen
         short nSortOrder = System.Convert.ToInt16(XmlFunctions.gsGetXMLText(sParams, "cboGroup"));
         // Convert.ToInt16 throws a FormatException on a non-numeric cboGroup or cboOrder value.
         short nOrder = System.Convert.ToInt16(XmlFunctions.gsGetXMLText(sParams, "cboOrder"));

         string sTables = msGetTables(oClientInfo, sParams);

         // WorkingDay, EmployeeTimeModelID and Diff are selected only so that the loop below has
         // columns to overwrite with the day name, the model hours and the difference.
         string sFields = " tdHiringTimes.RecordID as EntityHRMEmployees, " +
            " tdEmployees.EmployeeNumber, " +
            " 'xx' as WorkingDay, " +
            " tdHiringTimes.WorkingDate, " +
            " SUM(tdHiringTimes.Amount) AS SUMAmount," +
            "EmployeeTimeModelID," +
            "EmployeeTimeModelID AS Diff," +
            "' ' AS Diff2" +
            "";

         // Every non-aggregated column must appear here. Grouping by RecordID and WorkingDate
         // yields one row per employee and day, with SUMAmount adding all bookings of that day.
         // Matchcode is included so that ordering by it (cboOrder 1) is allowed.
         string sFieldsGroupBy = " tdHiringTimes.RecordID, " +
            " tdEmployees.EmployeeNumber, " +
            " tdHiringTimes.WorkingDate, " +
            " EmployeeTimeModelID," +
            "EmployeeTimeModelID," +
            "tdAddresses.Matchcode";

         // cboOrder 1 sorts by name, 2 by employee number and 3 by date then number; any other
         // value gives no ORDER BY.
         switch (nOrder)
         {
            case 1:
               sOrderFieldname = "tdAddresses.Matchcode";
               break;
            case 2:
               sOrderFieldname = "tdEmployees.EmployeeNumber";
               break;
            case 3:
               sOrderFieldname = "tdHiringTimes.WorkingDate,tdEmployees.EmployeeNumber";
               break;
            default:
               sOrderFieldname = "";
               break;
         }

         // With cboGroup 1, the employee's RecordID is added as RptGroupValue. The grouping passes
         // it back to gsGetRptInfoString and goGetRptGroupFooter.
         switch (nSortOrder)
         {
            case 0:
               break;
            case 1:
               sFields = sFields + ",tdHiringTimes.RecordID AS RptGroupValue ";
               break;
            default: break;
         }

         rsBody = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lRptPageSize, sFields, sTables, msGetClause(oClientInfo, sParams), sFieldsGroupBy, sOrderFieldname);

         Recordset rsRptBody;
         // The condition 0=1 returns no rows but the same columns, which gives an empty recordset
         // to receive the completed rows.
         rsRptBody = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lRptPageSize, sFields, sTables, "0=1", sFieldsGroupBy, sOrderFieldname);

         // One Day object is reused for every row and re-initialised with each row's date.
         FrontendSystem.Calendar.Day oDate = new FrontendSystem.Calendar.Day();

         //Initialisiere für die WorkingDay description
         while (!rsBody.EOF)
         {
            oDate.bInit(oClientInfo, rsBody["WorkingDate"].dtValue, "");

            rsBody.get_Fields("WorkingDay").Value = oDate.get_sDayDesc(oClientInfo);

            // The lookup uses the model stored on the row, together with that row's weekday and
            // date.
            Recordset rsTimeModelDays = Resources.TimeModel.grsGetAvailablesOfTimeModelDay(oClientInfo, rsBody["EmployeeTimeModelID"].lValue, (int)rsBody["WorkingDate"].dtValue.DayOfWeek, rsBody["WorkingDate"].dtValue, true);
            decimal cAmount = 0;
            while (!rsTimeModelDays.EOF)
            {
               cAmount += DataTypeFunctions.DateDiff("s", rsTimeModelDays["FromTime"].dtValue, rsTimeModelDays["ToTime"].dtValue);
               rsTimeModelDays.MoveNext();
            }
            // The EmployeeTimeModelID column is overwritten with the available hours formatted to
            // two decimals, and Diff is booked minus available. For example, 7.5 booked against an
            // 8-hour day gives "8.00" and -0.5.
            rsBody["EmployeeTimeModelID"].Value = DataTypeFunctions.gsFormatNumber(cAmount / 3600, 2);
            rsBody["Diff"].Value = rsBody["SUMAmount"].dValue - rsBody["EmployeeTimeModelID"].dValue;

            // Only the copied rows in rsRptBody are returned; rsBody is just the working source.
            DataTools.gbAddRecord(rsBody, rsRptBody);
            rsBody.MoveNext();
         }

         rsBody.MoveFirst();

         return rsRptBody;
      }

      // Fußzeile global zurückgeben
      public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
      {
         // This report has no global footer.
         return null;
      }

      // Fußzeile der Gruppe zurückgeben
      public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
      {
         return moGetRptFooters(oClientInfo, sParams, vntGroupValue);
      }

      // Gruppenfußzeile bauen
      private clsRptFooter moGetRptFooters(ClientInfo oClientInfo, string sParams, object vntGroupValue)
      {
         clsRptFooter oRptFooter;
         Recordset? rsBody;
         string sClause;
         string sFields;
         decimal SumAmount1 = 0;

         //-------------Hole Sumanzahl

         sFields = "SUM(tdHiringTimes.Amount) AS AmountSum";
         // The shared filter is narrowed to the current group's employee so that the sum covers
         // only that person's bookings in range.
         sClause = msGetClause(oClientInfo, sParams);
         sClause += "AND tdHiringTimes.EntityID=" + 1300 + " AND tdHiringTimes.RecordID=" + DataTypeFunctions.glCInt(vntGroupValue).ToString() + "";

         rsBody = DataMethods.grsGetDBRecordset(oClientInfo, sFields, msGetTables(oClientInfo, sParams), sClause);


         // The aggregate query without GROUP BY yields a single row, so the loop leaves that row's
         // sum.
         while (!rsBody.EOF)
         {
            SumAmount1 = rsBody["AmountSum"].cValue;
            rsBody.MoveNext();
         }
         //-------------Hole Zeitmodell

         sFields = "EmployeeTimeModelID,WorkingDate";

         sClause = msGetClause(oClientInfo, sParams);



         sClause += "AND tdHiringTimes.EntityID=" + 1300 + " AND tdHiringTimes.RecordID=" + DataTypeFunctions.glCInt(vntGroupValue).ToString() + "";

         string? sGroupBy = " EmployeeTimeModelID,tdHiringTimes.WorkingDate";
         // Grouping by model and date gives one row per day that has bookings. As a result,
         // DiffModel1 counts model hours only on days with entries.
         rsBody = DataMethods.grsGetDBRecordset(oClientInfo, sFields, msGetTables(oClientInfo, sParams), sClause, sGroupBy);



         decimal DiffModel1 = 0;
         decimal DiffModel2 = 0;

         while (!rsBody.EOF)
         {
            Recordset rsTimeModelDays = Resources.TimeModel.grsGetAvailablesOfTimeModelDay(oClientInfo, rsBody["EmployeeTimeModelID"].lValue, (int)rsBody["WorkingDate"].dtValue.DayOfWeek, rsBody["WorkingDate"].dtValue, true);
            while (!rsTimeModelDays.EOF)
            {
               DiffModel1 += DataTypeFunctions.DateDiff("s", rsTimeModelDays["FromTime"].dtValue, rsTimeModelDays["ToTime"].dtValue);
               rsTimeModelDays.MoveNext();
            }
            rsBody.MoveNext();
         }
         //--------------Hole den angegeben Zeitraum
         System.DateTime dtDateFrom = default, dtTo = default;

         string sDate = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom");
         if (sDate.bIsNotNullOrEmpty()) dtDateFrom = DataTypeFunctions.gdtCDate(sDate);

         sDate = XmlFunctions.gsGetXMLText(sParams, "txtDateTo");
         if (sDate.bIsNotNullOrEmpty()) dtTo = DataTypeFunctions.gdtCDate(sDate);

         // Periode übernimmt Datum
         sDate = XmlFunctions.gsGetXMLText(sParams, "cboPeriod");
         if (sDate.bIsNotNullOrEmpty())
         {
            dtDateFrom = gdtPeriod2Date(oClientInfo, DataTypeFunctions.glCInt(sDate), true);
            dtTo = gdtPeriod2Date(oClientInfo, DataTypeFunctions.glCInt(sDate), false);
         }
         //-----------------Hole TM

         sClause = " EmployeeID=" + DataTypeFunctions.glCInt(vntGroupValue).ToString();
         // Unlike the per-day rows above, the full-range total uses the time model currently
         // stored on the employee.
         int lTimeModelID2 = DataMethods.glGetDBValue(oClientInfo, "EmployeeTimeModelID", "tdEmployees", sClause);

         // When no from-date is given, the range starts at the to-date and covers a single day.
         System.DateTime dtDateFrom2 = dtDateFrom == default ? dtTo : dtDateFrom;
         if (lTimeModelID2 > 0)
         {
            // DiffModel2 covers every calendar day in the range, including days without bookings,
            // which is how the last footer column differs from the one before it.
            while (!(dtDateFrom2 > dtTo))
            {
               Recordset rsTimeModelDays = Resources.TimeModel.grsGetAvailablesOfTimeModelDay(oClientInfo, lTimeModelID2, (int)dtDateFrom2.DayOfWeek, dtDateFrom2, true);
               while (!rsTimeModelDays.EOF)
               {
                  DiffModel2 += DataTypeFunctions.DateDiff("s", rsTimeModelDays["FromTime"].dtValue, rsTimeModelDays["ToTime"].dtValue);
                  rsTimeModelDays.MoveNext();
               }
               dtDateFrom2 = dtDateFrom2.AddDays(1);
            }
         }


         // The footer has two empty cells, the "Summe" label, the booked hours, the model hours on
         // booked days, and two differences. For example, 38 booked against 40 gives -2.00, and
         // against a full-range model of 48 it gives -10.00.
         oRptFooter = new clsRptFooter();

         oRptFooter.gAddItem("", PublicEnums.wfEnumAligns.alignRight);
         oRptFooter.gAddItem("", PublicEnums.wfEnumAligns.alignRight);
         oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Summe"), PublicEnums.wfEnumAligns.alignLeft);
         oRptFooter.gAddItem(SumAmount1.ToString("#.00"), PublicEnums.wfEnumAligns.alignRight);

         // Seconds are converted to hours in place before they are used in the first difference;
         // DiffModel2 is converted inline on the last item.
         DiffModel1 = DiffModel1 / 3600;
         oRptFooter.gAddItem(DiffModel1.ToString("#.00"), PublicEnums.wfEnumAligns.alignRight);
         oRptFooter.gAddItem((SumAmount1 - DiffModel1).ToString("#.00"), PublicEnums.wfEnumAligns.alignRight);
         oRptFooter.gAddItem((SumAmount1 - DiffModel2 / 3600).ToString("#.00"), PublicEnums.wfEnumAligns.alignRight);

         return oRptFooter;
      }

      // Gesamtseitenzahl zurückgeben
      public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
      {
         int lCount;
         // This is ceiling division. For example, 45 matching rows with a page size of 20 give (44
         // / 20) + 1 = 3 pages, and 0 rows give 0 pages.
         int lRptPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

         lCount = DataMethods.glGetDBCount(oClientInfo, msGetTables(oClientInfo, sParams), msGetClause(oClientInfo, sParams));
         if (lCount > 0) return ((lCount - 1) / lRptPageSize) + 1;
         else return 0;
      }

      // SQL-Where-Clause zurückgeben
      private string msGetClause(ClientInfo oClientInfo, string sParams)
      {
         // The base filter keeps entries with a positive EntryID that belong to entity 1300. It
         // ends with a space because the footer appends " AND ..." text directly after it.
         string sClause = "tdHiringTimes.EntryID>0 AND tdHiringTimes.EntityID=" + 1300 + " ";


         string sDate = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom");
         // Both date bounds are inclusive.
         if (sDate.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, "tdHiringTimes.WorkingDate>=" + DataTools.gsDate2Sql(sDate));

         sDate = XmlFunctions.gsGetXMLText(sParams, "txtDateTo");
         if (sDate.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, "tdHiringTimes.WorkingDate<=" + DataTools.gsDate2Sql(sDate));

         // Periode übernimmt Datum
         sDate = XmlFunctions.gsGetXMLText(sParams, "cboPeriod");
         // A period adds a BETWEEN condition on top of any explicit dates, and all of these
         // conditions are ANDed together.
         if (sDate.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, "tdHiringTimes.WorkingDate BETWEEN " + DataTools.gsDate2Sql(gdtPeriod2Date(oClientInfo, DataTypeFunctions.glCInt(sDate), true)) + " AND " + DataTools.gsDate2Sql(gdtPeriod2Date(oClientInfo, DataTypeFunctions.glCInt(sDate), false)));
         //--------

         string sPK = XmlFunctions.gsGetXMLText(sParams, "txtPSAID");
         if (sPK.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, "tdEmployees.PSAID=" + DataTypeFunctions.glCInt(sPK).ToString());

         sPK = XmlFunctions.gsGetXMLText(sParams, "txtEmployeeID");
         // The employee filter tests tdHiringTimes.RecordID, which the join links to
         // tdEmployees.EmployeeID.
         if (sPK.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, "tdHiringTimes.RecordID=" + DataTypeFunctions.glCInt(sPK).ToString());

         string sParam = XmlFunctions.gsGetXMLText(sParams, "cboStatus");
         // Status 1 keeps uncalculated entries, with NULL counted as 0. Status 2 keeps entries
         // whose IsCalculated is -1. Any other value adds no filter.
         switch (sParam)
         {
            case "1":
               sClause = DataTools.gsClauseAnd(sClause, "ISNULL(tdHiringTimes.IsCalculated,0)=0");
               break;
            case "2":
               sClause = DataTools.gsClauseAnd(sClause, "ISNULL(tdHiringTimes.IsCalculated,0)=-1");
               break;
         }

         sParam = XmlFunctions.gsGetXMLText(sParams, "cboTimeTypeID");
         if (sParam.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, "tdHiringTimes.TimeTypeID=" + DataTypeFunctions.glCInt(sParam).ToString());

         return sClause;
      }

      // SQL-String zurückgeben
      private string msGetTables(ClientInfo oClientInfo, string sParams)
      {
         // Joins
         string sTables;
         // LEFT JOINs keep every hiring-time row even when no employee, address or time type
         // matches. The employee is joined only for rows with EntityID 1300.
         sTables = "tdHiringTimes " +
            "LEFT JOIN tdEmployees ON tdHiringTimes.RecordID=tdEmployees.EmployeeID AND tdHiringTimes.EntityID=" + 1300 + " LEFT JOIN tdAddresses ON tdEmployees.AddressID=tdAddresses.AddressID " +
            "LEFT JOIN tdHiringTimeTypes ON tdHiringTimes.TimeTypeID=tdHiringTimeTypes.TimeTypeID ";


         return sTables;
      }
   }
}
