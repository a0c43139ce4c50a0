/*
 * Renders the online help navigation as a nested HTML list with a jQuery click handler, built from
 * a help tree XML that a help web service returns. bDraw first writes derived icon paths, CSS
 * classes, a link template and the active topic ID into the element's props. It then loads the
 * tree XML from a per-language general-property cache, or fetches and caches it.
 * moGetOpendTopicIDList collects the active topic and its ancestors, and the recursive
 * mAppendNodes renders the list from the props bDraw wrote. The topic element reads the same cache
 * key to convert its inner links.
 */
namespace dorrador.FrontendApp.WebPortal.Elements.JQuery
{
    using System;
    using System.Collections.Generic;

    using dorrador.FrontendApp.WebPortal.Base;
    using dorrador.Sys.Data;
    using dorrador.Sys.Tools;
    using dorrador.Sys.Xml;

    public class OnlineHelpMenu : WPElement
    {
        /// <summary>
        /// Returns false only when bReadProps fails; every configuration or loading problem returns
        /// true, with a notice written only in edit mode.
        /// </summary>
        public override bool bDraw(FastString osHTML)
        {
            if(!this.bReadProps()) return false;

            string sServerURL = string.Empty;
            string sLanguage = this.moPortalInfo.sLanguage;
            string sAppName = string.Empty;
            string sXML = string.Empty;
            int lToggelSpeed = 0;
            int lTargetPage = 0;
            int lActiveTopicID = 0;
            List<int> oOpenTopics;
            XmlDocument oXML;

            DynamicObject oProps = this.oProps;

            // Configured image names become full paths under the portal image path, e.g.
            // ImageTreeOpen "open.gif" yields IconOpen "<image path>/open.gif"; an empty name
            // leaves the Icon prop unchanged.
            string iconName = oProps.get_sProp("ImageTreeClose", "");
            if(!string.IsNullOrEmpty(iconName)) this.oProps.set_Prop("IconClose", Toolfunctions.gsGetImagePath(this.moPortalInfo, true, false) + "/" + iconName);

            iconName = oProps.get_sProp("ImageTreeOpen", "");
            if(!string.IsNullOrEmpty(iconName)) this.oProps.set_Prop("IconOpen", Toolfunctions.gsGetImagePath(this.moPortalInfo, true, false) + "/" + iconName);

            iconName = oProps.get_sProp("ImageTopic", "");
            if(!string.IsNullOrEmpty(iconName)) this.oProps.set_Prop("IconTopic", Toolfunctions.gsGetImagePath(this.moPortalInfo, true, false) + "/" + iconName);

            //neue Formate falls vorhanden
            oProps.set_Prop("ClassMain", string.IsNullOrEmpty(oProps.get_sProp("WPFormatMainExt", "")) ? oProps.get_sProp("ClassMain", "") : oProps.get_sProp("WPFormatMainExt", ""));
            // Each Class prop, ClassMain above included, is overwritten by its WPFormat...Ext
            // counterpart when that is non-empty and otherwise keeps its own value.
            oProps.set_Prop("ClassIcon", string.IsNullOrEmpty(oProps.get_sProp("WPFormatIconExt", "")) ? oProps.get_sProp("ClassIcon", "") : oProps.get_sProp("WPFormatIconExt", ""));
            oProps.set_Prop("ClassLink", string.IsNullOrEmpty(oProps.get_sProp("WPFormatLinkExt", "")) ? oProps.get_sProp("ClassLink", "") : oProps.get_sProp("WPFormatLinkExt", ""));
            oProps.set_Prop("ClassUL", string.IsNullOrEmpty(oProps.get_sProp("WPFormatULExt", "")) ? oProps.get_sProp("ClassUL", "") : oProps.get_sProp("WPFormatULExt", ""));
            oProps.set_Prop("ClassLinkActive", string.IsNullOrEmpty(oProps.get_sProp("WPFormatLinkActiveExt", "")) ? oProps.get_sProp("ClassLinkActive", "") : oProps.get_sProp("WPFormatLinkActiveExt", ""));

            sServerURL = oProps.get_sProp("HelpServerURL", "");
            // Passed unchanged to the jQuery toggle call in the script below; 0 shows or hides the
            // child list at once.
            lToggelSpeed = oProps.get_lProp("ToggleSpeed", 0);
            lTargetPage = oProps.get_lProp("TargetPage", 0);

            // The key depends only on the language, so every menu of that language shares one
            // cached tree. The companion "_Server" entry records which URL produced it, and a
            // mismatch with the configured URL discards the cached XML so it is fetched again.
            string sCacheKey = "WP_OnlineHelpTree_Cache_" + sLanguage;
            sXML = dorrador.Sys.Main.GeneralProperties.gsGetGeneralPropertyMemo(this.moPortalInfo.oClientInfo, sCacheKey, "");
            if(dorrador.Sys.Main.GeneralProperties.gsGetGeneralPropertyMemo(this.moPortalInfo.oClientInfo, sCacheKey + "_Server", "") != sServerURL) sXML = string.Empty;
            if(string.IsNullOrEmpty(sXML))
            {
                // Without a server URL nothing can be fetched, so the menu renders nothing.
                if(string.IsNullOrEmpty(sServerURL))
                {
                    if(this.moPortalInfo.bInEditMode)
                        osHTML.bAppend("{ Online Hilfe Menü: Bitte tragen Sie einen Hilfe-Server ein! }");
                    return true;
                }
                else if(sServerURL.ToLower().Contains("hosting4.helpcenter.example/help/services/onlinehelp"))
                {
                    // One specific help service URL is accepted only when the application's web
                    // root name contains a specific host name; otherwise nothing is fetched or
                    // cached.
                    if(!SysOptions.get_sWebRootName(false, this.moPortalInfo.oClientInfo.sAppName).Contains("hosting2.helpcenter.example"))
                    {
                        if(this.moPortalInfo.bInEditMode)
                            osHTML.bAppend("{ Online Hilfe Menü: Der eingestellte Server ist für Sie leider nicht erlaubt. Bitte tragen Sie eine andere Server-URL ein. }");
                        return true;
                    }
                }

                // sAppName is still empty here, so the service receives an empty app name. The
                // result is cached as returned; an empty value counts as a cache miss on the next
                // draw.
                sXML = AspHelpTools.HelpTools.gsGetHelpTreeFromWebService(sServerURL, sLanguage, sAppName);

                // Tree and server URL are stored together because both this element and the topic
                // element treat the pair as one cache entry.
                dorrador.Sys.Main.GeneralProperties.gbSetGeneralPropertyMemo(this.moPortalInfo.oClientInfo, sCacheKey, sXML);
                dorrador.Sys.Main.GeneralProperties.gbSetGeneralPropertyMemo(this.moPortalInfo.oClientInfo, sCacheKey + "_Server", sServerURL);
            }

            //falls das target hier nicht gesetzt ist, das aktuelle setzen...
            if(lTargetPage == 0) lTargetPage = this.moPage.lCurrentPageID;
            // mAppendNodes builds every topic link from this template, so it must be set before
            // the list is rendered.
            oProps.set_Prop("LinkTemplate", Links.gsGetPageLink(this.moPortalInfo, lTargetPage));

            //Menü ist abhängig vom aktuellen Thema, prüfen ob es einen Parameter dazu gibt
            //Parameter wird beim Menüklick über die Link gesetzt
            lActiveTopicID = Toolfunctions.glGetWebPortalParam(this.moPortalInfo, "OnlineHelpTopicID");
            // Stored as a prop because mAppendNodes reads the active ID from the props for each
            // node.
            oProps.set_Prop("ActiveTopicID", lActiveTopicID);

            oXML = new XmlDocument();
            // An empty or unparsable XML ends drawing. The cache is not cleared, so the same
            // cached text is reused until the server URL changes.
            if(string.IsNullOrEmpty(sXML) || !oXML.loadXML(sXML))
            {
                if(this.moPortalInfo.bInEditMode)
                    osHTML.bAppend("{ Fehler beim Laden des XMLs für das Hilfe-Menü }");
                return true;
            }

            oOpenTopics = this.moGetOpendTopicIDList(oXML, lActiveTopicID);

            //Der Html-Code wird aufgezeichnet
            osHTML.bAppend("<div id=\"" + this.sElementName + "\" ");
            if(!string.IsNullOrEmpty(this.oProps.get_sProp("ClassMain", ""))) osHTML.bAppend(" class=\"" + this.oProps.get_sProp("ClassMain", "") + "\" ");
            osHTML.bAppend(">");
            //und der Baum wird aus dem XML heraus initialisiert
            mAppendNodes(this.moPortalInfo, ref osHTML, oXML.documentElement.childNodes(), this.oProps, true, oOpenTopics);

            osHTML.bAppend("<script> ");
            osHTML.bAppend(" $(document).ready(function(){ ");
            osHTML.bAppend(" $(function() { ");
            //toggle function für IMG im WebpArt mit Childs
            osHTML.bAppend(" $('#"+this.sElementName+"').find('IMG').click(function(e){ ");
            //icon swap if there are childs
            osHTML.bAppend(" if($(this).attr(\"childs\") == \"y\") { if($(this).parent().parent().children('UL').is(\":visible\")) { $(this)[0].src = \"" + this.oProps.get_sProp("IconClose", "") + "\" } else { $(this)[0].src = \"" + this.oProps.get_sProp("IconOpen", "") + "\" }}");
            osHTML.bAppend(" $(this).parent().parent().children('UL').toggle(" + lToggelSpeed.ToString() + "); ");

            osHTML.bAppend(" }); ");
            osHTML.bAppend(" }); ");
            osHTML.bAppend(" }); ");
            osHTML.bAppend(" </script>");
            osHTML.bAppend("</div>");

            return true;
        }

        ///<param name="lActiveTopicID">Id of the active help topic</param>
        ///<returns>List of topic nodes that should be opend</returns>
        private List<int> moGetOpendTopicIDList(XmlDocument oXML, int lActiveTopicID)
        {
            // Starts at the TreeViewNode whose ID child equals the active topic and walks up
            // through parentNode, collecting each ID; e.g. active 7 nested as 1 > 3 > 7 gives [7,
            // 3, 1]. If no node matches, the loop does not run and the list stays empty.
            List<int> oRetOpenTopics = new List<int>();
            if(lActiveTopicID == 0) return oRetOpenTopics;

            XmlNode oActiveNode = null;

            //aktives Topic holen
            oActiveNode = oXML.selectSingleNode("//TreeViewNode[ID='" + lActiveTopicID.ToString() + "']");

            //aufsteigend alle Knoten bis zur Wurzel
            for(XmlNode oTempNode = oActiveNode; oTempNode != null; oTempNode = oTempNode.parentNode())
            {
                // The walk ends at the first ancestor without an ID child, such as the document
                // element.
                if(oTempNode.selectSingleNode("ID") == null) return oRetOpenTopics;
                int lTempTopicID = DataTypeFunctions.glCInt(oTempNode.selectSingleNode("ID").text);
                if(!oRetOpenTopics.Contains(lTempTopicID))
                    oRetOpenTopics.Add(lTempTopicID);
            }

            return oRetOpenTopics;
        }

        /// <summary>
        /// Writes one UL for oNodeList and recurses into each node's TreeViewNode children, so the
        /// HTML nesting mirrors the XML. Each node needs ID and Text children, while DirectCallName
        /// is optional. bShow hides this UL when false; it is reassigned per node before the
        /// recursion.
        /// </summary>
        private void mAppendNodes(PortalInfo oPortalInfo, ref FastString osHTML, XmlNodeList oNodeList, DynamicObject oProps, bool bShow, List<int> oOpenTopics)
        {
            int lTopicID = 0;
            string sTopicText;

            string sDirectCallName = string.Empty;
            bool bHasChilds;
            string sTopicLink = string.Empty;
            XmlNodeList oChildNodes = null;
            bool bActive;

            string sClassLink = this.oProps.get_sProp("ClassLink", "");
            string sClassLinkActive = this.oProps.get_sProp("ClassLinkActive", "");
            // An empty active class falls back to ClassLink, so active links still get the normal
            // class.
            if(string.IsNullOrEmpty(sClassLinkActive)) sClassLinkActive = sClassLink;

            osHTML.bAppend("<UL");
            if(!bShow) osHTML.bAppend(" style=\"display: none;\" ");
            if(!string.IsNullOrEmpty(oProps.get_sProp("ClassUL", ""))) osHTML.bAppend(" class=\"" + oProps.get_sProp("ClassUL", "") + "\" ");
            osHTML.bAppend(">");
            XmlNode oTempNode = null;
            foreach(XmlNode oXMLNode in oNodeList)
            {
                // Reset per node so a node without DirectCallName doesn't reuse the previous
                // node's name.
                sDirectCallName = string.Empty;
                oTempNode = oXMLNode.selectSingleNode("DirectCallName");
                if(oTempNode != null) sDirectCallName = oXMLNode.selectSingleNode("DirectCallName").text;

                //Link zum Topic bauen
                if(!string.IsNullOrEmpty(sDirectCallName))
                {
                    // A leading slash is ensured, e.g. template "/site/page.aspx" with "intro"
                    // becomes "/site/page/intro.aspx". Replace acts on every ".aspx" in the
                    // template.
                    if(!sDirectCallName.StartsWith("/")) sDirectCallName = "/" + sDirectCallName;
                    sTopicLink = oProps.get_sProp("LinkTemplate", "").Replace(".aspx", sDirectCallName + ".aspx");
                }
                else
                    sTopicLink = string.Empty;

                oChildNodes = oXMLNode.selectNodes("TreeViewNode");
                bHasChilds = oChildNodes.length > 0;
                lTopicID = DataTypeFunctions.glCInt(oXMLNode.selectSingleNode("ID").text);
                sTopicText = oXMLNode.selectSingleNode("Text").text;

                // Compares with the ActiveTopicID prop that bDraw wrote.
                bActive = (lTopicID == this.oProps.get_lProp("ActiveTopicID", 0));

                //noch kein Item des Baums => LI aufzeichnen
                osHTML.bAppend("<li style=\"list-style:none;\" ");
                // The LI id combines element name and topic ID, e.g. "Menu1_42".
                osHTML.bAppend(" id=\"" + this.sElementName + "_" + lTopicID.ToString() + "\" ");
                osHTML.bAppend(">");

                osHTML.bAppend("<NOBR>");

                osHTML.bAppend("<IMG ");
                if(!string.IsNullOrEmpty(oProps.get_sProp("ClassIcon", "")))
                    osHTML.bAppend(" class=\"" + oProps.get_sProp("ClassIcon", "") + "\" ");

                //das Icon
                if(bHasChilds)
                {
                    //je nachdem ob der Knoten offen oder geschlossen sein soll...
                    if(oOpenTopics.Contains(lTopicID) | bActive)
                        osHTML.bAppend(" src=\"" + oProps.get_sProp("IconOpen", "") + "\" ");
                    else
                        osHTML.bAppend(" src=\"" + oProps.get_sProp("IconClose", "") + "\" ");

                    // The click script reads this attribute to decide whether to swap the icon.
                    osHTML.bAppend(" childs=\"y\" ");
                }
                else
                {
                    osHTML.bAppend(" src=\"" + oProps.get_sProp("IconTopic", "") + "\" ");
                    osHTML.bAppend(" childs=\"n\" ");
                }
                //Icon fertig...
                osHTML.bAppend("></IMG>");

                osHTML.bAppend("<A");
                //Seite aufrufen...
                if(!string.IsNullOrEmpty(sTopicLink))
                    osHTML.bAppend(" HREF=\"" + sTopicLink + "\" ");

                //CSS-Klasse vergeben
                if(bActive)
                {
                    if(!string.IsNullOrEmpty(sClassLinkActive))
                        osHTML.bAppend(" class=\"" + sClassLinkActive + "\" ");
                    else if(!string.IsNullOrEmpty(sClassLink))
                        osHTML.bAppend(" class=\"" + sClassLink + "\" ");
                }
                else
                {
                    if(!string.IsNullOrEmpty(sClassLink))
                        osHTML.bAppend(" class=\"" + sClassLink + "\" ");
                }

                //den Anzeigetext verlinken...
                osHTML.bAppend(">");
                // The topic text is appended as the XML gives it.
                osHTML.bAppend(sTopicText);
                osHTML.bAppend("</A>");

                osHTML.bAppend("</NOBR>");

                //ggf. Children aufzeichnen...
                bShow = bActive | oOpenTopics.Contains(lTopicID);
                // The child list is visible when the node is active or on the active path, which
                // matches the open icon chosen above.
                if(bHasChilds)
                    this.mAppendNodes(oPortalInfo, ref osHTML, oChildNodes, oProps, bShow, oOpenTopics);

                // LI fertig...
                osHTML.bAppend("</li>");
            }
            osHTML.bAppend("</UL>");

            return;
        }
    }
}
