/*
 * Produces a paged list of addresses assigned to a visit group, by implementing the report
 * interface. The header defines nine translated columns. grsGetRptBody and glGetRptPageCount use
 * the same joins and the same filter built by msGetClause from the XML parameters, so the page
 * count matches the pages served. The sort order comes from the cboOrder parameter and is used
 * only if it passes the pattern check in msGetOrder.
 */
using System;
using System.Text.RegularExpressions;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{
	public class VisitGroupMembers : IRptInterface
	{

		string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			// The German caption is passed through the dictionary, so the title appears in the
			// client's language.
			return Dictionary.gsTranslate(oClientInfo, "Besuchsgruppenmitgliederliste");
		}

		string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			// Every info string request gets an empty string, whatever nInfoString asks for.
			return "";
		}

		clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oRptHeader = new clsRptHeader();

			// Each item gives a width, a caption key and left alignment. The captions are
			// translated together afterwards.
			oRptHeader.gAddItem("70", "AdressNr", PublicEnums.wfEnumAligns.eLeft, "", 0);
			oRptHeader.gAddItem("150", "Kurzbezeichnung", PublicEnums.wfEnumAligns.eLeft, "", 0);
            oRptHeader.gAddItem("150", "Name", PublicEnums.wfEnumAligns.eLeft, "", 0);
            oRptHeader.gAddItem("100", "Strasse", PublicEnums.wfEnumAligns.eLeft, "", 0);
			oRptHeader.gAddItem("30", "PLZ", PublicEnums.wfEnumAligns.eLeft, "", 0);
			oRptHeader.gAddItem("70", "Ort", PublicEnums.wfEnumAligns.eLeft, "", 0);
            oRptHeader.gAddItem("100", "Tour", PublicEnums.wfEnumAligns.eLeft, "", 0);
            oRptHeader.gAddItem("70", "Vertriebsgebiet", PublicEnums.wfEnumAligns.eLeft, "", 0);
            oRptHeader.gAddItem("70", "Telefon", PublicEnums.wfEnumAligns.eLeft, "", 0);

            oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");

			return oRptHeader;
		}

		Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			string sPageCount = Convert.ToString(Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));
			// Besides the nine displayed values, the address ID is also selected, under the alias
			// EntityAddresses. Name joins Name1 and Name2 with a space, and ISNULL keeps a missing
			// Name2 from making the whole Name null.
			string sFields = " A.AddressID AS EntityAddresses, A.AddressNumber, "
							+ " A.Matchcode, A.Name1 + ' ' + ISNULL(A.Name2,'') AS Name, A.Street, "
							+ " A.PostalCode, A.City, T.TourDesc, SD.SalesDistrictDesc, A.PhoneNr ";
			// The inner join to tdVisitGroups keeps only addresses with a matching visit group.
			// The customer join is a left join, so addresses that are not customers still appear,
			// with empty tour and sales district.
			string sTable = " tdAddresses A "
							+ " LEFT JOIN tdCustomers C ON A.AddressID = C.AddressID "
							+ " JOIN tdVisitGroups VG ON A.VisitGroupID = VG.VisitGroupID "
							+ " LEFT JOIN tdTours T ON C.TourID = T.TourID "
							+ " LEFT JOIN tdSalesDistricts SD ON C.SalesDistrictID = SD.SalesDistrictID ";
			string sWhere = msGetClause(oClientInfo, sParams);
			// If cboOrder is rejected by msGetOrder, an empty order string is passed on.
			string sOrder = msGetOrder(XmlFunctions.gsGetXMLText(sParams, "cboOrder"));
			
			return DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, Convert.ToInt32(sPageCount), sFields, sTable, sWhere, "", sOrder);
		}

		clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			return null;
		}

		clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}

		/// <summary>
		/// Returns 0 when no rows match.
		/// </summary>
		int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int lCount = 0;
			int lPageSize = 0;



			string sWhere = msGetClause(oClientInfo, sParams);
			if (sWhere.bIsNotNullOrEmpty()) sWhere = " WHERE " + sWhere;
			string sTable = " tdAddresses A "
							+ " LEFT JOIN tdCustomers C ON A.AddressID = C.AddressID "
							+ " JOIN tdVisitGroups VG ON A.VisitGroupID = VG.VisitGroupID "
							+ " LEFT JOIN tdTours T ON C.TourID = T.TourID "
							+ " LEFT JOIN tdSalesDistricts SD ON C.SalesDistrictID = SD.SalesDistrictID ";
			
			// The count uses the same joins and filter as the body query, so it counts exactly the
			// rows that will be paged.
			lCount = DataMethods.glGetDBCount(oClientInfo, sTable, msGetClause(oClientInfo, sParams), "*");

			if (lCount > 0)
			{
				lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
				// Rounds up to whole pages. For example, 45 rows with page size 20 gives 44/20 =
				// 2, plus 1 = 3 pages, and 40 rows gives 39/20 = 1, plus 1 = 2 pages.
				return (lCount - 1) / lPageSize + 1;
			}
			else
				return 0;

		}

		/// <summary>
		/// Matches one or more comma-separated column names, each made of letters, digits,
		/// underscores or dots and starting with a letter or underscore, and each optionally
		/// followed by ASC or DESC. For example, "A.Matchcode DESC, A.City" matches.
		/// </summary>
		private static readonly Regex moOrderPattern = new Regex(
			@"^\s*[A-Za-z_][A-Za-z0-9_\.]*(\s+(ASC|DESC))?\s*(,\s*[A-Za-z_][A-Za-z0-9_\.]*(\s+(ASC|DESC))?\s*)*$",
			RegexOptions.IgnoreCase | RegexOptions.CultureInvariant);

		private static string msGetOrder(string sOrder)
		{
			// A null, empty or whitespace-only order is returned unchanged. Any other text that
			// fails the pattern becomes "".
			if (string.IsNullOrWhiteSpace(sOrder)) return sOrder;
			return moOrderPattern.IsMatch(sOrder) ? sOrder : "";
		}

		private string msGetClause(ClientInfo oClientInfo, string sParams, string sTable = "")
		{
			string sWhere = "";
			string sValue = "";


			sValue = XmlFunctions.gsGetXMLText(sParams, "cboVisitGroupID");
			// Each filter is ANDed into the clause only when its parameter is non-empty. The visit
			// group ID is converted to an integer before it is inserted.
			sWhere = DataTools.gsClauseAnd(sWhere, " VG.VisitGroupID=" + DataTypeFunctions.glCInt(sValue).ToString(), sValue.bIsNotNullOrEmpty());
			
			sValue = XmlFunctions.gsGetXMLText(sParams, "txtMatchcodeFrom");
			// The From and To fields form an inclusive range. Either end may be given alone.
			sWhere = DataTools.gsClauseAnd(sWhere, "A.Matchcode>=" + sValue.gsStr2Sql(), sValue.bIsNotNullOrEmpty());
			sValue = XmlFunctions.gsGetXMLText(sParams, "txtMatchcodeTo");
			sWhere = DataTools.gsClauseAnd(sWhere, "A.Matchcode<=" + sValue.gsStr2Sql(), sValue.bIsNotNullOrEmpty());

			sValue = XmlFunctions.gsGetXMLText(sParams, "txtPLZFrom");
			sWhere = DataTools.gsClauseAnd(sWhere, "A.PostalCode>=" + sValue.gsStr2Sql(), sValue.bIsNotNullOrEmpty());
			sValue = XmlFunctions.gsGetXMLText(sParams, "txtPLZTo");
			sWhere = DataTools.gsClauseAnd(sWhere, "A.Postalcode<=" + sValue.gsStr2Sql(), sValue.bIsNotNullOrEmpty());

			sValue = XmlFunctions.gsGetXMLText(sParams, "txtAddressNumberFromExt");
			sWhere = DataTools.gsClauseAnd(sWhere, "A.AddressNumber>=" + sValue.gsStr2Sql(), sValue.bIsNotNullOrEmpty());
			sValue = XmlFunctions.gsGetXMLText(sParams, "txtAddressNumberToExt");
			sWhere = DataTools.gsClauseAnd(sWhere, "A.AddressNumber<=" + sValue.gsStr2Sql(), sValue.bIsNotNullOrEmpty());

			string sAddressGroup = XmlFunctions.gsGetXMLText(sParams, "cboAddressGroup");
			if (sAddressGroup.bIsNotNullOrEmpty())
			{
				// If chkSubGroups is empty, only the exact address group is matched.
				if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups").bIsNullOrEmpty())
					sWhere = DataTools.gsClauseAnd(sWhere, "A.AddressGroup=" + sAddressGroup.gs2Sql());
				else 
				{
					// Looks up the tree path of the chosen group, then matches every group whose
					// path starts with it, so the group and all its descendants are included. If
					// no path is found, the exact-match filter is used.
					string sParentGroupTree = DataMethods.gsGetDBValue(oClientInfo, "AddressGroupTree", "tdAddressGroups", "AddressGroupName=" + sAddressGroup.gs2Sql());
					if (sParentGroupTree.bIsNotNullOrEmpty())
						sWhere = DataTools.gsClauseAnd(sWhere, "A.AddressGroup IN (SELECT AddressGroupName FROM tdAddressGroups WHERE AddressGroupTree LIKE " + (sParentGroupTree + "%").gs2Sql() + ")");
					else
						sWhere = DataTools.gsClauseAnd(sWhere, "A.AddressGroup=" + sAddressGroup.gs2Sql());
				}
			}

			sValue = XmlFunctions.gsGetXMLText(sParams, "cboTours");
			// These filters test customer columns. Addresses without a customer row have null
			// values there, so they drop out whenever a tour or sales region is chosen.
			sWhere = DataTools.gsClauseAnd(sWhere, "C.TourID=" + sValue.gsStr2Sql(), sValue.bIsNotNullOrEmpty());
			sValue = XmlFunctions.gsGetXMLText(sParams, "cboSalesRegion");
			sWhere = DataTools.gsClauseAnd(sWhere, "C.SalesDistrictID=" + sValue.gsStr2Sql(), sValue.bIsNotNullOrEmpty());


			// The clause is returned without the WHERE keyword. It is empty when no filter was
			// set.
			return sWhere;
		}
	}
}
