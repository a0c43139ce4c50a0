/*
 * Lists, for each referenced product, the bill-of-material components whose type 1 or 2 positions
 * reference it, grouped by product and optionally by variant. The body query's
 * RptGroupProductVariant column is the group value that gsGetRptInfoString later decodes into a
 * title. msGetClause is shared by the page count and the body, so both see the same rows. Each row
 * gets a translated status and a quantity formatted to the position's decimals. It also gets a
 * level made of stars, computed from the position's ParentID chain when cboShowOption is "0".
 */
using System;
using System.Collections.Generic;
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
	public class ProductUsage : IRptInterface
	{
		#region IRptInterface
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			string sReturn = Dictionary.gsTranslate(oClientInfo, "Teileverwendungsnachweis");

			return sReturn;
		}

		/// <summary>
		/// Erstellt für die einzelnen Caption- und Daten-Felder Rückgabestrings (brauchen meist nur für HTML)!
		/// </summary>
		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			string sValue;
			Recordset rs2;

			switch (nInfoString)
			{
			case PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle:
				// RptGroupValue has the form written by sPJVComponent in grsGetRptBody. For
				// example, "42;7" means product 42 and variant 7, while "42" leaves the variant at
				// 0.
				string sGroupValue = XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "");
				string[] sGroupValues = sGroupValue.Split(';');

				int lProductID = 0;
				int lProductVariantID = 0;
				lProductID = DataTypeFunctions.glCInt(sGroupValues[0]);
				if (sGroupValues.Length > 1)
				{
					lProductVariantID = DataTypeFunctions.glCInt(sGroupValues[1]);
				}

				rs2 = DataMethods.grsGetDBRecordset(oClientInfo, "ProductID, Productnumber, ISNULL(tdProducts.Name1, '') + ' ' + ISNULL(tdProducts.Name2, '') AS Bezeichnung", "tdProducts", "ProductID = " + lProductID);
				// The title is the marker prefix, then product number, " - ", and Name1 and Name2
				// joined by a space.
				sValue = "$EntityProducts$" + rs2.get_Fields("ProductNumber").sValue + " - " + rs2.get_Fields("Bezeichnung").sValue;

				// A variant description is appended only for variant IDs above 0, so plain product
				// groups show no variant part.
				if (lProductVariantID > 0)
				{
					string sProductVariantDesc = DataMethods.gsGetDBValue(oClientInfo, "VariantDesc", "tdProductVariants", "VariantID=" + lProductVariantID);
					sValue = sValue + " - " + sProductVariantDesc;
				}
				return sValue;
			}
			// Every other info string is empty.
			return "";
		}

		/// <summary>
		/// Erstellt die Kopf-Zeilen des Reports was über das XML-Parameterdokument gemacht wird.
		/// </summary>
		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oHeader = new clsRptHeader();

			// The Level column is added in both branches, so the header columns keep the same
			// positions as the body columns, which always include Level.
			if (XmlFunctions.gsGetXMLText(sParams, "cboShowOption", "") == "0")
				oHeader.gAddItem("50", "Ebene", PublicEnums.wfEnumAligns.Left);
			else
				oHeader.gAddItem("50", "Ebene", PublicEnums.wfEnumAligns.Left, "", 8); //Verstecken

			oHeader.gAddItem("90", "Stückliste", PublicEnums.wfEnumAligns.Left);
			oHeader.gAddItem("*", "Bezeichnung", PublicEnums.wfEnumAligns.Left);
			oHeader.gAddItem("120", "Variante", PublicEnums.wfEnumAligns.Left, "", 512);		//Verstecken
			oHeader.gAddItem("80", "Status", PublicEnums.wfEnumAligns.Right);
			oHeader.gAddItem("50", "Menge", PublicEnums.wfEnumAligns.Center);
			oHeader.gAddItem("40", "ME", PublicEnums.wfEnumAligns.Left);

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

			int lPageSize = Settings.glGetPageSize(oClientInfo, MainEnums.wfEnumPageSize.wfPageSizeReporting);

			string sNetValue, sGrossValue;

			sNetValue = Dictionary.gsTranslate(oClientInfo, "Netto");
			sGrossValue = Dictionary.gsTranslate(oClientInfo, "Brutto");

			// Select

			//Integerliste für Gruppenwerte zusammenstellen. Immer nur Artikel oder zusätzlich die ArtikelVariante als Gruppenwert
			string sPJVComponent;
			// With chkShowVariants "-1", the group key becomes "productID;variantID", with a NULL
			// variant shown as 0. Otherwise it is the product ID alone, so variants share one
			// group.
			if (XmlFunctions.gsGetXMLText(sParams, "chkShowVariants", "") == "-1")
				sPJVComponent = "CAST(tdComponentPos.ReferenceKeyID as nvarchar(10)) + ';' + CAST(isNull(tdComponentPos.ReferenceKeyVariantID, 0) as nvarchar(10))";
			else
				sPJVComponent = "CAST(tdComponentPos.ReferenceKeyID as nvarchar(10))";

			//Daten und Reihenfolge zusammensetzen
			sSQL = "SELECT '*' AS Level,tdComponents.ComponentID as EntityComponents," +
				"tdComponents.ComponentNumber, tdComponents.DescriptionText,tdProductVariants.VariantDesc, tdComponents.Status AS HiddenStatus,'' AS Status, tdComponentPos.Quantity AS HiddenQuantity, '' AS Quantity, tdComponentPos.ComponentPosUnit, tdComponentPos.ComponentPosDecimals AS HiddenDecimals, tdComponentPos.ParentID AS HiddenParentID," + //HIDDEN!!
				sPJVComponent + " AS RptGroupProductVariant " + //HIDDEN!!
				"FROM tdComponents INNER JOIN tdComponentPos ON tdComponents.ComponentID = tdComponentPos.ComponentID INNER JOIN tdProducts ON tdComponentPos.ReferenceKeyID = tdProducts.ProductID "
				+ " LEFT JOIN tdProductVariants ON tdComponents.VariantID = tdProductVariants.VariantID ";

			//Auswahlabfrage zusammensetzen
			sClause = msGetClause(oClientInfo, sParams);
			if (sClause.bIsNotNullOrEmpty()) sSQL = sSQL + " WHERE " + sClause;

			//Sortierung zusammensetzen
			string sOrderField = msGetOrderParam(sParams, "cboOrder", false);
			// The optional validated sort comes first, then the grouping keys, then
			// ComponentNumber. With no sort field and variants off, the order is "ReferenceKeyID,
			// ComponentNumber". With variants on, ReferenceKeyVariantID and VariantDesc come
			// before ComponentNumber.
			sOrder = sOrderField.Length > 0 ? (sOrderField + " " + msGetOrderParam(sParams, "cboOrderView", true)).Trim() : "";
			if (sOrder.bIsNotNullOrEmpty()) sOrder += ", ";
			sOrder += "ReferenceKeyID";
			if (XmlFunctions.gsGetXMLText(sParams, "chkShowVariants", "") == "-1")
			{
				if (sOrder.bIsNotNullOrEmpty()) sOrder += ", ";
				sOrder += "ReferenceKeyVariantID,tdProductVariants.VariantDesc";
			}
			if (sOrder.bIsNotNullOrEmpty()) sOrder += ", ";
			sOrder += "ComponentNumber";
			sSQL = sSQL + " ORDER BY " + sOrder;
			string lsReportUniqueIDSQLcheck = msGetOrderParam(sParams, "cboOrderView", true);
			// The validated direction is appended once more after ComponentNumber, so the last key
			// also sorts in that direction.
			sSQL = sSQL + " " + lsReportUniqueIDSQLcheck;

			rs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);
			Recordset rt = rs;
			while (!rt.EOF)
			{
				switch (rt.get_Fields("HiddenStatus").lValue)
				{
					case 0 : {rt.get_Fields("Status").Value = (Dictionary.gsTranslate(oClientInfo, "Entwicklung")); break; }
					case 1 : { rt.get_Fields("Status").Value = (Dictionary.gsTranslate(oClientInfo, "Freigegeben")); break; }
					case 2 : { rt.get_Fields("Status").Value = (Dictionary.gsTranslate(oClientInfo, "Ausgelaufen")); break; }
					case 3 : { rt.get_Fields("Status").Value = (Dictionary.gsTranslate(oClientInfo, "Gesperrt")); break; }
					default : { rt.get_Fields("Status").Value = (Dictionary.gsTranslate(oClientInfo, "Unbekannt")); break; }
				}
				// The raw quantity is formatted with the decimals stored on its own position.
				rt.get_Fields("Quantity").Value = (DataTypeFunctions.gsFormatNumber(rt.get_Fields("HiddenQuantity").cValue, rt.get_Fields("HiddenDecimals").nValue));

				// Levels start at "*" and gain one star per parent step. A position whose parent
				// has ParentID 0 gets "**"; a top-level position keeps "*". With any other option
				// the placeholder "*" stays.
				if (XmlFunctions.gsGetXMLText(sParams, "cboShowOption", "") == "0")
				{
					string lsLevel = "*";
					msGetLevel(oClientInfo, ref lsLevel, rs.get_Item("HiddenParentID").lValue);
					rs.get_Item("Level").Value = (lsLevel);
				}

				rt.MoveNext();
			}

			return rs;
		}

		/// <summary>
		/// Combines the caller's FilterClause with range filters on product number and on the
		/// Name1/Name2 name. The mapping string pairs each XML element with the comparison built
		/// from its value. Because the position-type term is then always appended, the returned
		/// clause is never empty.
		/// </summary>
		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
			string sFilterClause;
			string sNameExpression;

			sNameExpression = "ISNULL(Name1, '') + ' ' + ISNULL(Name2,'')";

			sFilterClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");
			string sFilterParams = "txtProductNumberFromExt:ProductNumber>='$1';txtProductNumberToExt:ProductNumber<='$1';txtNameFrom:" + sNameExpression + ">='$1';txtNameTo:" + sNameExpression + "<='$1';";
			sFilterClause = DataTools.gsClauseAnd(sFilterClause, XmlFunctions.gsBuildClauseFromXML(sFilterParams, sParams));

			if (sFilterClause.bIsNotNullOrEmpty()) sFilterClause += " AND ";
			sFilterClause += "(tdComponentPos.ComponentPosTypeID = 2 or tdComponentPos.ComponentPosTypeID = 1)";

			// Unless chkShowInactive is "-1", the clause drops inactive rows, components whose own
			// product is inactive, and components whose variant is expired.
			if (XmlFunctions.gsGetXMLText(sParams, "chkShowInactive", "") != "-1")
			{
				sFilterClause = DataTools.gsClauseAnd(sFilterClause, "InActive=0");
				sFilterClause = DataTools.gsClauseAnd(sFilterClause, "EXISTS (SELECT ProductID FROM tdProducts p3 WHERE p3.ProductID=tdComponents.ProductID AND p3.InActive=0)");
				sFilterClause = DataTools.gsClauseAnd(sFilterClause, "NOT EXISTS (SELECT VariantID FROM tdProductVariants WHERE VariantID=tdComponents.VariantID AND IsExpired=-1)");
			}

			if (XmlFunctions.gsGetXMLText(sParams, "cboState", "").bIsNotNullOrEmpty())
			{
				int lStateKey = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboState", ""));
				sFilterClause = sFilterClause.gsClauseAnd("tdComponents.Status=" + lStateKey);
			}

			//Bei Keine Unterteile, nur die Ebene 1 drucken
			if (XmlFunctions.gsGetXMLText(sParams, "cboShowOption", "") == "1")
			{
				// Top-level positions have ParentID 0, which matches the Level column being shown
				// only for option "0".
				sFilterClause = sFilterClause.gsClauseAnd("tdComponentPos.ParentID=0");
			}

			//Nur reine Stücklisten einbinden
			sFilterClause = DataTools.gsClauseAnd(sFilterClause, "EXISTS (SELECT ProductType FROM tdProducts p2 INNER JOIN tdProductTypes pt2 ON p2.ProductType=pt2.ProductTypeID WHERE p2.ProductID=tdComponents.ProductID AND pt2.IsResourceList<>0)");

			return sFilterClause;
		}

		/// <summary>
		/// Ermittelt die Anzahl der Reportseiten dieses Reports.
		/// </summary>
		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			// Uses the same clause as the body query, so the page count matches the rows the body
			// returns.
			int lCount = DataMethods.glGetDBCount(oClientInfo, "tdComponents INNER JOIN tdComponentPos ON tdComponents.ComponentID = tdComponentPos.ComponentID INNER JOIN tdProducts ON tdComponentPos.ReferenceKeyID = tdProducts.ProductID", msGetClause(oClientInfo, sParams));

			if (lCount > 0)
			{
				int lPageSize = Settings.glGetPageSize(oClientInfo, MainEnums.wfEnumPageSize.wfPageSizeReporting);
				// Ceiling division. With 45 rows and a page size of 20, the result is 3 pages;
				// zero rows give 0 pages.
				return (lCount - 1) / lPageSize + 1;
			} else
				return 0;
		}

		/// <summary>
		/// Erstellt die Fuß-Zeilen des Reports
		/// </summary>
		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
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

		#region private
		/// <summary>
		/// In direction mode, returns the value only when it is ASC or DESC in any case, otherwise
		/// "". In field mode, returns "" if any character is not a letter, digit, underscore, dot,
		/// comma or space. Unlike FinalProductUsage, brackets are not accepted here.
		/// </summary>
		private static string msGetOrderParam(string sParams, string sName, bool bDirection)
		{
			string sValue = XmlFunctions.gsGetXMLText(sParams, sName, "").Trim();
			if (bDirection)
				return (sValue.Equals("ASC", StringComparison.OrdinalIgnoreCase) || sValue.Equals("DESC", StringComparison.OrdinalIgnoreCase)) ? sValue : "";
			foreach (char c in sValue)
			{
				if (!char.IsLetterOrDigit(c) && c != '_' && c != '.' && c != ',' && c != ' ') return "";
			}
			return sValue;
		}

		/// <summary>
		/// Adds one star for each nonzero parent in the chain and stops at the first ParentID of 0.
		/// </summary>
		private void msGetLevel(ClientInfo oClientInfo, ref string sLevel, int lParentID)
		{
			if (lParentID == 0)
				return;

			sLevel = sLevel + "*";

			// Reads the parent position's own ParentID to take the next step upward.
			int lNextParentID = DataMethods.glGetDBValue(oClientInfo, "ParentID", "tdComponentPos", "ComponentPosID=" + lParentID);
			if (lNextParentID > 0)
			{
				msGetLevel(oClientInfo, ref sLevel, lNextParentID);
			}
		}
		#endregion private
	}
}
