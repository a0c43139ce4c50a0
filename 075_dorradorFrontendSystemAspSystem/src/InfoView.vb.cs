/*
 * Renders a panel as two table rows: a caption row from sWriteHeader and a content row from
 * sWriteBody. The public fields are set from outside. bInit settles the caption, and it should run
 * before rendering, because sWriteHeader uses sCaption as it stands. Subclasses replace either
 * part.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.FrontendSystem.AspSystem
{
    public class InfoView
    {

        public ClientInfo oClientInfo;

        public string sName;
        public string sDesc;
        public string sParams;
        public bool bSmallMode;
        public bool bLowLevelHTML;
        public string sMessage;
        public string sCaption;
        public string sAddParams;
        public string sConfigDesc;


        /// <summary>
        /// The caption falls back to sDesc and then to sName; the method always returns true.
        /// </summary>
        public virtual bool bInit()
        {

            if (sCaption.bIsNullOrEmpty()) sCaption = sDesc;
            if (sCaption.bIsNullOrEmpty()) sCaption = sName;

            return true;
        }


        /// <summary>
        /// With a config text, the caption cell holds a nested table with the caption text and a
        /// clickable cell that calls gInfoViewConfig&lt;sName&gt;(). Without one, the caption
        /// stands alone in a differently styled cell.
        /// </summary>
        public virtual string sWriteHeader()
        {

            FastString sbHtml = new FastString();

            sbHtml.bAppend("<tr height=\"42px\">");

            string sWebPageRoot = "";
            if (oClientInfo!=null) sWebPageRoot = oClientInfo.sWebPageRoot;

            if (sConfigDesc.bIsNotNullOrEmpty())
            {
                //Caption-Zelle
                sbHtml.bAppend("<td  id=\"tdInfoView" + sName + "Caption\" class=\"clsInfoViewCaption\">");

                //Image
                string sImageStyle = "onmouseover=\"this.style.backgroundColor='#a0d0ff'\" onmouseout=\"this.style.backgroundColor=''\" style=\"cursor:hand\" ";

                // When no web root is known, for example without client info, the config text is
                // shown as plain text instead of as the settings image's tooltip; quotes are
                // escaped so that the text stays inside the title attribute.
                if (sWebPageRoot.bIsNotNullOrEmpty())
                {
                    //Ausgabefenster-Konfiguration
                    sConfigDesc = sConfigDesc.Replace("\"", "&quot;");
                    sConfigDesc = "<img src=\"" + sWebPageRoot + "/images/workplace50/settings.png\" " + sImageStyle + " title=\"" + sConfigDesc + "\" >";
                }

                sbHtml.bAppend("<table width=100% height=100% cellspacing=0 cellpadding=0><tr>");

                sbHtml.bAppend("<td width=50% class=\"clsInfoViewCaptionText\"><nobr>" + sCaption + "</nobr></td>");
                sbHtml.bAppend("<td width=50% align=right onclick=\"gInfoViewConfig" + sName + "()\" >" + sConfigDesc + "</td>");

                // Zellenbreite beinhaltet mehr px
                sbHtml.bAppend("<td width=3px>&nbsp;</td>");
                sbHtml.bAppend("</tr></table>");
                
            }
            else
            {
                sbHtml.bAppend("<td  id=\"tdInfoView" + sName + "Caption\" class=\"clsInfoViewCaptionPlusText\">");
                sbHtml.bAppend("<nobr>" + sCaption + "</nobr>");
            }
            
            sbHtml.bAppend("</td></tr>" + Sys.Tools.StringFunctions.vbCrLf() + Sys.Tools.StringFunctions.vbCrLf());

            return sbHtml.sString;
        }

        public virtual string sWriteBody()
        {

            FastString sbHtml = new FastString();

            sbHtml.bAppend("<tr height=\"*\"><td>");
            // The message is inserted as raw HTML.
            sbHtml.bAppend(sMessage);
            sbHtml.bAppend("</td></tr>" + Sys.Tools.StringFunctions.vbCrLf() + Sys.Tools.StringFunctions.vbCrLf());

            return sbHtml.sString;
        }

    }
}
