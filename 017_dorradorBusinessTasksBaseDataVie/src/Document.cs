/*
 * Turns each row of a Documents view into a link to its document. OnBefore adds the ID, type and
 * description columns that OnAfter reads. OnAfter builds the link text for every row and writes it
 * into Documents_DocumentContent and, when possible, its detail twin. It only does this when the
 * loaded recordset has a Documents_DocumentContent column and at least one row.
 */
using System;

using dorrador.Sys;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Document;

namespace dorrador.BusinessTasks.Base.DataView.DataViews
{
    public class Document : ISysEvents2
    {
        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {
        }

        /// <summary>
        /// Adds the three columns OnAfter reads per row; views without a Documents table are left
        /// unchanged, and bCancel and sMsg are never set here.
        /// </summary>
        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
            dorrador.Sys.DataViews.DataView oDataView;
            bool bFound = false;

            oDataView = (dorrador.Sys.DataViews.DataView)oParam;

            foreach (dorrador.Sys.DataViews.DataViewTable oDataViewTable in oDataView.DataViewTables)
            {
                if (oDataViewTable.sDataViewName == "Documents") { bFound = true; }
            }
            if (bFound == false)
            {
                return;
            }
            oDataView.bAddDataFields(oClientInfo, "Documents_DocumentID");
            oDataView.bAddDataFields(oClientInfo, "Documents_DocumentType");
            oDataView.bAddDataFields(oClientInfo, "Documents_DocumentDesc");

        }

        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
            dorrador.Sys.DataViews.DataView oDataView;
            bool bFound = false;

            string sDesc;
            bool bShowAsHTML;

            oDataView = (dorrador.Sys.DataViews.DataView)oParam;

            // Portal_LinkFormat supplies the attributes placed inside a FONT tag around the
            // description; for example, color=red gives <FONT color=red >text</FONT>.
            string sPortalUrl = oDataView.oUserMembers.get_sProp("Portal_LinkFormat", "");

            if (oDataView.rsData == null)
            {
                sMsg = "wfBaseDataViews.UserAttributes: Error rsData is nothing";
                oClientInfo.LogSysEvent(sMsg);
                bError = true;
                return;
            }

            if (!oDataView.rsData.EOF)
            {
                string sDetailStatement;

                foreach (Sys.Data.Field oField in oDataView.rsData.Fields)
                {
                    if (oField.Name == "Documents_DocumentContent")
                    {
                        bFound = true;
                    }
                }
                // Without the content column there is nothing to fill; this return leaves bError
                // as passed in.
                if (bFound == false)
                {
                    return;
                }

                // A missing LocalMode value defaults to "-1", which is converted to a boolean and
                // passed to every link.
                bool bLocalMode = DataTypeFunctions.gbCBool(oClientInfo.oSessionCache.gsGetValue("General", "Document", "LocalMode", "-1"));
                oDataView.rsData.MoveFirst();
                while (oDataView.rsData.EOF == false)
                {
                    sDesc = "";
                    int lDocID = oDataView.rsData.get_Item("Documents_DocumentID").lValue;
                    int lDocType = oDataView.rsData.get_Item("Documents_DocumentType").lValue;
                    string sDocDesc = oDataView.rsData.get_Item("Documents_DocumentDesc").sValue;
                    sDetailStatement = "";
                    if (sPortalUrl.bIsNotNullOrEmpty())
                    {
                        sDetailStatement += "<FONT " + sPortalUrl + " >";
                    }

                    sDetailStatement += sDocDesc;

                    if (sPortalUrl.bIsNotNullOrEmpty())
                    {
                        sDetailStatement += "</FONT>";
                    }
                    // The document type decides the link form, which costs one database lookup per
                    // row.
                    bShowAsHTML = DataMethods.gbGetDBValue(oClientInfo, "showAsHTML", "tsDocumentTypes", "DocumentTypeID=" + lDocType.ToString(), false, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // Rows whose document ID is 0 keep an empty content value.
                    if (lDocID != 0)
                    {
                        string sImageHTML = string.Empty;
                        // In list mode the product ID comes from Products_ProductID, else from
                        // PK_Products; only a positive ID fetches image HTML for the link.
                        if (oDataView.oUserMembers.get_lProp("ListMode", 0) > 0)
                        {
                            int lProductID = 0;
                            if (oDataView.rsData.Fields.get_bItemExists("Products_ProductID"))
                            {
                                lProductID = oDataView.rsData.get_Fields("Products_ProductID").lValue;
                            }
                            else if (oDataView.rsData.Fields.get_bItemExists("PK_Products"))
                            {
                                lProductID = oDataView.rsData.get_Fields("PK_Products").lValue;
                            }
                            if (lProductID > 0)
                            {
                                sImageHTML = dorrador.BusinessTasks.CMS.CMSTools.ImageGroups.sGetHTML(oClientInfo, lProductID, lDocID, oDataView.oUserMembers.get_lProp("ListMode", 0));
                            }
                        }

                        // HTML-typed documents use the plain description plus the image HTML; all
                        // other types use the FONT-wrapped text, with "_blank" passed by reference
                        // and no image.
                        if (bShowAsHTML)
                        {
                            string sUrl = "";
                            sDesc = DocDocumentsT.gsGetDocumentLink(oClientInfo, false, lDocID, true, sDocDesc, ref sUrl, sImageHTML, bLocalMode);
                        }
                        else
                        {
                            string sTarget = "_blank";
                            sDesc = DocDocumentsT.gsGetDocumentLink(oClientInfo, false, lDocID, true, sDetailStatement, ref sTarget, "", bLocalMode);
                        }
                    }

                    oDataView.rsData.get_Item("Documents_DocumentContent").Value = sDesc;
                    // Any exception from this write is swallowed, so the loop moves on to the next
                    // row whether or not the detail column can be set.
                    try
                    {
                        oDataView.rsData.get_Item("Documents_Detail_DocumentContent").Value = sDesc;
                    }
                    catch (Exception)
                    {
                    }
                    oDataView.rsData.MoveNext();

                }
                // Rewinds so later readers start at the first row.
                oDataView.rsData.MoveFirst();
            }

            bError = false;
            sMsg = "";
        }
    }
}
