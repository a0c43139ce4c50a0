/*
 * Builds a tour/customer list report through the IRptInterface members: a header of customer
 * columns plus attribute columns, a paged body of customers joined to address, tour and
 * representative address, and a page count. goGetRptHeader fills sAttrFields and sAttrTables,
 * which grsGetRptBody splices into its SQL, so the header must be built on the same instance
 * before the body. Body and page count share msGetClause, so both apply the same filters. No
 * footers are produced.
 */
using System;
using System.Collections.Generic;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;

namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{
	public class ToursCustsList : IRptInterface
	{
		/// <summary>
		/// Attribute column list written by goGetRptHeader through gAddAttributeColumns and
		/// appended after PhoneNr in the body's SELECT; still null if the body runs first, which
		/// string concatenation treats as empty.
		/// </summary>
		private string sAttrFields;
		/// <summary>
		/// Joins for those attribute columns, filled in the same call and appended after the body's
		/// last LEFT JOIN.
		/// </summary>
		private string sAttrTables;

		string IRptInterface.gsGetRptCaption(Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			return Sys.Main.Dictionary.gsTranslate(oClientInfo, "Touren-/Kundenliste");
		}

		string IRptInterface.gsGetRptInfoString(Sys.Data.ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			if (nInfoString == PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
			{
				// The group value arrives as text in sParams and is parsed with glCInt before
				// going into the SQL.
				string sSQL = "SELECT TourDesc FROM tdTours WHERE TourID=" + Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "")).ToString();
				var oRs = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
				var sValue = oRs.get_Fields("TourDesc").sValue;
				return "$EntityTours$" + sValue;
			}
			else
			{
				return "";
			}
		}

		clsRptHeader IRptInterface.goGetRptHeader(Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oHeader = new clsRptHeader();
			oHeader.gAddItem("60", "Nummer", PublicEnums.wfEnumAligns.wfEnumAlignLeft);
			oHeader.gAddItem("180", "Kurzbezeichnung", PublicEnums.wfEnumAligns.wfEnumAlignLeft);
			oHeader.gAddItem("40", "Land", PublicEnums.wfEnumAligns.wfEnumAlignLeft);
			oHeader.gAddItem("70", "PLZ", PublicEnums.wfEnumAligns.wfEnumAlignLeft);
			oHeader.gAddItem("140", "Ort", PublicEnums.wfEnumAligns.wfEnumAlignLeft);
			oHeader.gAddItem("*", "Strasse", PublicEnums.wfEnumAligns.wfEnumAlignLeft);
			oHeader.gAddItem("150", "Vertreter", PublicEnums.wfEnumAligns.wfEnumAlignLeft, "", 512);
			oHeader.gAddItem("80", "Letzter Umsatz", PublicEnums.wfEnumAligns.wfEnumAlignLeft, "", 512);
			oHeader.gAddItem("80", "Telefon", PublicEnums.wfEnumAligns.wfEnumAlignLeft, "", 512);

			// Adds attribute columns after the nine fixed ones and fills both fields by reference;
			// grsGetRptBody relies on this having run.
			ReportingTools.gAddAttributeColumns(oClientInfo, 1000, oHeader, true, "tdAddresses.AddressID", 
														   ref sAttrFields, ref sAttrTables);
				                                          
			oHeader.gbTranslateDescriptions(oClientInfo, "", "*");
			return oHeader;
		}

		Sys.Data.Recordset IRptInterface.grsGetRptBody(Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
		{
			var sPageSize = System.Convert.ToString(Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));
			// CustomerNumber through PhoneNr feed the nine fixed captions in order, with
			// ar.Matchcode (the representative's address) under Vertreter; attribute columns
			// follow.
			var sSQL = "SELECT tdCustomers.TourID AS RptGroupTourID, tdCustomers.CustomerID AS EntityCustomers, " +
				"tdCustomers.CustomerNumber, tdAddresses.Matchcode,  tdAddresses.Country, tdAddresses.PostalCode, tdAddresses.City, tdAddresses.Street, ar.Matchcode, " +
				"tdCustomers.LastActivity, tdAddresses.PhoneNr " + sAttrFields +
				" FROM tdCustomers INNER JOIN tdAddresses ON tdCustomers.AddressID = tdAddresses.AddressID " +
				" INNER JOIN tdTours ON tdCustomers.TourID = tdTours.TourID" +
				" LEFT JOIN tdRepresentatives r ON tdCustomers.Representative=r.RepresentativeID " +
				" LEFT JOIN tdAddresses ar ON r.AddressID=ar.AddressID" + sAttrTables;
			string sOrder = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder");
			// The sort text comes from the request, so it is kept only if it consists of word
			// characters, dots, whitespace, commas and square brackets; otherwise it becomes empty
			// and rows sort by tour alone.
			if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder ?? "", @"^[\w\.\s,\[\]]*$")) sOrder = "";

			var sClause = msGetClause(oClientInfo, sParams);
			if (sClause != "") sSQL += " WHERE " + msGetClause(oClientInfo, sParams);
			// Tour description always sorts first so each tour's customers stay together; cboOrder
			// "tdAddresses.City" gives ORDER BY tdTours.TourDesc, tdAddresses.City.
			sSQL += " ORDER BY tdTours.TourDesc" + (sOrder != "" ? ", " + sOrder : "");
			return Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, Convert.ToInt32(sPageSize), sSQL);
		}

		wfIRptInterface.clsRptFooter IRptInterface.goGetRptFooter(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			return null;
		}

		wfIRptInterface.clsRptFooter IRptInterface.goGetRptGroupFooter(Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}

		int IRptInterface.glGetRptPageCount(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int i;
			int l;
			string sSQL = "";

			sSQL +=
				"SELECT Count(tdCustomers.AddressID) AS Anzahl "
			    + "FROM (tdCustomers "
			    + "INNER JOIN tdAddresses ON tdCustomers.AddressID = tdAddresses.AddressID) "
			    + "INNER JOIN tdTours ON tdCustomers.TourID = tdTours.TourID ";
			var sClause = msGetClause(oClientInfo, sParams);
			if (sClause != "") sSQL += " WHERE " + msGetClause(oClientInfo, sParams);
			var oRs = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
			i = oRs.get_Fields("Anzahl").lValue;
			// Ceiling division: 45 customers at page size 20 give 44 / 20 + 1 = 3 pages; zero rows
			// give zero pages.
			if (i > 0)
			{
				l = Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
				return (i - 1) / l + 1;
			}
			else
			{
				return 0;
			}
		}
		private string msGetClause(Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			string sRet = "";
			// Maps the from/to customer number controls to a range on CustomerNumber, with each
			// control's value put in place of $1.
			var sUIDs = "txtCustomerFromExt:CustomerNumber>='$1';txtCustomerToExt:CustomerNumber<='$1'";
			sRet = Sys.Data.DataTools.gsClauseAnd(sRet, Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sUIDs, sParams));
			var sTourID = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboTourID");
			// No tour chosen lists every customer assigned to some tour; otherwise only the parsed
			// TourID.
			if (sTourID == "") sRet = Sys.Data.DataTools.gsClauseAnd(sRet, "tdCustomers.TourID IS NOT NULL");
			else sRet = Sys.Data.DataTools.gsClauseAnd(sRet, "tdCustomers.TourID=" + Sys.Tools.DataTypeFunctions.glCInt(sTourID).ToString());
			var sCustomerGroup = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup");
			if (sCustomerGroup != "")
			{
				// Without subgroups the group matches exactly; with them, the group's
				// CustomerGroupTree value becomes a LIKE prefix so all groups below it match,
				// falling back to an exact match when the tree value is empty.
				if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkSubGroups") == "")
					sRet = Sys.Data.DataTools.gsClauseAnd(sRet, "CustomerGroup=" + Sys.Data.Extensions.gs2Sql(sCustomerGroup));
				else
				{
					var sTree = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + Sys.Data.Extensions.gs2Sql(sCustomerGroup));
					if (sTree != "")
						sRet = Sys.Data.DataTools.gsClauseAnd(sRet, "CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + Sys.Data.Extensions.gs2Sql(sTree + "%") + ")");
					else sRet = Sys.Data.DataTools.gsClauseAnd(sRet, "CustomerGroup=" + Sys.Data.Extensions.gs2Sql(sCustomerGroup));
				}
			}
			sRet = Sys.Data.DataTools.gsClauseAnd(sRet, Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "FilterClause"));
			return sRet;
		}
	}
}
