/*
 * Static helpers built on the XmlDocument and XmlNode wrappers. They read element text out of XML
 * strings, flatten a root's children into name/value arrays and diff two such arrays, and escape
 * text for XML. Others build AND-joined clauses from a template plus XML parameters, rewrite
 * dialog XML into a Values document, and apply a reversible keyed hex encoding. Helpers that take
 * XML as a string and read elements parse it into a fresh XmlDocument; on a parse failure they
 * return a default, false or an empty string, some after logging a warning. Several helpers are
 * built on others, for example glGetXMLTextValue on gsGetXMLText and gbGetXMLDivArray on
 * gbConvertXML2Array.
 */
using System;
using dorrador.Sys.Tools;

namespace dorrador.Sys.Xml
{
    public class XmlFunctions
    {

        /// <summary>
        /// Get the text of a xml element in a string 
        /// </summary>
        /// <param name="sXml">Xml-String mit der angefragten Node</param>
        /// <param name="sElement">Name der Node deren Wert zurückgegeben werden soll</param>
        /// <param name="sDefault">Default Return Wert</param>
        public static string gsGetXMLText(string sXml, string sElement, string sDefault = "")
        {
            // Missing input returns sDefault without parsing or logging.
            if (string.IsNullOrEmpty(sXml))
                return sDefault;

            var oDomDoc = new XmlDocument();

            string sRet = sDefault;

            // A parse failure is logged as a warning carrying the reason and the input, and sRet,
            // still sDefault, is returned.
            if (!oDomDoc.loadXML(sXml))
            {
                BasicFunctions.LogSysEvent(oDomDoc.parseError.reason + StringFunctions.vbCrLf() + sXml, "dorrador", wfEnumEventLogEntryTypes.Warning, 0);
                return sRet;
            }

            XmlNode oRootNode = oDomDoc.documentElement;
            if (oRootNode == null)
                return sRet;

            // First treats sElement as an XPath relative to the root. If that finds nothing, the
            // loop below scans the root's direct children for a name equal to sElement ignoring
            // case, so "name" still finds <Name>.
            XmlNode oTestNode = oRootNode.selectSingleNode(sElement);
            if (oTestNode == null)
            {
                XmlNodeList oChildList = oRootNode.childNodes();

                if (oChildList == null)
                    return sRet;

                oTestNode = oChildList.nextNode;

                while (oTestNode != null)
                {
                    if ((StringFunctions.UCase(oTestNode.nodeName) ?? "") == (StringFunctions.UCase(sElement) ?? ""))
                        break;
                    oTestNode = oChildList.nextNode;
                }
            }
            // An element that is found but has empty text also yields sDefault, so callers cannot
            // tell an empty element from a missing one.
            if (oTestNode != null)
            {
                if (string.IsNullOrEmpty(oTestNode.text))
                    sRet = sDefault;
                else
                    sRet = oTestNode.text;
            }

            return sRet;
        }

        /// <summary>
        /// Get the text of a xml element in a string 
        /// </summary>
        /// <param name="oXmlNode">Xml_Node mit der angefragten Node</param>
        /// <param name="sElement">Name der Node deren Wert zurückgegeben werden soll</param>
        /// <param name="sDefault">Default Return Wert</param>
        public static string gsGetXMLSubNodeText(XmlNode oXmlNode, string sElement, string sDefault = "")
        {
            // Unlike gsGetXMLText there is no case-insensitive fallback, and a found element with
            // empty text returns "" rather than sDefault.
            if (oXmlNode == null)
                return sDefault;

            XmlNode oTestNode = oXmlNode.selectSingleNode(sElement);
            if (oTestNode == null)
                return sDefault;
            return oTestNode.text;
        }

        /// <summary>
        /// Missing or empty text gives lDefault, but text that is present and not numeric gives 0.
        /// For example, &lt;n&gt;abc&lt;/n&gt; returns 0 even when lDefault is 5.
        /// </summary>
        public static int glGetXMLTextValue(string sXml, string sElement, int lDefault = 0)
        {
            string sValue = gsGetXMLText(sXml, sElement);
            if (string.IsNullOrEmpty(sValue))
                return lDefault;

            if (DataTypeFunctions.IsNumeric(sValue))
                return Convert.ToInt32(sValue);
            return 0;
        }

        /// <summary>
        /// On any failure asArray stays the fresh one-row, two-column array of nulls made on the
        /// next line. Each direct child of the root fills one row, text or comment nodes included:
        /// column 0 holds its name and column 1 its inner text. For example,
        /// &lt;r&gt;&lt;a&gt;1&lt;/a&gt;&lt;b&gt;x&lt;/b&gt;&lt;/r&gt; gives {a,1},{b,x}. A root
        /// with no children returns true with the one-row array.
        /// </summary>
        public static bool gbConvertXML2Array(string sXml, ref string[,] asArray)
        {
            asArray = new string[1, 2];

            var oDomDoc = new XmlDocument();

            if (!oDomDoc.loadXML(sXml))
                return false;

            XmlNode oRootNode = oDomDoc.documentElement;
            if (oRootNode == null)
                return false;

            XmlNode oTestNode;

            XmlNodeList oChildList = oRootNode.childNodes();

            if (oChildList == null)
                return false;

            int lCount = oChildList.length;

            if (lCount < 1)
                return true;

            asArray = new string[lCount - 1 + 1, 2];

            int lc = 0;
            for (lc = 0; lc <= lCount - 1; lc++)
            {
                oTestNode = oChildList[lc];
                asArray[lc, 0] = oTestNode.nodeName;
                asArray[lc, 1] = oTestNode.text;
            }

            return true;
        }

        /// <summary>
        /// Compares two flat XML strings by child name, ignoring case. asArray gets one row for
        /// each name whose value differs or that appears in only one input, holding the name, the
        /// first value and the second value. l1 and l1v keep names and first values keyed by
        /// upper-case name, and l2 keeps second values for differing names. With first
        /// &lt;r&gt;&lt;a&gt;1&lt;/a&gt;&lt;b&gt;2&lt;/b&gt;&lt;/r&gt; and second
        /// &lt;r&gt;&lt;a&gt;1&lt;/a&gt;&lt;b&gt;3&lt;/b&gt;&lt;c&gt;4&lt;/c&gt;&lt;/r&gt;, a drops
        /// out and the rows are b,2,3 and c,"",4. If nothing differs, the result is one row of
        /// empty strings.
        /// </summary>
        public static bool gbGetXMLDivArray(string sXML1, string sXML2, ref string[,] asArray)
        {
            string[,] a1 = null;
            string[,] a2 = null;

            asArray = new string[1, 3];

            if (!gbConvertXML2Array(sXML1, ref a1))
                return false;
            if (!gbConvertXML2Array(sXML2, ref a2))
                return false;

            var l1 = new Collection();
            var l1v = new Collection();
            var l2 = new Collection();

            int lCount = BasicFunctions.UBound(a1) + 1;
            int lc;
            string v1;
            string s;
            string v1v;
            string v2;

            for (lc = 0; lc <= lCount - 1; lc++)
            {
                v1 = a1[lc, 0];
                s = StringFunctions.UCase(v1);
                v1v = a1[lc, 1];
                l1.Add(v1, s);
                l1v.Add(v1v, s);
            }

            lCount = BasicFunctions.UBound(a2) + 1;

            for (lc = 0; lc <= lCount - 1; lc++)
            {
                v1 = a2[lc, 0];
                s = StringFunctions.UCase(v1);
                v2 = a2[lc, 1];
                v1v = null;
                // A name missing from the first input is detected either by the lookup throwing or
                // by it giving null.
                try { v1v = Convert.ToString(l1v[s]); } catch { }
                if (v1v == null)
                {
                    l1.Add(v1, s);
                    l1v.Add("", s);
                    l2.Add(v2, s);
                    continue;
                }

                if (v1v != v2)
                {
                    l2.Add(v2, s);
                    continue;
                }

                // Equal values on both sides remove the name from the result.
                l1.Remove(s);
                l1v.Remove(s);
            }

            if (l1.Count() < 1)
            {
                asArray[0, 0] = "";
                asArray[0, 1] = "";
                asArray[0, 2] = "";
            }
            else
            {
                asArray = new string[l1.Count() - 1 + 1, 3];
                int lCount1 = l1.Count();
                string v2v;

                for (lc = 1; lc <= lCount1; lc++)
                {
                    v1 = Convert.ToString(l1[lc]);
                    s = StringFunctions.UCase(v1);
                    v1v = "";
                    v2v = "";

                    // A name found only in the first input has no l2 entry, so its second value
                    // stays empty.
                    try { v1v = Convert.ToString(l1v[s]); } catch { }
                    try { v2v = Convert.ToString(l2[s]); } catch { }

                    asArray[lc - 1, 0] = v1;
                    asArray[lc - 1, 1] = v1v;
                    asArray[lc - 1, 2] = v2v;
                }
            }

            return true;
        }

        /// <summary>
        /// &amp; is replaced first so that the &amp; of entities added by later replacements is not
        /// escaped again. For example, a&lt;b&amp;c becomes a&amp;lt;b&amp;amp;c.
        /// </summary>
        public static string gsXMLEncode(string sValue)
        {
            string sRet = sValue;
            if (!string.IsNullOrEmpty(sRet))
            {
                sRet = StringFunctions.Replace(sRet, "&", "&amp;", true);
                sRet = StringFunctions.Replace(sRet, "<", "&lt;", true);
                sRet = StringFunctions.Replace(sRet, ">", "&gt;", true);
                sRet = StringFunctions.Replace(sRet, "'", "&apos;", true);
                sRet = StringFunctions.Replace(sRet, "\"", "&quot;", true);
            }
            return sRet;
        }

        /// <summary>
        /// Reverses only the five named entities that gsXMLEncode writes; numeric references such
        /// as those from gsXMLEncodeEx are left as they are.
        /// </summary>
        public static string gsXMLDecode(string sValue)
        {
            string sRet = sValue;
            if (!string.IsNullOrEmpty(sRet))
            {
                sRet = StringFunctions.Replace(sRet, "&amp;", "&", true);
                sRet = StringFunctions.Replace(sRet, "&lt;", "<", true);
                sRet = StringFunctions.Replace(sRet, "&gt;", ">", true);
                sRet = StringFunctions.Replace(sRet, "&apos;", "'", true);
                sRet = StringFunctions.Replace(sRet, "&quot;", "\"", true);
            }
            return sRet;
        }

        /// <summary>
        /// Applies gsXMLEncode first, then turns the German umlauts and ß into decimal numeric
        /// character references.
        /// </summary>
        public static string gsXMLEncodeEx(string sValue)
        {
            string sRet = XmlFunctions.gsXMLEncode(sValue);
            if (!string.IsNullOrEmpty(sRet))
            {
                sRet = StringFunctions.Replace(sRet, "ä", "&#228;", true);
                sRet = StringFunctions.Replace(sRet, "ö", "&#246;", true);
                sRet = StringFunctions.Replace(sRet, "ü", "&#252;", true);
                sRet = StringFunctions.Replace(sRet, "Ä", "&#196;", true);
                sRet = StringFunctions.Replace(sRet, "Ö", "&#214;", true);
                sRet = StringFunctions.Replace(sRet, "Ü", "&#220;", true);
                sRet = StringFunctions.Replace(sRet, "ß", "&#223;", true);
            }
            return sRet;
        }

        /// <summary>
        /// sTemplate is a semicolon-separated list of name:fragment entries. For each non-blank
        /// entry, the text of the node that the name selects under the root becomes the value.
        /// Entries whose value ends up empty are skipped and the rest are joined with AND. For
        /// example, "Name:Name='$1';City:City='$1'" with
        /// &lt;p&gt;&lt;Name&gt;O'Neil&lt;/Name&gt;&lt;/p&gt; gives Name='O''Neil', because City is
        /// missing.
        /// </summary>
        public static string gsBuildClauseFromXML(string sTemplate, string sXMLParams)
        {
            var oDomDoc = new XmlDocument();

            if (!oDomDoc.loadXML(sXMLParams))
            {
                BasicFunctions.LogSysEvent(sXMLParams + StringFunctions.vbCrLf() + oDomDoc.parseError.reason, "dorrador", wfEnumEventLogEntryTypes.Warning, 0);
                return "";
            }

            XmlNode oDocNode = oDomDoc.documentElement;
            if (oDocNode == null)
                return "";

            string[] asArray = StringFunctions.Split(sTemplate, ";");
            string sValue;
            int lCount = BasicFunctions.UBound(asArray);
            string sTestSubString;
            string sSqlName;
            string sClause = "";
            int lc;

            for (lc = 0; lc <= lCount; lc++)
            {
                sTestSubString = asArray[lc];
                if (!string.IsNullOrEmpty(StringFunctions.Trim(sTestSubString)))
                {
                    sValue = "";

                    sTestSubString = asArray[lc];
                    // The name is the trimmed text before the first colon; the fragment is
                    // everything after it, untrimmed.
                    sSqlName = StringFunctions.Trim(StringFunctions.Left(sTestSubString, StringFunctions.InStr(1, sTestSubString, ":", true) - 1));
                    sTestSubString = StringFunctions.Mid(sTestSubString, StringFunctions.InStr(1, sTestSubString, ":", true) + 1);

                    try
                    {
                        // A missing node makes .text throw on null. This is caught, so the value
                        // stays empty and the entry is skipped.
                        sValue = oDocNode.selectSingleNode(sSqlName).text;
                    }
                    catch { }

                    // $Date$ turns the value into a quoted date literal, or into empty text when
                    // it is not a date, which drops the entry.
                    if (StringFunctions.InStr(1, sTestSubString, "$Date$", false) > 0) // auf Date testen
                        sValue = XmlFunctions.msDate2Sql(sValue);

                    // $DateAdd$ does the same for the following day.
                    if (StringFunctions.InStr(1, sTestSubString, "$DateAdd$", false) > 0) // auf Date testen
                        sValue = XmlFunctions.msDate2SqlAdd(sValue);

                    // A true value removes the entry; any other value is replaced by the literal
                    // text $DivisionNr$.
                    if (StringFunctions.InStr(1, sTestSubString, "$AllDivisions$", false) > 0)
                    {
                        if (DataTypeFunctions.gbCBool(sValue))
                            sValue = "";
                        else
                            sValue = "$DivisionNr$";
                    }

                    if (!string.IsNullOrEmpty(sValue))
                    {
                        if (!string.IsNullOrEmpty(sClause))
                            sClause += " AND ";
                        sTestSubString = StringFunctions.Replace(sTestSubString, "$Date$", sValue, false);
                        sTestSubString = StringFunctions.Replace(sTestSubString, "$DateAdd$", sValue, false);
                        // Quotes are doubled only after the date placeholders are filled, so a
                        // date literal keeps single quotes while $AllDivisions$ and $1 receive the
                        // escaped value.
                        sValue = StringFunctions.Replace(sValue, "'", "''", true); // auf Ersetzungszeichen testen ', 
                        sTestSubString = StringFunctions.Replace(sTestSubString, "$AllDivisions$", sValue, true); // DivisionNr als Zeichenfolge
                        sTestSubString = StringFunctions.Replace(sTestSubString, "$1", sValue, true);
                        sClause += sTestSubString;
                    }
                }
            }
            return sClause;
        }


        /// <summary>
        /// Puts the converted children of the input's root into a new string that has an XML
        /// declaration and a Values root, each child on its own line. A parse failure is logged and
        /// gives an empty string.
        /// </summary>
        public static string gsXmlConvertFromDialog(string sXmlValues)
        {
            var oDomDoc = new XmlDocument();
            string sRet;
            XmlNode oChildNode;

            if (!oDomDoc.loadXML(sXmlValues))
            {
                BasicFunctions.LogSysEvent(sXmlValues + StringFunctions.vbCrLf() + oDomDoc.parseError.reason, "dorrador", wfEnumEventLogEntryTypes.Warning, 0);
                sRet = "";
            }
            else
            {
                // Kopf des neuen XML
                sRet = "<?xml version=\"1.0\"?>" + StringFunctions.vbCrLf() +  
                       "<Values>" + StringFunctions.vbCrLf();

                oChildNode = oDomDoc.documentElement;
                sRet += msXmlConvertFromDialogNode(oChildNode);

                sRet += "</Values>";
            }
            return sRet;
        }

        public static string gsGetNodeText(string sNode, string sText)
        {
            return "<" + sNode + ">" + XmlFunctions.gsXMLEncode(sText) + "</" + sNode + ">" + StringFunctions.vbCrLf();
        }
        public static string gsGetNodeTextCData(string sNode, string sText)
        {
            // Each ]]> in the text becomes ]]]]><![CDATA[>, which ends the section after ]] and
            // starts a new one with >, so the content cannot close the section early. For example,
            // a]]>b becomes <![CDATA[a]]]]><![CDATA[>b]]>.
            return "<" + sNode + "><![CDATA[" + (string.IsNullOrEmpty(sText) ? sText : StringFunctions.Replace(sText, "]]>", "]]]]><![CDATA[>", true)) + "]]></" + sNode + ">" + StringFunctions.vbCrLf();
        }

        /// <summary>
        /// Rewrites each child in turn. A leading TXT, CHK or CBO in the name, in any case, is cut
        /// off, so txtName becomes Name. CDATA nodes are copied verbatim, nodes with structured
        /// content recurse, and leaf nodes become one line with encoded text. Indentation is a
        /// fixed five spaces at every depth.
        /// </summary>
        private static string msXmlConvertFromDialogNode(XmlNode oParent)
        {
            string sNodeName;
            var oFast = new FastString();

            foreach (XmlNode oNode in oParent.childNodes())
            {
                sNodeName = oNode.nodeName;

                switch (StringFunctions.UCase(StringFunctions.Left(sNodeName, 3)))
                {
                    case "TXT":
                    case "CHK":
                    case "CBO":
                        sNodeName = StringFunctions.Mid(sNodeName, 4);
                        break;
                }

                if (oNode.nodeType == (int)System.Xml.XmlNodeType.CDATA)
                    oFast.bAppend(oNode.xml);
                else if (mbHasChildNodes(oNode))
                    oFast.bAppend("     <" + sNodeName + ">" + StringFunctions.vbCrLf() + msXmlConvertFromDialogNode(oNode) + "     </" + sNodeName + ">" + StringFunctions.vbCrLf());
                else
                    oFast.bAppend("     <" + sNodeName + ">" + XmlFunctions.gsXMLEncode(oNode.text) + "</" + sNodeName + ">" + StringFunctions.vbCrLf());
            }

            return oFast.sString;
        }

        /// <summary>
        /// True for two or more children and false for none. With a single child it is true unless
        /// that child is a text node: &lt;a&gt;x&lt;/a&gt; counts as a leaf, while
        /// &lt;a&gt;&lt;![CDATA[x]]&gt;&lt;/a&gt; recurses and keeps the CDATA as it is.
        /// </summary>
        private static bool mbHasChildNodes(XmlNode oNode)
        {
            if (oNode.childNodes().length > 1)
                return true;
            if (oNode.childNodes().length < 1)
                return false;
            if (oNode.firstChild().nodeType == (int)System.Xml.XmlNodeType.Text)
                return false;
            return true;
        }

        public static string gsXMLEncrypt(string sValue, string sKey)
        {
            return XmlFunctions.gsXMLEncrypt(sValue, sKey, true);
        }

        /// <summary>
        /// Each character code plus the code of the current key character is reduced by 255 when it
        /// goes above 255, then written as two hex digits. The key position then advances and wraps
        /// back to 1. For example, code 200 with key code 100 gives 300, then 45, written 2D. A
        /// null or empty key falls back to a fixed default key.
        /// </summary>
        public static string gsXMLEncrypt(string sValue, string sKey, bool bAddXmlTag)
        {
            if (string.IsNullOrEmpty(sKey))
                sKey = "wfInternalKey";

            var oFast = new FastString();

            int lKeyLength = StringFunctions.Len(sKey);
            int lc, lc1, lKey, lAscii;
            int[] lKeyArray = new int[lKeyLength + 1 + 1];
            string sCrypted;

            for (lKey = 1; lKey <= lKeyLength; lKey++)
                lKeyArray[lKey] = StringFunctions.Asc(StringFunctions.Mid(sKey, lKey, 1));

            lc1 = StringFunctions.Len(sValue);
            for (lc = 1; lc <= lc1; lc++)
            {
                lAscii = StringFunctions.Asc(StringFunctions.Mid(sValue, lc, 1)) + lKeyArray[lKey];
                if (lAscii > 255)
                    lAscii -= 255;
                sCrypted = BasicFunctions.Hex(lAscii);
                if (StringFunctions.Len(sCrypted) == 1)
                    sCrypted = "0" + sCrypted;
                oFast.bAppend(sCrypted);
                lKey++;
                if (lKey > lKeyLength)
                    lKey = 1;
            }

            if (bAddXmlTag)
                return $"<wfXML>{oFast.sString}</wfXML>";
            return oFast.sString;
        }

        public static string gsXMLDecrypt(string sValue, string sKey)
        {
            return XmlFunctions.gsXMLDecrypt(sValue, sKey, false);
        }

        /// <summary>
        /// Undoes gsXMLEncrypt. Data starts after the first &lt;wfXML&gt;, which is 7 characters
        /// long, and is read two hex digits at a time until &lt;/wfXML&gt; or the end. Each value
        /// minus the key code gets 255 added when negative: 2D is 45, minus 100 is -55, plus 255
        /// gives 200. The key position starts and wraps exactly as in gsXMLEncrypt, which keeps the
        /// shifts aligned. Input without &lt;wfXML&gt; gives ""; bAddXmlTag adds the tags around
        /// bare hex input.
        /// </summary>
        public static string gsXMLDecrypt(string sValue, string sKey, bool bAddXmlTag)
        {
            if (bAddXmlTag)
                sValue = "<wfXML>" + sValue + "</wfXML>";

            int lStartPos = StringFunctions.InStr(1, sValue, "<wfXML>", true);  // Datenbeginn
            if (lStartPos == 0)
                return "";

            if (string.IsNullOrEmpty(sKey))
                sKey = "wfInternalKey";

            int lc, lOrd;
            int lKeyLength = StringFunctions.Len(sKey);
            int[] lKeyArray = new int[lKeyLength + 1 + 1];
            var oFast = new FastString();

            for (lc = 1; lc <= lKeyLength; lc++)
                lKeyArray[lc] = StringFunctions.Asc(StringFunctions.Mid(sKey, lc, 1));

            int lLen = StringFunctions.Len(sValue);

            // SEARCH for  end
            lStartPos = lStartPos + 7;
            while (lStartPos <= lLen)
            { 
                if (StringFunctions.Mid(sValue, lStartPos, 8) == "</wfXML>") 
                    break;

                lOrd = BasicFunctions.HexVal("&H" + StringFunctions.Mid(sValue, lStartPos, 2)) - lKeyArray[lc];
                if (lOrd < 0)
                    lOrd = lOrd + 255;
                oFast.bAppend((char)lOrd);
                lc++;
                if (lc > lKeyLength)
                    lc = 1;
                lStartPos = lStartPos + 2;
            }
            return oFast.sString;
        }

        /// <summary>
        /// A trailing period is trimmed once before the date check is repeated. Values that are not
        /// dates, or that fall before the year 1920, give "". Otherwise the result is 'yyyyMMdd'
        /// with the quotes included.
        /// </summary>
        private static string msDate2Sql(string sDate)
        {
            if (!(DataTypeFunctions.gbDate(sDate)))
            {
                if ((StringFunctions.Right(sDate, 1) ?? "") == ".")
                    sDate = StringFunctions.Left(sDate, (StringFunctions.Len(sDate) - 1));
            }
            if (!( DataTypeFunctions.gbDate(sDate)))
                return ( "");
            string sRetVal;
            var DateTime1 = DateTime.Parse(sDate);
            if (DateTime1.Year < 1920) // Datumsbereich out of bounds
                return ( "");
            sRetVal = "'" + DateTime1.Year.ToString("0000") + DateTime1.Month.ToString("00") + DateTime1.Day.ToString("00") + "'";
            return sRetVal;
        }
        
        private static string msDate2SqlAdd(string sDate)
        {
            if (!(DataTypeFunctions.gbDate(sDate)))
            {
                if ((StringFunctions.Right(sDate, 1) ?? "") == ".")
                    sDate = StringFunctions.Left(sDate, (StringFunctions.Len(sDate) - 1));
            }
            if (!( DataTypeFunctions.gbDate(sDate)))
                return ( "");
            string sRetVal;
            var DateTime1 = DateTime.Parse(sDate);
            if (DateTime1.Year < 1920) // Datumsbereich out of bounds
                return ( "");
            // Adding one day can roll over into the next month or year, so the last day of a month
            // becomes the first of the next.
            DateTime1 = DateTime1.AddDays( 1);
            sRetVal = "'" + DateTime1.Year.ToString("0000") + DateTime1.Month.ToString("00") + DateTime1.Day.ToString("00") + "'";
            return sRetVal;
        }
    }

}
