/*
 * Draws a horizontal rule in a div at the field's position. Unlike the other field types, it
 * applies no format class and reads no data.
 */
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.FrontendSystem;
using static dorrador.FrontendSystem.AspReports.SmartReportTools;


namespace dorrador.FrontendSystem.AspReportFieldTypes
{
	public class HorizontalRule : AspReports.ReportField
	{
		public override bool bDraw(FastString osReport, Sys.Data.Recordset rs,Sys.Tools.DynamicObject oDynAggregation)
		{
			// Rahmen setzen
			osReport.bAppend("<div ");
			osReport.bAppend(" id=\"" + this.lFieldID.ToString() + "\" ");
			osReport.bAppend(this.sMouseEventInfos);
			osReport.bAppend(" style=\"" + this.sPositionStyle + "\" ");
			osReport.bAppend(">");

			osReport.bAppend("<HR>");

			// Rahmen Ende
			osReport.bAppend("</div>");

			return true;
		}
	}
}
