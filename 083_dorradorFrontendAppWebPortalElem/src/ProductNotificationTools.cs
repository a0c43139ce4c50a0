using dorrador.BusinessTasks.Base.General;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.FrontendApp.WebPortal.BaseUpdates
{
    /// <summary>
    /// The mails and the task of a product notification sign-up: a mail template (tdMailTemplates)
    /// sent through the mail tools with the product's placeholders, a task for the shop's user.
    /// </summary>
    public class ProductNotificationTools
    {
        static string[] masPlaceHolders = { "$EMailAddress$", "$ProductNumber$", "$ProductName$", "$VariantID$" };

        static string[] masProductValues(ClientInfo oClientInfo, int lProductID, int lVariantID, string sEMail)
        {
            FastRecordset frs = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "ProductNumber,Name1", "tdProducts", "ProductID=@ProductID",
                new QueryParams("ProductID", lProductID));
            bool bFound = frs != null && !frs.EOF;
            return new[] { sEMail, bFound ? frs[0].sValue : "", bFound ? frs[1].sValue : "", lVariantID.ToString() };
        }

        /// <summary>Sends the template to sTo; nothing to do (true) without a template or a recipient.</summary>
        public static bool gbSendProductNotificationMail(PortalInfo oPortalInfo, DynamicObject oProps, int lElementID, int lProductID, int lVariantID,
            int lTemplateID, string sTo, string sEMail, string sLanguage)
        {
            if (lTemplateID == 0 || string.IsNullOrEmpty(sTo)) return true;
            ClientInfo oClientInfo = oPortalInfo.oClientInfo;
            return dorrador.BusinessTasks.Base.MailTools.MailTools.gbSendMailTemplate(oClientInfo, lTemplateID, oPortalInfo.oLogInInfo.lAddressID,
                oPortalInfo.oLogInInfo.lContactID, oProps.get_sProp("MailFrom", ""), sTo, masPlaceHolders, masProductValues(oClientInfo, lProductID, lVariantID, sEMail));
        }

        /// <summary>A task for the element's TaskUser (else the session's user); nothing to do (true) without a task text.</summary>
        public static bool gbCreateProductNotificationTask(PortalInfo oPortalInfo, DynamicObject oProps, int lElementID, int lProductID, int lVariantID,
            string sEMail, string sTaskDesc)
        {
            if (string.IsNullOrEmpty(sTaskDesc)) return true;
            ClientInfo oClientInfo = oPortalInfo.oClientInfo;
            string[] asValues = masProductValues(oClientInfo, lProductID, lVariantID, sEMail);
            for (int i = 0; i < masPlaceHolders.Length; i++) sTaskDesc = sTaskDesc.Replace(masPlaceHolders[i], asValues[i]);
            var oTask = new Task();
            oTask.gbNew(oClientInfo);
            string sUser = oProps.get_sProp("TaskUser", "");
            if (sUser != "") oTask.oMember.set_Prop("UserName", sUser);
            oTask.oMember.set_Prop("TaskDesc", sTaskDesc);
            return oTask.glSave(oClientInfo, false) != 0;
        }
    }
}
