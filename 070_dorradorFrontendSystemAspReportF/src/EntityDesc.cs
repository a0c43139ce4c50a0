/*
 * Shows the description of one entity record inside a positioned div. The record ID comes from a
 * recordset column. The entity is either fixed in the field properties or read from another column
 * as a name or a numeric ID. Entities.gsGetEntityDesc then builds the text in the requested
 * description type.
 */
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.FrontendSystem;
using static dorrador.FrontendSystem.AspReports.SmartReportTools;


namespace dorrador.FrontendSystem.AspReportFieldTypes
{
	public class EntityDesc : AspReports.ReportField
	{
		public override bool bDraw(FastString osReport, Sys.Data.Recordset rs,Sys.Tools.DynamicObject oDynAggregation)
		{
            string fmtClass;
            if (!this.oReport.ReportFormats.TryGetValue(this.oProps.get_lProp("Format", 0), out fmtClass)) fmtClass = string.Empty;

			string sDataFieldEntityID = this.oProps.get_sProp("DataFieldEntityID","");
			string sDataFieldRecordID = this.oProps.get_sProp("DataFieldRecordID","");
			string sFixEntityID = this.oProps.get_sProp("FixEntityID","");

            string sEntityID = string.Empty;
			string sRecordID = string.Empty;
			int descType = this.oProps.get_lProp("DescType",0);
			// A DescType of 0 falls back to description type 15.
			if (descType == 0) descType = 15;
			
			// Ermitteln der Beschreibung
			string sDesc = string.Empty;
			try
			{
				if (!string.IsNullOrEmpty(sDataFieldEntityID)) sEntityID = AspReports.SmartReportTools.DataTools.gsGetRecordsetValue(rs,sDataFieldEntityID);
				sRecordID = AspReports.SmartReportTools.DataTools.gsGetRecordsetValue(rs,sDataFieldRecordID);
			}
			catch
			{
				// Only the designer shows the placeholder. A failed read leaves sRecordID empty,
				// so the placeholder is not overwritten below.
				if (this.bDesignModues) // Auswahl bei Ausführung nicht möglich
				{
					sDesc = "{Ungültige Datenauswahl}";
				}
			}


			// Ermitteln der Beschreibung
			if (!string.IsNullOrEmpty(sRecordID))
			{
				// A fixed entity takes precedence over the entity column. Without either, or
				// without a record ID, the description stays empty.
				if (!string.IsNullOrEmpty(sFixEntityID))
				{
					sDesc = Entities.gsGetEntityDesc(oClientInfo,sFixEntityID,sRecordID,descType);
				}
				else if (!string.IsNullOrEmpty(sEntityID))
				{
					// Numeric values are entity IDs and are first resolved to an entity name.
					if (sEntityID.IsNumeric()) sDesc = Entities.gsGetEntityDesc(oClientInfo,Entities.gsGetEntityName(oClientInfo,sEntityID.glCInt()),sRecordID,descType);
					else sDesc = Entities.gsGetEntityDesc(oClientInfo,sEntityID,sRecordID,descType);
				}
			}

			// Ausgabe in Zelle
			osReport.bAppend("<div ");
			osReport.bAppend(" id=\"" + this.lFieldID.ToString() + "\" ");
			osReport.bAppend(" style=\"" + this.sPositionStyle + "\" ");
			osReport.bAppend(this.sMouseEventInfos);
			if (!string.IsNullOrEmpty(fmtClass)) osReport.bAppend(" class=\"" + fmtClass + "\" ");
			osReport.bAppend(">");
			osReport.bAppend(sDesc);
			osReport.bAppend("</div>");

			return true;
		}
	}
}
