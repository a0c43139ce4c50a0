/*
 * Imports keyword report data into tdGoogleImportKeywordReport from a mail that carries it as a
 * zipped XML attachment. gbImportGoogleKeywordReport looks for an attachment named report-xml.zip
 * and extracts it to disk. It loads each extracted file into one XmlDocument and passes that
 * document to mbImportKeywordReport. That method reads the column definitions and data rows and
 * maps each known column to a table field and a SQL literal. It inserts one record per data row,
 * and every record from one file shares a batch ID drawn for that file. Records for the first date
 * read are deleted before any new record is written, so importing that day again replaces its
 * data.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Tools;
using dorrador.Sys.FileObjects;
using dorrador.Sys.Xml;
using dorrador.Sys.Zip;

namespace dorrador.BusinessTasks.Base.MailTools
{
    public class GoogleImport
    {
        /// <summary>
        /// Returns true in every case. A mail with no matching attachment, or an extraction that
        /// leaves sFilename empty, simply imports nothing.
        /// </summary>
        public static bool gbImportGoogleKeywordReport(ClientInfo oClientInfo, EMail oMail)
        {
            string sFilename = "";
            XmlDocument oXML = new XmlDocument();

            // Attachmentdateien mit Namen report-xml.zip auf die Platte auspacken
            foreach (EMailContent oContent in oMail.colAttachments)
            {
                // The disposition file name is preferred and the content-type name is used only
                // when it is empty. The comparison below is an exact, case-sensitive match.
                string sContentName = oContent.sContentDispositionFileName;
                if (sContentName.bIsNullOrEmpty())
                    sContentName = oContent.sContentTypeName;

                if (sContentName == "report-xml.zip")
                {
                    // gbExtractZip hands back the extraction location in sFilename. That location
                    // is opened as a folder and also has each file name appended to it directly,
                    // so it has to end with a path separator for the paths to resolve.
                    ZipFunctions.gbExtractZip(oClientInfo, oContent.asContentBody, sContentName, ref sFilename);

                    // und die einzelenen XML-Files danach einlesen
                    if (sFilename.bIsNotNullOrEmpty())
                    {
                        Folder xFolder = FileSystem.GetFolder(sFilename);
                        if (xFolder != null)
                        {
                            foreach (File xFile in xFolder.Files)
                            {
                                // The same XmlDocument is reloaded for each extracted file. Each
                                // file then gets its own import call and therefore its own batch
                                // ID.
                                oXML.load(sFilename + xFile.Name);
                                // ******************************************
                                // hier die XML-Datei importieren 
                                mbImportKeywordReport(oClientInfo, oXML);
                                // ******************************************
                            }
                        }
                    }
                }
            }
            return true;
        }

        static bool mbImportKeywordReport(ClientInfo oClientInfo, XmlDocument oXML)
        {
            // Column names come from the column elements, and each row is read through attributes
            // of those names. Only columns declared in the document are looked up in the rows.
            XmlNodeList oColumns = oXML.selectNodes("//*/column");
            XmlNodeList oNodes = oXML.selectNodes("//*/row");
            string[] asSplitted;
            string sField;
            string sFields = "";
            string sValues = "";
            string sValue;
            int lBatchID = 0;
            int lImportID;
            string sSql;
            bool bFirst = true;

            // **** get the news BatchID for the new set of import records...
            lBatchID = RecordID.glGetNextRecordID(oClientInfo, "tdGoogleImportKeywordReportBatches");
            foreach (XmlNode oNode in oNodes)
            {
                // Field and value lists, and the UTM strings below, are reset per row so that one
                // row's data never leaks into the next insert.
                sValues = "";
                sFields = "";
                // first we should clear all old information for urchin and mediadetail...
                string sUtmSource = "";
                string sUtmMedium = "";
                string sUtmTerm = "";
                string sUtmContent = "";
                string sUtmCampaign = "";

                foreach (XmlNode oColumn in oColumns)
                {
                    sField = "";
                    sValue = "";
                    string sGoogleField = oColumn.getAttribute("name");
                    switch (sGoogleField)
                    {
                        case "date":
                            sField = "AdwordDate";

                            // date is in format YYYY-MM-DD - we need DD.MM.YYYY
                            sValue = oNode.getAttribute(sGoogleField);
                            // The value is split on hyphens and rebuilt from parts 2, 1 and 0 with
                            // dots between them, which turns year-month-day text into
                            // day.month.year text.
                            asSplitted = StringFunctions.Split(sValue, "-");
                            sValue = asSplitted[2] + "." + asSplitted[1] + "." + asSplitted[0];
                            // bFirst is cleared on the first date seen in the whole document, not
                            // per row. Old records are deleted only for that one date, and only
                            // when it converts to a valid date. Because this runs while the first
                            // row is still being built, none of the new batch is affected by the
                            // delete.
                            if (bFirst)
                            {
                                bFirst = false;
                                if (DataTypeFunctions.gdtCDate(sValue) != DataTypeFunctions.dtNull)
                                {
                                    DataMethods2.glDBDelete(oClientInfo, "tdGoogleImportKeywordReport", "AdwordDate=" + DataTools.gsDate2Sql(sValue));
                                }

                            }
                            // From here on the value is the SQL date literal built by gsDate2Sql
                            // from the day.month.year text.
                            sValue = DataTools.gsDate2Sql(sValue);

                            break;
                        
                        case "campaign":
                            sField = "Campain";
                            // Text fields are cut to 50 characters and then quoted as SQL strings.
                            sValue = DataTools.gsStr2Sql(StringFunctions.Left(oNode.getAttribute(sGoogleField), 50));
                            break;
                        
                        case "adgroup":
                            sField = "AdGroup";
                            sValue = DataTools.gsStr2Sql(StringFunctions.Left(oNode.getAttribute(sGoogleField), 50));
                            break;
                        
                        case "keyword":
                        // Either keyword or kwSite fills the Keyword field; the type and status
                        // fields below pair their columns the same way.
                        case "kwSite":
                            sField = "Keyword";
                            sValue = DataTools.gsStr2Sql(StringFunctions.Left(oNode.getAttribute(sGoogleField), 50));
                            break;
                        
                        case "kwType":
                        case "kwSiteType":
                            sField = "KeywordType";
                            // Broad maps to 1, Content to 2 and any other text to 0.
                            switch (oNode.getAttribute(sGoogleField))
                            {
                                case "Broad":
                                    sValue = "1";
                                    break;
                                case "Content":
                                    sValue = "2";
                                    break;
                                default:
                                    sValue = "0";
                                    break;
                            }

                            break;
                        
                        case "kwStatus":
                        case "siteKwStatus":
                            sField = "KeywordStatus";
                            switch (oNode.getAttribute(sGoogleField))
                            {
                                case "Active":
                                    sValue = "1";
                                    break;
                                default:
                                    sValue = "0";
                                    break;
                            }

                            break;
                        
                        case "keywordMinCpc":
                            sField = "KeywordMinCpc";
                            // The converted number is divided by 1000000 before Str turns it into
                            // SQL text; for example, 1500000 becomes 1.5. Budget, MaxCPC,
                            // MaxContentCPC, CostPerClick and SumCosts are scaled the same way.
                            sValue = DataTypeFunctions.Str(DataTypeFunctions.gcCCur(oNode.getAttribute(sGoogleField)) / 1000000);
                            break;
                        
                        case "adwordsType":
                            sField = "AdwordsType";
                            // Search Only maps to 1, Content Only to 2 and anything else to 0.
                            switch (oNode.getAttribute(sGoogleField))
                            {
                                case "Search Only":
                                    sValue = "1";
                                    break;
                                case "Content Only":
                                    sValue = "2";
                                    break;
                                default:
                                    sValue = "0";
                                    break;
                            }

                            break;
                        
                        case "budget":
                            sField = "Budget";
                            sValue = DataTypeFunctions.Str(DataTypeFunctions.gcCCur(oNode.getAttribute(sGoogleField)) / 1000000);
                            break;
                        
                        case "maxCpc":
                            sField = "MaxCPC";
                            sValue = DataTypeFunctions.Str(DataTypeFunctions.gcCCur(oNode.getAttribute(sGoogleField)) / 1000000);
                            break;
                        
                        case "maxContentCpc":
                            sField = "MaxContentCPC";
                            sValue = DataTypeFunctions.Str(DataTypeFunctions.gcCCur(oNode.getAttribute(sGoogleField)) / 1000000);
                            break;
                        
                        case "topPosition":
                            sField = "TopPosition";
                            // The position goes through glCInt and back to text, so it enters the
                            // SQL unquoted as a whole number.
                            sValue = DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(oNode.getAttribute(sGoogleField)));
                            break;
                        
                        case "bottomPosition":
                            sField = "BottomPosition";
                            sValue = DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(oNode.getAttribute(sGoogleField)));
                            break;
                        
                        case "kwDestUrl":
                            sField = "KeywordDestUrl";
                            // The stored value, and the text searched for UTM keys, is the URL
                            // truncated to 255 characters and quoted. The parameters themselves
                            // are parsed from the full attribute.
                            sValue = DataTools.gsStr2Sql(StringFunctions.Left(oNode.getAttribute(sGoogleField), 255));
                            // searching for UTM-strings
                            if (StringFunctions.InStr(0, sValue, "utm_source=", true) > 0 || StringFunctions.InStr(0, sValue, "utm_medium=", true) > 0 || StringFunctions.InStr(0, sValue, "utm_term=", true) > 0 || StringFunctions.InStr(0, sValue, "utm_content=", true) > 0 || StringFunctions.InStr(0, sValue, "utm_campaign=", true) > 0)
                            {
                                // Parameters are taken from the part after the first question
                                // mark; with no question mark the whole URL is split on
                                // ampersands. Example: page?utm_source=a&utm_term=b sets
                                // sUtmSource to a and sUtmTerm to b.
                                asSplitted = StringFunctions.Split(oNode.getAttribute(sGoogleField), "?");
                                if (asSplitted.Length == 1)
                                    asSplitted = StringFunctions.Split(asSplitted[0], "&");
                                else
                                    asSplitted = StringFunctions.Split(asSplitted[1], "&");
                                foreach (string sSplitter in asSplitted)
                                {
                                    string[] asUtm = StringFunctions.Split(sSplitter, "=");
                                    // Only the five utm_ names are kept, matched case-sensitively;
                                    // any other parameter is ignored.
                                    switch (asUtm[0])
                                    {
                                        case "utm_source":
                                            sUtmSource = asUtm[1];
                                            break;
                                        case "utm_medium":
                                            sUtmMedium = asUtm[1];
                                            break;
                                        case "utm_term":
                                            sUtmTerm = asUtm[1];
                                            break;
                                        case "utm_content":
                                            sUtmContent = asUtm[1];
                                            break;
                                        case "utm_campaign":
                                            sUtmCampaign = asUtm[1];
                                            break;
                                    }
                                }
                            }
                            break;
                        
                        case "agStatus":
                            sField = "AdGroupStatus";
                            switch (oNode.getAttribute(sGoogleField))
                            {
                                case "Enabled":
                                    sValue = "1";
                                    break;
                                default:
                                    sValue = "0";
                                    break;
                            }

                            break;
                        
                        case "campStatus":
                            sField = "CampainStatus";
                            switch (oNode.getAttribute(sGoogleField))
                            {
                                case "Active":
                                    sValue = "1";
                                    break;
                                default:
                                    sValue = "0";
                                    break;
                            }

                            break;
                        
                        case "imps":
                            sField = "Impressions";
                            // Impressions and clicks are converted with gcCCur like the scaled
                            // fields, but without the division.
                            sValue = DataTypeFunctions.Str(DataTypeFunctions.gcCCur(oNode.getAttribute(sGoogleField)));
                            break;

                        case "clicks":
                            sField = "Clicks";
                            sValue = DataTypeFunctions.Str(DataTypeFunctions.gcCCur(oNode.getAttribute(sGoogleField)));
                            break;
                        
                        case "ctr":
                            sField = "ClickThroughRate";
                            // Click-through rate and average position are stored as quoted text,
                            // exactly as the report gives them.
                            sValue = DataTools.gsStr2Sql(oNode.getAttribute(sGoogleField));
                            break;
                        
                        case "cpc":
                            sField = "CostPerClick";
                            sValue = DataTypeFunctions.Str(DataTypeFunctions.gcCCur(oNode.getAttribute(sGoogleField)) / 1000000);
                            break;
                        
                        case "cost":
                            sField = "SumCosts";
                            sValue = DataTypeFunctions.Str(DataTypeFunctions.gcCCur(oNode.getAttribute(sGoogleField)) / 1000000);
                            break;
                        
                        case "pos":
                            sField = "AveragePosition";
                            sValue = DataTools.gsStr2Sql(oNode.getAttribute(sGoogleField));
                            break;
                        
                        default:
                            break;
                    }

                    // all other fields are not of interest

                    if (sField.bIsNotNullOrEmpty())
                    {
                        // A comma goes before every entry but the first, keeping sFields and
                        // sValues aligned entry by entry. Example: date then campaign gives
                        // AdwordDate,Campain and the two literals in the same order.
                        if (sFields.bIsNotNullOrEmpty())
                        {
                            sFields = sFields + ",";
                            sValues = sValues + ",";
                        }

                        sFields = sFields + sField;
                        sValues = sValues + sValue;
                    }
                }
                // A record is written only if the row had at least one known column. ImportID,
                // BatchID and the five UTM values are then appended to both lists, with empty UTM
                // strings when the URL held no such parameters.
                if (sFields.bIsNotNullOrEmpty())
                {
                    lImportID = RecordID.glGetNextRecordID(oClientInfo, "tdGoogleImportKeywordReport");
                    sFields = sFields + ",ImportID,BatchID";
                    sValues = sValues + "," + lImportID.ToString() + "," + lBatchID.ToString();
                    // add UTM
                    sFields = sFields + ",Utm_Source,Utm_Medium,Utm_Term,Utm_Content,Utm_Campaign";
                    sValues = sValues + "," + DataTools.gsStr2Sql(sUtmSource);
                    sValues = sValues + "," + DataTools.gsStr2Sql(sUtmMedium);
                    sValues = sValues + "," + DataTools.gsStr2Sql(sUtmTerm);
                    sValues = sValues + "," + DataTools.gsStr2Sql(sUtmContent);
                    sValues = sValues + "," + DataTools.gsStr2Sql(sUtmCampaign);

                    // The statement is assembled by string concatenation, so every value must
                    // already be quoted text or plain numeric text, as prepared above.
                    sSql = "INSERT tdGoogleImportKeywordReport(" + sFields + ") VALUES (" + sValues + ")";
                    DataMethods2.glDBExecute(oClientInfo, sSql);
                }
            }
            // Returns true in every case; the results of glDBExecute are not looked at.
            return true;
        }
    }
}
