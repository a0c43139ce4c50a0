/*
 * Builds the price matrix report from tdPriceMatrix joined with the product and customer price
 * group tables. cboViewBy decides which kind of price group the rows are sorted under: "0" puts
 * product groups outermost and lists customer groups beneath them, and any other value does the
 * reverse. The body blanks the group code, description and entity link on every row after the
 * first in each run of equal groups, so each group is labelled once. The info string method
 * returns the "code - description" title for the outer group value passed in as RptGroupValue. The
 * page count is taken over all tdPriceMatrix rows.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;

using static dorrador.Sys.Data.PublicEnums;
using static dorrador.Sys.Main.Dictionary;
using static dorrador.Sys.Tools.DataTypeFunctions;
using static dorrador.Sys.Xml.XmlFunctions;
using static dorrador.Sys.Main.Settings;
using static dorrador.Sys.Data.DataMethods;
using static dorrador.Sys.Data.DataTools;
using static dorrador.Sys.Main.PublicEnums;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.SalesBasics
{
    [ProgId("PriceMatrix_NET.PriceMatrix")]
    public class PriceMatrix : IRptInterface
    {
        string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            String sCaption;

            sCaption = gsTranslate(oClientInfo, "Preismatrix");

            return sCaption;
        }

        string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams,
           wfEnumRptInfoStrings nInfoString)
        {

            string sBuf;
            string sPriceGroup;
            Recordset rsInfoString;
            string sInfoText = "";

            // Only the group title is answered; every other info string request returns an empty
            // string.
            if (nInfoString == wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                sPriceGroup = gsGetXMLText(sParams, "RptGroupValue");

                // View "0" means the group value is a product price group, so its description
                // comes from tdPriceGroupsProducts; any other view reads it from
                // tdPriceGroupsCustomers.
                if (gsGetXMLText(sParams, "cboViewBy") == "0")
                {
                    rsInfoString = grsGetDBRecordset(oClientInfo,
                       $@"tdPriceMatrix.PriceGroupProduct as PriceGroup,
                        tdPriceGroupsProducts.PriceGroupDesc",
                        $@"tdPriceMatrix INNER JOIN tdPriceGroupsProducts ON
                        tdPriceMatrix.PriceGroupProduct=tdPriceGroupsProducts.PriceGroupName",
                       "tdPriceMatrix.PriceGroupProduct=" + sPriceGroup.gs2Sql());
                }
                else
                {
                    rsInfoString = grsGetDBRecordset(oClientInfo, $@"tdPriceMatrix.PriceGroupCustomer as PriceGroup,
                        tdPriceGroupsCustomers.PriceGroupDesc",
                        $@"tdPriceMatrix INNER JOIN tdPriceGroupsCustomers ON
                        tdPriceMatrix.PriceGroupCustomer=tdPriceGroupsCustomers.PriceGroupName",
                        $@"tdPriceMatrix.PriceGroupCustomer={sPriceGroup.gs2Sql()}");
                }


                // The query can return one row for each matrix entry in the group. Only the first
                // row is read. If there is no match, the title stays empty.
                if (!rsInfoString.EOF)
                {
                    //Text korrigiert
                    sBuf = rsInfoString.get_Item("PriceGroup").sValue + " - " +
                       rsInfoString.get_Item("PriceGroupDesc").sValue;
                    sInfoText = sBuf;
                }

            }

            return sInfoText;
        }

        clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oHeader = new clsRptHeader();

            // The first column names the inner group: view "0" lists customer groups, any other
            // view lists product groups.
            if (gsGetXMLText(sParams, "cboViewBy") == "0")
                oHeader.gAddItem("100", "Kundengruppe");
            else
                oHeader.gAddItem("100", "Artikelgruppe");
            oHeader.gAddItem("*", "Bezeichnung");
            oHeader.gAddItem("100", "Ab Menge", wfEnumAligns.wfRptAlignRight);

            oHeader.gAddItem("120", "Preis", wfEnumAligns.wfRptAlignRight);
            oHeader.gAddItem("30", "WKZ");
            oHeader.gAddItem("40", "Typ");

            oHeader.gbTranslateDescriptions(oClientInfo);
            return oHeader;
        }

        Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            string sPageSize;
            string myStrSQLStatement;
            Recordset rsBodyRecordset;
            Recordset rsShowRecordset;

            string sActValue;
            string sActValueRptGroup;

            sActValue = "";
            sActValueRptGroup = "";

            sPageSize = Convert.ToString(glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting));

            // The ORDER BY puts the outer group first, then the inner group, then quantity. This
            // keeps rows of the same inner group next to each other, which the blanking loop below
            // depends on. Currency and price type always come from the customer group. The CASE
            // turns price type 0 into the translated net text and -1 into gross; any other value
            // gives NULL.
            if (gsGetXMLText(sParams, "cboViewBy") == "0")
                myStrSQLStatement = $@"SELECT tdPriceMatrix.PriceGroupProduct as RptGroupPriceGroup,
                        CAST(tdPriceMatrix.PriceGroupCustomer as varchar) as EntityPriceGroupsCustomers,
                        CAST(tdPriceMatrix.PriceGroupCustomer as varchar) as PriceGroup,
                        tdPriceGroupsCustomers.PriceGroupDesc as PriceGroupDesc,
                        tdPriceMatrix.Quantity, tdPriceMatrix.Price, tdPriceGroupsCustomers.CurrUnit,
                        CASE tdPriceGroupsCustomers.PriceType WHEN 0 THEN {gsTranslate(oClientInfo, "Netto").gs2Sql()} " +
                       $"WHEN -1 THEN {gsTranslate(oClientInfo, "Brutto").gs2Sql()} END " +
                       @"FROM tdPriceMatrix INNER JOIN
                        tdPriceGroupsCustomers ON tdPriceMatrix.PriceGroupCustomer=
                       tdPriceGroupsCustomers.PriceGroupName ORDER BY tdPriceMatrix.PriceGroupProduct, 
                       tdPriceMatrix.PriceGroupCustomer, tdPriceMatrix.Quantity";
            else
                myStrSQLStatement = $@"SELECT tdPriceMatrix.PriceGroupCustomer as RptGroupPriceGroup,
                        CAST(tdPriceMatrix.PriceGroupProduct as varchar) as EntityPriceGroupsProducts,
                        CAST(tdPriceMatrix.PriceGroupProduct as varchar) as PriceGroup,
                        tdPriceGroupsProducts.PriceGroupDesc as PriceGroupDesc, tdPriceMatrix.Quantity,
                        tdPriceMatrix.Price, tdPriceGroupsCustomers.CurrUnit,
                        CASE tdPriceGroupsCustomers.PriceType WHEN 0 THEN {gsTranslate(oClientInfo, "Netto").gs2Sql()} " +
                       $"WHEN -1 THEN {gsTranslate(oClientInfo, "Brutto").gs2Sql()} END " +
                       @"FROM tdPriceMatrix INNER JOIN
                       tdPriceGroupsProducts ON tdPriceMatrix.PriceGroupProduct=
                       tdPriceGroupsProducts.PriceGroupName INNER JOIN
                       tdPriceGroupsCustomers ON tdPriceMatrix.PriceGroupCustomer=
                       tdPriceGroupsCustomers.PriceGroupName ORDER BY tdPriceMatrix.PriceGroupCustomer, 
                       tdPriceMatrix.PriceGroupProduct, tdPriceMatrix.Quantity";

            // Paging is applied to this ordered statement, so each page holds a slice of the
            // sorted rows.
            rsBodyRecordset = grsGetDBRecordsetPageDirect(oClientInfo, lPage,
               Convert.ToInt32(sPageSize), myStrSQLStatement);

            // The loop writes into this copy, and the copy is what the method returns.
            rsShowRecordset = grsCopyRecordset(rsBodyRecordset);

            // The first row's values seed the comparison, so the first row starts a run and keeps
            // its labels. The loop only sees the current page, so a run continued from the
            // previous page is labelled again at the top of this page.
            if (!rsShowRecordset.EOF)
            {
                sActValue = rsShowRecordset.get_Fields("PriceGroup").sValue;
                sActValueRptGroup = rsShowRecordset.get_Fields("RptGroupPriceGroup").sValue;
            }

            bool sFirstValue = true;

            while (!rsShowRecordset.EOF)
            {
                // A change in either the inner or the outer group starts a new run. For example,
                // the rows (P1, C1, qty 1), (P1, C1, qty 10) and (P1, C2, qty 1) show labels on
                // the first and third rows only.
                if ((sActValue != rsShowRecordset.get_Fields("PriceGroup").sValue) |
                      (sActValueRptGroup != rsShowRecordset.get_Fields("RptGroupPriceGroup").sValue))
                {
                    sFirstValue = true;
                    sActValue = rsShowRecordset.get_Fields("PriceGroup").sValue;
                    sActValueRptGroup = rsShowRecordset.get_Fields("RptGroupPriceGroup").sValue;
                }

                if (sFirstValue)
                {
                    sFirstValue = false;
                }
                else
                {
                    // Repeated rows keep their quantity, price, currency and type, but lose the
                    // group code, description and the entity column of the current view.
                    rsShowRecordset.get_Fields("PriceGroup").Value = null;
                    rsShowRecordset.get_Fields("PriceGroupDesc").Value = "";
                    if (gsGetXMLText(sParams, "cboViewBy") == "0")
                        rsShowRecordset.get_Fields("EntityPriceGroupsCustomers").Value = null;
                    else
                        rsShowRecordset.get_Fields("EntityPriceGroupsProducts").Value = null;
                }

                rsShowRecordset.MoveNext();
            }


            return rsShowRecordset;
        }

        clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {

            return null;
        }

        clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {

            return null;
        }

        int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize;
            int lPageCount;
            int lRecordCount;

            // The count covers every tdPriceMatrix row without filters. For example, 101 rows with
            // a page size of 50 give (101 - 1) / 50 + 1 = 3 pages.
            lRecordCount = glGetDBCount(oClientInfo, "tdPriceMatrix");
            if (lRecordCount > 0)
            {
                lPageSize = glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
                lPageCount = (lRecordCount - 1) / lPageSize + 1;
            }
            else
            {
                lPageCount = 0;
            }

            return lPageCount;
        }
    }
}
