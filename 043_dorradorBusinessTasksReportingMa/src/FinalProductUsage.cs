/*
 * Builds a paged report of the bill-of-material components whose IDs the current user has in
 * tsTempComponentProductUsage. ProcessFinalProductUsage fills that table first, so that process
 * has to run before this report is read. msGetClause builds one WHERE clause that both
 * glGetRptPageCount and grsGetRptBody use, which keeps the page count and the page contents in
 * step. The body query then turns the numeric component status into translated text and puts a
 * check image on rows flagged as directly contained.
 */
using System.Collections.Generic;
using System.Text.RegularExpressions;
using dorrador;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using MainEnums = dorrador.Sys.Main.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.ManufacturingBaseLists
{
	public class FinalProductUsage : IRptInterface
	{
		#region IRptInterface
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			string sReturn = Dictionary.gsTranslate(oClientInfo, "Teileverwendungsnachweis Endprodukte");

			return sReturn;
		}

		/// <summary>
		/// Erstellt für die einzelnen Caption- und Daten-Felder Rückgabestrings (brauchen meist nur für HTML)!
		/// </summary>
		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			return "";
		}

		/// <summary>
		/// Starts from the current user's temp rows and adds each optional XML parameter as one
		/// more AND term through gsClauseAnd. Because of that first term, the result is never
		/// empty.
		/// </summary>
		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
			string sFilter;
			string sFilterClause;
			string sAttributeClause;
			string sNameExpression;

			sNameExpression = "ISNULL(Name1, '') + ' ' + ISNULL(Name2,'')";

			sFilterClause =XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");
			sAttributeClause=XmlFunctions.gsGetXMLText(sParams, "AttributeClause", "");
			sFilter = "";

			// Restricts the report to the rows the process inserted for this same user, so other
			// users' results stay out of this report.
			sFilter = "UserInitials=" + oClientInfo.oClientProperties.sCurrentUser.gs2Sql();
			if (!string.IsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "")))
			{
				string sProductGroupTree = "";
				// With subgroups requested, the report reads the chosen group's tree string and
				// matches every group whose tree starts with it. For a tree of length 5, the
				// clause is LEFT(ProductGroupTree,5)='<tree>', which also matches that group's
				// deeper subgroups.
				if (DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkWithProductSubGroups", "")) == true)
				{
					sProductGroupTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "").gs2Sql(), "");
				}

				// An empty tree string falls back to an exact product-group match. That happens
				// when the checkbox is off or when no tree value is found.
				if (string.IsNullOrEmpty(sProductGroupTree))
					sFilter = DataTools.gsClauseAnd(sFilter, "tdProducts.ProductGroup=" + XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "").gs2Sql());
				else
					sFilter = DataTools.gsClauseAnd(sFilter, "EXISTS(SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroup=ProductGroupName AND LEFT(ProductGroupTree," + sProductGroupTree.Length.ToString() + ")=" + sProductGroupTree.gs2Sql() + ")"); ;
			}
			if (!string.IsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "cboProposalFlag", "")))
				sFilter = DataTools.gsClauseAnd(sFilter, "ProposalFlag=" + XmlFunctions.gsGetXMLText(sParams, "cboProposalFlag", "").gs2Sql());

			// Inactive products are excluded unless chkShowInactive is exactly "-1".
			if (XmlFunctions.gsGetXMLText(sParams, "chkShowInactive", "") != "-1")
				sFilter = DataTools.gsClauseAnd(sFilter, "tdProducts.InActive=0");

			if (XmlFunctions.gsGetXMLText(sParams, "cboComponentState", "").bIsNotNullOrEmpty())
			{
				// The state is parsed to an integer, so it is appended as a number rather than as
				// a quoted string.
				int lStateKey = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboComponentState", ""));
				sFilter = sFilter.gsClauseAnd("tdComponents.Status=" + lStateKey);
			}
			// Keeps a component only if no other component has a position of type 1 or 2 that
			// references the same product and variant. In other words, it keeps components that
			// are not themselves used inside another bill of material.
			if (DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkOnlyFinals", "")) == true)
				sFilter = sFilter.gsClauseAnd("NOT EXISTS(select * from tdComponents c INNER JOIN tdComponentPos cp ON c.ProductID=cp.ReferenceKeyID AND c.VariantID=cp.ReferenceKeyVariantID WHERE c.ComponentID=tsTempComponentProductUsage.ComponentID AND c.ComponentID<>cp.ComponentID AND cp.ComponentPosTypeID IN (1,2))");

			//Nur Stücklisten einbinden
			sFilter = DataTools.gsClauseAnd(sFilter, "EXISTS (SELECT * FROM tdProductTypes WHERE ProductTypeID=tdProducts.ProductType AND IsResourceList<>0)");
			
			// Caller-supplied FilterClause and AttributeClause are appended as given, after all
			// built terms.
			if (!string.IsNullOrEmpty(sFilterClause))
				sFilter = DataTools.gsClauseAnd(sFilter, sFilterClause);
			if (!string.IsNullOrEmpty(sAttributeClause))
				sFilter = DataTools.gsClauseAnd(sFilter, sAttributeClause);

			return sFilter;
		}

		/// <summary>
		/// Ermittelt die Anzahl der Reportseiten dieses Reports.
		/// </summary>
		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			// Counts with the same joins and clause as the body query, so the page count matches
			// the pages the body can return.
			int lCount = DataMethods.glGetDBCount(oClientInfo, "tdComponents INNER JOIN tsTempComponentProductUsage ON tdComponents.ComponentID=tsTempComponentProductUsage.ComponentID INNER JOIN tdProducts ON tdProducts.ProductID=tdComponents.ProductID", msGetClause(oClientInfo, sParams));

			if (lCount > 0)
			{
				int lPageSize = Settings.glGetPageSize(oClientInfo, MainEnums.wfEnumPageSize.wfPageSizeReporting);
				// Ceiling division. With 45 rows and a page size of 20, (44)/20+1 gives 3 pages;
				// with 40 rows, 39/20+1 gives 2. Zero rows gives 0 pages.
				return (lCount - 1) / lPageSize + 1;
			} else
				return 0;
		}

		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oHeader = new clsRptHeader();

			// The four captions follow the order of the ComponentNumber, DescriptionText, Status
			// and Image columns in the body query.
			oHeader.gAddItem("90", "Stückliste", PublicEnums.wfEnumAligns.Left);
			oHeader.gAddItem("*", "Bezeichnung", PublicEnums.wfEnumAligns.Left);
			oHeader.gAddItem("80", "Status", PublicEnums.wfEnumAligns.Right);
			oHeader.gAddItem("90", "Enthalten", PublicEnums.wfEnumAligns.Right);

			oHeader.gbTranslateDescriptions(oClientInfo);

			return oHeader;
		}

		/// <summary>
		/// Erstellt die Datenbank-Abfrage für diesen Report. Als Ergebnis wird der Recordset in Datenbankreihenfolge zurückgegeben
		/// </summary>
		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset rs;
			string sSQL, sClause;
			string sOrder;
			// Uses the same page-size setting as glGetRptPageCount, so page numbers agree between
			// the two.
			int lPageSize = Settings.glGetPageSize(oClientInfo, MainEnums.wfEnumPageSize.wfPageSizeReporting);

			string sNetValue, sGrossValue;

			sNetValue = Dictionary.gsTranslate(oClientInfo, "Netto");
			sGrossValue = Dictionary.gsTranslate(oClientInfo, "Brutto");

			// Select
			//Daten und Reihenfolge zusammensetzen
			sSQL = "SELECT tdComponents.ComponentID as EntityComponents," +
				"tdComponents.ComponentNumber, tdComponents.DescriptionText," +
				"'' as Status,'' as Image,IsDirectIn as HIDDENIsDirectIn, tdComponents.Status AS HiddenStatus " + //HIDDEN!!
				"FROM tdComponents INNER JOIN tsTempComponentProductUsage ON tdComponents.ComponentID=tsTempComponentProductUsage.ComponentID " +
				"INNER JOIN tdProducts ON tdProducts.ProductID=tdComponents.ProductID";

			//Auswahlabfrage zusammensetzen
			sClause = msGetClause(oClientInfo, sParams);
			if (sClause.bIsNotNullOrEmpty()) sSQL = sSQL + " WHERE " + sClause;

			//Sortierung zusammensetzen
			string sOrderField = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "").Trim();
			string sOrderView = XmlFunctions.gsGetXMLText(sParams, "cboOrderView", "").Trim();
			// The sort field may contain only letters, digits, underscores, dots, brackets, commas
			// and spaces, otherwise it is dropped. The direction must be empty or ASC/DESC in any
			// case.
			if (!Regex.IsMatch(sOrderField, @"^[A-Za-z0-9_\.\[\], ]*$")) sOrderField = "";
			if (!Regex.IsMatch(sOrderView, @"^(?i:ASC|DESC)?$")) sOrderView = "";
			sOrder = sOrderField.Length > 0 ? (sOrderField + " " + sOrderView).Trim() : "";
			if (sOrder.bIsNotNullOrEmpty()) sOrder += ", ";
			// ComponentID is always the last sort key, which gives rows a fixed order across
			// pages. For example, "ComponentNumber" with "DESC" becomes "ComponentNumber DESC,
			// tdComponents.ComponentID".
			sOrder += " tdComponents.ComponentID";
			sSQL = sSQL + " ORDER BY " + sOrder;
			string lsReportUniqueIDSQLcheck = sOrderView;
			// The validated direction is appended once more after the final key, so ComponentID
			// also sorts in that direction. With no sort field and "DESC", the result is "ORDER BY
			// tdComponents.ComponentID DESC".
			sSQL = sSQL + " " + lsReportUniqueIDSQLcheck;

			// Fetches only the rows of the requested page.
			rs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);
			Recordset rt = rs;
			while (!rt.EOF)
			{
				// Maps status 0 to 3 to translated texts; any other value shows as "Unbekannt".
				switch (rt.get_Fields("HiddenStatus").lValue)
				{
					case 0 : {rt.get_Fields("Status").Value = (Dictionary.gsTranslate(oClientInfo, "Entwicklung")); break; }
					case 1 : { rt.get_Fields("Status").Value = (Dictionary.gsTranslate(oClientInfo, "Freigegeben")); break; }
					case 2 : { rt.get_Fields("Status").Value = (Dictionary.gsTranslate(oClientInfo, "Ausgelaufen")); break; }
					case 3 : { rt.get_Fields("Status").Value = (Dictionary.gsTranslate(oClientInfo, "Gesperrt")); break; }
					default : { rt.get_Fields("Status").Value = (Dictionary.gsTranslate(oClientInfo, "Unbekannt")); break; }
				}
				// IsDirectIn is set to -1 by ProcessFinalProductUsage only for the components it
				// was handed directly. Those rows get the check image.
				if (rt.get_Fields("HIDDENIsDirectIn").bValue)
					rt.get_Fields("Image").Value = ("<image src='../../images/listview/checked.gif'></image>");
				else
					rt.get_Fields("Image").Value = ("");

				rt.MoveNext();
			}

			return rs;
		}
		
		/// <summary>
		/// Erstellt die Fuß-Zeilen des Reports
		/// </summary>
		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			// This report has no footer.
			return null;
		}

		/// <summary>
		/// Erstellt die Fuß-Zeilen eines Blocks (=Gruppe) des Reports
		/// </summary>
		public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}
		#endregion IRptInterface
	}
}
