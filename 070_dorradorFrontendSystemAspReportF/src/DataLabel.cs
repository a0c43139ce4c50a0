/*
 * Renders a data value as text inside a positioned div. A "GetDataValue" before-event lets
 * handlers supply the value first, and the DataField column is read only when they do not. The
 * value is then translated, cut, converted for line breaks, formatted, and HTML-encoded according
 * to EncodingType before it is appended.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.FrontendSystem;
using static dorrador.FrontendSystem.AspReports.SmartReportTools;



namespace dorrador.FrontendSystem.AspReportFieldTypes
{
	public class DataLabel : AspReports.ReportField
	{
		public override bool bDraw(FastString osReport, Sys.Data.Recordset rs, Sys.Tools.DynamicObject oDynAggregation)
		{
			string sValue = string.Empty;

			string sDataField = this.oProps.get_sProp("DataField","");
			string sDataFormat = this.oProps.get_sProp("DataFormat","");
			string sDateFormat = this.oProps.get_sProp("DateFormat","");
			int iNumberFormat = this.oProps.get_lProp("NumberFormat",0);

			string fmtClass;
			if (!this.oReport.ReportFormats.TryGetValue(this.oProps.get_lProp("Format", 0), out fmtClass)) fmtClass = string.Empty;

			string sDataSource = "";
			int lDataSourceType = 0;
			// Position, page header and page footer sections take their data source from the
			// parent section, and all other sections use the main data source section. If no
			// section is found, the defaults "" and 0 remain.
			if (this.oSection.SectionType == AspReports.wfReportSectionTypes.Position || this.oSection.SectionType == AspReports.wfReportSectionTypes.PageHeader || this.oSection.SectionType == AspReports.wfReportSectionTypes.PageFooter)
			{
				var parentSection = this.oReport.ReportSections.Find(x => x.lSectionID == oSection.lParentSectionID);
				if (parentSection != null)
				{
					sDataSource = parentSection.sDataSource;
					lDataSourceType = (int)parentSection.DatasourceType;
				}
            }
            else
			{
				var masterSection = this.oReport.ReportSections.Find(x => x.bIsMainDataSource);
				if (masterSection != null)
				{
					sDataSource = masterSection.sDataSource;
					lDataSourceType = (int)masterSection.DatasourceType;
				}
			}

			Sys.Tools.DynamicObject oDynParams = new Sys.Tools.DynamicObject();
			oDynParams.set_Prop("SmartReport",this.oReport);
			oDynParams.set_Prop("Section",this.oSection);
			oDynParams.set_Prop("DataSource",sDataSource);
			oDynParams.set_Prop("DataSourceType",lDataSourceType);
			oDynParams.set_Prop("DynAggregation",oDynAggregation);
			oDynParams.set_Prop("ReportField",this);
			oDynParams.set_Prop("DataField",sDataField);
			oDynParams.set_Prop("Recordset",rs);

			// Handlers get all context through oDynParams and return their result in its Value or
			// UseValue properties.
			Sys.Main.SysEvents.gbRaiseBeforeEventObject(this.oClientInfo,"SmartReportField","GetDataValue","", oDynParams);

            sValue = oDynParams.get_sProp("Value","");
			// The recordset is read only when Value came back empty and UseValue is false, so
			// UseValue lets a handler force an empty result.
			if (!oDynParams.get_sProp("Value","").bIsNotNullOrEmpty() && !oDynParams.get_bProp("UseValue",false))
			{
				try
				{
					sValue = AspReports.SmartReportTools.DataTools.gsGetRecordsetValue(rs,sDataField);
				}
				catch
				{
					// At runtime a failed read leaves the value empty; only the designer shows the
					// placeholder.
					if (this.bDesignModues)
					{
						sValue = "{Ungültige Datenauswahl}";
					}
				}
			}

			if (this.oProps.get_bProp("Translate",false))
			{
				sValue = Sys.Main.Dictionary.gsTranslateUserLanguage(this.oClientInfo,sValue, this.oReport.sPrintLanguage);
			}

            // StartWith - Soll die Wert erst ab der näch angegebenen Stelle befüllt werden
            if (this.oProps.get_lProp("StartWith", 0) > 0)
                sValue = sValue.Mid(this.oProps.get_lProp("StartWith", 0));

            // MaxLen is applied after StartWith, so it limits the already shortened value.
            if (this.oProps.get_lProp("MaxLen", 0) > 0)
                sValue = sValue.Left(this.oProps.get_lProp("MaxLen", 0));

			if (this.oProps.get_bProp("ConvertCRLF", false))
			{
				string sNewLine = "&nbsp;<BR>";
				// CRLF pairs are replaced before lone CR and LF; in the opposite order one CRLF
				// would become two breaks.
				sValue = sValue.Replace(StringFunctions.vbCrLf(), sNewLine);
				sValue = sValue.Replace(StringFunctions.vbCr(), sNewLine);
				sValue = sValue.Replace(StringFunctions.vbLf(), sNewLine);
			}

			// Ausgabe in Zelle
			osReport.bAppend("<div ");
			osReport.bAppend(" id=\"" + this.lFieldID.ToString() + "\" ");
			osReport.bAppend(" style=\"" + this.sPositionStyle + "\" ");
            osReport.bAppend(this.sMouseEventInfos);
			if (!string.IsNullOrEmpty(fmtClass)) osReport.bAppend(" class=\"" + fmtClass + "\" ");
			osReport.bAppend(">");

			if (!string.IsNullOrEmpty(sDataFormat))
			{
				try
				{
					// The text is parsed as a currency value before DataFormat is applied, and any
					// failure keeps the unformatted text.
					sValue = Sys.Tools.DataTypeFunctions.gcCCur(sValue).Format(sDataFormat);
				}
				catch
				{
				}
			}

			// This step runs only when the value parses as a date, and it also sees any result of
			// DataFormat.
			if (!string.IsNullOrEmpty(sDateFormat) && Sys.Tools.DataTypeFunctions.gbDate(sValue))
			{
				try
				{
					sValue = Sys.Tools.DataTypeFunctions.gdtCDate(sValue).ToString(sDateFormat);
				}
				catch
				{
				}
			}


			// NumberFormat is used only when no other format is set. The value goes into a
			// one-row, one-text-column recordset so that gsFormatPlaceholderValue can format it
			// through a "field,format" placeholder, for example "Amount,3".
			if (string.IsNullOrWhiteSpace(sDataFormat) && string.IsNullOrWhiteSpace(sDateFormat) && iNumberFormat > 0)
			{
				// Formatierung des Zahlenwertes
				Recordset oFormatRs = new Recordset();
				oFormatRs.AddField(new Field(oFormatRs, -1, sDataField, sValue.Length + 1, Sys.Tools.DataTypeFunctions.wfEnumDataTypes.wfText));
				oFormatRs.AddNew();
				oFormatRs[sDataField].Value = sValue;
				sValue = AspReports.SmartReportTools.DataTools.gsFormatPlaceholderValue(oClientInfo, oFormatRs, sDataField + "," + iNumberFormat.ToString(), oSection);
			}

            int encodingType = this.oProps.get_lProp("EncodingType", 0);

            bool convertText = false;
			// EncodingType 0 decides automatically, 1 keeps the value as it is, 2 always encodes,
			// and any other value behaves like 1.
			switch (encodingType)
			{
				// Automatically
				case 0:
					{
						// Text converted by ConvertCRLF already holds <BR> markup. Values starting
						// with "<" or containing <BR or &nbsp; are treated as HTML in the same way
						// and left unencoded.
						if (this.oProps.get_bProp("ConvertCRLF", false))
							break;
                        else if( sValue.TrimStart().StartsWith("<") || sValue.Contains("<BR") || sValue.Contains("&nbsp;")) // don't convert if html
							break;
						else
						{
							convertText = true; // convert
						}
						break;
					}
				// Keep
				case 1:
					{
						break;
					}
				// Converted
				case 2:
					{
						convertText = true;
						break;
					}
				default:
					{
						break;
					}
			}

			if (convertText)
				sValue = Sys.Tools.StringFunctions.gsEncodeStringHTML(sValue);
            
            osReport.bAppend(sValue);

			osReport.bAppend("</div>");

			return true;
		}

	}
}
