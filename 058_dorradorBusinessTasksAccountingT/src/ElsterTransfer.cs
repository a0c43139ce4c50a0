/*
 * Builds advance VAT return (UStVA) XML for ELSTER from a VAT declaration list row, its position
 * rows and per-division general properties, and logs ELSTER responses. gsGetOnlyDataExportXML
 * emits only the Anmeldungssteuern data document. gsGetExportXML wraps the same data in an Elster
 * envelope: a TransferHeader, then a DatenTeil holding NutzdatenHeader and Nutzdaten, encrypted as
 * PKCS#7 for a certificate file, and it validates an unencrypted copy against XSD files. The
 * oParams object carries state between the steps (Division, Year, Period, Version, certificate,
 * DatenGroesse, ShowUnencoded), so the list row must be read and the certificate loaded before the
 * builders run. Failures are recorded in oErrors and signalled by a false or empty return, and
 * gbWriteElsterLog stores a response's ticket, return code and text in tdElsterLog.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Security.Cryptography.Pkcs;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Xml;
using System.Xml.Schema;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Accounting.Tools
{
    /// <summary>
    /// All members are static, and the only state the class itself holds is sErrors; everything
    /// else passes through the ClientInfo and DynamicObject arguments.
    /// </summary>
    public class ElsterTransfer
    {
        /// <summary>
        /// Collects schema validation errors. gsGetExportXML clears it before validating and
        /// ValidationCallBack appends each error, so a non-empty value after the read loop means
        /// the document failed. Being static, it is shared by every call.
        /// </summary>
        public static string sErrors;

        /// <summary>
        /// Returns the bare Anmeldungssteuern document with no envelope, header or encryption, or
        /// an empty string when an address field is missing or the tax part fails. It checks all
        /// six address fields before returning, so every missing entry is reported at once; an
        /// error already present in oErrors also makes it return empty.
        /// </summary>
        public static string gsGetOnlyDataExportXML(dorrador.Sys.Data.ClientInfo oclientinfo, dorrador.Sys.Tools.DynamicObject oParams)
        {
            //Bestimmung der Datei gemäss Spezifikation
            
            dorrador.Sys.Data.Recordset oRst;
            dorrador.Sys.Tools.FastString oReturn = new dorrador.Sys.Tools.FastString();

            string sVersion = "";
            string sVersionNr = "";
            string sName;
            string sStreet;
            string sPostalCode;
            string sCity;
            string sPhoneNr;
            string sMail;
            bool bAllDivisions;
            int lMonth = 0;
            int lQuarter = 0;
            int lYear = 0;

            //ElsterAnmeldungssteuern-Formular
            oParams.set_Prop("HerstellerID", "ELSTER_HERSTELLER_ID");
            // With the all-divisions property set, Division 0 is stored, so every later property
            // lookup reads division 0; otherwise the user's current division is used.
            bAllDivisions = dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oclientinfo, "VATDeclaration_AllDivisions", false);
            if (bAllDivisions) oParams.set_Prop("Division", 0);
            else oParams.set_Prop("Division", oclientinfo.oClientProperties.lDivisionNr);

            int lListID = oParams.get_lProp("RecordID", 0);
            // Reads the list row for RecordID. When no row matches, Year, Month and Period stay
            // unset and sVersion stays empty, so Version becomes an empty string, the year is 0
            // and all year checks below take their pre-2021 branches.
            oRst = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdVATDeclarationList", "ListID=" + lListID, "", "");

            if (oRst.EOF == false)
            {
                lYear = oRst["ListYear"].lValue;
                oParams.set_Prop("Year", lYear);

                if (oRst["ListMonth"].lValue != 0)
                {
                    // Monthly list: sVersion is the year plus the two-digit month, and Period is
                    // the two-digit month. For example, ListYear 2023 and ListMonth 3 give
                    // "202303" and "03".
                    sVersion = oRst["ListYear"].sValue + dorrador.Sys.Tools.StringFunctions.Right("0" + oRst["ListMonth"].sValue, 2);
                    oParams.set_Prop("Month", oRst["ListMonth"].sValue);
                    oParams.set_Prop("Period", dorrador.Sys.Tools.StringFunctions.Right("0" + oRst["ListMonth"].sValue, 2));
                    lMonth = (oRst["ListMonth"].lValue);
                    lQuarter = 0;
                }
                else
                {
                    // Quarterly list: the quarter gets a leading 4. For example, ListQuarter 2
                    // gives Right("42", 2) = "42", so sVersion is "202342" and Period is "42".
                    // Month is still set from the list's month column, which is zero in this
                    // branch.
                    sVersion = oRst["ListYear"].sValue + dorrador.Sys.Tools.StringFunctions.Right("4" + oRst["ListQuarter"].sValue, 2);
                    oParams.set_Prop("Month", oRst["ListMonth"].sValue);
                    oParams.set_Prop("Period", dorrador.Sys.Tools.StringFunctions.Right("4" + oRst["ListQuarter"].sValue, 2));
                    lMonth = 0;
                    lQuarter = (oRst["ListQuarter"].lValue);
                }
            }
            
            oParams.set_Prop("Version", sVersion);

            sVersionNr = oParams.get_sProp("Version", "");
            // Derives the version attribute from Version. In 2011 the version is split at
            // mid-year: month 8 or quarter 3 gives "201102", and month 4 or quarter 1 gives
            // "201101". Every other year gives the year plus "01", for example "202301". The
            // result is used only in the pre-2021 root element.
            if (dorrador.Sys.Tools.StringFunctions.Left(sVersionNr, 4) == "2011")
            {
                if (lMonth > 6 || lQuarter > 2) sVersion = dorrador.Sys.Tools.StringFunctions.Left(sVersionNr, 4) + "02";
                else sVersion = dorrador.Sys.Tools.StringFunctions.Left(sVersionNr, 4) + "01";
            }
            else sVersion = dorrador.Sys.Tools.StringFunctions.Left(sVersionNr, 4) + "01";

            // The address is read per division from general properties; name and street are each
            // two properties joined with a space.
            sName = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_Name", null, oParams.get_lProp("Division"))
                + " " + dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_Name2", null, oParams.get_lProp("Division"));

            sStreet = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_Street", null, oParams.get_lProp("Division"))
                + " " + dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_Number", null, oParams.get_lProp("Division"));

            sPostalCode = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_PostalCode", null, oParams.get_lProp("Division"));
            sCity = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_City", null, oParams.get_lProp("Division"));
            sPhoneNr = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_PhoneNr", null, oParams.get_lProp("Division"));
            sMail = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_EMail", null, oParams.get_lProp("Division"));

            // Each missing field adds a translated message instead of returning at once, so all
            // gaps are reported together.
            if (sName.bIsNullOrEmpty()) oclientinfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oclientinfo, "Bitte geben Sie einen Namen an."));
            if (sStreet.bIsNullOrEmpty()) oclientinfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oclientinfo, "Bitte geben Sie eine Straße an."));
            if (sPostalCode.bIsNullOrEmpty()) oclientinfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oclientinfo, "Bitte geben Sie eine PLZ an."));
            if (sCity.bIsNullOrEmpty()) oclientinfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oclientinfo, "Bitte geben Sie einen Ort an."));
            if (sPhoneNr.bIsNullOrEmpty()) oclientinfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oclientinfo, "Bitte geben Sie eine Telefonnummer an."));
            if (sMail.bIsNullOrEmpty()) oclientinfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oclientinfo, "Bitte geben Sie eine E-Mail-Adresse an."));
            if (oclientinfo.oErrors.lCount() > 0) return "";
            
            oReturn.bAppend(@"<?xml version=""1.0"" encoding=""utf-8"" standalone=""no"" ?>");

            oReturn.bAppend(@"<Anmeldungssteuern ");
            // From 2021 on, the root uses a year-specific namespace and its version equals the
            // year, for example version "2023". Earlier years use the older namespace with
            // art="UStVA" and the derived sVersion.
            if (lYear >= 2021)
            {
                oReturn.bAppend(@"xmlns=""http://finkonsens.de/elster/elsteranmeldung/ustva/v" + lYear + @""" version=""" + lYear + @""">");
            }
            else
            {
                oReturn.bAppend(@"xmlns=""http://www.elster.de/2002/XMLSchema"" art=""UStVA"" version=""" + sVersion + @""" >");
            }
            
            // The creation date is today's date as a four-digit year, a two-digit month and a
            // two-digit day with no separators. It comes before DatenLieferant from 2021 on and
            // after it in earlier years.
            if (lYear >= 2021) 
            {
                mbAddNode(oReturn, "Erstellungsdatum", DateTime.Today.Year.ToString() + dorrador.Sys.Tools.StringFunctions.Right("0" + DateTime.Today.Month.ToString(), 2) + dorrador.Sys.Tools.StringFunctions.Right("0" + DateTime.Today.Day.ToString(), 2));
            }
            oReturn.bAppend(@"<DatenLieferant>");
            mbAddNode(oReturn, "Name", sName);
            mbAddNode(oReturn, "Strasse", sStreet);
            mbAddNode(oReturn, "PLZ", sPostalCode);
            mbAddNode(oReturn, "Ort", sCity);
            mbAddNode(oReturn, "Telefon", sPhoneNr);
            mbAddNode(oReturn, "Email", sMail);
            oReturn.bAppend(@"</DatenLieferant>");
            if (lYear < 2021)
            {
                mbAddNode(oReturn, "Erstellungsdatum", DateTime.Today.Year.ToString() + dorrador.Sys.Tools.StringFunctions.Right("0" + DateTime.Today.Month.ToString(), 2) + dorrador.Sys.Tools.StringFunctions.Right("0" + DateTime.Today.Day.ToString(), 2));
            }
            oReturn.bAppend(@"<Steuerfall>");
            // The tax block is written inside Steuerfall. A failed tax number check returns empty,
            // with the reason already in oErrors.
            if (mbAddUmsatzsteuervoranmeldung(oclientinfo, oReturn, oParams) == false) return "";
            oReturn.bAppend(@"</Steuerfall>");
            oReturn.bAppend(@"</Anmeldungssteuern>");

            return oReturn.sString;
        }

        /// <summary>
        /// Returns one of four strings: the full Elster transfer document, the collected schema
        /// errors, an exception message, or an empty string when a builder failed and put its
        /// reason in oErrors. Since all of these are strings, the caller has to tell them apart by
        /// content.
        /// </summary>
        public static string gsGetExportXML(dorrador.Sys.Data.ClientInfo oClientinfo, dorrador.Sys.Tools.DynamicObject oParams)
        {
            //Bestimmung der Datei gemäss Spezifikation
            //Quelle: http://www.elster.de/download/schnittstellen/ERiC-21-03-07-BibDoku/ERiC_Dokumentation_21_03_07_L3/html/rel_api.htm
            dorrador.Sys.Tools.FastString oReturn = new dorrador.Sys.Tools.FastString();
            string sReturn;
            int lRecordID;
            dorrador.Sys.Data.Recordset oRst;
            
            string sVersion= "";
            string sVersionNr;
            bool bAllDivisions;
            string sHelp;
            int lMonth = 0;
            int lQuarter = 0;
            int lYear = 0;
            
            try
            {
                // This is the same parameter set-up as in gsGetOnlyDataExportXML. It must run
                // before the builders, because they read Division, Year, Period and Version from
                // oParams.
                oParams.set_Prop("HerstellerID", "ELSTER_HERSTELLER_ID");
                bAllDivisions = dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientinfo, "VATDeclaration_AllDivisions", false);
                if (bAllDivisions) oParams.set_Prop("Division", 0);
                else oParams.set_Prop("Division", oClientinfo.oClientProperties.lDivisionNr);
                
                lRecordID = oParams.get_lProp("RecordID", 0);
                oRst = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientinfo, "*", "tdVATDeclarationList", "ListID=" + lRecordID, "", "");

                if (oRst.EOF == false)
                {
                    lYear = oRst["ListYear"].lValue;
                    oParams.set_Prop("Year", lYear);

                    if (oRst["ListMonth"].lValue != 0)
                    {
                        sVersion = oRst["ListYear"].sValue + dorrador.Sys.Tools.StringFunctions.Right("0" + oRst["ListMonth"].sValue, 2);
                        oParams.set_Prop("Month", oRst["ListMonth"].sValue);
                        oParams.set_Prop("Period", dorrador.Sys.Tools.StringFunctions.Right("0" + oRst["ListMonth"].sValue, 2));
                        lMonth = (oRst["ListMonth"].lValue);
                        lQuarter = 0;
                    }
                    else
                    {
                        sVersion = oRst["ListYear"].sValue + dorrador.Sys.Tools.StringFunctions.Right("4" + oRst["ListQuarter"].sValue, 2);
                        oParams.set_Prop("Month", oRst["ListMonth"].sValue);
                        oParams.set_Prop("Period", dorrador.Sys.Tools.StringFunctions.Right("4" + oRst["ListQuarter"].sValue, 2));
                        lMonth = 0;
                        lQuarter = (oRst["ListQuarter"].lValue);
                    }
                }
                oParams.set_Prop("Version", sVersion);



                // The certificate is stored in oParams before any builder runs, because
                // mbEncryptData reads it from there; without it the method returns empty.
                if (!mbGetCertificate(oClientinfo, oParams)) return "";

                oReturn.bAppend(@"<?xml version=""1.0"" encoding=""utf-8"" ?>");
                // From 2021 the Elster root uses the v11 namespace. Earlier years use the older
                // namespace, which the pre-2021 Anmeldungssteuern element inherits because it
                // declares none.
                if (lYear >= 2021) oReturn.bAppend(@"<Elster xmlns=""http://www.elster.de/elsterxml/schema/v11"">");
                else oReturn.bAppend(@"<Elster xmlns=""http://www.elster.de/2002/XMLSchema"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" >");
                
                // The TransferHeader is written before the DatenTeil, so the data size it needs
                // for pre-2021 years is not yet known. A $DatenGroesse$ placeholder is written
                // instead and filled in below from the length that mbAddDatenTeil stores.
                if (!mbAddTransferHeader(oClientinfo, oReturn, oParams)) return "";
                if (!mbAddDatenTeil(oClientinfo, oReturn, oParams)) return "";
                oReturn.bAppend(@"</Elster>");
                
                sReturn = oReturn.sString;

                // Replaces the placeholder with the stored length of the DatenTeil content;
                // documents from 2021 have no placeholder, so nothing changes for them. sVersionNr
                // now holds the text to validate.
                sReturn = dorrador.Sys.Tools.StringFunctions.Replace(sReturn, "$DatenGroesse$", oParams.get_sProp("DatenGroesse"), true);
                sVersionNr = sReturn;

                // A second, unencrypted build is made when the test marker is nine zeros or
                // ShowUnencoded was not set. Setting ShowUnencoded first makes the header and data
                // builders skip encryption, and the flag stays set in oParams afterwards. The
                // plain text replaces sVersionNr, so the schema check reads XML instead of Base64
                // payloads.
                if (oParams.get_sProp("Testmerker", "") == "000000000" || oParams.get_bProp("ShowUnencoded", false) == false)
                {
                    oParams.set_Prop("ShowUnencoded", true);
                    oReturn = new dorrador.Sys.Tools.FastString();

                    oReturn.bAppend(@"<?xml version=""1.0"" encoding=""utf-8"" ?>");
                    if (lYear >= 2021) oReturn.bAppend(@"<Elster xmlns=""http://www.elster.de/elsterxml/schema/v11"">");
                    else oReturn.bAppend(@"<Elster xmlns=""http://www.elster.de/2002/XMLSchema"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">");

                    if (!mbAddTransferHeader(oClientinfo, oReturn, oParams)) return "";
                    if (!mbAddDatenTeil(oClientinfo, oReturn, oParams)) return "";
                    oReturn.bAppend(@"</Elster>");
                    
                    sHelp = oReturn.sString;

                    sHelp = dorrador.Sys.Tools.StringFunctions.Replace(sHelp, "$DatenGroesse$", oParams.get_sProp("DatenGroesse", ""), true);
                    sVersionNr = sHelp;

                    // For the nine-zero test marker, the plain document, three line breaks and the
                    // first build are stored together in the list row's ElsterLog memo.
                    if (oParams.get_sProp("Testmerker", "") == "000000000")
                    {
                        sHelp = sHelp + dorrador.Sys.Tools.StringFunctions.vbCrLf() + dorrador.Sys.Tools.StringFunctions.vbCrLf() + dorrador.Sys.Tools.StringFunctions.vbCrLf() + sReturn;
                        dorrador.Sys.Data.DataMethods2.gbUpdateMemo(oClientinfo, "tdVATDeclarationList", "ElsterLog", sHelp, "ListID=" + lRecordID);
                    }
                }



                //validate the resulting XML file against the schema
                sErrors = "";
                List<string> xsds = new List<string>() 
                {
                };

                XmlReaderSettings settings = new XmlReaderSettings();
                XmlSchema xsd;

                string sFilename;
                // Picks a schema file by list year. 2011 uses the same mid-year split as the
                // version attribute, so month 7 selects the file ending in 201102; later years
                // name a 2021 file, and earlier years their own file ending in 01.
                int lElsterYear = oParams.get_lProp("Year", 0);
                if (lElsterYear == 2011)
                {
                    if (lMonth > 6 || lQuarter > 2) sFilename = "elster0810_UStA_" + lElsterYear + "02_extern.xsd";
                    else sFilename = "elster0810_UStA_" + lElsterYear + "01_extern.xsd";
                }
                else if (lElsterYear > 2011) 
                {
                    sFilename = @"2021\elster11_UStA_202101_extern.xsd";
                }
                else sFilename = "elster0810_UStA_" + lElsterYear + "01_extern.xsd";

                // Years after 2012 load a fixed set of eight schema files from the 2021 template
                // folder and its header subfolder into one schema set; other years load only the
                // file chosen above. Each file is read with ValidationCallBack, so errors inside
                // the schema files also end up in sErrors.
                if (lElsterYear > 2012) //anpassung 2021
                {
                    using (var reader = new StreamReader(oClientinfo.sAppPath + @"\ie50\accounting\VAT\Template\" + "2021\\" + "elster11_bisNH_extern.xsd"))
                    {
                        xsd = new XmlSchema();
                        xsd = XmlSchema.Read(reader, ValidationCallBack);
                        settings.Schemas.Add(xsd);
                    }
                    using (var reader = new StreamReader(oClientinfo.sAppPath + @"\ie50\accounting\VAT\Template\" + "2021\\header\\" + "th000011_extern.xsd"))
                    {
                        xsd = new XmlSchema();
                        xsd = XmlSchema.Read(reader, ValidationCallBack);
                        settings.Schemas.Add(xsd);
                    }
                    using (var reader = new StreamReader(oClientinfo.sAppPath + @"\ie50\accounting\VAT\Template\" + "2021\\header\\" + "ndh000011.xsd"))
                    {
                        xsd = new XmlSchema();
                        xsd = XmlSchema.Read(reader, ValidationCallBack);
                        settings.Schemas.Add(xsd);
                    }
                    using (var reader = new StreamReader(oClientinfo.sAppPath + @"\ie50\accounting\VAT\Template\" + "2021\\header\\" + "headerbasis000003.xsd"))
                    {
                        xsd = new XmlSchema();
                        xsd = XmlSchema.Read(reader, ValidationCallBack);
                        settings.Schemas.Add(xsd);
                    }
                    using (var reader = new StreamReader(oClientinfo.sAppPath + @"\ie50\accounting\VAT\Template\" + "2021\\header\\" + "headerbasis_verfahren.xsd"))
                    {
                        xsd = new XmlSchema();
                        xsd = XmlSchema.Read(reader, ValidationCallBack);
                        settings.Schemas.Add(xsd);
                    }
                    using (var reader = new StreamReader(oClientinfo.sAppPath + @"\ie50\accounting\VAT\Template\" + "2021\\header\\" + "headerbasis_datentypen.xsd"))
                    {
                        xsd = new XmlSchema();
                        xsd = XmlSchema.Read(reader, ValidationCallBack);
                        settings.Schemas.Add(xsd);
                    }
                    using (var reader = new StreamReader(oClientinfo.sAppPath + @"\ie50\accounting\VAT\Template\" + "2021\\header\\" + "headerbasis_datenarten.xsd"))
                    {
                        xsd = new XmlSchema();
                        xsd = XmlSchema.Read(reader, ValidationCallBack);
                        settings.Schemas.Add(xsd);
                    }
                    using (var reader = new StreamReader(oClientinfo.sAppPath + @"\ie50\accounting\VAT\Template\" + "2021\\header\\" + "headerelemente.xsd"))
                    {
                        xsd = new XmlSchema();
                        xsd = XmlSchema.Read(reader, ValidationCallBack);
                        settings.Schemas.Add(xsd);
                    }
                }
                else
                {
                    using (var reader = new StreamReader(oClientinfo.sAppPath + @"\ie50\accounting\VAT\Template\" + sFilename))
                    {
                        xsd = new XmlSchema();
                        xsd = XmlSchema.Read(reader, ValidationCallBack);
                        settings.Schemas.Add(xsd);
                    }
                }





                // Validation reports warnings too, but the callback ignores them, so only errors
                // reach sErrors.
                settings.ValidationType = ValidationType.Schema;
                settings.ValidationFlags |= XmlSchemaValidationFlags.ReportValidationWarnings;
                settings.ValidationEventHandler += new ValidationEventHandler(ValidationCallBack);

                // Reading the whole document is what drives the validation. An exception while
                // reading, such as malformed XML, returns its message at once instead of the
                // collected errors.
                XmlReader orreader = XmlReader.Create(new StringReader(sVersionNr), settings);
                while (!orreader.EOF)
                {
                    try
                    {
                        orreader.Read();
                    }
                    catch (System.Exception e)
                    {
                        return (e.Message);
                    }
                }
                
                // Collected error text is returned in place of the document. Otherwise the first
                // build is returned, which is encrypted unless ShowUnencoded was already set.
                if (sErrors.bIsNotNullOrEmpty()) return sErrors;


                return sReturn;
            }
            catch (System.Exception e)
            {
                // Any unexpected exception, such as a missing schema file, returns the text of the
                // error list plus the exception message.
                return oClientinfo.oErrors.sErrText() + dorrador.Sys.Tools.StringFunctions.vbCrLf() + e.Message;
            }
        }

        /// <summary>
        /// Handles events from schema reading and document validation. Warnings are dropped, and
        /// each error message is appended with a "Datenfehler: " prefix and no separator.
        /// </summary>
        private static void ValidationCallBack(object sender, ValidationEventArgs args)
        {
            if (args.Severity == XmlSeverityType.Warning)
            {
                
            }
            else
                sErrors = sErrors + "Datenfehler: " + args.Message;
        }

        /// <summary>
        /// Writes the TransferHeader: version 11 from 2021, otherwise 8, with fixed procedure, data
        /// kind and "send-NoSig" values. It adds the test marker and producer ID from oParams and a
        /// Datei block naming PKCS#7 encryption and GZIP compression. TransportSchluessel is always
        /// written empty.
        /// </summary>
        private static bool mbAddTransferHeader(dorrador.Sys.Data.ClientInfo oclientinfo, dorrador.Sys.Tools.FastString oReturn, dorrador.Sys.Tools.DynamicObject oParams)
        {
            string sUser;
            bool bShowUnencoded;
            int lYear = oParams.get_lProp("Year", 0);

            //TransferHeader
            bShowUnencoded = oParams.get_bProp("ShowUnencoded", false);
            oReturn.bAppend(@"<TransferHeader version=");
            if (lYear >= 2021)
            {
                oReturn.bAppend(@"""11"">");
            }
            else
            {
                oReturn.bAppend(@"""8"">");
            }

            mbAddNode(oReturn, "Verfahren", "ElsterAnmeldung");
            mbAddNode(oReturn, "DatenArt", "UStVA");
            mbAddNode(oReturn, "Vorgang", "send-NoSig");
            mbAddNode(oReturn, "Testmerker", oParams.get_sProp("Testmerker", ""));
            mbAddNode(oReturn, "HerstellerID", oParams.get_sProp("HerstellerID", ""));

            // The user description is encrypted without compression unless ShowUnencoded is set. A
            // failed encryption aborts the header, with its reason in oErrors.
            sUser = dorrador.Sys.Main.User.gsGetUserDesc(oclientinfo);
            // In the sent form the sender name is encrypted too, but without compression.
            if (!bShowUnencoded)
            {
                if (!mbEncryptData(oclientinfo, oParams, ref sUser, false)) return false;
            }
            mbAddNode(oReturn, "DatenLieferant", sUser);

            oReturn.bAppend(@"<Datei>");
            mbAddNode(oReturn, "Verschluesselung", "PKCS#7v1.5");
            mbAddNode(oReturn, "Kompression", "GZIP");
            // DatenGroesse is written only before 2021 and carries the placeholder that
            // gsGetExportXML replaces later.
            if (lYear < 2021) mbAddNode(oReturn, "DatenGroesse", "$DatenGroesse$");
            mbAddNode(oReturn, "TransportSchluessel", "");
            oReturn.bAppend(@"</Datei>");
            oReturn.bAppend(@"</TransferHeader>");

            return true;
        }

        /// <summary>
        /// Builds the Nutzdatenblock in a separate buffer so it can be encrypted as a whole before
        /// it goes into DatenTeil.
        /// </summary>
        private static bool mbAddDatenTeil(dorrador.Sys.Data.ClientInfo oclientinfo, dorrador.Sys.Tools.FastString oReturn, dorrador.Sys.Tools.DynamicObject oParams)
        {
            dorrador.Sys.Tools.FastString oNutzdatenblock = new dorrador.Sys.Tools.FastString();
            string sNutzdatenblock;
            bool bShowUnencoded;
            
            oReturn.bAppend(@"<DatenTeil>");
            if (!mbAddNutzdatenblock(oclientinfo, oNutzdatenblock, oParams)) return false;

            sNutzdatenblock = oNutzdatenblock.sString;

            bShowUnencoded = oParams.get_bProp("ShowUnencoded", false);
            if (!bShowUnencoded)
            {
                if (!mbEncryptData(oclientinfo, oParams, ref sNutzdatenblock, true)) return false;
            }

            // Set after encryption, so the size is the character length of the text actually
            // appended: the Base64 text when encrypted, otherwise the plain XML. gsGetExportXML
            // reads it only once the whole envelope is built.
            oParams.set_Prop("DatenGroesse", sNutzdatenblock.Length);
            oReturn.bAppend(sNutzdatenblock);

            oReturn.bAppend(@"</DatenTeil>");

            return true;
        }
        
        /// <summary>
        /// Writes the NutzdatenHeader and then the Nutzdaten. If either fails it returns false, and
        /// the caller returns false too, leaving the partial buffer unused.
        /// </summary>
        private static bool mbAddNutzdatenblock(dorrador.Sys.Data.ClientInfo oclientinfo, dorrador.Sys.Tools.FastString oReturn, dorrador.Sys.Tools.DynamicObject oParams)
        {

            oReturn.bAppend(@"<Nutzdatenblock>");
            if (!mbAddNutzdatenHeader(oclientinfo, oReturn, oParams)) return false;
            if (!mbAddNutzdaten(oclientinfo, oReturn, oParams)) return false;
            oReturn.bAppend(@"</Nutzdatenblock>");

            return true;
        }

        /// <summary>
        /// Writes the NutzdatenHeader. Its version is 11 from 2021 on and 10 before. The product
        /// version is read from dorrador.xml when that file loads, otherwise it is left empty.
        /// </summary>
        private static bool mbAddNutzdatenHeader(dorrador.Sys.Data.ClientInfo oclientinfo, dorrador.Sys.Tools.FastString oReturn, dorrador.Sys.Tools.DynamicObject oParams)
        {
            dorrador.Sys.Xml.XmlDocument oXMLDoc = new dorrador.Sys.Xml.XmlDocument();
            string sSoftwareVersion = "";
            string sName;
            string sStreet;
            string sPostalCode;
            string sCity;
            string sCountry;
            string sPhoneNr;
            string sMail;
            int lYear;
            
            lYear = oParams.get_lProp("Year", 0);

            // When the settings file loads, ProduktVersion becomes the description followed by the
            // build in parentheses, for example "5.2 (100)". A missing description leaves it
            // empty.
            if (oXMLDoc.load(oclientinfo.sAppPath + @"\dorrador.xml"))
            {
                sSoftwareVersion = dorrador.Sys.Xml.XmlFunctions.gsGetXMLSubNodeText(oXMLDoc.documentElement, "Version/Desc");
                if (sSoftwareVersion.bIsNotNullOrEmpty()) sSoftwareVersion = sSoftwareVersion + " (" + dorrador.Sys.Xml.XmlFunctions.gsGetXMLSubNodeText(oXMLDoc.documentElement, "Version/Build") + ")";
            }
            
            //NutzdatenHeader
            oReturn.bAppend(@"<NutzdatenHeader version=");
            if (lYear >= 2021)
            {
                oReturn.bAppend(@"""11"">");
            }
            else
            {
                oReturn.bAppend(@"""10"">");
            }
            // NutzdatenTicket is a fixed "1"; one Nutzdatenblock is written per transfer.
            mbAddNode(oReturn, "NutzdatenTicket", "1");
            // The finance office number is appended directly rather than through mbAddNode, so it
            // is not XML-encoded and gets no trailing line break.
            oReturn.bAppend(@"<Empfaenger id=""F"">");
            string sFinanceOfficeNumber = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_FinanceOfficeNumber", null, oParams.get_lProp("Division"));
            oReturn.bAppend(sFinanceOfficeNumber);
            oReturn.bAppend(@"</Empfaenger>");

            oReturn.bAppend(@"<Hersteller>");
            mbAddNode(oReturn, "ProduktName", "dorrador.FMS");
            mbAddNode(oReturn, "ProduktVersion", sSoftwareVersion);
            oReturn.bAppend(@"</Hersteller>");

            //Datenlieferant;<Name>;<Strasse>;<PLZ>;<Ort>;<Land(optional)>;<TelekomVorwahl>;<E-Mail>
            sName = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_Name", null, oParams.get_lProp("Division"))
                + " " + dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_Name2", null, oParams.get_lProp("Division"));

            sStreet = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_Street", null, oParams.get_lProp("Division"))
                + " " + dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_Number", null, oParams.get_lProp("Division"));

            sPostalCode = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_PostalCode", null, oParams.get_lProp("Division"));
            sCity = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_City", null, oParams.get_lProp("Division"));
            sPhoneNr = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_PhoneNr", null, oParams.get_lProp("Division"));
            sMail = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_EMail", null, oParams.get_lProp("Division"));

            // These checks stop at the first missing field, unlike gsGetOnlyDataExportXML, which
            // reports all of them.
            if (sName.bIsNullOrEmpty())
            {
                oclientinfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oclientinfo, "Bitte geben Sie einen Namen an."));
                return false;
            }
            if (sStreet.bIsNullOrEmpty())
            {
                oclientinfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oclientinfo, "Bitte geben Sie eine Straße an."));
                return false;
            }
            if (sPostalCode.bIsNullOrEmpty())
            {
                oclientinfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oclientinfo, "Bitte geben Sie eine PLZ an."));
                return false;
            }
            if (sCity.bIsNullOrEmpty())
            {
                oclientinfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oclientinfo, "Bitte geben Sie einen Ort an."));
                return false;
            }
            if (sPhoneNr.bIsNullOrEmpty())
            {
                oclientinfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oclientinfo, "Bitte geben Sie eine Telefonnummer an."));
                return false;
            }
            if (sMail.bIsNullOrEmpty())
            {
                oclientinfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oclientinfo, "Bitte geben Sie eine E-Mail-Adresse an."));
                return false;
            }

            sCountry = "Deutschland";

            // DatenLieferant is a single semicolon-separated value with the country fixed, in the
            // form name;street;postcode;city;Deutschland;phone;mail.
            mbAddNode(oReturn, "DatenLieferant", sName + ";" + sStreet + ";" + sPostalCode + ";" + sCity + ";" + sCountry + ";" + sPhoneNr + ";" + sMail);
            oReturn.bAppend(@"</NutzdatenHeader>");

            return true;
        }

        /// <summary>
        /// Writes the Nutzdaten holding the Anmeldungssteuern declaration. It reads and checks the
        /// address again itself, and recovers the month or quarter from the Version string in
        /// oParams.
        /// </summary>
        private static bool mbAddNutzdaten(dorrador.Sys.Data.ClientInfo oclientinfo, dorrador.Sys.Tools.FastString oReturn, dorrador.Sys.Tools.DynamicObject oParams)
        {
            string sName;
            string sStreet;
            string sPostalCode;
            string sCity;
            string sPhoneNr;
            string sMail;
            string sVersion;
            string sVersionNr;

            int lYear;
            lYear = oParams.get_lProp("Year", 0);

            sVersionNr = oParams.get_sProp("Version", "");
            //Quelle http://www.meppen.ihk.de/praxishandbuch/themenbuch/steuern/ustva/
            //10.Quartal(wird mit 4 vorne gekennzeichnet)
            //11.Jan
            //Feb
            //Mrz
            //Apr
            //Mai
            //Jun
            //Jul
            //Aug
            //Sep
            //Okt
            //Nov
            //12.Dez
            if (dorrador.Sys.Tools.StringFunctions.Left(sVersionNr, 4) == "2011")
            {
                int lMonth = 0;
                int lQuarter = 0;
                if (dorrador.Sys.Tools.StringFunctions.Mid(sVersionNr, 5, 1) == "4") lQuarter = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Tools.StringFunctions.Mid(sVersionNr, 6, 1));
                else lMonth = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Tools.StringFunctions.Mid(sVersionNr, 5, 2));
                if (lMonth > 6 || lQuarter > 2) sVersion = dorrador.Sys.Tools.StringFunctions.Left(sVersionNr, 4) + "02";
                else sVersion = dorrador.Sys.Tools.StringFunctions.Left(sVersionNr, 4) + "01";
            }
            else sVersion = dorrador.Sys.Tools.StringFunctions.Left(sVersionNr, 4) + "01";

            
            sName = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_Name", null, oParams.get_lProp("Division"))
                + " " + dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_Name2", null, oParams.get_lProp("Division"));

            sStreet = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_Street", null, oParams.get_lProp("Division"))
                + " " + dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_Number", null, oParams.get_lProp("Division"));

            sPostalCode = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_PostalCode", null, oParams.get_lProp("Division"));
            sCity = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_City", null, oParams.get_lProp("Division"));
            sPhoneNr = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_PhoneNr", null, oParams.get_lProp("Division"));
            sMail = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_EMail", null, oParams.get_lProp("Division"));

            if (sName.bIsNullOrEmpty())
            {
                oclientinfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oclientinfo, "Bitte geben Sie einen Namen an."));
                return false;
            }
            if (sStreet.bIsNullOrEmpty())
            {
                oclientinfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oclientinfo, "Bitte geben Sie eine Straße an."));
                return false;
            }
            if (sPostalCode.bIsNullOrEmpty())
            {
                oclientinfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oclientinfo, "Bitte geben Sie eine PLZ an."));
                return false;
            }
            if (sCity.bIsNullOrEmpty())
            {
                oclientinfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oclientinfo, "Bitte geben Sie einen Ort an."));
                return false;
            }
            if (sPhoneNr.bIsNullOrEmpty())
            {
                oclientinfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oclientinfo, "Bitte geben Sie eine Telefonnummer an."));
                return false;
            }
            if (sMail.bIsNullOrEmpty())
            {
                oclientinfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oclientinfo, "Bitte geben Sie eine E-Mail-Adresse an."));
                return false;
            }

            //Nutzdaten
            oReturn.bAppend(@"<Nutzdaten>");
            
            oReturn.bAppend(@"<Anmeldungssteuern ");
            // Before 2021 the element has no xmlns and inherits the Elster root's default
            // namespace; from 2021 it declares the year namespace itself.
            if (lYear >= 2021)
            {
                oReturn.bAppend(@"xmlns=""http://finkonsens.de/elster/elsteranmeldung/ustva/v" + lYear + @""" version=""" + lYear + @""">");
            }
            else
            {
                oReturn.bAppend(@"art=""UStVA"" version=""" + sVersion + @""" >");
            }

            oReturn.bAppend(@"<DatenLieferant>");
            mbAddNode(oReturn, "Name", sName);
            mbAddNode(oReturn, "Strasse", sStreet);
            mbAddNode(oReturn, "PLZ", sPostalCode);
            mbAddNode(oReturn, "Ort", sCity);
            mbAddNode(oReturn, "Telefon", sPhoneNr);
            mbAddNode(oReturn, "Email", sMail);
            oReturn.bAppend(@"</DatenLieferant>");
            // Here Erstellungsdatum always follows DatenLieferant, whatever the year.
            mbAddNode(oReturn, "Erstellungsdatum", DateTime.Today.Year.ToString() + dorrador.Sys.Tools.StringFunctions.Right("0" + DateTime.Today.Month.ToString(), 2) + dorrador.Sys.Tools.StringFunctions.Right("0" + DateTime.Today.Day.ToString(), 2));
            oReturn.bAppend(@"<Steuerfall>");
            if (mbAddUmsatzsteuervoranmeldung(oclientinfo, oReturn, oParams) == false) return false;
            oReturn.bAppend(@"</Steuerfall>");
            oReturn.bAppend(@"</Anmeldungssteuern>");



            oReturn.bAppend(@"</Nutzdaten>");

            return true;
        }

        /// <summary>
        /// Writes the Umsatzsteuervoranmeldung block: year, period, tax number, flag fields and the
        /// Kz09 contact string. It adds one element for each position row that has an Elster code,
        /// then Kz83 summed from tax positions. It returns false only when the tax number check
        /// fails.
        /// </summary>
        private static bool mbAddUmsatzsteuervoranmeldung(dorrador.Sys.Data.ClientInfo oClientInfo, dorrador.Sys.Tools.FastString oReturn, dorrador.Sys.Tools.DynamicObject oParams)
        {
            string sVATID;
            string sKz22;
            string sKz26;
            string sKz29;
            string sKz10;
            string sUser;
            dorrador.Sys.Data.Recordset oRstPos;
            string sValue;
            decimal cKz83;

            int lRecordID;
            lRecordID = oParams.get_lProp("RecordID", 0);

            sVATID = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "VATDeclaration_VATID", null, oParams.get_lProp("Division"));
            sKz22 = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "VATDeclaration_Kz22", null, oParams.get_lProp("Division"));
            sKz26 = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "VATDeclaration_Kz26", null, oParams.get_lProp("Division"));
            sKz29 = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "VATDeclaration_Kz29", null, oParams.get_lProp("Division"));
            sKz10 = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "VATDeclaration_Kz10", null, oParams.get_lProp("Division"));

            sKz22 = oParams.get_sProp("Kz22", "");
            sKz26 = oParams.get_sProp("Kz26", "");
            sKz29 = oParams.get_sProp("Kz29", "");
            sKz10 = oParams.get_sProp("Kz10", "");


            // Kz09 joins, with "*" between them: producer ID, contact name (two parts with a
            // space), job description, phone, an empty field and client name. This gives a form
            // like "ID*First Last*Job*Phone**Client".
            sUser =
            //HerstellerID
            oParams.get_sProp("HerstellerID", "")

            + "*" + dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "VATDeclaration_TName", null, oParams.get_lProp("Division"))
                + " " + dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "VATDeclaration_TName2", null, oParams.get_lProp("Division")) +

            "*" + dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "VATDeclaration_JobDescription", null, oParams.get_lProp("Division")) +

            "*" + dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "VATDeclaration_PhoneNr", null, oParams.get_lProp("Division")) +

            "*" + "*" + dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "VATDeclaration_TClientName", null, oParams.get_lProp("Division"));

            // The tax number is checked before any output, so a bad number leaves the
            // Umsatzsteuervoranmeldung element unwritten.
            if (!mbCheckVATID(oClientInfo, sVATID, oParams)) return false;

            //UStVA
            oReturn.bAppend(@"<Umsatzsteuervoranmeldung>");

            //Jahr
            mbAddNode(oReturn, "Jahr", oParams.get_sProp("Year", ""));
            //Zeitraum
            mbAddNode(oReturn, "Zeitraum", oParams.get_sProp("Period", ""));
            //Steuernummer
            mbAddNode(oReturn, "Steuernummer", sVATID);

            // Each flag field is written as "1" only when its oParams value is "-1"; any other
            // value omits the element.
            if (sKz22 == "-1") mbAddNode(oReturn, "Kz22", "1");
            if (sKz29 == "-1") mbAddNode(oReturn, "Kz29", "1");
            if (sKz26 == "-1") mbAddNode(oReturn, "Kz26", "1");
            if (sKz10 == "-1") mbAddNode(oReturn, "Kz10", "1");

            mbAddNode(oReturn, "Kz09", sUser);

            //Zahllast
            oRstPos = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo
                , "p.Elster,lp.Amount,p.ElsterDecimals,p.IsTaxPos,p.ElsterVSt,p.OnlyInfo,p.VATShowOnly"
                , "tdVATDeclarationListPos lp INNER JOIN tdVATDeclarationPos p ON lp.VATPosNr = p.PosNr "
                , "ListID=" + lRecordID, "", "");

            cKz83 = 0;
            while (!oRstPos.EOF)
            {
                if ((oRstPos["Elster"].sValue).bIsNotNullOrEmpty())
                {
                    // Amounts are formatted with the position's decimals and then converted: dots
                    // are removed and the comma becomes a dot. A formatted "1.234,50" therefore
                    // turns into "1234.50".
                    sValue = dorrador.Sys.Tools.DataTypeFunctions.gsFormatNumber(oRstPos["Amount"].cValue, oRstPos["ElsterDecimals"].lValue);
                    sValue = dorrador.Sys.Tools.StringFunctions.Replace(sValue, ".", "", true);
                    sValue = dorrador.Sys.Tools.StringFunctions.Replace(sValue, ",", ".", true);
                    mbAddNode(oReturn, oRstPos["Elster"].sValue, sValue);
                }

                // Kz83 adds each tax position that is neither info-only nor show-only, subtracting
                // it when ElsterVSt is set. For example, 190.00 without the flag and 57.00 with it
                // give 133.00.
                if (oRstPos["IsTaxPos"].bValue && !oRstPos["OnlyInfo"].bValue && !oRstPos["VATShowOnly"].bValue)
                {
                    if (oRstPos["ElsterVSt"].bValue) cKz83 = cKz83 - oRstPos["Amount"].cValue;
                    else cKz83 = cKz83 + oRstPos["Amount"].cValue;
                }

                oRstPos.MoveNext();
            }

            // The total uses two decimals and the same separator conversion. It is written even
            // when no row counts, starting from zero.
            sValue = dorrador.Sys.Tools.DataTypeFunctions.gsFormatNumber(cKz83, 2);
            sValue = dorrador.Sys.Tools.StringFunctions.Replace(sValue, ".", "", true);
            sValue = dorrador.Sys.Tools.StringFunctions.Replace(sValue, ",", ".", true);
            mbAddNode(oReturn, "Kz83", sValue);

            oReturn.bAppend(@"</Umsatzsteuervoranmeldung>");

            return true;
        }

        /// <summary>
        /// Only the value is XML-encoded; the element name is written as given. Every element is
        /// followed by a CRLF, and the method always returns true.
        /// </summary>
        private static bool mbAddNode(dorrador.Sys.Tools.FastString oReturn, string sNodeName, string sNodeValue)
        {
            sNodeValue = dorrador.Sys.Xml.XmlFunctions.gsXMLEncode(sNodeValue);

            oReturn.bAppend(@"<" + sNodeName + ">");
            oReturn.bAppend(sNodeValue);
            oReturn.bAppend(@"</" + sNodeName + ">");
            oReturn.bAppend(dorrador.Sys.Tools.StringFunctions.vbCrLf());

            return true;
        }

        /// <summary>
        /// Loads the encryption certificate from a fixed file under the application path into
        /// oParams as "X509Certificate2". A load failure adds a translated message with the
        /// exception text and returns false.
        /// </summary>
        private static bool mbGetCertificate(dorrador.Sys.Data.ClientInfo oclientinfo, dorrador.Sys.Tools.DynamicObject oParams)
        {
            X509Certificate2 oCertificate = null;
            try
            {
                oCertificate = new X509Certificate2(oclientinfo.sAppPath + @"\ie50\accounting\VAT\VATDeclaration\Elster\Elster2Cry.b64.cer");
                oParams.set_Prop("X509Certificate2", oCertificate);
                if (oParams.get_oProp("X509Certificate2") is null)
                {
                    oclientinfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oclientinfo, "Es wurde kein Zertifikat gefunden."));
                    return false;
                }

                return true;
            }
            catch (System.Exception e)
            {
                oclientinfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oclientinfo, "Fehler bei dem Erzeugen des Verschlüsselungsschlüssel.") + dorrador.Sys.Tools.StringFunctions.vbCrLf() + e.Message);
                return false;
            }
        }

        /// <summary>
        /// Compresses the UTF-8 text with GZip when bWithCompression is set, wraps it in a PKCS#7 enveloped message for the
        /// stored certificate and replaces sValue with the Base64 of the encoded message. sValue is
        /// changed only on success.
        /// </summary>
        private static bool mbEncryptData(dorrador.Sys.Data.ClientInfo oclientinfo, dorrador.Sys.Tools.DynamicObject oParams, ref string sValue, bool bWithCompression)
        {
            try
            {
                // The certificate must already be in oParams, put there by mbGetCertificate. If it
                // is missing, the recipient setup throws and control lands in the catch.
                X509Certificate2 oCertificate = (X509Certificate2)oParams.get_oProp("X509Certificate2");
                byte[] bValue = System.Text.Encoding.UTF8.GetBytes(sValue);
                using (MemoryStream oMemoryStream = new MemoryStream())
                {
                    // The GZip stream is disposed before ToArray so that its final block reaches
                    // the memory stream; reading earlier would give a truncated archive.
                    using (GZipStream memStreamCompress = new GZipStream(oMemoryStream, CompressionMode.Compress))
                    {
                        memStreamCompress.Write(bValue, 0, bValue.Length);
                        memStreamCompress.Flush();
                    }
                    // Without compression the raw UTF-8 bytes are enveloped instead; the header
                    // uses this for the sender name.
                    byte[] byteContent = bWithCompression ? oMemoryStream.ToArray() : bValue;

                    ContentInfo infoContent = new ContentInfo(byteContent);
                    EnvelopedCms oEnvelopedCms = new EnvelopedCms(infoContent);
                    CmsRecipient oCmsRecipient = new CmsRecipient(oCertificate);

                    // Encrypt uses the certificate's public key, so only the holder of the
                    // matching private key can open the content. Encode gives the bytes that are
                    // sent as Base64.
                    oEnvelopedCms.Encrypt(oCmsRecipient);
                    
                    byte[] bEnvelopedCms = oEnvelopedCms.Encode();
                    sValue = System.Convert.ToBase64String(bEnvelopedCms);
                }

                return true;
            }
            catch (System.Exception e)
            {
                oclientinfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oclientinfo, "Fehler bei dem Verschlüsseln eines Wertes.") + dorrador.Sys.Tools.StringFunctions.vbCrLf() + e.Message);
                return false;
            }
        }

        private static bool mbDecryptData(dorrador.Sys.Data.ClientInfo oclientinfo, dorrador.Sys.Tools.DynamicObject oParams, ref string sValue, bool bWithCompression)
        {
            return false;
        }

        /// <summary>
        /// Records one ELSTER response for a VAT list: the ticket, return code and text from the
        /// TransferHeader go into a new tdElsterLog row with the current user and time. The full
        /// response XML and any error text are then stored as memos. It returns false without
        /// writing when the list ID is 0 or the XML is null, otherwise true.
        /// </summary>
        public static bool gbWriteElsterLog(dorrador.Sys.Data.ClientInfo oClientInfo, int lListID, dorrador.Sys.Xml.XmlDocument oXml)
        {
            string sSQL;
            int lLogID;

            string sErrorNumber = "";
            string sErrorNumber2 = "";
            string sError = "";
            string sError2 = "";
            string sTicket = "";
            
            if (lListID == 0 || oXml == null) return false;

            // Each value stays empty when its node is absent, so a response without a return code
            // is logged with an empty code.
            dorrador.Sys.Xml.XmlNode oNode = oXml.selectSingleNode("//*/Elster/TransferHeader/TransferTicket");
            if ((oNode != null)) sTicket = oNode.text;
            oNode = oXml.selectSingleNode("//*/Elster/TransferHeader/RC/Rueckgabe/Code");
            if ((oNode != null)) sErrorNumber = oNode.text;
            oNode = oXml.selectSingleNode("//*/Elster/TransferHeader/RC/Rueckgabe/Text");
            if ((oNode != null)) sError = oNode.text;

            if (sErrorNumber == "0")
            {
                // Datenteil dekodieren
                string sDaten = "";
                dorrador.Sys.Tools.DynamicObject oParams = new dorrador.Sys.Tools.DynamicObject();
                oNode = oXml.selectSingleNode("//*/Elster/DatenTeil");
                if ((oNode != null)) sDaten = oNode.text;

                if (sDaten.bIsNotNullOrEmpty())
                {
                    mbGetCertificate(oClientInfo, oParams);
                    mbDecryptData(oClientInfo, oParams, ref sDaten, true);
                }
            }

            // The log ID is taken from the record ID counter before the insert, so the memo
            // updates below can address the row by LogID.
            lLogID = dorrador.Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdElsterLog");

            // String values go through gsStr2Sql and the timestamp through gsDateTime2Sql to form
            // SQL literals; the two IDs are integers and are concatenated directly.
            sSQL = "INSERT INTO tdElsterLog (LogID,VATListID,UserName,LogDate,ErrorCode,ErrorCode2,Ticket) VALUES("
                + lLogID
                + "," + lListID
                + "," + dorrador.Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser)
                + ", " + dorrador.Sys.Data.DataTools.gsDateTime2Sql(DateTime.Now)
                + ", " + dorrador.Sys.Data.DataTools.gsStr2Sql(sErrorNumber)
                + ", " + dorrador.Sys.Data.DataTools.gsStr2Sql(sErrorNumber2)
                + ", " + dorrador.Sys.Data.DataTools.gsStr2Sql(sTicket)
                + ")";
            dorrador.Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSQL);

            // The whole response is kept in LogText; ErrorText is filled only when the response
            // carried a text.
            dorrador.Sys.Data.DataMethods2.gbUpdateMemo(oClientInfo, "tdElsterLog", "LogText", oXml.xml, "LogID=" + lLogID);
            if (sError.bIsNotNullOrEmpty()) dorrador.Sys.Data.DataMethods2.gbUpdateMemo(oClientInfo, "tdElsterLog", "ErrorText", sError, "LogID=" + lLogID); // Error Text
            if (sError2.bIsNotNullOrEmpty()) dorrador.Sys.Data.DataMethods2.gbUpdateMemo(oClientInfo, "tdElsterLog", "ErrorText", sError2, "LogID=" + lLogID); // Error 2 Text
            
            return true;
        }

        /// <summary>
        /// Checks the ELSTER tax number in order and stops at the first failure: it must be
        /// numeric, be 13 characters long, have "0" at position 5, and start with the division's
        /// finance office number. With office number 1234, "1234056789012" passes, while
        /// "1234156789012" fails the position-5 check.
        /// </summary>
        private static bool mbCheckVATID(dorrador.Sys.Data.ClientInfo oClientInfo, string sVATID, dorrador.Sys.Tools.DynamicObject oParams)
        {
            // Überprüfung, ob Steuernummer gültig ist
            if (!dorrador.Sys.Tools.DataTypeFunctions.IsNumeric(sVATID))
            {
                oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die ELSTER-Steuernummer darf keine Sonderzeichen oder Leerzeichen enthalten"));
                return false;
            }

            if (dorrador.Sys.Tools.StringFunctions.Len(sVATID) != 13)
            {
                oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die ELSTER-Steuernummer muss 13stellig sein"));
                return false;
            }

            if (dorrador.Sys.Tools.StringFunctions.Mid(sVATID, 5, 1) != "0")
            {
                oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die ELSTER-Steuernummer muss an der 5.Stelle eine 0 haben"));
                return false;
            }

            // Überprüfung, ob Steuernummer mit Finanzamtsnummer beginnt
            string sFinanceOfficeNumber = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "VATDeclaration_FinanceOfficeNumber", null, oParams.get_lProp("Division"));
            if (sFinanceOfficeNumber != dorrador.Sys.Tools.StringFunctions.Left(sVATID, 4))
            {
                oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die ELSTER-Steuernummer muss an den ersten 4 Stellen die Finanzamtsnummer enthalten"));
                return false;
            }

            return true;
        }
    }
}
