/*
 * Builds a paged report that lists the numbers of one coupon, with each number's creation date and
 * whether it was used. Every filter comes from msGetClause, which reads the XML parameters. Both
 * the page count and each body page use that clause, so the two always match. With no coupon
 * chosen, the clause matches nothing, and the no-data text asks the user to pick a coupon.
 */
using System;
using wfIRptInterface = dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using static dorrador.Sys.Main.PublicEnums;
using static dorrador.Sys.Main.Dictionary;
using static dorrador.Sys.Main.Settings;
using static dorrador.Sys.Main.Entities;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Sales.Coupons
{
	public class RptCouponList : wfIRptInterface.IRptInterface
	{
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			int lCouponID = 0;
			string sCoupon = "";

			// An ID that converts to 0 leaves the caption without the coupon's description.
			lCouponID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtCouponID", ""));
			if (lCouponID != 0)
			{
				sCoupon = " " + Entities.gsGetEntityDesc(oClientInfo, "Coupons", lCouponID, 1);
			};
			return Dictionary.gsTranslate(oClientInfo, "Nummernliste") + sCoupon;
		}

		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoNoData)
			{
				// Only the no-data string is supplied, and only when no coupon ID was passed;
				// every other case returns an empty string.
				if ((XmlFunctions.gsGetXMLText(sParams, "txtCouponID", "")).bIsNullOrEmpty())
					return Dictionary.gsTranslate(oClientInfo, "Bitte wählen Sie einen Gutschein aus!");
			}

			return "";
		}

		public wfIRptInterface.clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			wfIRptInterface.clsRptHeader oRptHeader = new dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader();
			oRptHeader.gAddItem("*", "Nummer", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
			oRptHeader.gAddItem("120", "Erstellt", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 32);
			oRptHeader.gAddItem("80", "Verwendet", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);

			oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");
			return oRptHeader;
		}

		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset oRst;
			string sFieldList;
			string sTableList;
			string sClause;
			string sSort;
			int lPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);

			// The used flag is turned into translated text inside the SQL: CouponUsed 0 shows
			// "Nein" and any other value shows "Ja". gsStr2Sql quotes the translations so they can
			// be embedded as literals.
			sFieldList = "NumberID AS EntityCouponNumbers, CouponNumber, CreationDate, CASE CouponUsed WHEN 0 THEN " +
				DataTools.gsStr2Sql(Dictionary.gsTranslate(oClientInfo, "Nein")) + " ELSE " +
				DataTools.gsStr2Sql(Dictionary.gsTranslate(oClientInfo, "Ja")) + " END AS WasUsed";
			sTableList = "tdCouponNumbers ";
			sClause = msGetClause(oClientInfo, sParams);
			sSort = " CouponNumber";

			// Fetches page lPage of lPageSize rows, ordered by CouponNumber, using the same clause
			// that glGetRptPageCount counts.
			oRst = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFieldList, sTableList, sClause, "", sSort);
			return oRst;
		}

		public wfIRptInterface.clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			return null;
		}

		public wfIRptInterface.clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}

		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int lPageCount = DataMethods.glGetDBCount(oClientInfo, "tdCouponNumbers", msGetClause(oClientInfo, sParams));
			// The guard keeps zero rows at zero pages; the formula alone would give one page.
			if (lPageCount > 0)
			{
				int lPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
				// Rounds up: 45 rows with a page size of 20 give (44)/20+1 = 3 pages.
				lPageCount = (lPageCount - 1) / lPageSize + 1;
			}

			return lPageCount;
		}

		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
			string sClause;
			string sCoupons;
			int lValue;
			string sValue;
			DateTime dtDate;

			sCoupons = XmlFunctions.gsGetXMLText(sParams, "txtCouponID", "");
			// Without a coupon, "1=2" matches no row; the later filters are ANDed onto it, so they
			// can only narrow the result.
			if (sCoupons.bIsNotNullOrEmpty())
				sClause = "CouponID=" + DataTypeFunctions.glCInt(sCoupons).ToString();
			else
				sClause = "1=2";

			lValue = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboShowType", ""));
			// cboShowType 1 keeps used numbers (CouponUsed=-1) and 2 keeps unused ones
			// (CouponUsed=0); any other value applies no filter.
			if (lValue == 1)
				sClause = DataTools.gsClauseAnd(sClause, "CouponUsed=-1");
			else if (lValue == 2)
				sClause = DataTools.gsClauseAnd(sClause, "CouponUsed=0");

			sValue = XmlFunctions.gsGetXMLText(sParams, "txtNumberFrom", "");
			// Number bounds are inclusive and are passed through gsStr2Sql as quoted literals.
			if (sValue.bIsNotNullOrEmpty())
				sClause = DataTools.gsClauseAnd(sClause, "CouponNumber>=" + DataTools.gsStr2Sql(sValue));

			sValue = XmlFunctions.gsGetXMLText(sParams, "txtNumberTo", "");
			if (sValue.bIsNotNullOrEmpty())
				sClause = DataTools.gsClauseAnd(sClause, "CouponNumber<=" + DataTools.gsStr2Sql(sValue));
			
			dtDate = DataTypeFunctions.gdtCDate(XmlFunctions.gsGetXMLText(sParams, "txtCreationDateFrom", ""));
			// Text that does not convert to a valid date adds no filter.
			if (DataTypeFunctions.gbDate(dtDate))
				sClause = sClause.gsClauseAnd("CreationDate>=" + dtDate.gs2Sql());

			dtDate = DataTypeFunctions.gdtCDate(XmlFunctions.gsGetXMLText(sParams, "txtCreationDateTo", ""));
			if (DataTypeFunctions.gbDate(dtDate))
				sClause = sClause.gsClauseAnd("CreationDate<" + (dtDate.AddDays(1)).gs2Sql());

			return sClause;
		}
	}
}
