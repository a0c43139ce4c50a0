/*
 * Builds HTML fragments for tablet navigation: a home link, and module links whose image, caption
 * and target window come from the tsTabModules row matching a module name. Each method appends
 * markup to a FastString and returns its text, and the module methods return an empty string when
 * no row matches. Every link carries the current client's sClientID in its query string, and each
 * visible caption goes through Dictionary.gsTranslate. The overloads without a root path pass
 * "../", which prefixes both link and image paths.
 */
using System.Web;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
namespace dorrador.FrontendApp.AspTabletTools
{
    using PublicEnums = dorrador.Sys.Data.PublicEnums;
    public class PageTools
    {
        /// <summary>
        /// schreibt den Link zum Home.aspx, Bild "img/home"
        /// </summary>
        public static string gsWriteHomeLink(ClientInfo oClientInfo)
        {
            return gsWriteHomeLink(oClientInfo, "../");
        }
        public static string gsWriteHomeLink(ClientInfo oClientInfo, string sRootPath)
        {
            FastString sb = new FastString();
            sb.bAppend("<div class=\"divHome\">" + StringFunctions.vbCrLf());
            // With sRootPath "../" and client ID "7" the link becomes
            // "../Home/Home.aspx?ClientID=7".
            string sTempLink = sRootPath + "Home/Home.aspx";
            sTempLink = sTempLink + "?ClientID=" + oClientInfo.sClientID;
            sb.bAppend("<a href=\"" + sTempLink + "\" >");
            sb.bAppend("<img class=\"imgNavi\" src=\"" + sRootPath + "img/home/home.png\" />" + StringFunctions.vbCrLf());
            sb.bAppend("</a>");
            // The three non-breaking spaces indent the caption and are not collapsed by HTML
            // whitespace handling.
            sb.bAppend("<div class=\"txtNavi\">\u00A0\u00A0\u00A0" + Dictionary.gsTranslate(oClientInfo, "Home") + "</div>" + StringFunctions.vbCrLf());
            sb.bAppend("</div>" + StringFunctions.vbCrLf());
            return sb.sString;
        }
        public static string gsWriteModuleSubLink(ClientInfo oClientInfo, string sModule)
        {
            return gsWriteModuleSubLink(oClientInfo, sModule, "../");
        }
        public static string gsWriteModuleSubLink(ClientInfo oClientInfo, string sModule, string sRootPath)
        {
            FastString sb = new FastString();
            FastRecordset rs = new FastRecordset();
            // Columns are read by position below: 0 is ImageName, 1 is ModuleDesc, 2 is
            // WindowOpenType. gsStr2Sql turns the module name into an SQL literal for the filter.
            rs = DataMethods.gfrsGetFastRecordset(oClientInfo,
                "ImageName,ModuleDesc,WindowOpenType", "tsTabModules", "ModuleName=" + DataTools.gsStr2Sql(sModule), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            // EOF here means no module of that name, so nothing is rendered; otherwise only the
            // first row is used.
            if (rs.EOF) return "";
            sb.bAppend("<div class=\"divNavi\">" + StringFunctions.vbCrLf());
            string sImageName;
            string sLink;
            string sDesc;
            int lOpenType;
            sDesc = rs[1].sValue;
            sImageName = rs[0].sValue;
            lOpenType = rs[2].lValue;
            sLink = "Home/ModuleMain.aspx";
            sLink = sRootPath + sLink;
            sLink = sLink + "?ClientID=" + oClientInfo.sClientID;
            // URL-encoding keeps spaces or an & in the module name from splitting the query
            // string.
            sLink = sLink + "&Module=" + HttpUtility.UrlEncode(sModule);
            sImageName = sRootPath + "img/home/" + sImageName;
            // Attribute-encoding turns the query separator & into &amp; inside href, which the
            // browser decodes back.
            sb.bAppend("<a href=\"" + HttpUtility.HtmlAttributeEncode(sLink) + "\" ");
            // WindowOpenType 1 opens the module in a new window or tab; any other value keeps the
            // current one.
            if (lOpenType == 1) sb.bAppend("target=\"_blank\"");
            sb.bAppend(">");
            sb.bAppend("<img class=\"imgNavi\" src=\"" + sImageName + "\" />" + StringFunctions.vbCrLf());
            sb.bAppend("</a>");
            sb.bAppend("<div class=\"txtNavi\">" + Dictionary.gsTranslate(oClientInfo, sDesc) + "</div>" + StringFunctions.vbCrLf());
            sb.bAppend("</div>" + StringFunctions.vbCrLf());
            return sb.sString;
        }
        public static string gsWriteSubNaviLink(ClientInfo oClientInfo, string sModule, string sRootPath, string sParams)
        {
            FastString sb = new FastString();
            FastRecordset rs = new FastRecordset();
            // PagePath supplies the target page here, so the column positions shift: 0 ImageName,
            // 1 ModuleDesc, 2 PagePath, 3 WindowOpenType.
            rs = DataMethods.gfrsGetFastRecordset(oClientInfo,
                "ImageName,ModuleDesc,PagePath,WindowOpenType", "tsTabModules", "ModuleName=" + DataTools.gsStr2Sql(sModule), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (rs.EOF) return "";
            sb.bAppend("<div class=\"divNaviSub\" >" + StringFunctions.vbCrLf());
            string sImageName;
            string sLink;
            string sDesc;
            int lOpenType;
            sImageName = rs[0].sValue;
            sDesc = rs[1].sValue;
            sLink = rs[2].sValue;
            lOpenType = rs[3].lValue;
            sLink = sRootPath + sLink;
            // PagePath may already hold a query; "Orders/List.aspx?Mode=1" with root "../" becomes
            // "../Orders/List.aspx?Mode=1&ClientID=7", while a path without "?" gets
            // "?ClientID=7".
            if (sLink.Contains("?"))
                sLink = sLink + "&ClientID=" + oClientInfo.sClientID;
            else
                sLink = sLink + "?ClientID=" + oClientInfo.sClientID;
            // sParams is appended as given, so callers pass ready-formed key=value pairs; an empty
            // sParams leaves a trailing "&".
            sLink = sLink + "&" + sParams;            
            sImageName = sRootPath + "img/home/" + sImageName;
            sb.bAppend("<a href=\"" + HttpUtility.HtmlAttributeEncode(sLink) + "\" ");
            if (lOpenType == 1) sb.bAppend("target=\"_blank\"");
            sb.bAppend(">");
            sb.bAppend("<img class=\"imgNaviSub\" src=\"" + sImageName + "\" />");
            sb.bAppend("</a>");
            string sDescTrans = Dictionary.gsTranslate(oClientInfo, sDesc);
            sb.bAppend("<div class=\"txtNaviSub\" >" + sDescTrans + "</div>" + StringFunctions.vbCrLf());
            sb.bAppend("</div>" + StringFunctions.vbCrLf());
            return sb.sString;
        }        
    }
}
