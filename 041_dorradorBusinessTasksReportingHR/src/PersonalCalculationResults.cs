/*
 * Lists HR calculation results per employee, with the period, the batch date, the time type, the
 * hours and the hours multiplied by the employee's HourIncomingGross. msGetClause and msGetTables
 * supply the shared filter and joins for the body, the group footer and the page count. The body
 * returns one plain, ungrouped page of rows. The group footer sums the employee's hours and
 * multiplies the total by the rate read from tdEmployees.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.HRM
{
   // Interface-Klasse Stunden-Abrechnung je Mitarbeiter
   public class PersonalCalculationResults : IRptInterface
   {
      // AddInfos zurückgeben
      public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
      {

         return Dictionary.gsTranslate(oClientInfo, "Stunden-Abrechnung");
      }

      // Infos zurückgeben
      public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams,
         PublicEnums.wfEnumRptInfoStrings nInfoString)
      {
         // Only the group title is answered; it resolves the group's EmployeeID through AddressID
         // to the address Matchcode.
         if (nInfoString == PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
         {
            string sEmployeeID = XmlFunctions.gsGetXMLText(sParams, "RptGroupValue");

            int lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdEmployees", "EmployeeID=" + DataTypeFunctions.glCInt(sEmployeeID).ToString());
            return DataMethods.gsGetDBValue(oClientInfo, "Matchcode", "tdAddresses", "AddressID=" + lAddressID);
         }

         return "";
      }

      // Kopfzeile zurückgeben
      public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
      {
         clsRptHeader oRptHeader = new clsRptHeader();
         oRptHeader.gAddItem("60", "Mitarbeiter", PublicEnums.wfEnumAligns.alignLeft);
         oRptHeader.gAddItem("60", "Periode", PublicEnums.wfEnumAligns.alignLeft);
         oRptHeader.gAddItem("200", "Abrechnung vom", PublicEnums.wfEnumAligns.alignLeft);
         oRptHeader.gAddItem("*", "Zeittyp", PublicEnums.wfEnumAligns.alignLeft);
         oRptHeader.gAddItem("60", "Summe (Std)", PublicEnums.wfEnumAligns.alignLeft);
         oRptHeader.gAddItem("100", "Summe (Eur) (Anz.Std*Stundenlohn)", PublicEnums.wfEnumAligns.alignLeft);

         oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");
         return oRptHeader;
      }

      // Body zurückgeben
      public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
      {
         Recordset? rsBody;
         string sOrderFieldname = "";

         // Seitenanzahl ermitteln
         int lRptPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);


         // Sortierung erzeugen
         short nSortOrder = System.Convert.ToInt16(XmlFunctions.gsGetXMLText(sParams, "cboGroup"));
         short nOrder = System.Convert.ToInt16(XmlFunctions.gsGetXMLText(sParams, "cboOrder"));

         string sTables = msGetTables(oClientInfo, sParams);

         // SQL Server style 13 renders BatchDate as day, month name, year and a 24-hour time with
         // milliseconds. Incoming uses each row's joined HourIncomingGross.
         string sFields = " tdEmployees.EmployeeID as EntityHRMEmployees, " +
                 " tdEmployees.EmployeeNumber, " +
                 "tdPeriods.PeriodDesc, " +
                 "  convert(nvarchar,BatchDate,13)," +
                 "TimeTypeDesc,Amount, (Amount*HourIncomingGross) as Incoming " +
                 " ";
         // cboOrder 3 sorts by the period's StartDate; unknown values leave the rows unsorted.
         switch (nOrder)
         {
            case 1:
               sOrderFieldname = "tdAddresses.Matchcode";
               break;
            case 2:
               sOrderFieldname = "tdEmployees.EmployeeNumber";
               break;
            case 3:
               sOrderFieldname = "tdPeriods.StartDate";
               break;
            default:
               sOrderFieldname = "";
               break;
         }

         // cboGroup 1 groups by employee by adding EmployeeID as the group value that the title
         // and footer read back.
         switch (nSortOrder)
         {
            case 0:
               break;
            case 1:
               sFields = sFields + ",tdEmployees.EmployeeID AS rptGroupValue ";
               break;
            default: break;
         }

         // No GROUP BY is passed, so each calculation result appears as its own row.
         rsBody = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lRptPageSize, sFields, sTables, msGetClause(oClientInfo, sParams),
            "", sOrderFieldname);
         rsBody.MoveFirst();
         return rsBody;

      }

      // Fußzeile global zurückgeben
      public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
      {
         // No global footer is produced.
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
         decimal cTimeAmount = 0;

         //-------------Hole Sumanzahl

         sFields = "SUM(tdHRMCalculationResults.Amount) AS AmountSum";
         sClause = msGetClause(oClientInfo, sParams);

         // msGetClause returns an empty string when no filter is set, so the employee condition is
         // joined through gsClauseAnd instead of plain concatenation.
         sClause = DataTools.gsClauseAnd(sClause, "tdEmployees.EmployeeID=" + DataTypeFunctions.glCInt(vntGroupValue).ToString());

         rsBody = DataMethods.grsGetDBRecordset(oClientInfo, sFields, msGetTables(oClientInfo, sParams), sClause);

         // The aggregate yields one row, and its sum is kept.
         while (!rsBody.EOF)
         {
            cTimeAmount = rsBody["AmountSum"].cValue;
            rsBody.MoveNext();
         }

         oRptFooter = new clsRptFooter();

         oRptFooter.gAddItem("", PublicEnums.wfEnumAligns.alignRight);
         oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Summen"), PublicEnums.wfEnumAligns.alignLeft);
         oRptFooter.gAddItem("", PublicEnums.wfEnumAligns.alignRight);
         oRptFooter.gAddItem("", PublicEnums.wfEnumAligns.alignRight);
         oRptFooter.gAddItem(cTimeAmount.ToString("#.00"), PublicEnums.wfEnumAligns.alignLeft);
         // The rate is read once from the employee record. For example, 10.00 hours at a rate of
         // 25 gives 250.00 in the last column.
         decimal HourIncomingGross = System.Convert.ToDecimal(DataMethods.gcGetDBValue(oClientInfo, "HourIncomingGross", "tdEmployees", "EmployeeID=" + DataTypeFunctions.glCInt(vntGroupValue).ToString() + "", 0));

         oRptFooter.gAddItem((cTimeAmount * HourIncomingGross).ToString("#.00"), PublicEnums.wfEnumAligns.alignLeft);
         return oRptFooter;
      }

      // Gesamtseitenzahl zurückgeben
      public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
      {
         int lCount;
         int lRptPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

         lCount = DataMethods.glGetDBCount(oClientInfo, msGetTables(oClientInfo, sParams), msGetClause(oClientInfo, sParams));
         // This is ceiling division over the ungrouped result rows; zero rows give zero pages.
         if (lCount > 0) return ((lCount - 1) / lRptPageSize) + 1;
         else return 0;
      }

      // SQL-Where-Clause zurückgeben
      private string msGetClause(ClientInfo oClientInfo, string sParams)
      {
         // The clause starts empty, and each filter is added only when its parameter is present.
         string sClause;
         sClause = "";


         string sParam;
         sParam = XmlFunctions.gsGetXMLText(sParams, "txtEmployeeID");
         if (sParam.bIsNotNullOrEmpty())
            sClause = DataTools.gsClauseAnd(sClause, "tdEmployees.EmployeeID=" + DataTypeFunctions.glCInt(sParam).ToString());

         sParam = XmlFunctions.gsGetXMLText(sParams, "cboPeriod");
         // A period restricts the results by the period of their calculation batch, not by any
         // booking date.
         if (sParam.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, "tdHRMCalculationBatches.BatchPeriod=" + DataTypeFunctions.glCInt(sParam).ToString());

         return sClause;
      }

      // SQL-String zurückgeben
      private string msGetTables(ClientInfo oClientInfo, string sParams)
      {
         // Joins
         string sTables;
         // Employee columns are joined only for results with EntityID 1300. The period is reached
         // through the batch, so results without a batch have no period data.
         sTables = " tdHRMCalculationResults" +
            " left join tdEmployees on tdHRMCalculationResults.EntityID=" + 1300 +
            " AND tdEmployees.EmployeeID=tdHRMCalculationResults.RecordID " +
            " left join tdHiringTimeTypes ON tdHRMCalculationResults.TimeTypeID=tdHiringTimeTypes.TimeTypeID " +
            " left join tdAddresses ON tdEmployees.AddressID=tdAddresses.AddressID " +
            " left join tdHRMCalculationBatches ON tdHRMCalculationBatches.BatchID=tdHRMCalculationResults.BatchID " +
            " left join tdPeriods ON tdPeriods.Period=tdHRMCalculationBatches.BatchPeriod ";

         return sTables;
      }
   }
}
