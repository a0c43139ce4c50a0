using dorrador.FrontendApp.WebPortal.Base;

namespace dorrador.FrontendApp.WebPortal.Elements.Forms
{
    /// <summary>The values of a portal form: the fields the visitor posted.</summary>
    public class FormTools
    {
        public static string gsGetFormDataValue(PortalInfo oPortalInfo, string sField)
        {
            bool bSet = false;
            return gsGetFormDataValue(oPortalInfo, sField, ref bSet);
        }

        public static string gsGetFormDataValue(PortalInfo oPortalInfo, string sField, ref bool bSet)
        {
            string sValue = oPortalInfo.oRequest.Form[sField];
            bSet = sValue != null;
            return sValue ?? "";
        }
    }
}
