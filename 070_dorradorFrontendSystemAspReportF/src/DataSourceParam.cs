/*
 * Prints one named parameter value of a data-source section, chosen by the SectionID and
 * ParameterName properties and read via SectionTools.gsGetDataSourceParamValue, inside a
 * positioned div.
 */
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.FrontendSystem;
using static dorrador.FrontendSystem.AspReports.SmartReportTools;


namespace dorrador.FrontendSystem.AspReportFieldTypes
{
	public class DataSourceParam : AspReports.ReportField
	{
		public override bool bDraw(FastString osReport, Sys.Data.Recordset rs,Sys.Tools.DynamicObject oDynAggregation)
		{
			string sValue = string.Empty;

			int iSectionID = this.oProps.get_lProp("SectionID",0);
			string sParamName = this.oProps.get_sProp("ParameterName","");

			int iNumberFormat = this.oProps.get_lProp("NumberFormat",0);

			string fmtClass;
			if (!this.oReport.ReportFormats.TryGetValue(this.oProps.get_lProp("Format", 0), out fmtClass)) fmtClass = string.Empty;

			// Ausgabe in Zelle
			osReport.bAppend("<div ");
			osReport.bAppend(" id=\"" + this.lFieldID.ToString() + "\" ");
			osReport.bAppend(" style=\"" + this.sPositionStyle + "\" ");
			osReport.bAppend(this.sMouseEventInfos);
			if (!string.IsNullOrEmpty(fmtClass)) osReport.bAppend(" class=\"" + fmtClass + "\" ");
			osReport.bAppend(">");

			sValue = SectionTools.gsGetDataSourceParamValue(this.oClientInfo, this.oReport, iSectionID, sParamName);

			// A positive NumberFormat places the value in a one-row text recordset, with the
			// column sized to the value length plus one. gsFormatPlaceholderValue can then apply
			// the "name,format" placeholder.
			if (iNumberFormat > 0)
			{
				// Formatierung des Zahlenwertes
				Recordset oFormatRs = new Recordset();
				oFormatRs.AddField(new Field(oFormatRs, -1, sParamName, sValue.Length + 1, Sys.Tools.DataTypeFunctions.wfEnumDataTypes.wfText));
				oFormatRs.AddNew();
				oFormatRs[sParamName].Value = sValue;
				sValue = AspReports.SmartReportTools.DataTools.gsFormatPlaceholderValue(oClientInfo, oFormatRs, sParamName + "," + iNumberFormat.ToString(), oSection);
			}

			osReport.bAppend(sValue);

			osReport.bAppend("</div>");

			return true;
		}
	}
}
