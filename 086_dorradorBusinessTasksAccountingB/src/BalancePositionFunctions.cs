/*
 * Resolves the date range or period-number range that one detail column of a balance evaluation
 * covers, and picks the tree images for a balance position type. The two range methods read the
 * same parameter properties: ShowDetailValues selects months (1), quarters (2) or half-years (3),
 * and the properties named sValueName plus "From" and "To" hold the overall range as period
 * numbers whose first four characters are the year. Both methods build the slot inside that year
 * and then clamp it to the overall range. All three methods write their results through ref
 * arguments and return true on every path.
 */
using System;
using System.ServiceModel;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using System.Data.SqlClient;

namespace dorrador.BusinessTasks.Accounting.Balance
{
  public class BalancePositionFunctions
  {
    #region "Methoden"
    /// <summary>
    /// Liefert je nach Parameter die Start- und Endperiode des angegebenen
    /// Wertebereich.
    /// </summary>
    public static bool gbGetDateInfo(ClientInfo oClientinfo,
                                     DynamicObject oParameter,
                                     string sDetailPeriod, 
                                     string sValueName,
                                     ref DateTime dtStart,
                                     ref DateTime dtEnd)
    {
      int lYear;
      DateTime dtDate;

      // Any ShowDetailValues other than 1, 2 or 3 leaves dtStart and dtEnd exactly as the caller
      // passed them in.
      switch (oParameter.get_lProp("ShowDetailValues", 0))
      {
        case 1:  // nach Monaten
          // In month mode sDetailPeriod is itself a period number, converted once with the true
          // flag for the start bound and once with false for the end bound.
          dtStart = Period.gdtPeriod2Date(oClientinfo, DataTypeFunctions.glCInt(sDetailPeriod), true);
          dtEnd = Period.gdtPeriod2Date(oClientinfo, DataTypeFunctions.glCInt(sDetailPeriod), false);
          break;

        case 2: // nach Quartalen
          // The year is the first four characters of the From property, so a From of 2023004 gives
          // 2023, and dtDate becomes the date for period 2023001.
          lYear = DataTypeFunctions.glCInt(StringFunctions.Left(oParameter.get_sProp(sValueName + "From", ""), 4));
          dtDate = Period.gdtPeriod2Date(oClientinfo, DataTypeFunctions.glCInt(Convert.ToString(lYear) + "001"), true);
          // An sDetailPeriod outside "1" to "4" leaves dtStart at its incoming value, and dtEnd is
          // then computed from that value.
          switch (sDetailPeriod)
          {
            case "1":
              dtStart = dtDate;
              break;
            case "2":
              dtStart = dtDate.AddMonths(3);
              break;
            case "3":
              dtStart = dtDate.AddMonths(6);
              break;
            case "4":
              dtStart = dtDate.AddMonths(9);
              break;
          }

          // Three months after the start, minus one day, gives the quarter's last day, for example
          // 1 April to 30 June.
          dtEnd = dtStart.AddMonths(3);
          dtEnd = dtEnd.AddDays(-1);

          // Clamping keeps the slot inside the requested range: with a From of 2023005, the second
          // quarter's start moves to the date of that period instead of the quarter's first day.
          if (dtStart < Period.gdtPeriod2Date(oClientinfo, oParameter.get_lProp(sValueName + "From", 0), true))
            dtStart = Period.gdtPeriod2Date(oClientinfo, oParameter.get_lProp(sValueName + "From", 0), true);
          if (dtEnd > Period.gdtPeriod2Date(oClientinfo, oParameter.get_lProp(sValueName + "To", 0), false))
            dtEnd = Period.gdtPeriod2Date(oClientinfo, oParameter.get_lProp(sValueName + "To", 0), false);

          break;

        case 3: // nach Halbjahren
          lYear = DataTypeFunctions.glCInt(StringFunctions.Left(oParameter.get_sProp(sValueName + "From", ""), 4));
          dtDate = Period.gdtPeriod2Date(oClientinfo, DataTypeFunctions.glCInt(Convert.ToString(lYear) + "001"), true);
          switch (sDetailPeriod)
          {
            case "1":
              dtStart = dtDate;
              break;
            case "2":
              dtStart = dtDate.AddMonths(6);
              break;
          }

          // Half-years use the same end rule with six months, for example 1 July to 31 December.
          dtEnd = dtStart.AddMonths(6);
          dtEnd = dtEnd.AddDays(-1);

          if (dtStart < Period.gdtPeriod2Date(oClientinfo, oParameter.get_lProp(sValueName + "From", 0), true))
            dtStart = Period.gdtPeriod2Date(oClientinfo, oParameter.get_lProp(sValueName + "From", 0), true);
          if (dtEnd > Period.gdtPeriod2Date(oClientinfo, oParameter.get_lProp(sValueName + "To", 0), false))
            dtEnd = Period.gdtPeriod2Date(oClientinfo, oParameter.get_lProp(sValueName + "To", 0), false);
          break;
      }

      return true;
    }

    /// <summary>
    /// Liefert je nach Parameter die Start- und Endperiode des angegebenen
    /// Wertebereich.
    /// </summary>
    public static bool gbGetDatePeriodInfo(ClientInfo oClientinfo,
                                           DynamicObject oParameter,
                                           string sDetailPeriod,
                                           string sValueName,
                                           ref int lStartPeriod,
                                           ref int lEndPeriod)
    {
      int lYear;

      // The modes match gbGetDateInfo, but the results stay period numbers made of the year
      // followed by a three-digit month, with no date conversion.
      switch (oParameter.get_lProp("ShowDetailValues", 0))
      {
        case 1:  // nach Monaten
          lStartPeriod = DataTypeFunctions.glCInt(sDetailPeriod);
          lEndPeriod = DataTypeFunctions.glCInt(sDetailPeriod);
          break;

        case 2: // nach Quartalen
          lYear = DataTypeFunctions.glCInt(StringFunctions.Left(oParameter.get_sProp(sValueName + "From", ""), 4));

          switch (sDetailPeriod)
          {
            case "1":
              // Joining the year with a three-digit month gives the quarter's first period, for
              // example 2023 and "004" give 2023004.
              lStartPeriod = DataTypeFunctions.glCInt(Convert.ToString(lYear) + "001");
              break;
            case "2":
              lStartPeriod = DataTypeFunctions.glCInt(Convert.ToString(lYear) + "004");
              break;
            case "3":
              lStartPeriod = DataTypeFunctions.glCInt(Convert.ToString(lYear) + "007");
              break;
            case "4":
              lStartPeriod = DataTypeFunctions.glCInt(Convert.ToString(lYear) + "010");
              break;
          }
          // The quarter ends two periods later, so 2023004 gives 2023006; this stays inside the
          // year because the latest start month is 10.
          lEndPeriod = lStartPeriod + 2;
          // A plain integer comparison orders these periods correctly because the year comes
          // before the month in each number.
          if (lStartPeriod < oParameter.get_lProp(sValueName + "From", 0))
            lStartPeriod = oParameter.get_lProp(sValueName + "From", 0);
          if (lEndPeriod > oParameter.get_lProp(sValueName + "To", 0))
            lEndPeriod = oParameter.get_lProp(sValueName + "To", 0);
          break;

        case 3: // nach Halbjahren
          lYear = DataTypeFunctions.glCInt(StringFunctions.Left(oParameter.get_sProp(sValueName + "From", ""), 4));

          // An sDetailPeriod other than "1" or "2" leaves lStartPeriod at its incoming value
          // before the end is derived from it.
          switch (sDetailPeriod)
          {
            case "1":
              lStartPeriod = DataTypeFunctions.glCInt(Convert.ToString(lYear) + "001");
              break;
            case "2":
              lStartPeriod = DataTypeFunctions.glCInt(Convert.ToString(lYear) + "007");
              break;
          }
          // A half-year spans six periods, so 2023007 ends at 2023012.
          lEndPeriod = lStartPeriod + 5;
          if (lStartPeriod < oParameter.get_lProp(sValueName + "From", 0))
            lStartPeriod = oParameter.get_lProp(sValueName + "From", 0);
          if (lEndPeriod > oParameter.get_lProp(sValueName + "To", 0))
            lEndPeriod = oParameter.get_lProp(sValueName + "To", 0);
          break;
      }


      return true;
    }

    /// <summary>
    /// Ermittelt die Bilder für bestimmte Positionen im Auswertungsbaum.
    /// </summary>
    public static bool gbGetPosImages(ClientInfo oClientinfo,
                                      wfEnumBalancePosType lBalancePosType, 
                                      ref string sImage, 
                                      ref string sExpandedImage)
    {
      // Types without a case here, such as wfEnumBalancePosTypeBase and wfEnumBalancePosTypeAll,
      // leave both image names unchanged.
      switch (lBalancePosType)
      {
        case wfEnumBalancePosType.wfEnumBalancePosTypeAccountPart:  // Kontenteil
          sImage = "BalancePosition_AccountPart.gif";
          sExpandedImage = sImage;
          break;

        case wfEnumBalancePosType.wfEnumBalancePosTypeAccounts:  // Konten
          sImage = "BalancePosition_Account.gif";
          sExpandedImage = sImage;
          break;

        // Groups are the only type with a separate image for the expanded state; every other
        // handled type reuses sImage.
        case wfEnumBalancePosType.wfEnumBalancePosTypeGroup:  // Gruppe
          sImage = "BalancePosition_Group.gif";
          sExpandedImage = "BalancePosition_GroupOpen.gif";
          break;

        case wfEnumBalancePosType.wfEnumBalancePosTypePaL:  // PaL
          sImage = "BalancePosition_GuV.gif";
          sExpandedImage = sImage;
          break;

        case wfEnumBalancePosType.wfEnumBalancePosTypeSum: // Summenposition
          sImage = "BalancePosition_Sum.gif";
          sExpandedImage = sImage;
          break;

        case wfEnumBalancePosType.wfEnumBalancePosTypeText:  // Textposition
          sImage = "BalancePosition_Text.gif";
          sExpandedImage = sImage;
          break;

        case wfEnumBalancePosType.wfEnumBalancePosTypeCalc:  // Berechnungsposition
          sImage = "BalancePosition_Calc.gif";
          sExpandedImage = sImage;
          break;
      }

      return true;
    }



    #endregion

  }

}
