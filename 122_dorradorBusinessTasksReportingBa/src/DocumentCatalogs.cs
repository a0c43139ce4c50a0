/*
 * Lists documents grouped by document catalog, one page at a time, optionally limited to a single
 * catalog or to a catalog and its sub-catalogs. msGetClause supplies the same catalog filter to
 * both the page count and the body query. The body sorts by catalog ID first, and
 * gsGetRptInfoString turns the group value into the catalog's description for each group heading.
 * Document sizes are not read by the SQL but filled in afterwards row by row.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using System.Text.RegularExpressions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Document;
using Main = dorrador.Sys.Main;
using Data = dorrador.Sys.Data;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.BaseLists
{
    public class DocumentCatalogs : IRptInterface
    {

        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lCount, lPageSize;
            int lRetCount = 0;

            // Uses the same catalog-to-documents joins as the body query, so the page count
            // matches the filtered rows; it rounds up to whole pages, e.g. 101 rows at 50 per page
            // give 3.
            lCount = DataMethods.glGetDBCount(oClientInfo, "tdDocumentCatalogs DC LEFT OUTER JOIN tdDocumentCatalogDocuments DCD ON DCD.CatalogID=DC.CatalogID INNER JOIN tdDocuments D ON D.DocumentID=DCD.DocumentID", msGetClause(oClientInfo, sParams));
            if (lCount > 0)
            {
                lPageSize = Settings.glGetPageSize(oClientInfo, Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                lRetCount = (lCount - 1) / lPageSize + 1;
            }

            return lRetCount;
        }

        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRptHeader;

            oRptHeader = new clsRptHeader();

            oRptHeader.gAddItem("*", "Bezeichnung");
            oRptHeader.gAddItem("100", "Typ");
            oRptHeader.gAddItem("100", "Größe");
            oRptHeader.gAddItem("100", "Dokument Datum");
            oRptHeader.gAddItem("100", "Angelegt am");
            oRptHeader.gAddItem("100", "Angelegt von");

            return oRptHeader;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rs;
            string sSql, sGroupField;      
            string sOrder, sClause;
            string sTable;
            string sFieldsList;

            // Catalog ID comes first in the sort, so each catalog's documents stay together for
            // grouping, and the user's order applies within each catalog.
            sGroupField = "DC.CatalogID";
            // DocSize is selected as a constant placeholder and hiddenDocID repeats the document
            // ID, so the loop below can look up and write each size.
            sFieldsList = "DC.CatalogID as RptGroupCatalogID, D.DocumentID AS EntityDocuments, D.DocumentDesc, DT.TypeDescription, '0' AS DocSize, D.DocumentID as hiddenDocID, D.DocumentDate, D.CreationDate, DU.UserName";
            sTable = "tdDocumentCatalogs DC LEFT OUTER JOIN tdDocumentCatalogDocuments DCD ON DCD.CatalogID=DC.CatalogID INNER JOIN tdDocuments D ON D.DocumentID=DCD.DocumentID LEFT OUTER JOIN tsDocumentTypes DT ON DT.DocumentTypeID=D.DocumentType LEFT OUTER JOIN tsDatabaseUsers DU ON DU.UserInitials=D.UserName";
            
            sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder");
            // A missing sort value becomes an empty string, which fails the pattern, so the
            // default is sorting by document description.
            if (!Regex.IsMatch(sOrder ?? "", @"^[\w\.\s,]+$")) sOrder = "D.DocumentDesc";
            sGroupField = sGroupField + ", " + sOrder;
            sClause = msGetClause(oClientInfo, sParams);

            //Recordset vom Backend holen
            int lPageSize = Settings.glGetPageSize(oClientInfo, Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            rs = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFieldsList, sTable, sClause, "", sGroupField);

            // Fills each row's size through a separate lookup by document ID, starting from the
            // recordset's current row and continuing to its end.
            while (!rs.EOF)
            {
                rs["DocSize"].Value = DataTypeFunctions.gsCStr(DocDocumentsT.glGetDocumentSize(oClientInfo, rs["hiddenDocID"].lValue));
                rs.MoveNext();
            }

            return rs;
        }

        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Katalog Übersicht");
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // The group value passed in is the RptGroupCatalogID of the current group; its
            // description is returned behind the "$EntityDocumentCatalogs$" marker.
            int nID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue"));
            string sRetVal = "$EntityDocumentCatalogs$" + 
                DataMethods.gsGetDBValue(oClientInfo, "CatalogDesc", "tdDocumentCatalogs", "CatalogID=" + nID, "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            return sRetVal;
        }

        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            int nID;
            string sRetVal = "", sTree;

            // A catalog ID of 0 adds no filter, so documents from every catalog are listed.
            nID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtCatalog"));
            if (nID != 0)
            {
                // Sub-catalogs are included only when the check box value is exactly "-1". The
                // catalog's CatalogTree is then used as a LIKE prefix, and the filter falls back
                // to the exact ID when the tree is empty.
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubCatalogs") == "-1")
                {
                    sTree = DataMethods.gsGetDBValue(oClientInfo, "CatalogTree", "tdDocumentCatalogs", "CatalogID=" + nID, "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (sTree.bIsNotNullOrEmpty()) sRetVal = "DC.CatalogTree like " + (sTree + "%").gs2Sql();
                    else sRetVal = "DC.CatalogID=" + nID;
                }
                else sRetVal = "DC.CatalogID=" + nID;
            }

            return sRetVal;
        }
    }
}
