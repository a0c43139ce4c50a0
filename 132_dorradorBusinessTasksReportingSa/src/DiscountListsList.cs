/*
 * Builds the report that lists the discount lists themselves, one row per list with its type,
 * action list, validity dates and discount display setting. The body and page-count methods share
 * msGetClause, which filters by list type and, if requested, by validity today. The body query
 * returns the coded columns as text, and the row loop replaces the codes with translated labels.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using System;
using System.Text.RegularExpressions;

namespace dorrador.BusinessTasks.Reporting.SalesBasics
{
	/// <summary>
	/// Erzeugt den Report &quot;Rabattlistenliste&quot;
	/// </summary>
	public class DiscountListsList : IRptInterface
	{
		string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			return Dictionary.gsTranslate(oClientInfo, "Rabattlistenliste");
		}
			
		string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			return "";
		}

		clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oHeader = new clsRptHeader();

			oHeader.gAddItem("*", "Bezeichnung");
			oHeader.gAddItem("70", "Typ");
			oHeader.gAddItem("120", "Aktionsliste");
			oHeader.gAddItem("90", "Gültig von");
			oHeader.gAddItem("90", "Gültig bis");
			oHeader.gAddItem("100", "Rabatt", wfIRptInterface.PublicEnums.wfEnumAligns.EnumRight);
			oHeader.gbTranslateDescriptions(oClientInfo, "", "*");

			return oHeader;
		}


		Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset rstData;
			string sInActive = Dictionary.gsTranslate(oClientInfo, "Inaktiv");
			System.Int32 lPageSize;
			string sOrder, sSelect, sClause;

			lPageSize = Convert.ToInt32(Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));
			sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder");
			// The order parameter can use a $1 placeholder for the table alias, and it is turned
			// into "dl." before the character check.
			sOrder = StringFunctions.Replace(sOrder, "$1.", "dl.");
			// Values with characters other than letters, digits, underscore, space, dot and comma
			// fall back to ordering by description.
			if (sOrder != null && !Regex.IsMatch(sOrder, @"^[A-Za-z0-9_ .,]*$"))
				sOrder = "dl.DiscountListDesc";
			sClause = msGetClause(oClientInfo, sParams);

			if (sClause.bIsNotNullOrEmpty())
				sClause = " WHERE " + sClause;

			// DiscountListType and ExternalDiscount are cast to text and ActionDiscountList is an
			// empty text column, so the loop can write labels into them.
			sSelect = "SELECT dl.DiscountListID as EntityDiscountLists, dl.DiscountListDesc, convert(varchar(20),dl.DiscountListType) as DiscountListType, "  +
			"  CONVERT(VARCHAR(50), '') as ActionDiscountList, dl.ValidFrom, dl.ValidTo, convert(varchar(20),dl.ExternalDiscount) as ExternalDiscount " +
				", dl.ActionDiscountList as HIDDENActionDiscountList,dl.Inactive as HIDDENInActive " +
				" FROM tdDiscountLists as dl" + sClause + " ORDER BY " + sOrder; 


			rstData = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, Convert.ToInt32(lPageSize), sSelect, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceExternal2);
			bool bHasRows = !rstData.EOF;

			while (!rstData.EOF)
			{
				// Type 0 becomes "Standard" and 1 becomes "Aktion". Other codes stay as their
				// numeric text.
				switch (rstData.get_Fields("DiscountListType").lValue)
				{
					case 0:
						rstData.get_Fields("DiscountListType").Value = Dictionary.gsTranslate(oClientInfo, "Standard");
						break;
					case 1:
						rstData.get_Fields("DiscountListType").Value = Dictionary.gsTranslate(oClientInfo, "Aktion");
						break;
				}
				// Looks up the description of the referenced action list in a separate query for
				// each row that has one.
				if (!DataTypeFunctions.IsDBNull(rstData.get_Fields("HIDDENActionDiscountList").Value))
					rstData.get_Fields("ActionDiscountList").Value = DataMethods.gsGetDBValue(oClientInfo, "DiscountListDesc", "tdDiscountLists" , "DiscountListID="+rstData.get_Fields("HIDDENActionDiscountList").lValue.ToString(),"",dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceExternal2);

				switch (rstData.get_Fields("ExternalDiscount").lValue)
				{
					case -1:
						rstData.get_Fields("ExternalDiscount").Value = Dictionary.gsTranslate(oClientInfo, "Ausweisen");
						break;
					case 0:
						rstData.get_Fields("ExternalDiscount").Value = Dictionary.gsTranslate(oClientInfo, "Nicht ausweisen");
						break;
				}
				// This runs after the type switch, so an inactive list shows "Inaktiv" in the type
				// column whatever its type is.
				if (rstData.get_Item("HIDDENInActive").bValue)
					rstData.get_Item("DiscountListType").Value = sInActive;
				rstData.MoveNext();
			}

			// Moves back to the first row only when the page had rows.
			if (bHasRows)
				rstData.MoveFirst();

			return rstData;

		}

		clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			return null;
		}

		int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			System.Int32 lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			System.Int32 lPageCount;
			string sTables, sClause;
			sClause = msGetClause(oClientInfo, sParams);

			sTables = " tdDiscountLists as dl";

			lPageCount = DataMethods.glGetDBCount(oClientInfo, sTables, sClause, "*", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceExternal2);
			if (lPageCount > 0)
			{
				// Rounds up to whole pages, for example 0 rows give 0 pages and 50 rows with a
				// page size of 50 give 1 page.
				return (lPageCount - 1) / lPageSize + 1;
			}
			else
				return 0;

		}

		clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}

		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
			string sClause = "";

			string sDiscountListType = XmlFunctions.gsGetXMLText(sParams, "cboDiscountListType");
			if (sDiscountListType.bIsNotNullOrEmpty())
				sClause = sClause.gsClauseAnd("dl.DiscountListType = " + sDiscountListType.glCInt());

			var bCHKValid = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkValidDiscount", "0"));
			// Keeps lists that are valid today. A missing ValidFrom or ValidTo counts as an open
			// end, so a list with no ValidFrom and a ValidTo of yesterday is left out. Inactive
			// lists are also left out.
			if (bCHKValid)
			{
				var sValid = "((ValidFrom is null " +
					" and ValidTo is null)" +
					"or (ValidFrom is null " +
					"  and ValidTo >= $1)" +
					"or (ValidFrom <= $1" +
					" and ValidTo is null)" +
					"or (ValidFrom <= $1" +
					" and ValidTo >= $1))";
				// Today's date, formatted as an SQL date, is put in for the $1 placeholders in the
				// validity condition.
				sValid = StringFunctions.Replace(sValid,"$1", DataTools.gsDate2Sql(DateTime.Today));
				sClause = sClause.gsClauseAnd(sValid);
				sClause = sClause.gsClauseAnd("Inactive=0");
			}


			return sClause;
		}

	}
}
