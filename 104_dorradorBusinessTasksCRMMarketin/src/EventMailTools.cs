/*
 * Two ISysEvents2 handlers turn mail activity into sales contacts in tdSalesContacts; OnAfter is
 * the only hook either of them acts on. EventMailTools takes a DynamicObject. It reuses the
 * contact already tied to the mail, or creates one, then writes event, opportunity, project and
 * order references, attaches documents and writes ContactID back into the parameter.
 * MailCreateContact takes an EMail and follows the folder's CreateContact setting: -1 handles the
 * oFrom address and -2 every address in the mail. It skips employee and already-linked addresses,
 * and lets a MarketingMailContacts/CreateContact before-event supply the contact before creating
 * one itself. Both read the same tdMailDefaultProperties settings for document permissions and the
 * SystemDoc reset.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Document;
using dorrador.Sys.Email;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;


namespace dorrador.BusinessTasks.CRM.Marketing
{
    public class EventMailTools : ISysEvents2
    {
        void ISysEvents2.OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {
        }

        void ISysEvents2.OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
        }

        void ISysEvents2.OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
            DynamicObject oParamO;
            int lAddressID, lCRMEventID;
            int lContactType, lContactTopic, lContactResult;
            int lContactOpportunityID, lContactPartnerID, lProjectID;
            string sContactDesc;
            string sContactDescText, sDocIDs;
            string sUserName; int lSalesProject;
            // oParam must be a DynamicObject; each property read falls back to 0 or "" when
            // absent.
            DynamicObject oParamObject = (DynamicObject)oParam;
            lAddressID = oParamObject.get_lProp("AddressID", 0);
            lContactType = oParamObject.get_lProp("ContactType", 0);
            lContactTopic = oParamObject.get_lProp("ContactTopic", 0);
            sContactDesc = oParamObject.get_sProp("ContactDesc", "");
            lContactResult = oParamObject.get_lProp("ContactResult", 0);
            lContactOpportunityID = oParamObject.get_lProp("ContactOpportunityID", 0);
            int lReferenceID;
            string sReferenceType;
            // MailID serves as the reference ID, both for finding an existing contact and, as a
            // string, when a new one is created.
            lReferenceID = oParamObject.get_lProp("MailID", 0);
            sReferenceType = oParamObject.get_sProp("Referencetype", "");
            lContactPartnerID = oParamObject.get_lProp("ContactPartnerID", 0);
            lCRMEventID = oParamObject.get_lProp("CRMEventID", 0);
            lProjectID = oParamObject.get_lProp("ProjectID", 0);
            sContactDescText = oParamObject.get_sProp("ContactDescText", "");
            lSalesProject = oParamObject.get_lProp("SalesProject", 0);
            sDocIDs = oParamObject.get_sProp("DocIDs", "");
            string[] saDocIDs;
            sUserName = oParamObject.get_sProp("UserName", "");
            int lReferenceSalesOrderID = 0;
            int lReferencePurchaseOrderID = 0;

            try
            {
                // The order references sit in nested dialog XML under AdditionalParams. A missing
                // object or node throws into the empty catch. If the sales order node reads but
                // the purchase order node fails, the sales order ID keeps its value and the other
                // stays 0.
                oParamO = (DynamicObject)oParamObject.get_oProp("AdditionalParams", null);
                XmlDocument oDlgXml = (XmlDocument)oParamO.get_oProp("DlgParamsXML", null);
                XmlNode oNodeRoot = oDlgXml.selectSingleNode("//Call/Params/DlgParams/CONTACT/DlgParams");
                lReferenceSalesOrderID = DataTypeFunctions.glCInt(oNodeRoot.selectSingleNode("txtReferenceSalesOrderID").text);
                lReferencePurchaseOrderID = DataTypeFunctions.glCInt(oNodeRoot.selectSingleNode("txtReferencePurchaseOrderID").text);
            }
            catch (Exception)
            {
            }

            // An empty UserName falls back to the current user.
            if (sUserName.bIsNullOrEmpty())
                sUserName = oClientInfo.oClientProperties.sCurrentUser;

            bool bContactUpdate;
            // A positive ID means a contact already exists for this address, partner and mail with
            // reference type EMail; that contact is updated instead of created.
            int lContactID = SalesContacts.mlGetContactId(oClientInfo, lAddressID, lContactPartnerID, lReferenceID, "EMail");
            bContactUpdate = lContactID > 0;

            // If creation returns 0, the update block is skipped and 0 is written back as
            // ContactID.
            if (!bContactUpdate)
                lContactID = Activities.glCreateSalesContact(oClientInfo, lAddressID, lContactType, lContactTopic, sContactDesc, lContactResult,
                DateTime.Now, 0, DataTypeFunctions.gsCStr(lReferenceID), sReferenceType, lContactPartnerID, lCRMEventID, lSalesProject, sUserName);

            if (lContactID != 0)
            {
                string sPermissionUserGroup;
                bool bSetDocumentsNotSystem;
                sPermissionUserGroup = DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties", "UserID='ALL' AND PropertyName='SalesContactPermissionUserGroup'");
                bSetDocumentsNotSystem = DataMethods.gbGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties", "UserID='ALL' AND PropertyName='SalesContactSetDocumentsNotSystem'");

                // CRMEvent is always set, even to 0. Each optional field is appended only when
                // non-zero, so a zero never overwrites a stored value. For example, event 5 and
                // project 12 give "CRMEvent=5,ProjectID=12".
                string sSetValueClause = "CRMEvent=" + lCRMEventID.ToString();

                if (lContactOpportunityID != 0)
                    sSetValueClause = sSetValueClause + ",OpportunityID=" + lContactOpportunityID.ToString();

                if (lProjectID != 0)
                    sSetValueClause = sSetValueClause + ",ProjectID=" + lProjectID.ToString();

                if (lReferenceSalesOrderID != 0)
                    sSetValueClause = sSetValueClause + ",ReferenceSalesOrderID=" + lReferenceSalesOrderID.ToString();

                if (lReferencePurchaseOrderID != 0)
                    sSetValueClause = sSetValueClause + ",ReferencePurchaseOrderID=" + lReferencePurchaseOrderID.ToString();

                // Type, topic, result, sales project and description are written only on the
                // update path, because a new contact already received them through
                // glCreateSalesContact.
                if (bContactUpdate)
                {
                    if (lContactType != 0)
                        sSetValueClause = sSetValueClause + ",ContactType=" + lContactType.ToString();

                    if (lContactTopic != 0)
                        sSetValueClause = sSetValueClause + ",ContactTopic=" + lContactTopic.ToString();

                    if (lContactResult != 0)
                        sSetValueClause = sSetValueClause + ",ContactResult=" + lContactResult.ToString();

                    if (lSalesProject != 0)
                        sSetValueClause = sSetValueClause + ",SalesProject=" + lSalesProject.ToString();

                    if (!string.IsNullOrEmpty(sContactDesc))
                    {
                        sSetValueClause = sSetValueClause + ",ContactDesc=" + sContactDesc.gs2Sql(100);
                    }
                }

                DataMethods2.glDBUpdate(oClientInfo, "tdSalesContacts", sSetValueClause, "ContactID=" + lContactID.ToString());

                // The long text is written only when non-empty, so an empty value leaves the
                // stored text alone.
                if (sContactDescText.bIsNotNullOrEmpty())
                    DataMethods2.gbUpdateMemo(oClientInfo, "tdSalesContacts", "ContactDescText", sContactDescText, "ContactID=" + lContactID.ToString());

                // DocIDs is comma-separated; entries for which glCInt returns 0 are skipped.
                saDocIDs = sDocIDs.Split(',');
                foreach (string sDocIDTemp in saDocIDs)
                {
                    int lDocID;
                    lDocID = DataTypeFunctions.glCInt(sDocIDTemp);
                    if (lDocID != 0)
                    {
                        // Each document is linked to the contact. When a group is configured it
                        // gets a read-only approval, and when the setting is on the document's
                        // SystemDoc flag is cleared.
                        DocDocumentsT.gbAddDocumentRef(oClientInfo, lDocID, lContactID, 15);
                        if (sPermissionUserGroup.bIsNotNullOrEmpty())
                            ItemApprovals.gbSetItemApproval(oClientInfo, 6000, lDocID, Permissions.wfEnumPermissions.wfPermissionReadOnly, sPermissionUserGroup, -1);
                        if (bSetDocumentsNotSystem)
                            DataMethods2.glDBUpdate(oClientInfo, "tdDocuments", "SystemDoc=0", "DocumentID=" + DataTypeFunctions.glCInt(sDocIDTemp).ToString());
                    }
                }
            }

            // ContactID is written back even when it is 0, so the raiser of the event can see the
            // outcome.
            oParamObject.set_Prop("ContactID", lContactID);
        }

    }

    // --------------------------------------------------
    public class MailCreateContact : ISysEvents2
    {
        void ISysEvents2.OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {
        }

        void ISysEvents2.OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
        }

        void ISysEvents2.OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
            EMail oEMail;
            int lMailFolderID;
            string sErrorMsg = "";
            Recordset rsMailFolder;
            int lContactID, lContactType, lContactTopic, lContactResult;
            int lAddressID;
            string sContactDesc;
            int lCRMEventID = 0;
            string sTempUserName = "";
            string sBody;
            string sContactRestriction = "";

            // Employee addresses block contact creation through the tdEmployees lookup below. With
            // Mail_AllowEmployeeContacts only employees that have a UserAccount block it. With
            // Mail_AllowEmployeeContacts2, "1=2" makes the lookup match nothing, so no employee
            // blocks it; this second setting wins because it is applied last.
            if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "Mail_AllowEmployeeContacts", false))
                sContactRestriction = " AND UserAccount IS NOT NULL";

            if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "Mail_AllowEmployeeContacts2", false))
                sContactRestriction = " AND 1=2";

            try
            {
                // A parameter that is not an EMail throws here and is logged by the catch below.
                oEMail = (EMail)oParam;

                lMailFolderID = oEMail.lFolderID;


                // Private mails are skipped when the NotCreateContactForPrivateMails default
                // property is set.
                if (oEMail.lMailPermission == wfEnumMailPermission.MailPermissionPrivate && DataMethods.gbGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties", "UserID='ALL' AND PropertyName='NotCreateContactForPrivateMails'"))
                    return;

                rsMailFolder = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdMailFolders", "MailFolderID=" + lMailFolderID.ToString());
                // An unknown folder ends the handler silently.
                if (rsMailFolder.EOF)
                    return;

                // For the shop user (compared in lower case), contacts are recorded under the
                // folder owner, and an owner of "*" maps back to shop. For other users
                // sTempUserName stays empty.
                if (StringFunctions.LCase(oClientInfo.oClientProperties.sCurrentUser) == "shop")
                {
                    sTempUserName = rsMailFolder.get_Item("Owner").sValue;
                    if (sTempUserName == "*")
                        sTempUserName = "shop";
                }

                string sPermissionUserGroup;
                bool bSetDocumentsNotSystem;
                sPermissionUserGroup = DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties", "UserID='ALL' AND PropertyName='SalesContactPermissionUserGroup'");
                bSetDocumentsNotSystem = DataMethods.gbGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties", "UserID='ALL' AND PropertyName='SalesContactSetDocumentsNotSystem'");

                // Mode -1 handles only the oFrom address and uses return to stop at each skip
                // condition.
                if (rsMailFolder.get_Item("CreateContact").lValue == -1)
                {
                    int lProjectID = 0;
                    // The subject is searched for a project number only when the folder enables
                    // CheckProjectContact.
                    if (rsMailFolder.get_Item("CheckProjectContact").bValue)
                    {
                        lProjectID = mlGetProjectID(oClientInfo, oEMail.sSubject);
                    }

                    lAddressID = oEMail.oFrom.lAddressID;
                    // A project hit supplies the folder's default address when the sender has
                    // none; if the address is still 0, nothing is created.
                    if (lAddressID == 0 && lProjectID != 0)
                        lAddressID = rsMailFolder.get_Item("ProjectContactDefaultAddress").lValue;

                    if (lAddressID == 0)
                        return;

                    int lContactPartnerID = oEMail.oFrom.lContactID;
                    if (DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdEmployees", "AddressID=" + lAddressID.ToString() + sContactRestriction) > 0)
                        return;

                    // If the mail is already linked to a contact for this address and partner,
                    // only the project is attached, so no duplicate is created.
                    int lExistingContactID = SalesContacts.mlGetContactId(oClientInfo, lAddressID, lContactPartnerID, oEMail.lMailID, "EMail");
                    if (lExistingContactID > 0)
                    {
                        if (lProjectID != 0)
                            DataMethods2.glDBUpdate(oClientInfo, "tdSalesContacts", "ProjectID=" + lProjectID.ToString(), "ContactID=" + lExistingContactID.ToString());

                        return;
                    }

                    lContactType = rsMailFolder.get_Item("ContactType").lValue;
                    lContactTopic = rsMailFolder.get_Item("ContactTopic").lValue;
                    lContactResult = rsMailFolder.get_Item("ContactResult").lValue;


                    sContactDesc = oEMail.sSubject;
                    // An empty subject is replaced by a translated placeholder text.
                    if (sContactDesc.bIsNullOrEmpty())
                        sContactDesc = Dictionary.gsTranslate(oClientInfo, "kein Betreff");

                    sBody = StringFunctions.gsConvertHTML2Plain(oEMail.sContentBody());
                    if (sBody == null)
                        sBody = "";
                    // Doubled line breaks are collapsed until none remain. For example, four CRLFs
                    // become two, then one.
                    while (sBody.Contains(StringFunctions.vbCrLf() + StringFunctions.vbCrLf()))
                        sBody = StringFunctions.Replace(sBody, StringFunctions.vbCrLf() + StringFunctions.vbCrLf(), StringFunctions.vbCrLf(), true);

                    // A before-event subscriber that sets ContactID on this object stops the
                    // built-in creation below.
                    DynamicObject oContactParam = new DynamicObject();
                    oContactParam.set_Prop("AddressID", lAddressID);
                    oContactParam.set_Prop("ContactType", lContactType);
                    oContactParam.set_Prop("ContactTopic", lContactTopic);
                    oContactParam.set_Prop("ContactDesc", sContactDesc);
                    oContactParam.set_Prop("ContactResult", lContactResult);
                    oContactParam.set_Prop("MailID", oEMail.lMailID);
                    oContactParam.set_Prop("ReferenceType", "EMail");
                    oContactParam.set_Prop("ContactPartnerID", lContactPartnerID);
                    oContactParam.set_Prop("CRMEventID", lCRMEventID);
                    oContactParam.set_Prop("UserName", sTempUserName);
                    oContactParam.set_Prop("ContactDescText", sBody);


                    // sMsg is passed by reference, so messages from subscribers reach this
                    // handler's caller.
                    dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "MarketingMailContacts", "CreateContact", "", oContactParam, ref sMsg);

                    lContactID = oContactParam.get_lProp("ContactID", 0);

                    // Fallback creation uses the folder's type, topic and result and a sales
                    // project of 0.
                    if (lContactID == 0)
                        lContactID = Activities.glCreateSalesContact(oClientInfo, lAddressID, lContactType, lContactTopic, sContactDesc, lContactResult,
                        DateTime.Now, 0, DataTypeFunctions.gsCStr(oEMail.lMailID), "EMail", lContactPartnerID, lCRMEventID, 0, sTempUserName);

                    if (lContactID != 0)
                    {
                        if (sBody.bIsNotNullOrEmpty())
                            DataMethods2.gbUpdateMemo(oClientInfo, "tdSalesContacts", "ContactDescText", sBody, "ContactID=" + lContactID.ToString());

                        // Documents are handled as in EventMailTools: link, optional read-only
                        // approval, optional SystemDoc reset.
                        string[] saDocIDs = oEMail.sDocumentIDs.Split(',');
                        foreach (string sDocIDTemp in saDocIDs)
                        {
                            if (DataTypeFunctions.glCInt(sDocIDTemp) != 0)
                            {
                                DocDocumentsT.gbAddDocumentRef(oClientInfo, DataTypeFunctions.glCInt(sDocIDTemp), lContactID, 15);
                                if (sPermissionUserGroup.bIsNotNullOrEmpty())
                                    ItemApprovals.gbSetItemApproval(oClientInfo, 6000, DataTypeFunctions.glCInt(sDocIDTemp), Permissions.wfEnumPermissions.wfPermissionReadOnly, sPermissionUserGroup, -1);
                                if (bSetDocumentsNotSystem)
                                    DataMethods2.glDBUpdate(oClientInfo, "tdDocuments", "SystemDoc=0", "DocumentID=" + DataTypeFunctions.glCInt(sDocIDTemp).ToString());
                            }
                        }

                    }

                    if (lProjectID != 0)
                        DataMethods2.glDBUpdate(oClientInfo, "tdSalesContacts", "ProjectID=" + lProjectID.ToString(), "ContactID=" + lContactID.ToString());

                    // The after-event receives the final ContactID.
                    oContactParam.set_Prop("ContactID", lContactID);
                    dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "MarketingMailContacts", "CreateContact", "", oContactParam, ref sMsg);


                }

                // Mode -2 repeats the -1 steps for every address in colAllEMailAddresses. It uses
                // continue instead of return, so one skipped address does not stop the others. The
                // project lookup runs once per mail.
                if (rsMailFolder.get_Item("CreateContact").lValue == -2)
                {
                    int lProjectID = 0;

                    if (rsMailFolder.get_Item("CheckProjectContact").bValue)
                    {
                        lProjectID = mlGetProjectID(oClientInfo, oEMail.sSubject);
                    }

                    foreach (EMailAddress oEmailAddress in oEMail.colAllEMailAddresses)
                    {
                        lAddressID = oEmailAddress.lAddressID;
                        int lContactPartnerID = oEmailAddress.lContactID;
                        if (lAddressID == 0 && lProjectID != 0)
                            lAddressID = rsMailFolder.get_Item("ProjectContactDefaultAddress").lValue;
                        // Addresses that are 0, or that are blocked as employees, are skipped.
                        if (lAddressID == 0 || DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdEmployees", "AddressID=" + lAddressID.ToString() + sContactRestriction) > 0)
                            continue;
                        int lExistingContactID = SalesContacts.mlGetContactId(oClientInfo, lAddressID, lContactPartnerID, oEMail.lMailID, "EMail");
                        if (lExistingContactID > 0)
                        {
                            if (lProjectID != 0)
                                DataMethods2.glDBUpdate(oClientInfo, "tdSalesContacts", "ProjectID=" + lProjectID.ToString(), "ContactID=" + lExistingContactID.ToString());
                            continue;
                        }
                        lContactType = rsMailFolder.get_Item("ContactType").lValue;
                        lContactTopic = rsMailFolder.get_Item("ContactTopic").lValue;
                        lContactResult = rsMailFolder.get_Item("ContactResult").lValue;


                        sContactDesc = oEMail.sSubject;
                        if (sContactDesc.bIsNullOrEmpty())
                            sContactDesc = Dictionary.gsTranslate(oClientInfo, "kein Betreff");

                        sBody = StringFunctions.gsConvertHTML2Plain(oEMail.sContentBody());
                        if (sBody == null)
                            sBody = "";
                        while (sBody.Contains(StringFunctions.vbCrLf() + StringFunctions.vbCrLf()))
                            sBody = StringFunctions.Replace(sBody, StringFunctions.vbCrLf() + StringFunctions.vbCrLf(), StringFunctions.vbCrLf(), true);

                        DynamicObject oContactParam = new DynamicObject();
                        oContactParam.set_Prop("AddressID", lAddressID);
                        oContactParam.set_Prop("ContactType", lContactType);
                        oContactParam.set_Prop("ContactTopic", lContactTopic);
                        oContactParam.set_Prop("ContactDesc", sContactDesc);
                        oContactParam.set_Prop("ContactResult", lContactResult);
                        oContactParam.set_Prop("MailID", oEMail.lMailID);
                        oContactParam.set_Prop("ReferenceType", "EMail");
                        oContactParam.set_Prop("ContactPartnerID", lContactPartnerID);
                        oContactParam.set_Prop("CRMEventID", lCRMEventID);
                        oContactParam.set_Prop("UserName", sTempUserName);
                        oContactParam.set_Prop("ContactDescText", sBody);

                        // Each address raises its own before/after event pair.
                        dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "MarketingMailContacts", "CreateContact", "", oContactParam, ref sMsg);

                        lContactID = oContactParam.get_lProp("ContactID", 0);

                        if (lContactID == 0)
                            lContactID = Activities.glCreateSalesContact(oClientInfo, lAddressID, lContactType, lContactTopic, sContactDesc, lContactResult,
                            DateTime.Now, 0, DataTypeFunctions.gsCStr(oEMail.lMailID), "EMail", lContactPartnerID, lCRMEventID, 0, sTempUserName);

                        if (lContactID != 0)
                        {

                            if (sBody.bIsNotNullOrEmpty())
                                DataMethods2.gbUpdateMemo(oClientInfo, "tdSalesContacts", "ContactDescText", sBody, "ContactID=" + lContactID.ToString());

                            string[] saDocIDs = oEMail.sDocumentIDs.Split(',');
                            foreach (string sDocIDTemp in saDocIDs)
                            {
                                if (DataTypeFunctions.glCInt(sDocIDTemp) != 0)
                                {
                                    DocDocumentsT.gbAddDocumentRef(oClientInfo, DataTypeFunctions.glCInt(sDocIDTemp), lContactID, 15);
                                    if (sPermissionUserGroup.bIsNotNullOrEmpty())
                                        ItemApprovals.gbSetItemApproval(oClientInfo, 6000, DataTypeFunctions.glCInt(sDocIDTemp), Permissions.wfEnumPermissions.wfPermissionReadOnly, sPermissionUserGroup, -1);
                                    if (bSetDocumentsNotSystem)
                                        DataMethods2.glDBUpdate(oClientInfo, "tdDocuments", "SystemDoc=0", "DocumentID=" + DataTypeFunctions.glCInt(sDocIDTemp).ToString());
                                }
                            }

                        }

                        if (lProjectID != 0)
                            DataMethods2.glDBUpdate(oClientInfo, "tdSalesContacts", "ProjectID=" + lProjectID.ToString(), "ContactID=" + lContactID.ToString());

                        oContactParam.set_Prop("ContactID", lContactID);
                        dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "MarketingMailContacts", "CreateContact", "", oContactParam, ref sMsg);
                    }
                }
            }
            catch (Exception e)
            {
                // Any exception is logged with the event name and message and not rethrown; bError
                // is left untouched. In mode -2, an exception also stops the remaining addresses.
                sErrorMsg = Dictionary.gsTranslate(oClientInfo, "Fehler E-Mail Event: $1$ ($2$)");
                sErrorMsg = StringFunctions.Replace(sErrorMsg, "$1$", sEventName, true);
                sErrorMsg = StringFunctions.Replace(sErrorMsg, "$2$", e.Message, true);
                oClientInfo.LogSysEvent(sErrorMsg);
            }

        }

        /// <summary>
        /// Scans all projects by descending ProjectID and returns the first whose ProjectNumber
        /// occurs anywhere in the subject, or 0 if none does. When several numbers match, the
        /// highest ProjectID wins, and a number such as 12 also matches inside 123.
        /// </summary>
        private int mlGetProjectID(ClientInfo oClientInfo, string sSubject)
        {
            FastRecordset oFrsProject = DataMethods.gfrsGetFastRecordset(oClientInfo, "ProjectNumber,ProjectID", "tdProjects", "", "", "ProjectID DESC");
            while (!oFrsProject.EOF)
            {
                //Sub: if project found in mail subject
                if (StringFunctions.InStr(-1, sSubject, oFrsProject[0].sValue, false) > 0)
                    return oFrsProject[1].lValue;

                oFrsProject.MoveNext();
            }
            return 0;
        }
    }
}
