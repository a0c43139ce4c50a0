/*
 * Renders an image field as an img tag inside a positioned div. With UseCompanyLogo set, the
 * source is the logo path. Otherwise it is, in this order of precedence, a fixed DocumentID, a
 * document ID from a data column (event first, then recordset), or one resolved from the field's
 * data code. Links use HTTPS when an option forces it or the request is secure. Without explicit
 * sizes, the image fills the frame in one dimension.
 */
using System;
using dorrador.Sys;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Document;
using static dorrador.FrontendSystem.AspReports.SmartReportTools;


namespace dorrador.FrontendSystem.AspReportFieldTypes
{
	public class Image : AspReports.ReportField
	{
		public override bool bDraw(FastString osReport, Sys.Data.Recordset rs, Sys.Tools.DynamicObject oDynAggregation)
		{
            string fmtClass;
            if (!this.oReport.ReportFormats.TryGetValue(this.oProps.get_lProp("Format", 0), out fmtClass)) fmtClass = string.Empty;

			base.SetHeightInStyle = true;

			int lDocumentID = this.oProps.get_lProp("DocumentID",0);
			string sDataField = this.oProps.get_sProp("DataField","");
			string sHTMLOut = string.Empty;
			string sDocumentLink = string.Empty;
            string sCode = string.Empty;

            bool bLogo = this.oProps.get_bProp("UseCompanyLogo", false);

            if (!bLogo)
            {
                // The data column is consulted only without a fixed DocumentID. The data-code
                // branch below applies only when neither is configured.
                if (lDocumentID == 0 && !string.IsNullOrEmpty(sDataField))
                {
                    // Dokumenten-ID per Spaltenangabe
                    string sDynValue = string.Empty;
                    string sDataSource = "";
                    int lDataSourceType = 0;
                    // Only page headers pass the parent section's data source; every other section
                    // passes "" and type 0 to handlers.
                    if (this.oSection.SectionType == AspReports.wfReportSectionTypes.PageHeader)
                    {
                        var parentSection = this.oReport.ReportSections.Find(x => x.lSectionID == oSection.lParentSectionID);
                        if (parentSection != null)
                        {
                            sDataSource = parentSection.sDataSource;
                            lDataSourceType = (int)parentSection.DatasourceType;
                        }
                    }
                    Sys.Tools.DynamicObject oDynParams = new Sys.Tools.DynamicObject();
                    oDynParams.set_Prop("SmartReport", oReport);
                    oDynParams.set_Prop("Section", oSection);
                    oDynParams.set_Prop("DataSource", sDataSource);
                    oDynParams.set_Prop("DataSourceType", lDataSourceType);
                    oDynParams.set_Prop("ReportField", this);
                    oDynParams.set_Prop("DataField", sDataField);
                    oDynParams.set_Prop("Recordset", rs);

                    Sys.Main.SysEvents.gbRaiseBeforeEventObject(this.oClientInfo, "SmartReportField", "GetDataValue", "", oDynParams);

                    sDynValue = oDynParams.get_sProp("Value","");
                    // The recordset is read only when handlers returned no Value and did not set
                    // UseValue. A read failure leaves the value empty.
                    if (!oDynParams.get_sProp("Value","").bIsNotNullOrEmpty() && !oDynParams.get_bProp("UseValue",false))
                    {
                        try
                        {
                            sDynValue = AspReports.SmartReportTools.DataTools.gsGetRecordsetValue(rs, sDataField);
                        }
                        catch
                        {
                        }
                    }

                    if (!string.IsNullOrEmpty(sDynValue)) lDocumentID = sDynValue.glCInt();
					if (lDocumentID != 0)
					{
						string lDocumentType = DataMethods.gsGetDBValue(this.oClientInfo, "DT.DocumentType", "tddocuments D INNER JOIN tsDocumentTypes DT ON DT.DocumentTypeID = D.DocumentType", "D.DocumentID=" + lDocumentID.ToString(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
						// The ID is kept only when the document's type name occurs within the text
						// "Image Link". Otherwise it is reset to 0 and no link is built.
						if (!"Image Link".Contains(lDocumentType)) lDocumentID = 0;
					}
                }
                else if (lDocumentID == 0 && string.IsNullOrEmpty(sDataField))
                {
                    // Verweisauflösung über Dataref-Information im Feld
                    sCode = AspReports.SmartReportTools.FieldTools.gsGetDataCode(this.oClientInfo, this.lFieldID, this.oReport.sPrintLanguage);
                    if (!string.IsNullOrEmpty(sCode))
                    {
                        bool ErrOccured = false;
                        string sDynValue = AspReports.SmartReportTools.DataTools.gsGetDataCodeValue(oClientInfo, sCode, ref ErrOccured, rs);
                        // A data-code lookup that reports an error leaves lDocumentID at 0.
                        if(!ErrOccured) lDocumentID = sDynValue.glCInt();
                    }
                }
            }

			bool bSSL = false;
			// LCase makes the option check case-insensitive, so "TRUE" also forces secure links.
			if (Sys.Tools.StringFunctions.LCase(dorrador.Sys.Data.SysOptions.get_sOption("ForceDocumentsSSL", this.oClientInfo.sAppName)) == "true" || this.oClientInfo.bSSLRequest) bSSL = true;
			
			if (bLogo)
			{
                sDocumentLink = Sys.Main.GeneralProperties.gsGetGeneralProperty(this.oClientInfo, "LogoPath", string.Empty, 0, 0);
                if (!string.IsNullOrWhiteSpace(sDocumentLink))
                {
                    // With web root R, current database D and stored path P, the link becomes
                    // R/CustomUpload/D/P.
                    sDocumentLink = SysOptions.get_sWebRootName(bSSL, this.oClientInfo.sAppName) + "/CustomUpload/" + this.oClientInfo.oClientProperties.get_sCurrentDatabase(true) + "/" + sDocumentLink;
                }
            }
            else
            { 
                string sHashCode = string.Empty;
			    // A document ID of 0 yields no link, which suppresses the img tag below.
			    sDocumentLink = lDocumentID == 0 ? string.Empty : DocDocumentsT.gsGetDocumentLink(this.oClientInfo, bSSL, lDocumentID, false, string.Empty, ref sHashCode);
            }
			
			string sWidth = this.oProps.get_sProp("ImgWidth","");
			string sHeight = this.oProps.get_sProp("ImgHeight","");

			// A box taller than wide gets width 100%; any other box gets height 100%, leaving the
			// other dimension to the browser. For example, cHeight 40 and cWidth 20 give width
			// 100%.
			if(string.IsNullOrEmpty(sHeight) && string.IsNullOrEmpty(sWidth))
			{
				if (this.cHeight > this.cWidth) sWidth = "100%";	// Standard 100% Breite
				else sHeight = "100%";  // Standard 100% Höhe
			}


			// Rahmen setzen
			osReport.bAppend("<div ");
			osReport.bAppend(" id=\"" + this.lFieldID.ToString() + "\" ");
			osReport.bAppend(" style=\"" + this.sPositionStyle + "\" ");
			osReport.bAppend(this.sMouseEventInfos);
			if (!string.IsNullOrEmpty(fmtClass)) osReport.bAppend(" class=\"" + fmtClass + "\" ");
			osReport.bAppend(">");

			if (!string.IsNullOrEmpty(sDocumentLink))
			{
				string sImgStyle = string.Empty;
				if (!string.IsNullOrEmpty(sWidth)) sImgStyle += " width: " + sWidth + ";";
				if (!string.IsNullOrEmpty(sHeight)) sImgStyle += " height: " + sHeight + ";";

				osReport.bAppend("<img ");
				osReport.bAppend(" src=\"" + sDocumentLink + "\" ");
				osReport.bAppend(" style=\"" + sImgStyle + "\" ");
				osReport.bAppend(">");
				osReport.bAppend("</img>");
			}
			else if (this.bDesignModues && lDocumentID == 0 && string.IsNullOrEmpty(sDataField) && string.IsNullOrEmpty(sCode))
			{
				osReport.bAppend("{Kein Dokument}");
			}

            // Rahmen Ende
			osReport.bAppend("</div>");

			return true;
		}
	}
}
