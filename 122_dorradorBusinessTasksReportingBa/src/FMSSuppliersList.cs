/*
 * Builds a paged supplier list that shows only suppliers whose tax area has SalesTax=0.
 * glGetRptPageCount and grsGetRptBody both call msGetClause, add the same SalesTax=0 condition and
 * use the same four inner joins, so the page count and the paged rows come from the same filter.
 * msGetClause turns the XML parameter string into one SQL condition. It combines free filter
 * clauses, mapped form fields, the active/inactive choices, the supplier group (optionally with
 * its subgroups) and the employee permission clause. The header's column list follows the order of
 * the body's selected fields.
 */
using dorrador.Sys;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using static dorrador.Sys.Data.Extensions;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.BaseLists
{
    /// <summary>
    /// Footers and info strings are left empty; only the caption, header, body and page count
    /// produce content.
    /// </summary>
    public class FMSSuppliersList : IRptInterface
    {
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            // The left outer joins used by the body are not in this table list, but a left outer
            // join never removes a supplier row, so the inner joins and the clause alone decide
            // which rows are counted.
            var lRecordCount = DataMethods.glGetDBCount(oClientInfo, "tdSuppliers Sup INNER JOIN tdAddresses Adr ON Adr.AddressID=Sup.AddressID INNER JOIN tdSupplierGroups SupGrp ON SupGrp.SupplierGroupName=Sup.SupplierGroup INNER JOIN tdTaxBusinessPartners TBP ON TBP.TaxID = Sup.Taxation ", DataTools.gsClauseAnd(msGetClause(oClientInfo, sParams), "TBP.SalesTax=0"));
            if (lRecordCount > 0)
            {
                var lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                // Ceiling division that turns a row count into a page count: 45 rows with a page
                // size of 20 gives (44 / 20) + 1 = 2 + 1 = 3 pages, and exactly 40 rows gives (39
                // / 20) + 1 = 2.
                return ((lRecordCount - 1) / lPageSize) + 1;
            }

            // With no matching rows the report has zero pages, and the page size is never read.
            return 0;
        }

        public clsRptFooter? goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        public clsRptFooter? goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object? vntGroupValue)
        {
            return null;
        }

        public clsRptHeader? goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            // The seventeen items correspond in order to the seventeen fields that follow
            // EntitySuppliers in the body's select list, from SupplierNumber through Division.
            // Adding or moving a column means changing both lists together.
            var oHeader = new clsRptHeader();

            oHeader.gAddItem("120", "Lieferantennummer", PublicEnums.wfEnumAligns.LEFT);
            oHeader.gAddItem("*", "Kurzbezeichnung", PublicEnums.wfEnumAligns.LEFT);
            oHeader.gAddItem("120", "Zusatz", PublicEnums.wfEnumAligns.LEFT);
            oHeader.gAddItem("40", "Land", PublicEnums.wfEnumAligns.LEFT);
            oHeader.gAddItem("50", "PLZ", PublicEnums.wfEnumAligns.LEFT, "", 512);
            oHeader.gAddItem("80", "Ort", PublicEnums.wfEnumAligns.LEFT, "", 512);
            oHeader.gAddItem("130", "Lieferantengruppe", PublicEnums.wfEnumAligns.LEFT);
            oHeader.gAddItem("100", "Steuergebiet", PublicEnums.wfEnumAligns.LEFT);
            oHeader.gAddItem("60", "EU-Land", PublicEnums.wfEnumAligns.LEFT);
            oHeader.gAddItem("100", "EU-USt ID", PublicEnums.wfEnumAligns.LEFT);
            oHeader.gAddItem("140", "Eingangscode", PublicEnums.wfEnumAligns.LEFT);
            oHeader.gAddItem("160", "Sammelkonto", PublicEnums.wfEnumAligns.LEFT);
            oHeader.gAddItem("40", "Inaktiv", PublicEnums.wfEnumAligns.RIGHT);
            oHeader.gAddItem("100", "Kostenstelle", PublicEnums.wfEnumAligns.LEFT, "", 512);
            oHeader.gAddItem("100", "Kostenträger", PublicEnums.wfEnumAligns.LEFT, "", 512);
            oHeader.gAddItem("100", "Datev-Ktonr.", PublicEnums.wfEnumAligns.LEFT, "", 512);
            oHeader.gAddItem("120", "Betriebsstätte", PublicEnums.wfEnumAligns.LEFT, "", 512);

            return oHeader;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            var rs = default(Recordset);
            var sClause = "";
            var sSort = "";
            var sLenderCountry = "";

            var lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            sClause = msGetClause(oClientInfo, sParams);
            // The same SalesTax=0 condition is added in glGetRptPageCount; changing it in only one
            // place makes the page count disagree with the rows returned.
            sClause = DataTools.gsClauseAnd(sClause, "TBP.SalesTax=0");
            sLenderCountry = "Sup.SupplierID AS EntitySuppliers,Sup.SupplierNumber, Adr.Matchcode, Sup.MatchcodeAdd, Adr.Country,Adr.PostalCode, Adr.City, SupGrp.SupplierGroupDesc,";
            // The subquery yields 'x' only when this supplier's InActive is -1, and NULL
            // otherwise, so the Inaktiv column shows a mark only for inactive suppliers.
            sLenderCountry = sLenderCountry + "TBP.TaxDesc,Sup.TaxEUCountry, Sup.EUVATNumber, ECADR.ExpenseCodeDesc, GrpAcc.GroupAccountDesc, (SELECT 'x' FROM tdSuppliers A WHERE Sup.SupplierID=A.SupplierID AND A.InActive=-1 ) AS bActiv, CC.CostCenterDesc,CO.CostObjectiveDesc, sup.DatevAccount, sup.Division";

            // Suppliers with no matching address, supplier group or tax row drop out through these
            // inner joins.
            var sTables = "tdSuppliers Sup INNER JOIN tdAddresses Adr ON Adr.AddressID=Sup.AddressID INNER JOIN tdSupplierGroups SupGrp ON SupGrp.SupplierGroupName=Sup.SupplierGroup INNER JOIN tdTaxBusinessPartners TBP ON TBP.TaxID = Sup.Taxation ";
            // These joins are left outer joins so that a supplier with an empty or unknown expense
            // code, group account, cost center or cost objective still appears, with a NULL
            // description.
            sTables = sTables + " LEFT OUTER JOIN tdExpenseCodesAddr ECADR ON ECADR.ExpenseCode = Sup.ExpenseCode ";
            sTables = sTables + " LEFT OUTER JOIN tdGroupAccountsS GrpAcc ON GrpAcc.GroupAccountName = Sup.GroupAccount ";
            sTables = sTables + " LEFT OUTER JOIN tdCostCenter CC ON CC.CostCenterID=Sup.CostCenter ";
            sTables = sTables + " LEFT OUTER JOIN tdCostObjectives CO ON CO.CostObjectiveID=Sup.CostObjective ";

            rs = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sLenderCountry, sTables, sClause, "", sSort);

            return rs;
        }

        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Kreditorenliste");
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }

        /// <summary>
        /// Reads every filter from the XML parameters and ANDs them together through gsClauseAnd.
        /// When no parameter is set and the permission clause is empty, the result is an empty
        /// string.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            var sFieldMappings = "";
            var sClause = "";

            sClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause");
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsGetXMLText(sParams, "AttributeClause"));

            // Free filter clauses may name the tdSuppliers table, but the report queries use the
            // alias Sup, so every occurrence of the table name is rewritten to the alias.
            sClause = sClause.Replace("tdSuppliers", "Sup");

            // Each entry pairs a parameter name with a condition in which $1 marks where its value
            // goes. Text columns have the placeholder in quotes, while Taxation and ExpenseCode
            // are inserted unquoted.
            sFieldMappings = "txtSuppliersFromExt: Sup.SupplierNumber>='$1';txtSuppliersToExt: Sup.SupplierNumber<='$1';";
            sFieldMappings = sFieldMappings + "cboTaxArea: Sup.Taxation =$1;cboCountry: Adr.Country ='$1';";
            sFieldMappings = sFieldMappings + "cboEUCountry: Sup.TaxEUCountry ='$1';cboExpenseCode: Sup.ExpenseCode=$1;";

            // Any non-empty cboInActive value is converted to an integer and filtered directly.
            // This is independent of cboShowInActive below, and both conditions are ANDed when
            // both are set.
            string sNullOrEmpty = XmlFunctions.gsGetXMLText(sParams, "cboInActive");
            if (sNullOrEmpty.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "Sup.InActive=" + DataTypeFunctions.glCInt(sNullOrEmpty).ToString());

            string sSuppliersGroup = XmlFunctions.gsGetXMLText(sParams, "cboSuppliersGroup");
            if (sSuppliersGroup.bIsNotNullOrEmpty())
            {
                // Without the subgroup checkbox, only the exact group is matched. With it, the
                // group's tree value is used as a prefix, so for a tree value "01" the groups with
                // trees "01", "0102" and "010203" all match.
                if (XmlFunctions.gsGetXMLText(sParams, "chkSupplierSubGroups").bIsNullOrEmpty())
                {
                    sClause = DataTools.gsClauseAnd(sClause, "Sup.SupplierGroup=" + sSuppliersGroup.gs2Sql());
                }
                else
                {
                    string sSupplierGroupTree = DataMethods.gsGetDBValue(oClientInfo, "SupplierGroupTree", "tdSupplierGroups", "SupplierGroupName=" + sSuppliersGroup.gs2Sql());
                    if (sSupplierGroupTree.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, "Sup.SupplierGroup IN (SELECT SupplierGroupName FROM tdSupplierGroups WHERE SupplierGroupTree LIKE " + (sSupplierGroupTree + "%").gs2Sql() + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause, "Sup.SupplierGroup=" + sSuppliersGroup.gs2Sql());
                }
            }

            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sFieldMappings, sParams));
            // A value of 1 keeps active suppliers (InActive=0) and 2 keeps inactive ones
            // (InActive=-1). Any other value, including a missing parameter, which converts to 0,
            // adds no condition.
            var lShowInActive = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboShowInActive"));
            switch (lShowInActive)
            {
                case 1: // aktiv
                    {
                        sClause = sClause.gsClauseAnd("Sup.InActive=0");
                        break;
                    }
                case 2: // inaktiv
                    {
                        sClause = sClause.gsClauseAnd("Sup.InActive=-1");
                        break;
                    }

            // Alle: nichts aussortieren
            }

            // Füge Filterung auf Grund Mitarbeiterberechtigungen ein
            string sEmployeePermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Suppliers", "");

            if (sEmployeePermissionClause.bIsNotNullOrEmpty())
            {
                // The permission clause refers to tdSuppliers columns; rewriting the prefix to the
                // alias makes it valid inside the joined query.
                sEmployeePermissionClause = StringFunctions.Replace(sEmployeePermissionClause, "tdSuppliers.", "sup.", true);
                sClause = DataTools.gsClauseAnd(sClause, sEmployeePermissionClause);
            }

            return sClause;
        }

    }
}
