/*
 * Saves a document record, with one path for editing an existing document and another for creating
 * a new one. On edit, the changed fields found against the table definition XML are written to
 * tdDocuments, together with the division, change user and change date. On create, the document is
 * added through DocDocumentsT, possibly linked to values left in client storage, and further
 * columns are filled in afterwards. In both paths, a document of type 24 has its path stripped of
 * surrounding quotes and URL-decoded when it looks like a drive or UNC path. Finally mbMyUpdate
 * stores the current user's own favourite flag for the document.
 */
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Document;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using System;
using System.Web;
using Extensions = dorrador.Sys.Data.Extensions;

namespace dorrador.BusinessTasks.Base.Updates.BaseData
{
    public class Documents : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
    {
        #region Public Methods

        public bool gbBaseUpdate(ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            string sRecordID, sIsConverted, sPath, sOldIsConverted, sRemainUpDateSql = "";
            string sErrMsg = "";
            string sUpDateSql = "";
            int lDocumentID, lDocType;
            int lLastPrivateDocID;
            string sLastDMSDocType;
            string sLastDMSDocumentID;

            sRecordID = oUpdate.sRecordID;
            // A filled sRecordID means an existing document is being edited, and the else branch
            // creates a new one.
            if (Extensions.bIsNotNullOrEmpty(sRecordID))
            {
                // gbBuildUpdateExpression compares the original and new XML against the document
                // table definition and returns a SET list of the changed fields in
                // sRemainUpDateSql. If it fails, sErrMsg is reported and the save stops.
                if (!TableDefFunctions.gbBuildUpdateExpression(oClientInfo, oUpdate.sXmlOrigValues, oUpdate.sXmlNewValues, oUpdate.sAppPath + "/ie50/base/Documents/tableDocuments.xml", ref sRemainUpDateSql, ref sErrMsg, true))
                {
                    oClientInfo.oErrors.bAdd(0, sErrMsg, "", wfEnumErrorTypes.wfErrorTypeError);
                    return false;
                }

                //Problem: ConvertedDivisionNr nachträglich auf false und keine Umbenennung.
                sIsConverted = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "chkConvertedDivisionNr", "0");
                sOldIsConverted = XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "chkConvertedDivisionNr", "0");
                // DivisionNr is touched only when chkConvertedDivisionNr changed. The value "-1"
                // sets it to 0, and any other new value sets it to the client's current division
                // number.
                if (sIsConverted != sOldIsConverted)
                {
                    if (sIsConverted == "-1")
                        sUpDateSql = " DivisionNr=0 ";
                    else
                        sUpDateSql = " DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString();

                    // The division assignment gets a leading comma only when the SET list already
                    // holds something, so it never starts with a stray separator.
                    if (Extensions.bIsNotNullOrEmpty(StringFunctions.Trim(sRemainUpDateSql)))
                        sRemainUpDateSql = sRemainUpDateSql + " , " + sUpDateSql;
                    else
                        sRemainUpDateSql += sUpDateSql;
                }

                // Update der Struktur des Dokumentes
                if (Extensions.bIsNotNullOrEmpty(sRemainUpDateSql))
                {
                    // Change user and timestamp are added only when some field changed. The update
                    // must affect exactly one row, or the save returns false.
                    sRemainUpDateSql = sRemainUpDateSql + ",ChangeUser=" + Extensions.gs2Sql(oClientInfo.oClientProperties.sCurrentUser) + ",ChangeDate=" + Extensions.gs2Sql(System.DateTime.Now, true);
                    // Update Daten
                    if (DataMethods2.glDBUpdate(oClientInfo, "tdDocuments", sRemainUpDateSql, "DocumentID=" + DataTypeFunctions.glCInt(sRecordID).ToString()) != 1)
                        return false;
                }
                // The document type is looked up from the type description in the new values.
                lDocType = dorrador.Sys.Document.DocDocumentsT.glGetDocType(oClientInfo, XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtDocumentTypeDesc", ""));
                if (lDocType == 24)
                {
                    bool bHasUnicrodePath = false;
                    sPath = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtDocumentPath", "");
                    // One leading and one trailing double quote are removed, so "\"C:\\a.txt\""
                    // becomes C:\a.txt.
                    if (StringFunctions.Left(sPath, 1) == "\"")
                        sPath = StringFunctions.Mid(sPath, 2);
                    if (StringFunctions.Right(sPath, 1) == "\"")
                        sPath = StringFunctions.Left(sPath, StringFunctions.Len(sPath) - 1);
                    // A colon and backslash at positions 2 and 3, or a leading double backslash,
                    // marks a drive or UNC path. Only such paths are URL-decoded, so C:\a%20b.txt
                    // becomes C:\a b.txt.
                    if (StringFunctions.Mid(sPath, 2, 2) == ":\\")
                        bHasUnicrodePath = true;
                    if (StringFunctions.Left(sPath, 2) == @"\\")
                        bHasUnicrodePath = true;
                    if (bHasUnicrodePath)
                        sPath = HttpUtility.UrlDecode(sPath);
                    // sPath sollte immer originäre Kodierung haben
                    if (sPath != XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtDocumentPath", ""))
                    {
                        DataMethods2.glDBUpdate(oClientInfo, "tdDocuments", "DocumentPath=" + Extensions.gs2Sql(sPath), "DocumentID=" + DataTypeFunctions.glCInt(sRecordID).ToString());
                        oUpdate.bReload = true;
                    }
                }
            }
            else
            {
                sPath = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtDocumentPath", "");

                // A new document needs a description. Without one, a translated error is reported
                // and nothing is created.
                if (Extensions.bIsNullOrEmpty(XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtDocumentDesc", "")))
                {
                    sErrMsg = Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie eine Bezeichnung an.");
                    oClientInfo.oErrors.bAdd(0, sErrMsg, "", wfEnumErrorTypes.wfErrorTypeError);
                    return false;
                }

                // Anlegen neues Dokument
                lLastPrivateDocID = ClientValues.glGetClientValue(oClientInfo, "LastPrivateDocID", 0);
                sLastDMSDocType = ClientValues.gsGetClientValue(oClientInfo, "LastDMSID", "");
                sLastDMSDocumentID = ClientValues.gsGetClientValue(oClientInfo, "LastDMSDocumentID", "");
                // Zurücksetzungen zwischengespeicherten Wertes für neues Update!!
                ClientValues.gbClearClientValue(oClientInfo, "LastPrivateDocID");
                ClientValues.gbClearClientValue(oClientInfo, "LastDMSID");
                ClientValues.gbClearClientValue(oClientInfo, "LastDMSDocumentID");

                // With a stored LastPrivateDocID, the overload that takes the DMS type and DMS
                // document ID is used and the private ID is passed on. Otherwise the shorter
                // overload gets 0 in its place.
                if (lLastPrivateDocID != 0)
                {
                    lDocType = dorrador.Sys.Document.DocDocumentsT.glGetDocType(oClientInfo, XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtDocumentTypeDesc", ""), sPath);
                    lDocumentID = dorrador.Sys.Document.DocDocumentsT.glAddDocument(oClientInfo, sLastDMSDocType, sPath,
                        XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtDocumentDesc", ""),
                        XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtDocumentTypeDesc", ""), ref lDocType, 0, 0,
                        DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "chkConvertedDivisionNr", "0")), lLastPrivateDocID, false, sLastDMSDocumentID, 0);
                }
                else
                {
                    lDocType = dorrador.Sys.Document.DocDocumentsT.glGetDocType(oClientInfo, XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtDocumentTypeDesc", ""), sPath);
                    lDocumentID = dorrador.Sys.Document.DocDocumentsT.glAddDocument(oClientInfo, sPath,
                        XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtDocumentDesc", ""),
                        XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtDocumentTypeDesc", ""), ref lDocType, 0, 0,
                        DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "chkConvertedDivisionNr", "0")), 0, false, 0);
                }

                //Nachträglich neue Felder abfüllen
                if (lDocumentID > 0)
                {
                    string sXmlValue;
                    // Columns the add call does not take are set afterwards in one update.
                    // Creation user, creation date and version date are always set. Each optional
                    // form value below is appended only when it is not empty.
                    sUpDateSql = "CreationUser=" + Extensions.gs2Sql(oClientInfo.oClientProperties.sCurrentUser) + ",CreationDate=" + Extensions.gs2Sql(System.DateTime.Now, true) + ",VersionDate="+ Extensions.gs2Sql(System.DateTime.Now, true);

                    sXmlValue = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "cboDocumentGroup", "");
                    if (Extensions.bIsNotNullOrEmpty(sXmlValue))
                    {
                        sUpDateSql = sUpDateSql + ",DocumentGroup=" + DataTools.gsStr2Sql(sXmlValue);
                    }
                    sXmlValue = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtDocumentDate", "");
                    if (Extensions.bIsNotNullOrEmpty(sXmlValue))
                    {
                        sUpDateSql = sUpDateSql + ",DocumentDate=" + DataTools.gsDate2Sql(sXmlValue);
                    }
                    sXmlValue = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtOriginalCreatorDesc", "");
                    if (Extensions.bIsNotNullOrEmpty(sXmlValue))
                    {
                        sUpDateSql = sUpDateSql + ",OriginalCreatorDesc=" + DataTools.gsStr2Sql(sXmlValue);
                    }
                    sXmlValue = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtDocumentIDAdd", "");
                    if (Extensions.bIsNotNullOrEmpty(sXmlValue))
                    {
                        // DocumentIDAdd, IsFavorite and IsSignature are converted with glCInt. The
                        // other columns are written as quoted strings, or as a date for
                        // DocumentDate.
                        sUpDateSql = sUpDateSql + ",DocumentIDAdd=" + DataTypeFunctions.glCInt(sXmlValue).ToString();
                    }
                    sXmlValue = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "cboShowLanguage", "");
                    if (Extensions.bIsNotNullOrEmpty(sXmlValue))
                    {
                        sUpDateSql = sUpDateSql + ",ShowLanguage=" + DataTools.gsStr2Sql(sXmlValue);
                    }
                    sXmlValue = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtVersionText", "");
                    if (Extensions.bIsNotNullOrEmpty(sXmlValue))
                    {
                        sUpDateSql = sUpDateSql + ",VersionText=" + DataTools.gsStr2Sql(sXmlValue);
                    }
                    sXmlValue = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "chkIsFavorite", "");
                    if (Extensions.bIsNotNullOrEmpty(sXmlValue))
                    {
                        sUpDateSql = sUpDateSql + ",IsFavorite=" + DataTypeFunctions.glCInt(sXmlValue).ToString();
                    }
                    sXmlValue = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "chkIsSignature", "");
                    if (Extensions.bIsNotNullOrEmpty(sXmlValue))
                    {
                        sUpDateSql = sUpDateSql + ",IsSignature=" + DataTypeFunctions.glCInt(sXmlValue).ToString();
                    }
                    DataMethods2.glDBUpdate(oClientInfo, "tdDocuments", sUpDateSql, "DocumentID=" + lDocumentID.ToString());
                    // Uses the same quote stripping and decoding as the edit path. Here the
                    // corrected path is written without touching bReload, which is set below for
                    // every successful creation.
                    if (lDocType == 24)
                    {
                        bool bHasUnicrodePath = false;
                        if (StringFunctions.Left(sPath, 1) == "\"")
                            sPath = StringFunctions.Mid(sPath, 2);
                        if (StringFunctions.Right(sPath, 1) == "\"")
                            sPath = StringFunctions.Left(sPath, StringFunctions.Len(sPath) - 1);
                        if (StringFunctions.Mid(sPath, 2, 2) == ":\\")
                            bHasUnicrodePath = true;
                        if (StringFunctions.Left(sPath, 2) == @"\\")
                            bHasUnicrodePath = true;
                        if (bHasUnicrodePath)
                            sPath = System.Web.HttpUtility.UrlDecode(sPath);
                        if (sPath != XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtDocumentPath", ""))
                            DataMethods2.glDBUpdate(oClientInfo, "tdDocuments", "DocumentPath=" + Extensions.gs2Sql(sPath), "DocumentID=" + lDocumentID.ToString());
                    }
                }

                // A DocumentID of 0 or less means the creation failed. Otherwise the new ID goes
                // back to the caller through sNewRecordID and is used as sRecordID for the user
                // settings below.
                if (lDocumentID > 0)
                    oUpdate.sNewRecordID = DataTypeFunctions.gsCStr(lDocumentID);
                else
                    return false;

                sRecordID = DataTypeFunctions.gsCStr(lDocumentID);
                oUpdate.bReload = true;
            }
            // user-bezogen Angaben aktualisieren: z.B., Favorite
            if (!mbMyUpdate(oClientInfo, oUpdate, DataTypeFunctions.glCInt(sRecordID)))
            {
                // A failed user-setting update is reported as a translated error and fails the
                // whole save.
                sErrMsg = Dictionary.gsTranslate(oClientInfo, "Fehler beim Update 'meiner Felder'");
                oClientInfo.oErrors.bAdd(0, sErrMsg, "", wfEnumErrorTypes.wfErrorTypeError);
                return false;
            }


            return true;
        }

        /// <summary>
        /// Stores the current user's own favourite flag for the document in
        /// tdDocumentsUserSettings, keyed by DocumentID and user initials. Nothing is written when
        /// chkIsMyFavorit has the same text in both XMLs, including when it is absent from both.
        /// Otherwise a row is inserted if the user has none for this document yet, or the existing
        /// row is updated.
        /// </summary>
        private bool mbMyUpdate(ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate, int lDocumentID)
        {
            string sOrigFaforit = "";
            string sNewFavorit = "";

            sOrigFaforit = XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "chkIsMyFavorit", "");
            sNewFavorit = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "chkIsMyFavorit", "");
            
            //nothing to do
            if (sOrigFaforit == sNewFavorit)
                return true;

            string sSql, sDataSql;
            // userbezogenes Dokument noch nicht im tdDocumentsUserSettings eingetragen?
            if (!DataMethods.gbDBExists(oClientInfo, "*", "tdDocumentsUserSettings", "DocumentID=" + lDocumentID.ToString() + " AND UserInitials=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), wfEnumDataSources.wfDataSourceData))
            {
                //INSERT
                sSql = "INSERT tdDocumentsUserSettings(DocumentID,UserInitials,IsMyFavorit) VALUES($1$,$2$,$3$)";
                // The placeholders are filled in this order with the document ID, the quoted user
                // initials and the new flag converted by glCInt.
                sSql = StringFunctions.Replace(sSql, "$1$", lDocumentID, true);
                sSql = StringFunctions.Replace(sSql, "$2$", DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), true);
                sSql = StringFunctions.Replace(sSql, "$3$", DataTypeFunctions.glCInt(sNewFavorit), true);

                DataMethods2.glDBExecute(oClientInfo, sSql);
            }
            else
            {
                // UPDATE
                sDataSql = "IsMyFavorit=" + DataTypeFunctions.glCInt(sNewFavorit).ToString();
                // The update targets only the current user's row for this document, so other
                // users' flags are left unchanged.
                DataMethods2.glDBUpdate(oClientInfo, "tdDocumentsUserSettings", sDataSql, "DocumentID=" + lDocumentID.ToString() + " AND UserInitials=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser));
            }

            return true;
        }

        #endregion Public Methods
    }
}
