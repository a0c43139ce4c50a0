using System;
using System.Collections.Generic;
using System.Linq;
using wfSysHTMLTools;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using HtmlAgilityPack;
using SysData = dorrador.Sys.Data;

namespace dorrador.FrontendSystem.AspReports
{
    /// <summary>
    ///     Basis-Klasse für alle Felder
    /// </summary>
    public class ReportField
    {
        #region private variables

        private decimal mcTop;
        private decimal mcWidth;
        private decimal mcHeight;

        private SysData.ClientInfo moClientInfo;

        private decimal mcLeft;
        private int mlFieldLevel;
        private int mlFieldID;
        private int mlSectionID;
        private int mlFieldType;
        private string msFieldDesc = string.Empty;
        private ReportSection moSection;
        private SmartReport moReport;
        private int mlShowConditionID;
        private bool mbInvertShowCondition;
        private int mlHeightType;
        private int mlPositionType;
        private int mlSplitting;

        private DynamicObject moProps = null;

        #endregion
        #region public variables

        public string sOverrideFieldHTML = string.Empty;

        public bool bHTMLContainsFF
        {
            get;
            set;
        }
       
        public bool bHTMLContainsForcePageBreak
        {
            get
            {
                return bHTMLContainsFF && SplittingType != wfFieldSplittingType.None;
            }
        }
        public bool SetHeightInStyle
        {
            get;
            set;
        }
        public wfFieldSplittingType SplittingType
        {
            get { return (wfFieldSplittingType)mlSplitting; }
        }
        public wfFieldPositionType PositionType
        {
            get { return (wfFieldPositionType)mlPositionType; }
        }
        public wfFieldHeightType HeightType
        {
            get { return (wfFieldHeightType)mlHeightType; }
        }

        public bool bInvertShowCondition
        {
            get { return mbInvertShowCondition; }
        }

        public int lShowConditionID
        {
            get { return mlShowConditionID; }
        }

        public SmartReport oReport
        {
            get { return moReport; }
        }

        public ReportSection oSection
        {
            get { return moSection; }
        }

        public bool bDesignModues
        {
            get
            {
                return oReport != null && oReport.bDesignMode;
            }
        }

        public decimal cTop
        {
            get { return mcTop; }
            internal set{ mcTop = value; }
        }

        public decimal cLeft
        {
            get { return mcLeft; }
        }

        public decimal cWidth
        {
            get { return mcWidth; }
        }

        public decimal cHeight
        {
            get { return mcHeight; }
        }

        public decimal cCalculatedHeight { get; set; }
        public decimal cCalculatedTop{ get; set; }

        public int lFieldLevel
        {
            get { return mlFieldLevel; }
        }

        public int lFieldID
        {
            get { return mlFieldID; }
        }

        public int lSectionID
        {
            get { return mlSectionID; }
        }

        public int lFieldType
        {
            get { return mlFieldType; }
        }

        public string sFieldDesc
        {
            get { return msFieldDesc; }
        }

        public SysData.ClientInfo oClientInfo
        {
            get { return moClientInfo; }
        }

        public string sMouseEventInfos
        {
            get
            {
                if(!oReport.bDesignMode)
                    return string.Empty;
                var osFields = new FastString();
                osFields.bAppend(" Name=\"" + lFieldID.ToString() + "\" ");
                osFields.bAppend(" FieldID=\"" + lFieldID.ToString() + "\" ");
                osFields.bAppend(" SectionID=\"" + lSectionID.ToString() + "\" ");
                osFields.bAppend(" SectionReferenceGUID=\"" + oSection.sReferenceGUID + "\" ");
                osFields.bAppend(" FieldLeft=\"" + cLeft.ToString() + "\" ");
                osFields.bAppend(" FieldHeight=\"" + cHeight.ToString() + "\" ");
                osFields.bAppend(" FieldCalculatedHeight=\"" + cCalculatedHeight.ToString() + "\" ");
                osFields.bAppend(" FieldCalculatedTop=\"" + cCalculatedTop.ToString() + "\" ");
                osFields.bAppend(" FieldWidth=\"" + cWidth.ToString() + "\" ");
                osFields.bAppend(" FieldTop=\"" + cTop.ToString() + "\" ");
                osFields.bAppend(" FieldLevel=\"" + lFieldLevel.ToString() + "\" ");
                // Decimals use '.' in attributes whatever the culture's separator. Every comma in
                // the text is replaced, including any comma in the GUID or in the numbers.
                return osFields.sString.Replace(",", ".");
            }
        }

        /// <summary>
        /// berechnet die Unterkante des Feldes
        /// </summary>
        /// <returns></returns>
        public decimal cGetCalculatedBottom()
        {
            decimal cRetVal = 0;
            if(bDesignModues)
                cRetVal = cTop + cHeight;
            else
            {
                // A cCalculatedTop of 0 means none was computed, so the designed top is used
                // instead. The same rule applies in sPositionStyle and in FieldContent.
                cRetVal += this.cCalculatedTop > 0 ? this.cCalculatedTop : this.cTop;
                cRetVal += this.HeightType == wfFieldHeightType.Fix ? cHeight : this.cCalculatedHeight;
            }

            return cRetVal;
        }

        public string sPositionStyle
        {
            get
            {
                var styles = "overflow:hidden;position:absolute;left:" + mcLeft.gsToCm() + ";width:" + mcWidth.gsToCm() + ";z-index:" + mlFieldLevel.ToString() + ";";
                // Fixed height and design mode get a real CSS height. Otherwise an x-height
                // placeholder is written, which mReplaceHeight later replaces.
                if (this.HeightType == wfFieldHeightType.Fix || this.bDesignModues == true)
                    styles += "height:" + mcHeight.gsToCm() + ";";
                else
                    styles += "x-height:" + this.cCalculatedHeight.gsToCm() + ";";
                if (cCalculatedTop == 0 || this.bDesignModues == true)
                    styles += "top: " + mcTop.gsToCm() + ";";
                else
                    styles += "top: " + cCalculatedTop.gsToCm() + ";";
                return styles;
            }
        }

        public DynamicObject oProps
        {
            get
            {
                //wenn Properties noch nicht gelesen wurden, dann dies nun tun
                if (moProps == null)
                    bReadProps();
                return moProps;
            }
        }

        #endregion

        #region public methods

        public bool bInit(SysData.ClientInfo oClientInfo, int lFieldID, ReportSection oSection)
        {
            moClientInfo = oClientInfo;
            mlFieldID = lFieldID;
            moSection = oSection;
            moReport = oSection.oReport;

            var qParams = new SysData.QueryParams();
            qParams.AddParam("FieldID", lFieldID);
            var rs = SysData.DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "FieldType,FieldTop,FieldLeft,FieldWidth,FieldHeight,FieldDesc,SectionID,FieldLevel,ShowConditionID,Invert,HeightType,PositionType,FieldSplitting",
                                                                    "tdSmartReportFields", "FieldID=@FieldID",qParams,"","",
                                                                    SysData.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // No row for the FieldID means initialisation fails, and the field keeps only the
            // client, section and report references.
            if (rs.EOF)
            {
                return false;
            }

            mlFieldType = rs[0].lValue;
            mcTop = rs[1].cValue;
            mcLeft = rs[2].cValue;
            mcWidth = rs[3].cValue;
            mcHeight = rs[4].cValue;
            msFieldDesc = rs[5].sValue;
            // The section ID comes from the passed section, not from column 6 of the row.
            mlSectionID = oSection.lSectionID;
            mlFieldLevel = rs[7].lValue;
            mlShowConditionID = rs[8].lValue;
            mbInvertShowCondition = rs[9].bValue;
            mlHeightType = rs[10].lValue;
            mlPositionType = rs[11].lValue;
            mlSplitting = rs[12].lValue;
                      
            return true;
        }

        public virtual bool bReadProps()
        {
            if (moProps == null)
                moProps = new DynamicObject();

            var rsProps = SysData.DataMethods.gfrsGetFastRecordset(oClientInfo,
                                                                    "PropertyName,PropertyValue",
                                                                    "tdSmartReportFieldProperties","FieldID=" + mlFieldID.ToString());
            while (!rsProps.EOF)
            {
                moProps.set_Prop(rsProps[0].sValue, rsProps[1].sValue);
                rsProps.MoveNext();
            }
            return true;
        }

        public bool gbCheckShowCondition(SysData.Recordset rsData, DynamicObject oDynAggregatedValues)
        {
            bool bRetVal = true;
            // A condition ID of 0, an ID not in the report's list, or bNoShowConditions means the
            // field is shown. Invert only applies when a condition was actually evaluated.
            if (lShowConditionID > 0)
            {
                ReportShowCondition oTempCondition = null;
                oTempCondition = oReport.ReportShowConditions.Find(x => x.lConditionID == lShowConditionID);
                if (oTempCondition != null && !oReport.bNoShowConditions)
                {
                    bRetVal = oTempCondition.gbCheck(this, oSection, rsData, oDynAggregatedValues);
                    if (bInvertShowCondition)
                        bRetVal = !bRetVal;
                }

            }
            return bRetVal;
        }

        #endregion

        #region string operations

        /// <summary>
        /// Returns the HTML surround around an index range of the field HTML source. 
        /// This means: gets the parent tags for the index range. The target HTML can be then surrouned with the html hierarchy that was given in sFieldFullHTML.
        /// </summary>
        /// <param name="sFieldFullHTML"></param>
        /// <param name="lStartIndex"></param>
        /// <param name="lLength"></param>
        /// <param name="sStart"></param>
        /// <param name="sEnd"></param>
        internal void mGetHTMLSurrounds(string sFieldFullHTML, int lStartIndex, int lLength, out string sStart, out string sEnd)
        {
            //diese Ersetzung nehmen wir vor, weil wir sonst nie alle übergeordneten StartTags bekommen, nämlich dann, wenn 
            //sich das End-Tag unmittelbar vom Start-Tag hinter dem "zu suchenden" befindet. In diesem Fall würde das Start-Tag aus Performance-Gründen 
            //aus dem DOM entfernt werden und wir könnten nicht mehr auf seine Eltern zugreifen.
            //Durch Manipulation des HTML reparieren wir das.
            var sHTMLWithTags = sFieldFullHTML.Substring(0, lStartIndex + lLength);
            // Both markers are inserted into the prefix, which ends at the end of the range. The
            // end marker goes in first so lStartIndex still points to the same place when the
            // start marker is inserted.
            int tempLength = lStartIndex + lLength;
            sHTMLWithTags = sHTMLWithTags.Insert(tempLength, "<wf_split_end></wf_split_end>");
            sHTMLWithTags = sHTMLWithTags.Insert(lStartIndex, "<wf_split_start></wf_split_start>");
            var doc = new HtmlDocument();

            doc.LoadHtml(sHTMLWithTags);
            var startNode = doc.DocumentNode.SelectSingleNode("//wf_split_start");
            var endNode = doc.DocumentNode.SelectSingleNode("//wf_split_end");
            sStart = string.Empty;
            sEnd = string.Empty;

            // Content at index 0 needs no opening tags, only closing tags for the elements still
            // open at the cut, in innermost-first order.
            if (lStartIndex == 0)
            {
                var parent = endNode.ParentNode != null ? endNode.ParentNode : null;
                while (parent != null && parent.Name != "#document" && parent.Name != "#test")
                {

                    // Only unclosed ancestors get a closing tag, because the parsed text was cut
                    // at the range end.
                    if (!parent.Closed)
                        sEnd += "</" + parent.Name + ">";

                    parent = parent.ParentNode != null ? parent.ParentNode : null;
                }
            }
            // For a middle range, the opening tags are rebuilt outermost first by prepending, with
            // their attributes, and the still-open tags are closed at the end.
            if (lStartIndex > 0 && lStartIndex + lLength < sFieldFullHTML.Length)
            {
                //hier surounds holen, die wir für den Anfang und das Ende brauchen
                var parent = startNode.ParentNode != null ? startNode.ParentNode : null;
                while (parent != null && parent.Name != "#document" && parent.Name != "#test")
                {
                    sStart = "<" + parent.Name + msGetHtmlNodeAttributes(parent) + ">" + sStart;

                    parent = parent.ParentNode != null ? parent.ParentNode : null;
                }

                parent = endNode.ParentNode != null ? endNode.ParentNode : null;
                while (parent != null && parent.Name != "#document" && parent.Name != "#test")
                {
                    if(!parent.Closed)
                        sEnd += "</" + parent.Name + ">";

                    parent = parent.ParentNode != null ? parent.ParentNode : null;
                }
            }
            else
                if(lStartIndex > 0 && lStartIndex + lLength == sFieldFullHTML.Length)
                {
                    //hier surounds holen, die wir für den Anfang und das Ende brauchen
                    var parent = startNode.ParentNode != null ? startNode.ParentNode : null;
                    while (parent != null && parent.Name != "#document" && parent.Name != "#test")
                    {
                        sStart = "<" + parent.Name + msGetHtmlNodeAttributes(parent) + ">" + sStart;

                        parent = parent.ParentNode != null ? parent.ParentNode : null;
                    }
                }   
        }

        /// <summary>
        /// Gets attributes of node
        /// </summary>
        /// <param name="oNode"></param>
        /// <returns></returns>
        private string msGetHtmlNodeAttributes(HtmlNode oNode)
        {
            var osRetVal = new FastString();
            foreach(var attr in oNode.Attributes)
            {
                osRetVal.bAppend(" ");
                osRetVal.bAppend(attr.OriginalName);
                // An attribute with a blank value is written as its bare name.
                if (!string.IsNullOrWhiteSpace(attr.Value))
                {
                    osRetVal.bAppend("=\"");
                    osRetVal.bAppend(attr.Value);
                    osRetVal.bAppend("\"");
                }
            }

            return osRetVal.sString;
        }

        /// <summary>
        /// berechnet über das HtmlMeasure-Tool die Höhe des Feldes für verschiedene HTML-Schnitt-Längen
        /// der Content wird dabei nach bestimmten Markern geschnitten und vermessen
        /// wird ein Marker gefunden, der zu einem größeren Feld führt, so wird der HTML-Schnitt erlaubt
        /// wird für einen Marker ein Feld gefunden, welches zu groß ist, dann wird der gesamte Content verworfen und der gefundene Schnitt geniert
        /// </summary>
        internal int mlCalcFieldLengthAndHeight(string sFieldInnerHTML, decimal cMaxPossibleHeight, ref int lCalcCounter)
        {
            // Only the measured field's own cCalculatedHeight is reset here. gMeasureHeightInMM
            // writes each new height back into it, so the loop condition below reads the height of
            // the latest cut, not a local variable.
            var lCut = 0; //Länge des Cuts (nach wie viele Zeichen wird das InnerHTML geschnitten)
            cCalculatedHeight = 0;

            // Markers are tried in this order, so $FF$ wins over structural closing tags, and line
            // breaks are tried last. lStartIndex carries over between markers, so a later marker
            // only searches past the best cut found so far.
            var cutters = new List<string>(new string[] { "$FF$", "</div>", "</li>", "</ul>", "</tr>", "</table>", "</ol>", "<br />", "<br>", "<wbr/>" });

            //jetzt checken wir erst einmal, ob es "sicherere" Abbruch-Marker gibt
            int lStartIndex = 0;
            var cLastCalculatedHeight = 0M; //aktuelle Feldhöhe

            //es wird jeder Cutter gecheckt. Beispielsweise würde zuerst $FF$ gecheckt
            foreach (var cutter in cutters)
            {
                lCut = 0;
                cCalculatedHeight = decimal.Zero;
                // The loop ends once a cut measures at least cMaxPossibleHeight, or once a cut
                // reaches the full length. The cut that overflowed is never stored, so the last
                // cut that fitted stays in lStartIndex.
                while (cCalculatedHeight < cMaxPossibleHeight && lCut != sFieldInnerHTML.Length)
                {
                    int tempIndex = sFieldInnerHTML.IndexOf(cutter, lStartIndex, StringComparison.CurrentCultureIgnoreCase);

                    // A marker at position 0 is treated as not found. A cut of length zero would
                    // not move the split forward.
                    if (tempIndex <= 0)
                        break;
                            
                    // The cut ends after the marker, so the closing tag or break stays in the
                    // first part. For example, "</div>" found at 120 gives lCut 126.
                    lCut = tempIndex + cutter.Length;

                    // The prefix is wrapped in its open parent tags before it is measured, so the
                    // measured HTML is well formed.
                    var sCorrectedFieldHTML = msGetFieldSubstring(sFieldInnerHTML, 0, lCut);
                    var osCalculatedFieldHTML = new FieldContent(this, sCorrectedFieldHTML, oSection);
                    // This call overwrites cCalculatedHeight, and the check below tests that
                    // value.
                    osCalculatedFieldHTML.gMeasureHeightInMM();

                    lCalcCounter += 1;
                    
                    if (cCalculatedHeight < cMaxPossibleHeight)
                    {
                        //der letzte gefundene Marker wird nur dann gesetzt / gemerkt, wenn die Höhe des letzten gekürzten Templates größer /gleich ist
                        //sonst werden auch Dinge als Cutter genommen, die nicht groß sind und die, die man haben will, ignoriert
                        if (cCalculatedHeight >= cLastCalculatedHeight || lCut > lStartIndex)
                        {
                            cLastCalculatedHeight = cCalculatedHeight;
                            lStartIndex = lCut;
                            // A $FF$ cut that fits ends the search at once, so the break falls
                            // exactly at that marker.
                            if (cutter == "$FF$")
                            {
                                cCalculatedHeight = cLastCalculatedHeight;
                                return lStartIndex;
                            }
                        }
                    }
                }
            }
            // After all markers are tried, the height is restored to that of the chosen cut. It is
            // 0 and the return is 0 if no cut fitted, which means no split was found.
            cCalculatedHeight = cLastCalculatedHeight;
            return lStartIndex;           
        }

        internal string msGetFieldSubstring(string sFieldHTML, int lStartIndex, int lLength = -1)
        {
            //lLength anpassen ***************
            int lMaxLength = sFieldHTML.Length - lStartIndex;
            // lLength -1, or any length past the end, means everything from lStartIndex to the
            // end.
            if (lLength > lMaxLength || lLength == -1)
                lLength = lMaxLength;

            string sTagOfRemainder = string.Empty;
            string sTagListBeforeCut = string.Empty;
            mGetHTMLSurrounds(sFieldHTML, lStartIndex, lLength, out sTagListBeforeCut, out sTagOfRemainder);

            //die Korrektur nehmen wir vor, um zu zählen, weieviele Surround-Zeichen wir hinzugefügt haben. Dies ist wichtig für den nächsten FieldPart, 
            //damit die dort ermittelte lStartIndex passt, da wir ja im HTML weiter nicgts verändert haben
            lStartIndexCorrection = sTagListBeforeCut.Length;


            var sReturn = sTagListBeforeCut + sFieldHTML.Substring(lStartIndex, lLength) + sTagOfRemainder;

            return sReturn;
        }

        internal string msGetFieldInnerHTML(string sFieldHTML)
        {
            if (string.IsNullOrEmpty(sFieldHTML))
                return sFieldHTML;
            if (!sFieldHTML.Contains("<"))
                return sFieldHTML;
            //hier geht man davon aus, dass das Feld in einem div steht
            var lDivTagEnd = sFieldHTML.IndexOf('>');

            // This assumes the HTML is a single outer element that ends with "</div>". The text
            // between the first '>' and the last "</div>" is returned.
            return sFieldHTML.Substring(lDivTagEnd + 1, sFieldHTML.LastIndexOf("</div>") - lDivTagEnd - 1);
        }
        
        internal void mReplaceTop(ref string sHTML, decimal cNewTopInMM)
        {
            if (sHTML.bIsNullOrEmpty())
                return;
            int lTopStart = sHTML.IndexOf("top:");
            // The search starts after index 0, so a match at position 0 is ignored. Only the first
            // "top:" up to its ';' is replaced.
            if (lTopStart > 0)
            {
                //ermittle index wo classen-angabe endet
                int lTopEnd = sHTML.IndexOf(";", lTopStart);
                if (lTopEnd > lTopStart)
                {
                    sHTML = sHTML.Remove(lTopStart, lTopEnd + 1 - lTopStart).Insert(lTopStart, "top: " + cNewTopInMM.gsToCm() + ";");
                }
            }
        }

        internal void mReplaceHeight(ref string sHTML, decimal cNewHeightInMM, bool bForceHeight)
        {
            if (sHTML.bIsNullOrEmpty())
                return;
            var lHeightStart = sHTML.IndexOf("x-height:");
            // The x-height placeholder written by sPositionStyle is replaced. Without bForceHeight
            // it becomes expectedHeight, which is not a real CSS height, so the browser still lays
            // out freely.
            if (!(lHeightStart > 0))
                return;
            //ermittle index wo classen-angabe endet
            var lHeightEnd = sHTML.IndexOf(";", lHeightStart);
            // The ';' is kept, so the inserted value is followed by the original terminator.
            sHTML = sHTML.Remove(lHeightStart, lHeightEnd - lHeightStart);
            string sAttribute = "height:";
            if (!bForceHeight)
                sAttribute = "expectedHeight:";
            sHTML = sHTML.Insert(lHeightStart, sAttribute + cNewHeightInMM.gsToCm());
        }

        internal string msGetFieldDivTag(string sFieldHTML)
        {
            return sFieldHTML.Substring(0, sFieldHTML.IndexOf('>') + 1);
        }

        private void mReplaceBadHTMLSuffixes(ref string sHTML)
        {
            List<string> baddies = new List<string>();
            baddies.Add("<div><br />");
            baddies.Add("<div><br>");
            string sReplacement = @"<div>&nbsp;<br />";
            // A fixed-height field is not changed. For growing fields, an empty line at the start
            // of a div gets a non-breaking space, so its height is measured.
            if (this.HeightType != wfFieldHeightType.Fix)
            {
                foreach (string baddy in baddies)
                    sHTML = System.Text.RegularExpressions.Regex.Replace(sHTML, baddy, sReplacement, System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            }
        }

        #endregion
        #region type specific methods
        internal int lStartIndex = 0;
        internal int lLength = 0;
        internal int lLengthZeroCounter = 0;
        internal bool bForceHeight = false;
        internal int lStartIndexCorrection = 0;
        private string _sFieldHTML = null;
        private bool _bHideByCondition = false;
        private int _lLastRecordsetPosition = -1;
        private int _lastReportPageNumber = 0;

        /// <summary>
        /// gibt das HTML des Feldes zurück
        /// </summary>
        /// <returns></returns>
        public string gsGetFieldHTML(Recordset rsData, DynamicObject oDynAggregatedValues)
        {
            //invalidate all chaches, wenn neue Seite
            if (rsData == null || rsData.AbsolutePosition != _lLastRecordsetPosition || oReport.CurrentPageNumber != _lastReportPageNumber)
            {
                _lastReportPageNumber = oReport.CurrentPageNumber;
                _lLastRecordsetPosition = rsData == null ?  -1 : rsData.AbsolutePosition;
                // If the condition hides the field, the flag is cached, so later calls for the
                // same row and page also return empty.
                _bHideByCondition = false;

                if (!gbCheckShowCondition(rsData, oDynAggregatedValues))
                {
                    _bHideByCondition = true;
                    return string.Empty;
                }

                var osFieldHTML = new FastString();
                bDraw(osFieldHTML, rsData, oDynAggregatedValues);
                _sFieldHTML = osFieldHTML.sString;

                mReplaceBadHTMLSuffixes(ref _sFieldHTML);
            }
            else
            {
                //hier greifen wir auf den Cache zurück, wir sehen an den breaks nur das sich die rsData nicht geändert hat.
                //bei gleichem lBreakNum kann man also den alten Inhalt verwenden.
                //dies ist der Fall, wenn der Content eines Templates geteilt wird auf mehrere Seiten geteilt wird
                if (_bHideByCondition)
                    return string.Empty;
                //wenn der macht figelt, dass die cCalculatedTop-Eigenschaft im FastString gesteert wird und die Höhe ändert, muss die Position dementsprechend nachjustiert werden
                decimal top = (cCalculatedTop != decimal.Zero && this.bDesignModues == false) ? cCalculatedTop : mcTop;
                // Only the top is patched in cached HTML, because it can change between pages
                // while the content does not.
                mReplaceTop(ref _sFieldHTML, top);
            }

            // With a start or length set, only that slice of the inner HTML is returned, wrapped
            // in the original field div.
            if (lStartIndex > 0 || lLength > 0)
            {
                //wenn lStartIndex und lLength vorhanden sind, dann schneuden wir den neuen Teil des Field-InnerHTML heraus
                //create a field-substring
                var sFieldInnerHTML = msGetFieldInnerHTML(_sFieldHTML);
                sFieldInnerHTML = msGetFieldSubstring(sFieldInnerHTML, lStartIndex, lLength);

                var sFieldDivTag = msGetFieldDivTag(_sFieldHTML);

                return sFieldDivTag + sFieldInnerHTML + "</div>";
            }
            else
                return _sFieldHTML;
        }

        /// <summary>
        /// Hier wird der HTML-String für das Feld gebaut.
        /// </summary>
        public virtual bool bDraw(FastString osReport, Recordset rs, DynamicObject oDynAggregation)
        {
            //sollte nie nur aufgerufen werden!
            osReport.bAppend("<div> Smart Report </div>");
            return true;
        }

        #endregion
    }
}
