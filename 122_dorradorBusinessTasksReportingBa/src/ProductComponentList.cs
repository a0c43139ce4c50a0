/*
 * Builds a paged report of product components that belong to resource-list products, grouped by
 * product. msGetClause assembles one WHERE clause from the XML parameters and from the product and
 * component permission clauses. The page count and the body query both use that clause over the
 * same three-table join from msGetTables, so the page count matches the rows the body returns. The
 * header defines seven visible columns, and the body selects them in that order after two leading
 * aliased keys. The info string turns a group value back into a product number title, while
 * footers and caption stay empty.
 */
using System;
using System.Collections.Generic;

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;

using dorrador.BusinessTasks.Reporting.wfIRptInterface;

using DataMethods = dorrador.Sys.Data.DataMethods;
using XmlFunctions = dorrador.Sys.Xml.XmlFunctions;
using DataTools = dorrador.Sys.Data.DataTools;
using StringFunctions = dorrador.Sys.Tools.StringFunctions;
using EntityPermissions = dorrador.Sys.Permissions.EntityPermissions;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using DataEnums = dorrador.Sys.Data.PublicEnums;
using MainEnums = dorrador.Sys.Main.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.BaseLists
{
    public class ProductComponentList : IRptInterface
    {
        /// <summary>
        /// Counts the rows matching the shared clause and rounds up to whole pages; for example 45
        /// rows with a page size of 20 give (44 / 20) + 1 = 3 pages. No rows give 0, and the
        /// division is then skipped.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lRecordCount;
            int lPageSize;
            string sClause = msGetClause(oClientInfo, sParams);

            lRecordCount = DataMethods.glGetDBCount(oClientInfo, msGetTables(oClientInfo, sParams), sClause, "*", DataEnums.wfEnumDataSources.wfDataSourceData);
            if (lRecordCount > 0)
            {

                lPageSize = Settings.glGetPageSize(oClientInfo, MainEnums.wfEnumPageSize.wfPageSizeReporting);
                return ((lRecordCount - 1) / lPageSize) + 1;
            }
            else
            {
                return 0;
            }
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
            clsRptHeader oHeader = new clsRptHeader();
            // Column order must match the non-key fields in grsGetRptBody: description, version,
            // status, drawing number, creation date, change date and change reason.
            oHeader.gAddItem("*", "Kurzbezeichnung", PublicEnums.wfEnumAligns.alLeft);
            oHeader.gAddItem("80", "Version", PublicEnums.wfEnumAligns.alLeft);
            oHeader.gAddItem("100", "Status", PublicEnums.wfEnumAligns.alLeft);
            oHeader.gAddItem("100", "Zeichnungsnummer", PublicEnums.wfEnumAligns.alLeft);
            oHeader.gAddItem("100", "Anlagedatum", PublicEnums.wfEnumAligns.alLeft);
            oHeader.gAddItem("100", "Änderungsdatum", PublicEnums.wfEnumAligns.alLeft);
            oHeader.gAddItem("400", "Änderungsgrund", PublicEnums.wfEnumAligns.alLeft);

            // Translates the column captions in place, so the German strings above serve as
            // dictionary keys.
            oHeader.gbTranslateDescriptions(oClientInfo, "", "*");
            return oHeader;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {

            Recordset oRst;
            int lPageSize;

            string sFields;
            string sClause;
            string sSortClause;
            // The quotes are part of each entry, so the translated words drop into the CASE
            // expression below as SQL string literals.
            string[] sTranslations = { "'Entwicklung'", "'Freigegeben'", "'Ausgelaufen'", "'Gesperrt'", "'Beistellliste'" };
            string sStatusClause;

            Dictionary.gbTranslateArray(oClientInfo, ref sTranslations);
            lPageSize = Settings.glGetPageSize(oClientInfo, MainEnums.wfEnumPageSize.wfPageSizeReporting);

            // Maps status codes 0 to 4 to translated labels; any other code matches no WHEN branch
            // and yields NULL.
            sStatusClause = "CASE pc.Status WHEN 0 then " + sTranslations[0] + " WHEN 1 THEN " + sTranslations[1] + " WHEN 2 THEN "
                + sTranslations[2] + " WHEN 3 THEN " + sTranslations[3] + " WHEN 4 THEN " + sTranslations[4] + " END AS [Status] ";

            //Die Felder anhaengen, entsprechend des Headers
            sFields = " pm.ProductID AS RptGroupValue, pc.ComponentID AS EntityComponents, pc.DescriptionText, " + Dictionary.gsTranslate(oClientInfo, "Version").gs2Sql() + " + ' ' + d.ValueDesc, "
                + sStatusClause + ", pc.DrawingNumber, pc.CreationDate, pc.ChangeDate, pc.ChangeReason ";

            //Die Aufbau-Daten aus dem XML holen
            sClause = msGetClause(oClientInfo, sParams);

            // Keeps the sort text only if it has just word characters, dots, whitespace, commas
            // and brackets; anything else, or a missing value, becomes an empty sort.
            sSortClause = XmlFunctions.gsGetXMLText(sParams, "cboOrder");
            if (!System.Text.RegularExpressions.Regex.IsMatch(sSortClause ?? "", @"^[\w\.\s,\[\]]*$")) sSortClause = "";

            // Records holen
            oRst = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields,
                msGetTables(oClientInfo, sParams), sClause, "", sSortClause, DataEnums.wfEnumDataSources.wfDataSourceData);

            return oRst;
        }

        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return string.Empty;
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            string sInfo = "";

            if (nInfoString == PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                // Only the group title is answered; the product ID comes from the RptGroupValue
                // element of sParams, the same name the body aliases to pm.ProductID.
                Recordset oRst = DataMethods.grsGetDBRecordset(oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + XmlFunctions.gsGetXMLText(sParams, "RptGroupValue").gs2Sql(), "", "", DataEnums.wfEnumDataSources.wfDataSourceData);
                if (!oRst.EOF)
                {
                    string[] sTranslations = { "Artikelnummer" };
                    Dictionary.gbTranslateArray(oClientInfo, ref sTranslations);
                    // Gives for example "Artikelnummer: 4711" with the label translated; if no
                    // product row is found, the empty string is returned.
                    sInfo = sTranslations[0] + ": " + oRst.get_Fields("ProductNumber").sValue;
                    oRst = null;
                }
            }

            return sInfo;
        }

        /// <summary>
        /// Every filter is ANDed onto a fixed restriction to products whose type is flagged
        /// IsResourceList = -1, so the report never leaves resource lists.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {

            string sDone;
            string sClause = "";
            string sTemp;
            string sGroup;
            int lStatus = -1;

            //Nur Ressourcenlisten dürfen betrachtet werden
            sClause = "pm.ProductType IN (SELECT ProductTypeID FROM tdProductTypes WHERE IsResourceList=-1)";

            //fügt die Optionen der ER2-ProdukteUnd ER2-Beistelllisten hinzu "(if vorhanden)" **********************************************************
            sClause = DataTools.gsClauseAnd(sClause, StringFunctions.Replace(XmlFunctions.gsGetXMLText(sParams, "FilterClause"), "tdComponents.", "pc.", true));

            // Each "control:expression" pair adds its expression, with $1 replaced by the
            // control's value, for a from/to range on product number and matchcode over the pm
            // alias.
            sTemp = "txtProductFromExt:pm.ProductNumber>='$1';txtProductToExt:pm.ProductNumber<='$1';txtMatchcodeFrom:pm.Matchcode>='$1';txtMatchcodeTo:pm.Matchcode<='$1'";

            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sTemp, sParams));

            // A cboStatus value of -1 or lower adds no status filter; 0 and above restrict
            // pc.Status to that code.
            lStatus = XmlFunctions.glGetXMLTextValue(sParams, "cboStatus");
            if (lStatus > -1)
                sClause = DataTools.gsClauseAnd(sClause, "pc.Status=" + lStatus.ToString().gs2Sql());

            sTemp = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup");

            // Without chkSubProductGroups the group must match exactly; with it, the group's tree
            // path is looked up and every group whose path starts with it is included.
            if (sTemp.bIsNotNullOrEmpty())
            {
                //Untergruppen?
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubProductGroups").bIsNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, "pm.ProductGroup=" + sTemp.gs2Sql());
                else
                {
                    // If the named group has no tree path, the code falls back to the exact group
                    // match below.
                    sGroup = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sTemp.gs2Sql(), "", DataEnums.wfEnumDataSources.wfDataSourceData);
                    if (sGroup.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, "pm.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sGroup + "%").gs2Sql() + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause, "pm.ProductGroup=" + sTemp.gs2Sql());
                }
            }

            // Mandantenberechtigung
            sDone = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products");
            if (sDone.bIsNotNullOrEmpty())
            {
                // Permission clauses name the full table, but the query uses aliases, so the
                // prefix is rewritten to pm here and to pc for components.
                sDone = StringFunctions.Replace(sDone, "tdProducts.", "pm.");
                sClause = DataTools.gsClauseAnd(sClause, sDone);
            }

            // Mandantenberechtigung2
            sDone = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Components");
            if (sDone.bIsNotNullOrEmpty())
            {
                sDone = StringFunctions.Replace(sDone, "tdComponents.", "pc.");
                sClause = DataTools.gsClauseAnd(sClause, sDone);
            }

            return sClause;
        }

        private string msGetTables(ClientInfo oClientInfo, string sParams)
        {
            // The inner join to tdDimensionValues drops components whose VersionID has no
            // dimension value; the parameters are not used.
            return "tdProducts pm inner join tdComponents pc ON pc.ProductID = pm.ProductID inner join [tdDimensionValues] d ON d.ValueID = pc.VersionID";
        }
    }
}
