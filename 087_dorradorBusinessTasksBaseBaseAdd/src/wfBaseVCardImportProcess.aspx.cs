/*
 * Imports contacts from a stored vCard document into the temporary address import table for the
 * current user, and answers with a short text result. sResponseText passes the query-string
 * DocumentID and Encoding to msProcess. msProcess deletes the user's earlier import rows, reads
 * and decodes the document bytes, and cuts the text into BEGIN:VCARD/END:VCARD blocks with
 * maoGetCards, each of which becomes a VCard. moGetRowValues maps a VCard to column names and
 * ready-formatted SQL literals, msGetInsertQuery joins them into an INSERT, and each card is
 * inserted on its own, so one failing card only raises the error count. The nested VCard class
 * parses each property with a regular expression on first read and caches the result in its field.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Data;
using System.Net.Mail;
using System.Drawing;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Diagnostics;
using System.Text.RegularExpressions;

using dorrador.FrontendSystem.AspSystem;

using dorrador.Sys;
using DataTools = dorrador.Sys.Data.DataTools;
using dorrador.Sys.Data;
using StringFunctions = dorrador.Sys.Tools.StringFunctions;
using DataTypeFunctions = dorrador.Sys.Tools.DataTypeFunctions;
using DataMethods = dorrador.Sys.Data.DataMethods;
using DataMethods2 = dorrador.Sys.Data.DataMethods2;
using Extensions = dorrador.Sys.Data.Extensions;
using DocStorage = dorrador.Sys.Document.DocStorage;
using Dictionary = dorrador.Sys.Main.Dictionary;
using ClientValues = dorrador.Sys.Data.ClientValues;

namespace dorrador.BusinessTasks.Base.BaseAddressImport
{
    public partial class wfBaseVCardImportProcess : ProcessPage
    {
        #region Membervariablen
        /// <summary>
        /// Table used three ways in msProcess: the current user's rows are deleted from it, new
        /// primary keys are drawn for it, and the card rows are inserted into it.
        /// </summary>
        private const string wfTemporaryIimportTable = "tsTempAddressImport";
        #endregion
        #region Member

        /// <summary>
        /// Wraps the raw text of one card. Nothing is parsed in the constructor; each property runs
        /// its regex on first access and stores the result. A null field means "not parsed yet" and
        /// string.Empty means "parsed, not found", so a missing property is not searched again. The
        /// list properties are sorted by Pref, so entries marked PREF come first.
        /// </summary>
        private class VCard
        {
            #region Enums
            /// <summary>
            /// wfHome is the first member, so it is the default value of HomeWorkType. An email,
            /// phone or address whose line names neither HOME nor WORK therefore reads as wfHome,
            /// and a lookup for wfWork only finds entries that say WORK explicitly.
            /// </summary>
            public enum wfEnumHomeWorkType
            {
                wfHome,
                wfWork
            }

            /// <summary>
            /// wfVoice is the default value of PhoneType, so a TEL line that names no CELL, PAGER,
            /// MSG or FAX type counts as a voice number.
            /// </summary>
            public enum wfEnumPhoneType
            {
                wfVoice,
                wfFax,
                wfMessage,
                wfCell,
                wfPager
            }

            /// <summary>
            /// ParseEncoding turns an ENCODING parameter value into one of these members, and
            /// msGetFieldContents picks a decoder by it.
            /// </summary>
            public enum wfEnumVCardEncoding
            {
                wfQuotedPrintable,
                wfBase64,
                wfEscaped,
                wfUnknown
            }

            public enum wfEnumLabelType
            {
                wfDom,
                wfINTL,
                wfPostal,
                wfParcel
            }
            #endregion

            #region Membervariablen
            /// <summary>
            /// Card text as built by maoGetCards: trimmed lines, each ended by AppendLine. Several
            /// patterns rely on a "\n" before a property name.
            /// </summary>
            private string msCard;
            private string msFormattedName;
            private string msUrl;
            private string msTitle;
            private string msOrganizationName;
            private string msLanguage;
            private List<Email> oEmails;
            private List<Phone> oPhones;
            private List<Address> moAddresses;
            private Names moNames;
            private string msNote;
            /// <summary>
            /// Nullable so that "not parsed yet" (no value) is distinct from "parsed, no usable
            /// date" (DateTime.MinValue).
            /// </summary>
            DateTime? dtBirthday;
            /// <summary>
            /// Shared by the property regexes. Multiline lets ^ match at each line start.
            /// IgnorePatternWhitespace drops every literal space in a pattern, so the spaces in the
            /// patterns below are layout only; a real space would have to be escaped, and a # would
            /// start a pattern comment.
            /// </summary>
            private readonly RegexOptions mRegexOptions = RegexOptions.IgnoreCase | RegexOptions.Multiline | RegexOptions.IgnorePatternWhitespace;
            #endregion

            #region Konstruktoren
            /// <summary>
            /// Stores the text only; the cost of parsing is paid property by property on first
            /// read.
            /// </summary>
            public VCard(string sCard)
            {
                msCard = sCard;
            }
            #endregion

            #region Properties
            public string FormattedName
            {
                get
                {
                    if (msFormattedName == null)
                    {
                        // Because pattern spaces are ignored, this requires "FN:" directly, so a
                        // line such as "FN;CHARSET=...:value" does not match and the property
                        // becomes empty.
                        Regex regex = new Regex("(?<sElement>(FN))   (:(?<sFN>[^\\n\\r]*))", mRegexOptions);
                        Match match = regex.Match(msCard);
                        if (match.Success)
                            msFormattedName = match.Groups["sFN"].Value.Trim();
                        else
                            msFormattedName = string.Empty;
                    }

                    return msFormattedName;
                }
            }

            public string Url
            {
                get
                {
                    if (msUrl == null)
                    {
                        // ([^:]*)* skips any parameters up to the first colon, and the value then
                        // runs to the end of the line. A value that itself contains colons is
                        // therefore kept whole, e.g. "URL;TYPE=WORK:<scheme>:<rest>" yields
                        // "<scheme>:<rest>".
                        Regex regex = new Regex("(?<sElement>(URL)) ([^:]*)*  (:(?<sURL>[^\\n\\r]*))", mRegexOptions);
                        Match match = regex.Match(msCard);
                        if (match.Success)
                            msUrl = match.Groups["sURL"].Value.Trim();
                        else
                            msUrl = string.Empty;
                    }

                    return msUrl;
                }
            }

            /// <summary>
            /// Zulässig für allgemeine Beschriftung (zB Mr.)
            /// </summary>
            public string Title
            {
                get
                {
                    if (msTitle == null)
                    {
                        // Like FN, this only matches "TITLE:" with no parameters between name and
                        // colon; otherwise the title is empty.
                        Regex regex = new Regex("(?<sElement>(TITLE))   (:(?<sTitle>[^\\n\\r]*))", mRegexOptions);
                        Match match = regex.Match(msCard);
                        if (match.Success)
                            msTitle = match.Groups["sTitle"].Value.Trim();
                        else
                            msTitle = string.Empty;
                    }

                    return msTitle;
                }
            }

            public string OrganizationName
            {
                get
                {
                    if (msOrganizationName == null)
                    {
                        // Organizations namen : Companyname or person's name
                        // Name des Unternehmens oder des Arbeitgebers.
                        Regex regex = new Regex("^(?<sElement>(ORG))  (;TYPE=(?<sAttr>([^:\\n\\r]*)))* (;CHARSET=(?<sCharset>([^:\\n\\r]*)))* ([^:\\n\\r]*)* (:(?<sORG>[^\\n\\r]*))", mRegexOptions);
                        // Anchored with ^ so ORG must start a line. TrimEnd below strips only
                        // trailing semicolons and spaces, so "ORG:Example Ltd;Sales;" becomes
                        // "Example Ltd;Sales" and inner unit separators stay.
                        Match match = regex.Match(msCard);

                        if (match.Success)
                            msOrganizationName = match.Groups["sORG"].Value.TrimEnd("; ".ToCharArray());
                        else
                            msOrganizationName = string.Empty;
                    }

                    return msOrganizationName;
                }
            }

            public string Language
            {
                get
                {
                    if (msLanguage == null)
                    {
                        // Language name
                        // Kontakt-Sprache : de-DE / de / fr-CH

                        Regex regex = new Regex("(?<sElement>(LANG)) (;[^:]*)* (:(?<sLANG>[^\\n\\r]*))", mRegexOptions);
                        // Any parameters are skipped, and the first LANG line's value is kept
                        // trimmed; msGetLanguage later maps it to a language ID.
                        Match match = regex.Match(msCard);

                        if (match.Success)
                            msLanguage = match.Groups["sLANG"].Value.Trim();
                        else
                            msLanguage = string.Empty;
                    }

                    return msLanguage;
                }
            }

            public List<Email> Emails
            {
                get
                {
                    if (oEmails == null)
                    {
                        oEmails = new List<Email>();

                        // Email address
                        // E-Mail-Adresse im Internet 
                        // EMAIL:USER@DOMAIN

                        Regex regex = new Regex("((?<sElement>(EMAIL)) (;*(?<sAttr>(HOME|WORK)))*  (;(?<sPref>(PREF)))* (;[^:]*)*  (:(?<sValue>[^\\n\\r]*)))", mRegexOptions);
                        // Each EMAIL line yields one match. HOME/WORK written as bare parameters
                        // land in sAttr and PREF in sPref; other forms such as TYPE=... are left
                        // for the fallback parsing below. Only the last capture of a repeated
                        // group is kept, so "EMAIL;HOME;WORK:..." reads as WORK.
                        MatchCollection matches = regex.Matches(msCard);

                        if (matches.Count > 0)
                        {
                            Match match;
                            string sAttr;

                            for (int iIndex = 0; iIndex <= matches.Count - 1; iIndex++)
                            {
                                match = matches[iIndex];
                                Email oEmail = new Email();
                                oEmail.Address = match.Groups["sValue"].Value.Trim();
                                // Lines with an empty value are dropped entirely, so Emails never
                                // holds a blank address.
                                if (!string.IsNullOrEmpty(oEmail.Address))
                                {
                                    // 1 sorts before the default Pref of 99, which is what moves
                                    // preferred addresses to the front.
                                    if (match.Groups["sPref"].Value == "PREF") oEmail.Pref = 1;
                                    if (match.Groups["sAttr"].Success)
                                    {
                                        sAttr = match.Groups["sAttr"].Value;
                                        if (sAttr == "HOME")
                                            oEmail.HomeWorkType = wfEnumHomeWorkType.wfHome;
                                        else if (sAttr == "WORK")
                                            oEmail.HomeWorkType = wfEnumHomeWorkType.wfWork;
                                    }
                                    else
                                    {
                                        // Fallback for lines like
                                        // EMAIL;TYPE="INTERNET,WORK,PREF":<address>. The text
                                        // before the last colon is cut out and its first five
                                        // characters (EMAIL) are dropped, giving
                                        // ;TYPE="INTERNET,WORK,PREF". Splitting on ; and = gives
                                        // the value, which is upper-cased and stripped of quotes;
                                        // splitting that on commas gives INTERNET, WORK and PREF.
                                        // This example ends as wfWork with Pref 1.
                                        string sLine = StringFunctions.Trim(match.Value);
                                        int iPosEqual = sLine.LastIndexOf(":");
                                        sLine = StringFunctions.Left(sLine, iPosEqual).Substring(5);
                                        string[] sSet = StringFunctions.Split(sLine, ";");
                                        foreach (string sAttValue in sSet)
                                        {
                                            string[] sValue = StringFunctions.Split(sAttValue, "=");
                                            if (sValue.Length == 2)
                                            {
                                                sAttr = sValue[1].ToUpper().Trim(new char[] { '"' });
                                                sValue = StringFunctions.Split(sAttr, ",");
                                                foreach (string sAttVal in sValue)
                                                {
                                                    sAttr = sAttVal.Trim();
                                                    if (sAttr == "HOME")
                                                        oEmail.HomeWorkType = wfEnumHomeWorkType.wfHome;
                                                    else if (sAttr == "WORK")
                                                        oEmail.HomeWorkType = wfEnumHomeWorkType.wfWork;
                                                    else if (sAttr == "PREF")
                                                        oEmail.Pref = 1;
                                                }
                                            }
                                        }
                                    }
                                    oEmails.Add(oEmail);
                                }
                            }
                        }

                        // Präférenzierte Adressen zuerst erfassen
                        oEmails.Sort(
                            delegate (Email x, Email y)
                            {
                                // Ascending by Pref puts PREF entries (1) before the rest (99).
                                // List.Sort is not stable, so entries with equal Pref need not
                                // keep their file order.
                                return x.Pref.CompareTo(y.Pref);
                            }
                        );
                    }

                    return oEmails;
                }
            }

            public List<Phone> Phones
            {
                get
                {
                    if (oPhones == null)
                    {
                        oPhones = new List<Phone>();

                        // Telephonnr.
                        // TEL;HOME;WORK;VOICE;FAX;MSG;CELL;PAGER;PREF:<Nummer>

                        Regex regex = new Regex("(\\n(?<sElement>(TEL)) (;*(?<sAttr>(HOME|WORK)))* (;(?<sType>(CELL|PAGER|MSG|FAX)))*  (;(?<sPref>(PREF)))* (;[^:]*)*  (:(?<sValue>[^\\n\\r]*)))", mRegexOptions);
                        // The leading \n ties TEL to a line start and is part of match.Value,
                        // which is why the fallback below trims before it drops three characters.
                        // Bare HOME/WORK go to sAttr and bare CELL/PAGER/MSG/FAX to sType; e.g.
                        // "TEL;WORK;FAX:..." gives a work fax, "TEL;HOME:..." a home voice number.
                        MatchCollection matches = regex.Matches(msCard);

                        if (matches.Count > 0)
                        {
                            Match match;
                            string sAttr;

                            for (int iIndex = 0; iIndex <= matches.Count - 1; iIndex++)
                            {
                                Phone oPhone = new Phone();
                                match = matches[iIndex];
                                // Only trailing semicolons and spaces are removed; the number is
                                // not otherwise normalised.
                                oPhone.Number = match.Groups["sValue"].Value.TrimEnd("; ".ToCharArray());

                                if (!string.IsNullOrEmpty(oPhone.Number))
                                {
                                    if (match.Groups["sPref"].Value == "PREF") oPhone.Pref = 1;
                                    // If either bare group matched, sType alone decides the phone
                                    // type, and no sType means voice. TYPE=... parameters are only
                                    // read when neither group matched.
                                    if (match.Groups["sAttr"].Success || match.Groups["sType"].Success)
                                    {
                                        sAttr = match.Groups["sAttr"].Value;
                                        if (sAttr == "HOME")
                                            oPhone.HomeWorkType = wfEnumHomeWorkType.wfHome;
                                        else if (sAttr == "WORK")
                                            oPhone.HomeWorkType = wfEnumHomeWorkType.wfWork;

                                        sAttr = match.Groups["sType"].Value;
                                        if (sAttr == "CELL")
                                            oPhone.PhoneType = wfEnumPhoneType.wfCell;
                                        else if (sAttr == "PAGER")
                                            oPhone.PhoneType = wfEnumPhoneType.wfPager;
                                        else if (sAttr == "MSG")
                                            oPhone.PhoneType = wfEnumPhoneType.wfMessage;
                                        else if (sAttr == "FAX")
                                            oPhone.PhoneType = wfEnumPhoneType.wfFax;
                                        else
                                            oPhone.PhoneType = wfEnumPhoneType.wfVoice;
                                    }
                                    else
                                    {
                                        // Same fallback as for emails. After trimming off the
                                        // leading newline, Substring(3) drops TEL, so
                                        // "TEL;TYPE=CELL,PREF:<number>" is read as a preferred
                                        // cell phone.
                                        string sLine = StringFunctions.Trim(match.Value);
                                        int iPosEqual = sLine.LastIndexOf(":");
                                        sLine = StringFunctions.Left(sLine, iPosEqual).Substring(3);
                                        string[] sSet = StringFunctions.Split(sLine, ";");
                                        foreach (string sAttValue in sSet)
                                        {
                                            string[] sValue = StringFunctions.Split(sAttValue, "=");
                                            if (sValue.Length == 2)
                                            {
                                                sAttr = sValue[1].ToUpper().Trim(new char[] { '"' });
                                                sValue = StringFunctions.Split(sAttr, ",");
                                                foreach (string sAttVal in sValue)
                                                {
                                                    sAttr = sAttVal.Trim();
                                                    if (sAttr == "HOME")
                                                        oPhone.HomeWorkType = wfEnumHomeWorkType.wfHome;
                                                    else if (sAttr == "WORK")
                                                        oPhone.HomeWorkType = wfEnumHomeWorkType.wfWork;
                                                    else if (sAttr == "CELL")
                                                        oPhone.PhoneType = wfEnumPhoneType.wfCell;
                                                    else if (sAttr == "PAGER")
                                                        oPhone.PhoneType = wfEnumPhoneType.wfPager;
                                                    else if (sAttr == "MSG")
                                                        oPhone.PhoneType = wfEnumPhoneType.wfMessage;
                                                    else if (sAttr == "FAX")
                                                        oPhone.PhoneType = wfEnumPhoneType.wfFax;
                                                    else if (sAttr == "PREF")
                                                        oPhone.Pref = 1;
                                                }
                                            }
                                        }
                                    }
                                    oPhones.Add(oPhone);
                                }
                            }
                        }

                        // Präférenzierte Telefonnummern zuerst erfassen
                        oPhones.Sort(
                            delegate (Phone x, Phone y)
                            {
                                // Preferred numbers first; the msGetPreferred* helpers take the
                                // first entry of a type, so a PREF number wins over earlier
                                // non-preferred ones.
                                return x.Pref.CompareTo(y.Pref);
                            }
                        );
                    }

                    return oPhones;
                }
            }

            public List<Address> Addresses
            {
                get
                {
                    if (moAddresses == null)
                    {
                        moAddresses = new List<Address>();

                        // Adressen
                        // ADR;HOME;CHARSET=...;ENCODING=QUOTED-PRINTABLE:<Postfach>;<Zusatz>;<Straße>;<Ort>;<Region>;<PLZ>;<Land>

                        Regex regex = new Regex("(\\n(?<sElement>(ADR)))(;TYPE=(?<sAttr>([^:]*)))* (;*(?<sAttr>(HOME|WORK)))*(;(?<sPref>(PREF)))* (;CHARSET=(?<sCharset>([^:]*)))* ([^:]*)* (:(?<sPo>([^;]*))) (;(?<sBlock>([^;]*)))  (;(?<sStreet>([^;]*))) (;(?<sCity>([^;]*))) (;(?<sRegion>([^;]*))) (;(?<sPostcode>([^;]*)))(;(?<sNation>[^\\n\\r]*)) ", mRegexOptions);
                        // ADR must start a line. The value must have all seven semicolon-separated
                        // parts (PO box, extended address, street, city, region, postal code,
                        // country); a line with fewer semicolons does not match and is skipped.
                        // "(;TYPE=...)" shares the sAttr name with the bare HOME/WORK group and
                        // takes everything up to the colon, e.g. "WORK,PREF".
                        MatchCollection matches = regex.Matches(msCard);

                        if (matches.Count > 0)
                        {
                            Match match;
                            string sAttr;

                            for (int iIndex = 0; iIndex <= matches.Count - 1; iIndex++)
                            {
                                Address oAddress = new Address();
                                match = matches[iIndex];

                                // CharSet is recorded, but every call below passes string.Empty as
                                // the encoding, which ParseEncoding maps to wfUnknown, so each
                                // part is returned as it stands. Only the PO box is left
                                // untrimmed.
                                oAddress.CharSet = match.Groups["sCharset"].Value;

                                oAddress.PostOfficeBox = msGetFieldContents(match.Groups["sPo"].Value, oAddress.CharSet, string.Empty);
                                oAddress.ExtendedAddress = msGetFieldContents(match.Groups["sBlock"].Value.Trim(), oAddress.CharSet, string.Empty);
                                oAddress.Street = msGetFieldContents(match.Groups["sStreet"].Value.Trim(), oAddress.CharSet, string.Empty);
                                oAddress.Locality = msGetFieldContents(match.Groups["sCity"].Value.Trim(), oAddress.CharSet, string.Empty);
                                oAddress.Region = msGetFieldContents(match.Groups["sRegion"].Value.Trim(), oAddress.CharSet, string.Empty);
                                oAddress.PostalCode = msGetFieldContents(match.Groups["sPostcode"].Value.Trim(), oAddress.CharSet, string.Empty);
                                oAddress.Country = msGetFieldContents(match.Groups["sNation"].Value.Trim(), oAddress.CharSet, string.Empty);

                                // Upper-cased, so the checks here ignore case. PREF counts
                                // anywhere in the type list, but only the first listed type
                                // decides HOME/WORK: "TYPE=WORK,PREF" gives wfWork, while
                                // "TYPE=PREF,WORK" keeps the default wfHome.
                                sAttr = match.Groups["sAttr"].Value.ToUpper();
                                if (match.Groups["sPref"].Value == "PREF" || sAttr.Contains("PREF")) oAddress.Pref = 1;
                                if (sAttr.StartsWith("HOME"))
                                    oAddress.HomeWorkType = wfEnumHomeWorkType.wfHome;
                                else if (sAttr.StartsWith("WORK"))
                                    oAddress.HomeWorkType = wfEnumHomeWorkType.wfWork;

                                moAddresses.Add(oAddress);
                            }
                        }

                        // Präférenzierte Adressen zuerst erfassen
                        moAddresses.Sort(
                            delegate (Address x, Address y)
                            {
                                return x.Pref.CompareTo(y.Pref);
                            }
                        );
                    }

                    return moAddresses;
                }
            }

            public Names Name
            {
                get
                {
                    if (moNames == null)
                    {
                        moNames = new Names();

                        //Namen
                        //N;CHARSET=...:<Nachname>;<Vorname>;<Weitere>;<Präfix>;<Suffix>

                        Regex regex = new Regex("(\\n(?<sElement>(N))) (;CHARSET=(?<sCharset>([^:]*)))* ([^:]*)* (:*(?<sNames>[^\\n\\r]*))", mRegexOptions);
                        // Only the first match is used. The value is split on ; into surname,
                        // given name, middle name, prefix and suffix, in that order.
                        Match match = regex.Match(msCard);
                        if (match.Success)
                        {
                            string[] sNames = StringFunctions.Split(match.Groups["sNames"].Value, ";");

                            // Pads or cuts the array to exactly five entries. "N:Doe;Jane" yields
                            // two parts, so MiddleName, Prefix and Suffix are set to null, not
                            // left empty; callers test them with string.IsNullOrEmpty. Parts past
                            // the fifth are discarded.
                            Array.Resize(ref sNames, 5);

                            moNames.Surname = sNames[0];
                            moNames.GivenName = sNames[1];
                            moNames.MiddleName = sNames[2];
                            moNames.Prefix = sNames[3];
                            moNames.Suffix = sNames[4];
                        }
                    }
                    return moNames;
                }
            }

            public string Note
            {
                get
                {
                    if (msNote == null)
                    {
                        //Notiz (2003: wird mehrzeilig quoted-printable gespeichert; codiert mehrzeilige Einträge)
                        //NOTE: ENCODING=QUOTED-PRINTABLE:irgendwas anderes tolles so hier=
                        //der lange * text bla; bla tralalal
                        //NOTE:irgendwas anderes tolles so hier=3Dder dritte bla; bla tralalal

                        Regex regex = new Regex("((?<sElement>(NOTE)) (;*(?<sAttr>(ENCODING=QUOTED-PRINTABLE)))*  ([^:]*)*  (:(?<sValue> (([^\\n\\r]*=[\\n\\r]+)*[^\\n\\r]*[^=][\\n\\r]*) )))", mRegexOptions);
                        // The value group takes every line that ends in "=" (a quoted-printable
                        // soft break) plus the following line, so a wrapped note is captured
                        // across lines.
                        Match match = regex.Match(msCard);

                        if (match.Success)
                        {
                            msNote = match.Groups["sValue"].Value;
                            // Soft breaks are removed first; since card lines were joined with
                            // Environment.NewLine, "=" + Environment.NewLine is exactly what a
                            // soft break looks like here. Only =0D=0A and =3D are decoded; other
                            // =XX sequences stay as they are.
                            msNote = msNote.Replace("=" + Environment.NewLine, "");
                            msNote = msNote.Replace("=0D=0A", Environment.NewLine);
                            // Done last so that a decoded "=" cannot form a new "=0D=0A" that the
                            // previous step would turn into a line break: "=3D0D=0A" ends as the
                            // text "=0D=0A".
                            msNote = msNote.Replace("=3D", "=");
                        }
                        else
                            msNote = string.Empty;
                    }
                    return msNote;
                }
            }

            public DateTime Birthday
            {
                get
                {
                    if (!dtBirthday.HasValue)
                    {
                        // Set before matching, so a card with no BDAY, or an unreadable one, is
                        // not parsed again on later reads.
                        dtBirthday = DateTime.MinValue;
                        Regex regex = new Regex("(?<sElement>(BDAY)) (;VALUE=(?<sAttr>(DATE|TEXT)))*  (:(?<sBDAY>[^\\n\\r]*))", mRegexOptions);
                        Match match = regex.Match(msCard);

                        //Geburtstag
                        //BDAY;VALUE=DATE:20060101
                        //BDAY:bestätigt am 20060101
                        if (match.Success)
                        {
                            DateTime dtDate = DataTypeFunctions.gdtCDate(dtBirthday);
                            string[] sFormats = { "yyyyMMdd", "yyMMdd", "yyyy-MM-dd" };
                            // Accepts eight digits (yyyyMMdd), six digits (yyMMdd) or the dashed
                            // form, parsed with the current culture. If parsing fails,
                            // TryParseExact sets dtDate to default(DateTime), so Birthday then
                            // reads as DateTime.MinValue; text values such as "BDAY:unknown" end
                            // there.
                            DateTime.TryParseExact(match.Groups["sBDAY"].Value, sFormats, null, System.Globalization.DateTimeStyles.AllowWhiteSpaces, out dtDate);
                            dtBirthday = dtDate;
                        }
                    }

                    return DataTypeFunctions.gdtCDate(dtBirthday);
                }
            }
            #endregion

            #region Methoden
            /// <summary>
            /// Decodes one field by its encoding name. Quoted-printable uses the given charset and
            /// falls back to UTF-8 when Encoding.GetEncoding rejects the name, e.g. an empty
            /// charset. Base64 is read as UTF-8 bytes. Any other or empty name returns the content
            /// unchanged.
            /// </summary>
            private string msGetFieldContents(string sContent, string sCharSet, string sEncoding)
            {
                wfEnumVCardEncoding wfEncoding = ParseEncoding(sEncoding);

                switch (wfEncoding)
                {
                    case wfEnumVCardEncoding.wfQuotedPrintable:
                        Encoding enc;
                        try
                        {
                            enc = Encoding.GetEncoding(sCharSet);
                        }
                        catch
                        {
                            enc = new UTF8Encoding();
                        }
                        return msDecodeQuotedPrintable(sContent, enc);
                    case wfEnumVCardEncoding.wfBase64:
                        return msDecodeBase64(sContent);
                    default:
                        return sContent;
                }
            }

            /// <summary>
            /// Turns each run of =XX triplets into bytes and decodes the whole run with enc, so a
            /// character spread over several bytes comes out as one character. For example, "a=3Db"
            /// has the run "=3D", giving one byte and the result "a=b".
            /// </summary>
            private string msDecodeQuotedPrintable(string sContent, Encoding enc)
            {
                string sNew = sContent;

                // The character class allows any capital letter, not only hex digits; such a run
                // makes byte.Parse throw, which the catch below handles.
                Regex regex = new Regex("(=[0-9A-Z]{2}){1,}", RegexOptions.Multiline);
                MatchCollection matches = regex.Matches(sContent);

                foreach (Match match in matches)
                {
                    try
                    {
                        // A run's length is always a multiple of three, so this is length/3 bytes:
                        // "=3D=3D" is 6 characters and gives 2 bytes.
                        byte[] bytearray = new Byte[Convert.ToInt32((double)match.Groups[0].Value.Length / 3) - 1 + 1];
                        for (int i = 0; i <= Convert.ToInt32((double)match.Groups[0].Value.Length / 3) - 1; i++)
                            bytearray[i] = byte.Parse(match.Groups[0].Value.Substring(i * 3 + 1, 2), System.Globalization.NumberStyles.AllowHexSpecifier);

                        char[] vSign = enc.GetChars(bytearray);
                        // String.Replace changes every occurrence of the run at once, so a
                        // repeated run is fully handled by its first match.
                        sNew = sNew.Replace(match.Groups[0].Value, new string(vSign));
                    }
                    catch
                    {
                        // Any failure throws away all replacements made so far and returns the
                        // original content, apart from the clean-up below.
                        sNew = sContent;
                        break;
                    }
                }
                // Removes "?=" and the vbCr()+vbLf() pair from the result in every case, including
                // after a failed decode.
                sNew = sNew.Replace("?=", "").Replace((StringFunctions.vbCr() + StringFunctions.vbLf()), "");

                return sNew;
            }

            /// <summary>
            /// Decodes =XX escapes one at a time, turning each hex value straight into a char code
            /// with no Encoding, so a multi-byte UTF-8 sequence becomes several single characters.
            /// For example, "a=3Db" gives "a", "=" and "b", which is "a=b".
            /// </summary>
            private string msDecodeQuotedPrintableString(string sContent)
            {
                StringBuilder sb = new StringBuilder();
                int lastpos = 0;
                Regex r = new Regex("=(?<hexchars>[0-9a-fA-F]{2,2})", RegexOptions.IgnoreCase);
                MatchCollection mc = r.Matches(sContent);
                for (int mi = 0; mi <= mc.Count - 1; mi++)
                {
                    Match m = mc[mi];
                    string sHex = m.Groups["hexchars"].Value;
                    // The hexchars group only accepts two hex digits, so this conversion cannot
                    // fail.
                    int iHex = Convert.ToInt32(sHex, 16);
                    char ichar = (char)iHex;
                    if (m.Index > 0)
                        sb.Append(sContent.Substring(lastpos, m.Index - lastpos));
                    sb.Append(ichar);
                    // Skips the three characters of the escape; the text after the last escape is
                    // appended after the loop.
                    lastpos = m.Index + 3;
                }
                if (lastpos < sContent.Length)
                    sb.Append(sContent.Substring(lastpos));
                // Soft breaks are removed after decoding.
                return System.Text.RegularExpressions.Regex.Replace(sb.ToString(), "=" + StringFunctions.vbCr() + StringFunctions.vbLf(), "");
            }

            /// <summary>
            /// Convert.FromBase64String throws FormatException on text that is not valid Base64; it
            /// is not caught here.
            /// </summary>
            private string msDecodeBase64(string sContent)
            {
                //Bytearray is base64 encoded
                byte[] base64Bytes = Convert.FromBase64String(sContent);
                return UTF8Encoding.UTF8.GetString(base64Bytes);
            }

            /// <summary>
            /// HttpUtility.UrlDecode turns %XX sequences into characters and "+" into a space.
            /// </summary>
            private string msDecodeEscaped(string sContent)
            {
                return HttpUtility.UrlDecode(sContent);
            }

            /// <summary>
            /// Matching ignores case. "B" and "BASE64" mean Base64 and "QUOTED-PRINTABLE" means
            /// quoted-printable; null, empty or any other name gives wfUnknown.
            /// </summary>
            private wfEnumVCardEncoding ParseEncoding(string sName)
            {
                if (string.IsNullOrEmpty(sName)) return wfEnumVCardEncoding.wfUnknown;
                switch (sName.ToUpper())
                {
                    case "B":
                    case "BASE64":
                        return wfEnumVCardEncoding.wfBase64;
                    case "QUOTED-PRINTABLE":
                        return wfEnumVCardEncoding.wfQuotedPrintable;
                    default:
                        return wfEnumVCardEncoding.wfUnknown;
                }
            }
            #endregion

            #region Subklassen
            /// <summary>
            /// Pref defaults to 99, and the parser sets 1 for PREF, so the ascending sort in Phones
            /// puts preferred numbers first. HomeWorkType and PhoneType start as wfHome and
            /// wfVoice.
            /// </summary>
            public class Phone
            {
                #region Membervariablen
                public wfEnumHomeWorkType HomeWorkType { get; set; }
                public wfEnumPhoneType PhoneType { get; set; }
                public string Number { get; set; } = string.Empty;
                public int Pref { get; set; } = 99;
                #endregion
            }

            /// <summary>
            /// Same Pref rule as Phone: 99 by default, 1 when the EMAIL line carries PREF.
            /// </summary>
            public class Email
            {
                #region Membervariablen
                public wfEnumHomeWorkType HomeWorkType { get; set; }
                public string Address { get; set; } = string.Empty;
                public int Pref { get; set; } = 99;
                #endregion
            }

            /// <summary>
            /// All text parts default to empty strings. Pref follows the same 99/1 rule, and
            /// CharSet holds the CHARSET parameter of the ADR line.
            /// </summary>
            public class Address
            {
                #region Membervariablen
                public wfEnumHomeWorkType HomeWorkType { get; set; }
                public string PostOfficeBox { get; set; } = string.Empty;
                public string ExtendedAddress { get; set; } = string.Empty;
                public string Street { get; set; } = string.Empty;
                public string Locality { get; set; } = string.Empty;
                public string Region { get; set; } = string.Empty;
                public string PostalCode { get; set; } = string.Empty;
                public string Country { get; set; } = string.Empty;
                public int Pref { get; set; } = 99;
                public string CharSet { get; set; } = string.Empty;
                #endregion
            }

            /// <summary>
            /// Defaults are empty strings, but the Name property may replace missing parts with
            /// null (see Array.Resize there).
            /// </summary>
            public class Names
            {
                #region Membervariablen
                public string Surname { get; set; } = string.Empty;
                public string GivenName { get; set; } = string.Empty;
                public string MiddleName { get; set; } = string.Empty;
                public string Prefix { get; set; } = string.Empty;
                public string Suffix { get; set; } = string.Empty;
                public string CharSet { get; set; } = string.Empty;
                #endregion
            }

            public class Label
            {
                #region Membervariablen
                public wfEnumLabelType LabelType { get; set; }
                public string Address { get; set; } = string.Empty;
                public string CharSet { get; set; } = string.Empty;
                #endregion
            }
            #endregion
        }
        #endregion

        #region ON_INIT
        private void Page_Init(object sender, System.EventArgs e)
        {
            InitializeComponent();
        }

        #region Web Form Designer generated code
        /// <summary>
        /// Designer-Unterstützung -- Ändern Sie nicht die folgende Methode
        /// mit dem Code-Editor.
        /// </summary>
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
        }
        #endregion

        #endregion

        #region ON_PRERENDER
        #endregion

        /// <summary>
        /// The page's answer: the import of the stored vCard file (query DocumentID, Encoding).
        /// </summary>
        public override string sResponseText(ClientInfo oClientInfo, string sClientID, ref wfEnumContentTypes lContentType)
        {
            // A missing Encoding parameter becomes "", which mGetEncoding cannot resolve by name,
            // so such a file is read as UTF-16 little endian. A missing or non-numeric DocumentID
            // is passed on as whatever glCInt returns.
            lContentType = wfEnumContentTypes.wfContentTypeText;
            return msProcess(oClientInfo, DataTypeFunctions.glCInt(Request.QueryString["DocumentID"]), Request.QueryString["Encoding"] ?? "");
        }

        #region ON_EVENT
        #endregion

        #region PUBLIC_METHOD
        /// <summary>
        /// Builds one import row as column name to SQL literal text. Every value goes through
        /// gs2Sql or is a quoted literal, because msGetInsertQuery copies the values verbatim. A
        /// new primary key is drawn for every card before its insert is tried.
        /// </summary>
        private static Dictionary<string, string> moGetRowValues(ClientInfo oClientInfo, VCard oVCard)
        {
            int iPrimKey = RecordID.glGetNextRecordID(oClientInfo, wfTemporaryIimportTable);
            Dictionary<string, string> oValues = new Dictionary<string, string>();

            oValues["ImportPosID"] = iPrimKey.gs2Sql();
            oValues["ImportUserInitials"] = oClientInfo.oClientProperties.sCurrentUser.gs2Sql();

            // Already a complete quoted SQL string literal, so it needs no gs2Sql.
            oValues["CustomerNumber"] = "'automatische Vergabe'";

            // Without an organization the name is put together as "Prefix Surname, GivenName". For
            // example, N:Doe;Jane;;Dr.; gives "Dr. Doe, Jane", and a card with only a given name
            // gives "Jane".
            string sCustomerName = oVCard.OrganizationName;
            if (string.IsNullOrEmpty(sCustomerName))
            {
                if (!string.IsNullOrEmpty(oVCard.Name.Prefix)) sCustomerName = oVCard.Name.Prefix + " ";
                if (!string.IsNullOrEmpty(oVCard.Name.Surname)) sCustomerName += oVCard.Name.Surname;
                if (!string.IsNullOrEmpty(oVCard.Name.GivenName))
                {
                    if (!string.IsNullOrEmpty(sCustomerName)) sCustomerName += ", ";
                    sCustomerName += oVCard.Name.GivenName;
                }
            }
            // Name1 is only written when some name was found; Name2 always comes from FN.
            if (!string.IsNullOrEmpty(sCustomerName)) oValues["Name1"] = sCustomerName.gs2Sql(50);
            if (!string.IsNullOrEmpty(oVCard.FormattedName)) oValues["Name2"] = oVCard.FormattedName.gs2Sql(50);

            string sLanguage = msGetLanguage(oClientInfo, oVCard.Language);
            oValues["Language"] = sLanguage.gs2Sql();
            if (!string.IsNullOrEmpty(oVCard.Name.GivenName))
                oValues["FirstName"] = oVCard.Name.GivenName.gs2Sql(50);

            if (!string.IsNullOrEmpty(oVCard.Name.Surname))
                oValues["LastName"] = oVCard.Name.Surname.gs2Sql(50);

            if (!string.IsNullOrEmpty(oVCard.Name.Prefix))
                oValues["AddrTitle"] = oVCard.Name.Prefix.gs2Sql(30);

            if (!string.IsNullOrEmpty(oVCard.Url))
                oValues["Homepage"] = oVCard.Url.gs2Sql(255);

            if (oVCard.Addresses.Count > 0)
            {
                // Prefers the first WORK address in Pref order. Failing that, it takes the first
                // address overall, which after sorting is a preferred one if any exists.
                VCard.Address oAdr = moGetAddress(oVCard, VCard.wfEnumHomeWorkType.wfWork);
                if (oAdr == null) oAdr = oVCard.Addresses[0];

                string sCity = oAdr.Locality;
                string sMatchCode = string.Empty;

                // Matchcode joins name and city: "Example Ltd" in "Town" gives "Example Ltd,
                // Town". With only one of them, that one is used; with neither, an empty Matchcode
                // is still written.
                if (string.IsNullOrEmpty(sCustomerName))
                {
                    if (!string.IsNullOrEmpty(sCity)) sMatchCode = sCity;
                }
                else if (string.IsNullOrEmpty(sCity)) sMatchCode = sCustomerName;
                else sMatchCode = sCustomerName + ", " + sCity;

                oValues["Matchcode"] = sMatchCode.gs2Sql(50);

                if (!string.IsNullOrEmpty(oAdr.Street))
                    oValues["Street"] = oAdr.Street.gs2Sql(50);

                if (!string.IsNullOrEmpty(oAdr.ExtendedAddress))
                    oValues["Street2"] = oAdr.ExtendedAddress.gs2Sql(50);

                if (!string.IsNullOrEmpty(oAdr.PostalCode))
                    oValues["PostalCode"] = oAdr.PostalCode.gs2Sql(5);

                if (!string.IsNullOrEmpty(sCity))
                    oValues["City"] = sCity.gs2Sql(50);

                // Country is written for every address, since msGetCountry falls back to "DE".
                string sCountry = msGetCountry(oClientInfo, oAdr.Country);
                oValues["Country"] = sCountry.gs2Sql();
            }
            else if (!string.IsNullOrEmpty(sCustomerName))
                oValues["Matchcode"] = sCustomerName.gs2Sql(50);

            // Emails is sorted, so this is a preferred address if the card marks one.
            if (oVCard.Emails.Count > 0)
                if (!string.IsNullOrEmpty(oVCard.Emails[0].Address))
                    oValues["EMail"] = oVCard.Emails[0].Address.gs2Sql(80);

            // Phone, fax and mobile columns are always written, as empty values when the card has
            // no number of that type.
            oValues["PhoneNr"] = msGetPreferredPhone(oVCard).gs2Sql(30);

            oValues["FaxNr"] = msGetPreferredFax(oVCard).gs2Sql(30);

            oValues["MobilePhone"] = msGetPreferredMobilePhone(oVCard).gs2Sql(30);

            return oValues;
        }

        /// <summary>
        /// Returns the first address of the given type in Pref order, or null. Because wfHome is
        /// the default, asking for wfWork only finds addresses marked WORK.
        /// </summary>
        private static VCard.Address moGetAddress(VCard oVCard, VCard.wfEnumHomeWorkType wfType)
        {
            foreach (VCard.Address oAddress in oVCard.Addresses)
                if (oAddress.HomeWorkType == wfType) return oAddress;
            return null;
        }

        /// <summary>
        /// First voice number of the given home/work type in Pref order, or an empty string.
        /// </summary>
        private static string msGetPreferredPhone(VCard oVCard, VCard.wfEnumHomeWorkType wfType)
        {
            foreach (VCard.Phone oPhone in oVCard.Phones)
                if (oPhone.HomeWorkType == wfType && oPhone.PhoneType == VCard.wfEnumPhoneType.wfVoice) return oPhone.Number;
            return string.Empty;
        }

        /// <summary>
        /// First voice number of any type in Pref order, so a PREF voice number wins; empty when
        /// there is none.
        /// </summary>
        private static string msGetPreferredPhone(VCard oVCard)
        {
            foreach (VCard.Phone oPhone in oVCard.Phones)
                if (oPhone.PhoneType == VCard.wfEnumPhoneType.wfVoice) return oPhone.Number;
            return string.Empty;
        }

        /// <summary>
        /// First cell number of the given home/work type, or an empty string.
        /// </summary>
        private static string msGetPreferredMobilePhone(VCard oVCard, VCard.wfEnumHomeWorkType wfType)
        {
            foreach (VCard.Phone oPhone in oVCard.Phones)
                if (oPhone.HomeWorkType == wfType && oPhone.PhoneType == VCard.wfEnumPhoneType.wfCell) return oPhone.Number;
            return string.Empty;
        }

        /// <summary>
        /// First cell number in Pref order, or an empty string.
        /// </summary>
        private static string msGetPreferredMobilePhone(VCard oVCard)
        {
            foreach (VCard.Phone oPhone in oVCard.Phones)
                if (oPhone.PhoneType == VCard.wfEnumPhoneType.wfCell) return oPhone.Number;
            return string.Empty;
        }

        /// <summary>
        /// First fax number of the given home/work type, or an empty string.
        /// </summary>
        private static string msGetPreferredFax(VCard oVCard, VCard.wfEnumHomeWorkType wfType)
        {
            foreach (VCard.Phone oPhone in oVCard.Phones)
                if (oPhone.HomeWorkType == wfType && oPhone.PhoneType == VCard.wfEnumPhoneType.wfFax) return oPhone.Number;
            return string.Empty;
        }

        /// <summary>
        /// First fax number in Pref order, or an empty string.
        /// </summary>
        private static string msGetPreferredFax(VCard oVCard)
        {
            foreach (VCard.Phone oPhone in oVCard.Phones)
                if (oPhone.PhoneType == VCard.wfEnumPhoneType.wfFax) return oPhone.Number;
            return string.Empty;
        }

        private static string msGetLanguage(ClientInfo oClientInfo, string sLanguageFromFile)
        {
            if (string.IsNullOrEmpty(sLanguageFromFile))
                return oClientInfo.oClientProperties.sCurrentLanguage;
            else
            {
                QueryParams oParams = new QueryParams("Language", sLanguageFromFile);
                if (DataMethods.gbDBExistsPQ(oClientInfo, "LanguageDesc", "tdUserLanguages", "LanguageID=@Language",
                    oParams, PublicEnums.wfEnumDataSources.wfDataSourceData))
                    return sLanguageFromFile;

                //LanguageDesc ermitteln
                return DataMethods.gsGetDBValuePQ(oClientInfo, "LanguageID", "tdUserLanguages", "LanguageDesc=@Language",
                    oParams, oClientInfo.oClientProperties.sCurrentLanguage, PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
        }

        //Anrede ermitteln
        private static string msGetAddressTitle(ClientInfo oClientInfo, string sTitleIDFromFile, ref string sErr)
        {
            // Returns the title ID when tdAddressTitles has it; otherwise it appends a translated
            // message naming the value to sErr (adding to, not replacing, earlier messages) and
            // returns an empty string.
            if (DataMethods.gbDBExists(oClientInfo, "TitleID", "tdAddressTitles", "TitleID=" + DataTools.gsStr2Sql(sTitleIDFromFile), PublicEnums.wfEnumDataSources.wfDataSourceData))
                return sTitleIDFromFile;
            else
            {
                sErr += StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo, "Anrede '$1' nicht vorhanden."), "$1", sTitleIDFromFile, true);
                return string.Empty;
            }
        }

        /// <summary>
        /// Same resolution as msGetLanguage, but against tdCountries: empty means "DE", a known
        /// CountryID is kept, and a CountryDesc is mapped to its ID, with "DE" when nothing
        /// matches.
        /// </summary>
        private static string msGetCountry(ClientInfo oClientInfo, string sCountryFromFile)
        {
            if (string.IsNullOrEmpty(sCountryFromFile))
                return "DE";
            else
            {
                //Existiert LandID bereits
                QueryParams oParams = new QueryParams("Country", sCountryFromFile);
                if (DataMethods.gbDBExistsPQ(oClientInfo, "CountryDesc", "tdCountries", "CountryID=@Country",
                    oParams, PublicEnums.wfEnumDataSources.wfDataSourceData))
                    return sCountryFromFile;

                //LandID ermitteln
                return DataMethods.gsGetDBValuePQ(oClientInfo, "CountryID", "tdCountries", "CountryDesc=@Country",
                    oParams, "DE", PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
        }

        /// <summary>
        /// Dictionary.Keys and Dictionary.Values enumerate in the same order, so column names and
        /// values line up. Values are inserted verbatim and must already be SQL literals.
        /// </summary>
        private static string msGetInsertQuery(string sTable, Dictionary<string, string> oRowValues)
        {
            StringBuilder sQuery = new StringBuilder();
            sQuery.Append("INSERT INTO ");
            sQuery.Append(sTable);
            sQuery.Append(" (");
            sQuery.Append(string.Join(",", oRowValues.Keys));
            sQuery.Append(")");
            sQuery.Append(" VALUES (");
            sQuery.Append(string.Join(",", oRowValues.Values));
            sQuery.Append(")");
            return sQuery.ToString();
        }

        /// <summary>
        /// Returns "OK;&lt;count&gt; ..." on success, plus a line with the error count when some
        /// inserts failed; a read failure returns only a translated message, without the OK prefix.
        /// </summary>
        public static string msProcess(ClientInfo oClientInfo, int lDocumentId, string sEncoding)
        {
            // Removing the user's earlier rows first means each import replaces the previous one.
            // This also happens when the file then cannot be read, leaving the user with no import
            // rows.
            string sDelete = "ImportUserInitials=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
            DataMethods2.glDBDelete(oClientInfo, wfTemporaryIimportTable, sDelete);

            byte[] oFileBytes = msReadFile(oClientInfo, lDocumentId);

            string sFileContents = null;
            if (oFileBytes != null)
            {
                Encoding enc = mGetEncoding(sEncoding);
                // Encoding.GetString keeps a byte order mark as the character U+FEFF, which would
                // stop the first line from equalling BEGIN:VCARD, so it is trimmed here.
                sFileContents = enc.GetString(oFileBytes).TrimStart('\uFEFF');
            }

            if (string.IsNullOrEmpty(sFileContents)) return Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der Daten");

            int lSuccessCount = 0;
            int lErrorCount = 0;
            // Splitting on each character of vbCrLf() yields an empty entry between CR and LF;
            // maoGetCards keeps such entries inside a card as blank lines.
            foreach (VCard sContent in maoGetCards(sFileContents.Split(StringFunctions.vbCrLf().ToCharArray())))
            {
                Dictionary<string, string> oRowValues = moGetRowValues(oClientInfo, sContent);
                string sInsertQuery = msGetInsertQuery(wfTemporaryIimportTable, oRowValues);
                // Only the insert is guarded. An exception while building the row values, for
                // example from a database lookup, ends the whole import.
                try
                {
                    DataMethods2.glDBExecute(oClientInfo, sInsertQuery);
                    lSuccessCount += 1;
                }
                catch
                {
                    lErrorCount += 1;
                }
            }

            // Records for this client that the last import was a vCard import.
            ClientValues.gbSetClientValue(oClientInfo, "AddressImportDirect_ImportType", "vCard");

            string sResult = "OK;" + lSuccessCount.ToString() + " " + Dictionary.gsTranslate(oClientInfo, "Datensätze eingelesen");
            if (lErrorCount > 0)
                sResult += StringFunctions.vbCrLf() + lErrorCount.ToString() + " " + Dictionary.gsTranslate(oClientInfo, "Fehler");

            return sResult;
        }
        #endregion

        #region Static Helper Methods
        /// <summary>
        /// Returns the stored document's bytes; msProcess treats a null result as a read failure.
        /// </summary>
        private static byte[] msReadFile(ClientInfo oClientInfo, int lDocumentId)
        {
            return DocStorage.galGetBinaryData(oClientInfo, lDocumentId, false);
        }

        /// <summary>CodePage: 1200 = Unicode little endian, 1201 = Unicode big endian, 65001 = UTF-8</summary>
        private static System.Text.Encoding mGetEncoding(string sEncoding)
        {
            // "ANSI" maps to the system's default ANSI code page and "UTF8" to UTF-8, both
            // ignoring case. Any other text is tried as an encoding name (e.g. "utf-8",
            // "unicodeFFFE"). An unknown or empty name falls back to UTF-16 little endian.
            System.Text.Encoding oEncoding;
            switch (sEncoding.ToUpper())
            {
                case "ANSI":
                    oEncoding = System.Text.Encoding.Default;
                    break;
                case "UTF8":
                    oEncoding = System.Text.Encoding.UTF8;
                    break;
                default:
                    try
                    {
                        oEncoding = System.Text.Encoding.GetEncoding(sEncoding);
                    }
                    catch
                    {
                        oEncoding = System.Text.Encoding.Unicode;
                    }
                    break;
            }
            return oEncoding;
        }

        /// <summary>
        /// Collects cards from the split lines. BEGIN:VCARD (any case) starts a new buffer and
        /// drops any unfinished one. Lines are trimmed and appended while a buffer is open, and
        /// END:VCARD closes it and creates a VCard. Text outside cards, and a card with no END
        /// line, produce nothing.
        /// </summary>
        private static VCard[] maoGetCards(string[] asData)
        {
            List<VCard> oCards = new List<VCard>();
            StringBuilder oCard = null;

            for (int i = 0; i <= asData.Length - 1; i++)
            {
                // Trimming also removes the leading space of a folded continuation line, which
                // then becomes a separate line instead of being joined to the line before it.
                string sContent = asData[i].Trim();
                if (sContent.Equals("BEGIN:VCARD", StringComparison.CurrentCultureIgnoreCase)) oCard = new StringBuilder();
                // Placed between the two checks so that both the BEGIN and the END line are part
                // of the card text.
                if (oCard != null) oCard.AppendLine(sContent);
                if (sContent.Equals("END:VCARD", StringComparison.CurrentCultureIgnoreCase) && oCard != null)
                {
                    oCards.Add(new VCard(oCard.ToString()));
                    oCard = null;
                }
            }

            return oCards.ToArray();
        }
        #endregion
    }
}
