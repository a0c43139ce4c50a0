/*
 * Report that lists the coupon numbers of one address. It supplies a caption, a no-data hint, six
 * columns, a paged body and a page count, and has no footers. The body and the page count both
 * filter with msGetClause, so the page count follows the same rows. Without an address the filter
 * matches nothing, and the no-data hint asks the user to pick an address.
 */
using System;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Sales.Coupons
{
    using Extensions = Sys.Data.Extensions;
    using PublicEnums = Reporting.wfIRptInterface.PublicEnums;


    public class RptCouponAddressList : IRptInterface
    {
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            int lAddressID;
            string sName = "";
            lAddressID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtAddressID"));
            // With no address ID the caption is only the translated "Gutscheine für"; otherwise
            // the address description is appended after a space.
            if (lAddressID != 0) sName = " " + Entities.gsGetEntityDesc(oClientInfo, "Addresses", lAddressID);
            return Dictionary.gsTranslate(oClientInfo, "Gutscheine für") + sName;
        }
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            if (nInfoString == PublicEnums.wfEnumRptInfoStrings.wfRptInfoNoData)
            {
                // Only the no-data string is supplied, and only when no address was given; every
                // other case returns an empty string.
                if (XmlFunctions.gsGetXMLText(sParams, "txtAddressID").bIsNullOrEmpty()) return Dictionary.gsTranslate(oClientInfo, "Bitte wählen Sie eine Adresse aus!");
            }
            return "";
        }
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRptHeader = new clsRptHeader();

            // The six columns follow the order of the fields in the body's select list.
            oRptHeader.gAddItem("150", "Gutschein");
            oRptHeader.gAddItem("80", "Wert", PublicEnums.wfEnumAligns.wfAlignRight);
            oRptHeader.gAddItem("40", "Wkz");
            oRptHeader.gAddItem("*", "Nummer");
            oRptHeader.gAddItem("80", "Datum");
            oRptHeader.gAddItem("150", "Ansprechpartner");

            oRptHeader.gbTranslateDescriptions(oClientInfo);
            return oRptHeader;
        }
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            string sSelect, sTables, sClause, sSortBy;
            // The page size comes from the reporting setting, the same one the page count divides
            // by.
            int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            sSelect = "CouponDesc, CouponValue, tdCoupons.CurrUnit, CouponNumber, UseDate, tdContacts.Matchcode";
            sTables = msGetTables(oClientInfo, sParams);
            sClause = msGetClause(oClientInfo, sParams);
            sSortBy = " UseDate";

            return DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sSelect, sTables, sClause, "", sSortBy);
        }
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageCount;
            // The count runs on tdCouponNumbers with the body's clause. It is turned into pages by
            // ceiling division, for example 45 rows with a page size of 20 give 44 / 20 + 1 = 3. A
            // count of 0 stays 0.
            lPageCount = DataMethods.glGetDBCount(oClientInfo, "tdCouponNumbers", msGetClause(oClientInfo, sParams));
            if (lPageCount > 0)
            {
                int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                lPageCount = (lPageCount - 1) / lPageSize + 1;
            }
            return lPageCount;
        }

        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause, sTemp;
            int lTemp;
            DateTime dtTemp;

            // ------------- Clause zusammenbauen -------------
            sClause = XmlFunctions.gsGetXMLText(sParams, "txtAddressID");
            // Without an address the clause is "1=2", which no row satisfies, so no other filter
            // can bring rows in.
            if (sClause.bIsNotNullOrEmpty()) sClause = "tdCouponNumbers.AddressID=" + DataTypeFunctions.glCInt(sClause);
            else sClause = "1=2";

            sTemp = XmlFunctions.gsGetXMLText(sParams, "txtNumberFrom");
            // Both number bounds are inclusive and each is applied only when given.
            if (sTemp.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, "CouponNumber>=" + DataTools.gsStr2Sql(sTemp));
            sTemp = XmlFunctions.gsGetXMLText(sParams, "txtNumberTo");
            if (sTemp.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, "CouponNumber<=" + DataTools.gsStr2Sql(sTemp));

            lTemp = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtCouponID"));
            // A coupon ID that converts to 0 adds no filter.
            if (lTemp != 0) sClause = DataTools.gsClauseAnd(sClause, "tdCouponNumbers.CouponID=" + lTemp);

            dtTemp = DataTypeFunctions.gdtCDate(XmlFunctions.gsGetXMLText(sParams, "txtDateFrom"));
            // A date bound is added only when the text converts to a valid date.
            if (DataTypeFunctions.gbDate(dtTemp)) sClause = DataTools.gsClauseAnd(sClause, "UseDate>=" + DataTools.gsDate2Sql(dtTemp));
            dtTemp = DataTypeFunctions.gdtCDate(XmlFunctions.gsGetXMLText(sParams, "txtDateTo"));
            // The upper bound moves one day forward and becomes exclusive, so the whole last day
            // is included: "to" the 10th means UseDate before the 11th.
            if (DataTypeFunctions.gbDate(dtTemp)) sClause = DataTools.gsClauseAnd(sClause, "UseDate<" + DataTools.gsDate2Sql(dtTemp.AddDays(1d)));
            return sClause;
        }
        private string msGetTables(ClientInfo oClientInfo, string sParams)
        {
            string sTables;
            // The left joins keep coupon numbers that have no coupon or no contact; the columns
            // from those tables are then empty.
            sTables = "tdCouponNumbers " + " LEFT JOIN tdCoupons ON tdCouponNumbers.CouponID = tdCoupons.CouponID " + " LEFT JOIN tdContacts ON tdCouponNumbers.ContactID = tdContacts.ContactID ";
            return sTables;
        }
    }
}
