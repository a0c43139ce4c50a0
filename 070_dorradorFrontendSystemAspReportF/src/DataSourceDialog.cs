/*
 * Embeds the parameter dialog of the enclosing section's data source as printable HTML. The parent
 * section is looked up in tdSmartReportSections, and its "type;link" data source selects a clause
 * dialog, a static template or SQL parameter XML for an XmlDialog. Outside the designer, values
 * stored per parent section as a client value are loaded into the dialog. Every early exit still
 * closes the div.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Document;
using dorrador.FrontendSystem;
using dorrador.FrontendSystem.AspDialog;
using dorrador.FrontendSystem.DataView;
using dorrador.Sys.Xml;
using static dorrador.FrontendSystem.AspReports.SmartReportTools;


namespace dorrador.FrontendSystem.AspReportFieldTypes
{
	public class DataSourceDialog : AspReports.ReportField
	{
		public override bool bDraw(FastString osReport, Sys.Data.Recordset rs,Sys.Tools.DynamicObject oDynAggregation)
		{
            string fmtClass;
            if (!this.oReport.ReportFormats.TryGetValue(this.oProps.get_lProp("Format", 0), out fmtClass)) fmtClass = string.Empty;

            // Ausgabe in Zelle
            osReport.bAppend("<div ");
			osReport.bAppend(" id=\"" + this.lFieldID.ToString() + "\" ");
            osReport.bAppend(this.sMouseEventInfos);
			osReport.bAppend(" style=\"" + this.sPositionStyle + "\" ");
			if (!string.IsNullOrEmpty(fmtClass)) osReport.bAppend(" class=\"" + fmtClass + "\" ");
			osReport.bAppend(">");
			
			// HideInDesigner only affects the designer; at runtime the dialog is rendered
			// normally.
			if (this.bDesignModues && this.oProps.get_bProp("HideInDesigner",false))
			{
				osReport.bAppend(msGetInfoText("Aktuell per Feldeinstellung im Smart-Report-Designer ausgeblendet."));
				osReport.bAppend("</div>");
				return true;
			}

			// Übergeordneten Sektionsblock Positions-Kopf,Positions-Fuß,Seite suchen
			int lDocumentGroupID = DataMethods.glGetDBValue(this.oClientInfo, "ParentSectionID", "tdSmartReportSections", "SectionID=" + this.lSectionID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

			// A parent ID of 0 means the section has no enclosing block. The message is shown only
			// in the designer.
			if (lDocumentGroupID == 0)
			{
				if (this.bDesignModues)
				{
					osReport.bAppend(msGetInfoText("Dieses Feld kann nur in einem Positions Kopf, Positions Fuß oder einer Position enthalten sein."));
				}
				osReport.bAppend("</div>");
				return true;
			}

			string sDocumentDSrc = DataMethods.gsGetDBValue(this.oClientInfo, "DataSource", "tdSmartReportSections", "SectionID=" + lDocumentGroupID.ToString(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

			// The data source must look like "type;link"; for example, "1;42" selects clause 42.
			// Without a semicolon nothing is rendered.
			if (string.IsNullOrEmpty(sDocumentDSrc) || !sDocumentDSrc.Contains(";"))
			{
				if (this.bDesignModues)
				{
					osReport.bAppend(msGetInfoText("Dem übergeordneten Positionsblock wurde keine Datenquelle zugewiesen."));
				}

				osReport.bAppend("</div>");
				return true;
			}

			string sDocumentType = sDocumentDSrc.Split(';')[0];
			string sDocumentLink = sDocumentDSrc.Split(';')[1];

			// Dialog per Referenz einfügen
			XmlDialog oDialog = new XmlDialog();

			string sDialogXML = string.Empty;
			// Types other than 1, 2 or 3 leave sDialogXML empty when it reaches bInit.
			if (sDocumentType == "1")
				// Clause
				sDialogXML = DataViewTools.gsGetClauseDialogXML(this.oClientInfo, sDocumentLink.glCInt());
			else if (sDocumentType == "2")
            {
                // statischer Dialog
                string xmlTemplateFile = DataMethods.gsGetDBValue(this.oClientInfo, "TemplateName", "tsReportingPageDialogs", "ReportingName=" + sDocumentLink.gs2Sql(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceSystem);
				if (!string.IsNullOrEmpty(xmlTemplateFile))
				{
					// Static dialogs are passed as a template path under /ie50/ rather than as
					// inline XML. An unknown ReportingName leaves sDialogXML empty.
					sDialogXML = "/ie50/" + xmlTemplateFile;
				}
            }
			else if (sDocumentType == "3")
			{
				// SQL Datenquellen XML
				sDialogXML = AspReports.SmartReportTools.DataTools.gsGetSQLDataSourceParamXML(this.oClientInfo, sDocumentLink);
			}

			// Initialisierung mit Dialogtemplate
			oDialog.bInit(this.oClientInfo, sDialogXML);
			oDialog.bPrintMode = true;
			// The field's format class becomes the dialog table class.
			oDialog.oLayout.sDialogTable = fmtClass;

			// SmartReport - Bestehende Werte per Clientwert laden
			if (!this.bDesignModues)
			{
				// The key includes the parent section ID, so parent section 12 reads
				// "SmartReportDataParams_12" and each block keeps its own values.
				string sDialogValues = ClientValues.gsGetClientValue(this.oClientInfo, "SmartReportDataParams_" + lDocumentGroupID.ToString(), "");
				if (!string.IsNullOrEmpty(sDialogValues))
				{
					oDialog.sValues = XmlFunctions.gsXmlConvertFromDialog(sDialogValues);
				}
			}

			osReport.bAppend(oDialog.sHTML());

			// Dialog Ende
			osReport.bAppend("</div>");

			return true;
		}

		/// <summary>
		/// Translates the message and wraps it with the field description as "{ desc: text }".
		/// </summary>
		private string msGetInfoText(string sText)
		{
			string sInfoLabel = sText;
			sInfoLabel = Sys.Main.Dictionary.gsTranslate(this.oClientInfo, sInfoLabel);
			sInfoLabel = "{ " + this.sFieldDesc + ": " + sInfoLabel + " }";
			return sInfoLabel;
		}
	}
}
