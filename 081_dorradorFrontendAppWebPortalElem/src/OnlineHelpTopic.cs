/*
 * Renders the content of the selected help topic, fetched from the help web service, inside a div.
 * bDraw reads the topic ID from the portal parameter the menu also reads. It fetches the content
 * and optionally a description for the page title, then rewrites the HTML string in order.
 * mReplaceHeadlineTag turns marked divs into heading tags, mReplaceInternalLinks turns label
 * markers into page links, and mInsertImgAltText numbers image alt texts. The last two run only
 * when the menu's per-language cache holds tree XML from the same server URL, so the menu must
 * have loaded the tree before.
 */
namespace dorrador.FrontendApp.WebPortal.Elements.JQuery
{
    using dorrador.FrontendApp.WebPortal.Base;
    using dorrador.Sys.Data;
    using dorrador.Sys.Tools;
    using dorrador.Sys.Xml;

    public class OnlineHelpTopic : WPElement
    {
        /// <summary>
        /// Returns false only when bReadProps fails; every other early exit returns true.
        /// </summary>
        public override bool bDraw(FastString osHTML)
        {
            string sContent;
            int lTopicID;
            string sClassLink;
            string sClassContainer;
            string sH1ReplaceClass;
            string sH2ReplaceClass;
            string sH3ReplaceClass;
            string sInnerLinkStart;
            string sInnerLinkEnd;
            string sLinkTextTemplate;
            string sServerURL;

            if(!this.bReadProps()) return false;

            sClassLink = this.oProps.get_sProp("WPFormatLinkExt", "");
            if(string.IsNullOrEmpty(sClassLink)) sClassLink = this.oProps.get_sProp("ClassLink", "");

            sClassContainer = this.oProps.get_sProp("WPFormatContainerExt", "");
            if(string.IsNullOrEmpty(sClassContainer)) sClassContainer = this.oProps.get_sProp("ClassContainer", "");

            sH1ReplaceClass = this.oProps.get_sProp("H1ReplaceClass", "");
            sH2ReplaceClass = this.oProps.get_sProp("H2ReplaceClass", "");
            sH3ReplaceClass = this.oProps.get_sProp("H3ReplaceClass", "");

            sLinkTextTemplate = this.oProps.get_sProp("LinkTextTemplate", "");
            // "$1" stands for the linked topic's name; the default shows only the name.
            if(string.IsNullOrEmpty(sLinkTextTemplate)) sLinkTextTemplate = "$1";

            sServerURL = this.oProps.get_sProp("HelpServerURL", "");

            //Erst mal das aktive Topic holen...
            lTopicID = Toolfunctions.glGetWebPortalParam(this.moPortalInfo, "OnlineHelpTopicID");
            // Without a selected topic the element renders nothing.
            if(lTopicID == 0) return true;

            //Kein Server eingetragen...
            if(string.IsNullOrEmpty(sServerURL))
            {
                if(this.moPortalInfo.bInEditMode)
                    osHTML.bAppend("{ Online Hilfe Inhalt: Bitte tragen Sie einen Hilfe-Server ein! }");
                return true;
            }
            else if(sServerURL.ToLower().Contains("hosting4.helpcenter.example/help/services/onlinehelp"))
            {
                // Same host restriction as in the menu for that one service URL.
                if(!SysOptions.get_sWebRootName(false, this.moPortalInfo.oClientInfo.sAppName).Contains("hosting2.helpcenter.example"))
                {
                    if(this.moPortalInfo.bInEditMode)
                        osHTML.bAppend("{ Online Hilfe Inhalt: Der eingestellte Server ist für Sie leider nicht erlaubt. Bitte tragen Sie eine andere Server-URL ein. }");
                    return true;
                }
            }

            //den Inhalt hollen...
            sContent = AspHelpTools.HelpTools.gsGetHelpContentFromWebService(sServerURL, lTopicID, this.moPortalInfo.sLanguage, string.Empty);

            // "$1" in TitleTemplate takes the topic description from a second service call. Quotes
            // and angle brackets become spaces because the title is placed inside a single-quoted
            // script string.
            var sTitle = this.gsGetShortText("TitleTemplate");
            if(!string.IsNullOrWhiteSpace(sTitle))
            {
                var topicDesc = AspHelpTools.HelpTools.gsGetHelpTopicDescFromWebService(sServerURL, lTopicID, this.moPortalInfo.sLanguage, string.Empty);
                sTitle = sTitle.Replace("$1", topicDesc);

                sTitle = sTitle.Replace("'", " ");
                sTitle = sTitle.Replace("\"", " ");
                sTitle = sTitle.Replace("<", " ");
                sTitle = sTitle.Replace(">", " ");
                osHTML.bAppend("<script> document.title='" + sTitle + "'; </script>");
            }

            //Überschriften-Divs durch H-Tags ersetzen
            if(!string.IsNullOrEmpty(sH1ReplaceClass)) this.mReplaceHeadlineTag(sH1ReplaceClass, "H1", ref sContent);
            // H2 and H3 replace every marked div, H1 only the first.
            if(!string.IsNullOrEmpty(sH2ReplaceClass)) this.mReplaceHeadlineTag(sH2ReplaceClass, "H2", ref sContent);
            if(!string.IsNullOrEmpty(sH3ReplaceClass)) this.mReplaceHeadlineTag(sH3ReplaceClass, "H3", ref sContent);

            //Links ersetzen... falls man einen Link gefunden hat
            sInnerLinkStart = "<label onclick=\"mOnLinkClick('";
            sInnerLinkEnd = "</label>";
            // The tree is needed both for inner links and for image alt texts, so it is loaded
            // when either marker occurs. It is never fetched here, only read from the menu's cache
            // under the same validity rule.
            if(sContent.Contains(sInnerLinkStart) || sContent.Contains("<img "))
            {
                XmlDocument oXML;
                string sCacheKey = "WP_OnlineHelpTree_Cache_" + this.moPortalInfo.sLanguage;
                string sXML = dorrador.Sys.Main.GeneralProperties.gsGetGeneralPropertyMemo(this.moPortalInfo.oClientInfo, sCacheKey, "");
                if(dorrador.Sys.Main.GeneralProperties.gsGetGeneralPropertyMemo(this.moPortalInfo.oClientInfo, sCacheKey + "_Server", "") != sServerURL) sXML = string.Empty;
                if(!string.IsNullOrEmpty(sXML))
                {
                    oXML = new XmlDocument();
                    if(oXML.loadXML(sXML))
                    {
                        // Each mReplaceInternalLinks call removes the first marker, or renames all
                        // of them on failure, so the loop ends. Links are built from the current
                        // page.
                        string sLink = Links.gsGetPageLink(this.moPortalInfo, this.moPage.lCurrentPageID);

                        while(sContent.Contains(sInnerLinkStart)) this.mReplaceInternalLinks(sInnerLinkStart, sInnerLinkEnd, oXML, ref sContent, sLink, sClassLink, sLinkTextTemplate);

                        //Beim letzten Schritt können Grafiken ergänzt werden...
                        this.mInsertImgAltText(ref sContent, lTopicID, oXML);
                    }
                }
            }

            //Prüft auf eingebettete Html-Javascript-Event-Listener und "entschärft" sie
            sContent = sContent.Replace("onclick=\"", "xsspreventonclick=\"");

            // Before output, every onclick=" attribute is renamed, including any unconverted link
            // labels; link conversion has to run before this because it searches for the onclick
            // marker.
            osHTML.bAppend("<DIV ID=\"" + this.sElementName + "\" ");
            if(!string.IsNullOrEmpty(sClassContainer)) osHTML.bAppend(" CLASS=\"" + sClassContainer + "\" ");
            osHTML.bAppend(">");
            osHTML.bAppend(sContent);
            osHTML.bAppend("</DIV>");

            //between some page switches, .net preservs the php session, thus to forsee a propper navigation - reset
            if(this.oProps.get_bProp("ResetParam", false))
                dorrador.FrontendApp.WebPortal.Base.Toolfunctions.gbSetWebPortalParam(this.moPortalInfo, "OnlineHelpTopicID", 0);

            // When ResetParam is set, the topic parameter has just been reset to 0, so a later
            // draw without a new parameter renders nothing.
            return true;
        }

        /// <summary>
        /// Inserts alt="&lt;topic text&gt; n" right after each "&lt;img ", numbering from 0, e.g.
        /// topic "Setup" with two images gives "Setup 0" and "Setup 1". The method returns without
        /// changes when the topic or its Text node is missing, and each search resumes just after
        /// the last insert position.
        /// </summary>
        private void mInsertImgAltText(ref string sContent, int lTopicID, XmlDocument oXML)
        {
            string sTopicName = " ASDf ";
            bool bMore = true;
            int i = 1;
            int j = -1;

            var topicNode = oXML.selectSingleNode("//TreeViewNode[ID='" + lTopicID.ToString() + "']");
            if(topicNode == null) return;
            topicNode = topicNode.selectSingleNode("Text");
            if(topicNode == null) return;
            sTopicName = topicNode.text;

            while(bMore)
            {
                i = sContent.IndexOf("<img ", i);
                if(i > -1)
                {
                    i = i + "<img ".Length;
                    j = j + 1;
                    sContent = sContent.Insert(i, " alt=\"" + sTopicName + " " + j.ToString() + "\" ");
                }
                else bMore = false;
            }
        }

        /// <summary>
        /// Replaces the exact div with a single-quoted class, up to the next "&lt;/div&gt;", by the
        /// target tag around the inner text, e.g. &lt;div class='h'&gt;Intro&lt;/div&gt; with H2
        /// gives &lt;H2&gt;Intro&lt;/H2&gt;. A nested div ends the match at its own closing tag.
        /// </summary>
        private void mReplaceHeadlineTag(string sReplaceClass, string sTargetTag, ref string sContent)
        {
            string sLinkStartTag = "<div class='" + sReplaceClass + "'>";
            string sLinkEndTag = "</div>";

            while(sContent.Contains(sLinkStartTag))
            {
                int lPosStart = sContent.IndexOf(sLinkStartTag);
                int lPosEnd = sContent.IndexOf(sLinkEndTag, lPosStart) + sLinkEndTag.Length;
                // Without a closing div, IndexOf yields -1 and lPosEnd becomes 5; when that is not
                // past the start the method stops instead of looping.
                if(lPosStart >= lPosEnd) return;
                string sTempText = sContent.Substring(lPosStart, lPosEnd - lPosStart);
                sTempText = sTempText.Replace(sLinkStartTag, string.Empty);
                sTempText = sTempText.Replace(sLinkEndTag, string.Empty);

                sContent = sContent.Remove(lPosStart, lPosEnd - lPosStart);
                sContent = sContent.Insert(lPosStart, "<" + sTargetTag + ">" + sTempText + "</" + sTargetTag + ">");
                if(sTargetTag == "H1") return;  //bei <H1> nur einmal...
            }

            return;
        }

        /// <summary>
        /// Handles only the first marker. It reads the topic ID up to the next quote, removes the
        /// span through the next "&lt;/label&gt;" and inserts an anchor in its place. E.g. marker
        /// for topic 12 with Text "Setup", DirectCallName "setup" and template "[$1]" gives &lt;A
        /// HREF=".../setup.aspx"&gt;[Setup]&lt;/A&gt;. The label's own text is dropped.
        /// </summary>
        private void mReplaceInternalLinks(string sInnerLinkStart, string sInnerLinkEnd, XmlDocument oXML, ref string sContent, string sLink, string sClassLink, string sLinkTextTemplate)
        {
            int lPosStart = sContent.IndexOf(sInnerLinkStart);
            int lPosEnd = sContent.IndexOf(sInnerLinkEnd, lPosStart) + sInnerLinkEnd.Length;
            // Without a closing label, lPosEnd becomes 7; if that is not past the start, every
            // marker is replaced by plain text, which ends the caller's loop.
            if(!(lPosStart < lPosEnd))
            {
                sContent = sContent.Replace(sInnerLinkStart, " BAD LINK CONVERSION ");
                return;
            }

            //die Topic-Nummer aus dem "gesetzten" Link rausholen
            string sTempText = sContent.Substring(lPosStart, lPosEnd - lPosStart);
            sTempText = sTempText.Replace(sInnerLinkStart, string.Empty);
            sTempText = sTempText.Substring(0, sTempText.IndexOf("'"));
            var tempTopicID = DataTypeFunctions.glCInt(sTempText);

            //Den innere Link aus dem Inhalt entfernen
            sContent = sContent.Remove(lPosStart, lPosEnd - lPosStart);

            // A non-positive or unparsable ID, an unknown topic, or an empty Text or
            // DirectCallName leaves the span removed with nothing inserted.
            if(tempTopicID > 0)
            {
                XmlNode oNode = oXML.selectSingleNode("//TreeViewNode[ID='" + tempTopicID.ToString() + "']");
                if(oNode == null) return;

                string tempTopicName = oNode.selectSingleNode("Text").text;
                string sDirectCallName = oNode.selectSingleNode("DirectCallName").text;

                if(string.IsNullOrEmpty(tempTopicName) || string.IsNullOrEmpty(sDirectCallName)) return;
                if(!sDirectCallName.StartsWith("/")) sDirectCallName = "/" + sDirectCallName;
                // sLink is a local string, so each call starts again from the page link the caller
                // passed.
                sLink = sLink.Replace(".aspx", sDirectCallName + ".aspx");

                tempTopicName = sLinkTextTemplate.Replace("$1", tempTopicName);

                sLink = "<A HREF=\"" + sLink + "\" ";
                if(!string.IsNullOrEmpty(sClassLink)) sLink = sLink + " CLASS=\"" + sClassLink + "\" ";
                sLink = sLink + ">" + tempTopicName + "</A>";
                sContent = sContent.Insert(lPosStart, sLink);
            }
        }
    }
}
