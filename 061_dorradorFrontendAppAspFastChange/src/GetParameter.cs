using dorrador.Sys.Data;
using dorrador.Sys.Xml;

namespace dorrador.FrontendApp.AspFastChange
{
    /// <summary>
    /// A control's value of a fast-change dialog as the web screen stored it: the client value
    /// named page + dialog holds &lt;Call&gt;&lt;Params&gt;&lt;DlgParams&gt;.
    /// </summary>
    public static class GetParameter
    {
        public static string gsGetStoredValue(ClientInfo oClientInfo, string sPage, string sDialog, string sControl)
        {
            return XmlFunctions.gsGetXMLText(ClientValues.gsGetClientValue(oClientInfo, sPage + sDialog, ""), "//Call/Params/DlgParams/" + sControl, "");
        }
    }
}
