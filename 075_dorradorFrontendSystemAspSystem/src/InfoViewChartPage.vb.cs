/*
 * Renders an info view whose caption can come from a user preference and whose body is the default
 * chart container for the view's name.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;

namespace dorrador.FrontendSystem.AspSystem
{
    public class InfoViewChartPage : InfoView
    {

        public override string sWriteHeader()
        {

            // A non-empty preference InfoView_<sName>_Caption replaces the caption and is
            // HTML-encoded before the base header renders it.
            string sValue = User.gsGetUserPreference(oClientInfo, "InfoView_" + sName + "_Caption");

            if (sValue.bIsNotNullOrEmpty())
            {
                sCaption = System.Web.HttpUtility.HtmlEncode(sValue);
            }

            return base.sWriteHeader();
        }

        public override string sWriteBody()
        {

            dorrador.Sys.Tools.FastString sbHtml = new dorrador.Sys.Tools.FastString();

            sbHtml.bAppend(InfoViewTools.gsDefaultChartContainer(oClientInfo, sName));

            return sbHtml.sString;
        }
    }
}
