/*
 * Renders a fixed text field as a div. bDraw takes the Text property and translates it into the
 * report's print language when Translate is set. It then translates each segment wrapped in the
 * start and end markers, and writes the result inside a div with the field ID, mouse event
 * attributes, position style and optional format class.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.FrontendSystem.AspReports;

namespace dorrador.FrontendSystem.AspReportFieldTypes
{
  public class StaticLabel : dorrador.FrontendSystem.AspReports.ReportField
  {

    public override bool bDraw(FastString osReport, Recordset rs, DynamicObject oDynAggregation)
    {
      string strLabel = this.oProps.get_sProp("Text");

      var sClass = string.Empty;
      if (!this.oReport.ReportFormats.TryGetValue(this.oProps.get_lProp("Format", 0), out sClass))
        sClass = string.Empty;

      if (this.oProps.get_bProp("Translate", false))
        strLabel = Dictionary.gsTranslateUserLanguage(this.oClientInfo, strLabel, this.oReport.sPrintLanguage);


      string sStartMarker = "$TRA2$";  //Translation Start
      string sEndMarker = "$TRE2$";    //Translation End

      int iStart, iEnd, iOffset;
      int iLoops = 0;

      // Each pass handles the first remaining start marker, and the 200-pass cap keeps a
      // marker-producing translation from looping forever.
      while (strLabel.Contains(sStartMarker) && iLoops < 200)
      {
        iLoops++;
        iStart = 0;
        iEnd = 0;
        iStart = strLabel.IndexOf(sStartMarker, iStart);
        // With the start marker removed, iStart points at the segment's first character. For
        // "a$TRA2$Hi$TRE2$b", this gives iStart 1, iEnd 3 and sMark "Hi", and the text becomes "a"
        // + translation + "b".
        strLabel = strLabel.Remove(iStart, sStartMarker.Length);
        iEnd = strLabel.IndexOf(sEndMarker, iStart);
        // IndexOf yields -1 when no end marker follows, so the loop stops with only that start
        // marker removed.
        if (iEnd < iStart)
        {
          //Fehler in File -> ende Endmarker nicht gefunden
          break;
        }
        string sMark = strLabel.Substring(iStart, iEnd - iStart);
        strLabel = strLabel.Remove(iStart, iEnd - iStart + sEndMarker.Length);
        strLabel = strLabel.Insert(iStart, Dictionary.gsTranslateUserLanguage(this.oClientInfo, sMark, this.oReport.sPrintLanguage));
      }

      osReport.bAppend("<div ");
      osReport.bAppend(" id=\"" + this.lFieldID + "\" ");
      osReport.bAppend(this.sMouseEventInfos);

      osReport.bAppend(" style=\"" + this.sPositionStyle + "\" ");

      if (!string.IsNullOrEmpty(sClass))
        osReport.bAppend(" class=\"" + sClass + "\" ");
      osReport.bAppend(">");

      // The label text is written as it stands into the div body.
      osReport.bAppend(strLabel);

      osReport.bAppend("</div>");

      return true;
    }
  }
}
