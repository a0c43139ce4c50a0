/*
 * Builds a paged discount-matrix report of price group, description, minimum quantity and discount
 * rate for one main matrix, optionally narrowed to one customer or product price group. The report
 * engine calls the interface methods, which read their options from the sParams XML.
 * glGetRptPageCount and grsGetRptBody build the same WHERE clause through msGetClause, so the page
 * count and the pages agree. A cboViewBy value of "0" groups by product price group and lists
 * customer groups, and any other value swaps the two roles.
 */
using wfIRptInterface = dorrador.BusinessTasks.Reporting.wfIRptInterface;
using Data = dorrador.Sys.Data;
using Main = dorrador.Sys.Main;
using Xml = dorrador.Sys.Xml;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using PublicEnums_wfIRptInterface = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using PublicEnums_Main = dorrador.Sys.Main.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.SalesBasics
{
	public class DiscountMatrix : wfIRptInterface.IRptInterface
	{

		/// <summary>
		/// The caption is the translated word followed by the description of the selected main
		/// matrix from tdDiscountMatrixMain, which is translated into the user's language when
		/// chkTranslateDesc is set.
		/// </summary>
		string wfIRptInterface.IRptInterface.gsGetRptCaption(Data.ClientInfo oClientInfo, string sParams)
		{
			string sTitle = Main.Dictionary.gsTranslate(oClientInfo, "Rabattmatrix");
			int lMainMatrixID = DataTypeFunctions.glCInt(Xml.XmlFunctions.gsGetXMLText(sParams, "cboMainMatrixID"));
			bool bTranslateDesc = DataTypeFunctions.gbCBool(Xml.XmlFunctions.gsGetXMLText(sParams, "chkTranslateDesc"));
			string sDescription = Data.DataMethods.gsGetDBValue(oClientInfo, "MainMatrixDesc", "tdDiscountMatrixMain", "MainMatrixID=" + lMainMatrixID.ToString(), "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			
			if(bTranslateDesc)
				sDescription = Main.Dictionary.gsTranslateUserLanguageCache(oClientInfo, sDescription, oClientInfo.oClientProperties.sCurrentLanguage);

			sTitle += " " + sDescription;
			return sTitle;
		}

		/// <summary>
		/// Only the group-title info string is produced; every other kind returns an empty string,
		/// as does a group value with no matching row.
		/// </summary>
		string wfIRptInterface.IRptInterface.gsGetRptInfoString(Data.ClientInfo oClientInfo, string sParams, PublicEnums_wfIRptInterface.wfEnumRptInfoStrings nInfoString)
		{
			string sInfoText = "";
			string sValue;
			Data.Recordset rs;
			string sSql;

			if(nInfoString == PublicEnums_wfIRptInterface.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
			{
				sValue = Xml.XmlFunctions.gsGetXMLText(sParams, "RptGroupValue");

				//View by Product or Customer. Wrape the string for security reasons.
				if(Xml.XmlFunctions.gsGetXMLText(sParams, "cboViewBy") == "0")
				{
					// The group value is quoted with gs2Sql. The query can return one row per
					// matrix entry of that group, but only the first row is read, since name and
					// description depend only on the group name.
					sSql = "SELECT tdDiscountMatrix.PriceGroupProduct as PriceGroup, tdPriceGroupsProducts.PriceGroupDesc from tdDiscountMatrix "
						+ "LEFT JOIN tdPriceGroupsProducts ON tdDiscountMatrix.PriceGroupProduct = tdPriceGroupsProducts.PriceGroupName "
						+ "WHERE tdDiscountMatrix.PriceGroupProduct="
						+ sValue.gs2Sql();
					rs = Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
				}
				else
				{
					sSql = "SELECT tdDiscountMatrix.PriceGroupCustomer as PriceGroup, tdPriceGroupsCustomers.PriceGroupDesc from tdDiscountMatrix "
						+ "LEFT JOIN tdPriceGroupsCustomers ON tdDiscountMatrix.PriceGroupCustomer = tdPriceGroupsCustomers.PriceGroupName "
						+ "WHERE tdDiscountMatrix.PriceGroupCustomer="
						+ sValue.gs2Sql();
					rs = Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
				}

				//Group Values
				if(!rs.EOF)
				{
					//Mast the "*"
					var sAux = "";
					
					// The "*" group is the standard group, so it is shown as the translated word
					// "Standard" instead of its name and description.
					if(rs.get_Fields("PriceGroup").sValue != "*")
					{
						bool bTranslateDesc = DataTypeFunctions.gbCBool(Xml.XmlFunctions.gsGetXMLText(sParams, "chkTranslateDesc"));

						sAux = rs.get_Fields("PriceGroup").sValue;
						
						if(bTranslateDesc) sAux = Main.Dictionary.gsTranslateUserLanguageCache(oClientInfo, sAux, oClientInfo.oClientProperties.sCurrentLanguage);
						sInfoText = sAux;

						sAux = rs.get_Fields("PriceGroupDesc").sValue;
						if(bTranslateDesc) sAux = Main.Dictionary.gsTranslateUserLanguageCache(oClientInfo, sAux, oClientInfo.oClientProperties.sCurrentLanguage);
						// For a group "A" described as "Retail", the title becomes "A - Retail".
						sInfoText += " - " + sAux;
					}
					else
						sInfoText = Main.Dictionary.gsTranslate(oClientInfo, "Standard");
				}
			}

			return sInfoText;
		}

		wfIRptInterface.clsRptHeader wfIRptInterface.IRptInterface.goGetRptHeader(Data.ClientInfo oClientInfo, string sParams)
		{
			wfIRptInterface.clsRptHeader oRptHeader = new wfIRptInterface.clsRptHeader();

			// The first column is labelled by the listed group, so grouping by product ("0") lists
			// customer groups here.
			if (Xml.XmlFunctions.gsGetXMLText(sParams, "cboViewBy") == "0")
				oRptHeader.gAddItem("200", "Kundengruppe", PublicEnums_wfIRptInterface.wfEnumAligns.LeftAlign);
			else
				oRptHeader.gAddItem("200", "Artikelgruppe", PublicEnums_wfIRptInterface.wfEnumAligns.LeftAlign);

			// A width of "*" lets the description column take the space the fixed-width columns
			// leave.
			oRptHeader.gAddItem("*", "Bezeichnung", PublicEnums_wfIRptInterface.wfEnumAligns.LeftAlign);

			oRptHeader.gAddItem("100","Ab Menge", PublicEnums_wfIRptInterface.wfEnumAligns.RightAlign);
			oRptHeader.gAddItem("120", "Rabattsatz(%)", PublicEnums_wfIRptInterface.wfEnumAligns.RightAlign);

			// The German labels are keys that are translated here into the user's language.
			oRptHeader.gbTranslateDescriptions(oClientInfo);

			return oRptHeader;

		}

		/// <summary>
		/// Returns one page of matrix rows in which the group name, description and entity column
		/// appear only on the first row of each run of equal groups.
		/// </summary>
		Data.Recordset wfIRptInterface.IRptInterface.grsGetRptBody(Data.ClientInfo oClientInfo, string sParams, int lPage)
		{
			string sSql;
			int lRecordsTotal, lMainMatrixID;
			Data.Recordset rsCountries, rsTemp;

			string sOldPriceGroup = "";
			string sOldPriceGroupProduct = "";

			// The same page size is used by glGetRptPageCount, so page numbers match between the
			// two methods.
			lRecordsTotal = Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

			lMainMatrixID = DataTypeFunctions.glCInt(Xml.XmlFunctions.gsGetXMLText(sParams, "cboMainMatrixID"));
			
			//View by Product or Customer. Wrape the string for security reasons.
			if(Xml.XmlFunctions.gsGetXMLText(sParams, "cboViewBy") == "0")
			{
				// RptGroupPriceGroup is the grouping column. The ORDER BY keeps all quantity tiers
				// of one group pair together, and the blanking loop below needs this to find runs.
				sSql = "SELECT tdDiscountMatrix.PriceGroupProduct as RptGroupPriceGroup, "
					+ "CAST(tdDiscountMatrix.PriceGroupCustomer as varchar) as EntityPriceGroupsCustomers, "
					+ "CAST(tdDiscountMatrix.PriceGroupCustomer as varchar) as PriceGroup, "
					+ "tdPriceGroupsCustomers.PriceGroupDesc as PriceGroupDesc, "
					+ "tdDiscountMatrix.Quantity, tdDiscountMatrix.Discount "
					+ "FROM tdDiscountMatrix "
					+ " LEFT JOIN tdPriceGroupsCustomers ON tdDiscountMatrix.PriceGroupCustomer=tdPriceGroupsCustomers.PriceGroupName "
					+ "WHERE " 
					+ msGetClause(oClientInfo, sParams)
					+ "ORDER BY tdDiscountMatrix.PriceGroupProduct, tdDiscountMatrix.PriceGroupCustomer, tdDiscountMatrix.Quantity";
			}
			else
			{
				sSql = "SELECT tdDiscountMatrix.PriceGroupCustomer as RptGroupPriceGroup, "
					+ "CAST(tdDiscountMatrix.PriceGroupProduct as varchar) as EntityPriceGroupsProducts, "
					+ "CAST(tdDiscountMatrix.PriceGroupProduct as varchar) as PriceGroup, "
					+ "tdPriceGroupsProducts.PriceGroupDesc as PriceGroupDesc, "
					+ "tdDiscountMatrix.Quantity, tdDiscountMatrix.Discount "
					+ "FROM tdDiscountMatrix "
					+ " LEFT JOIN tdPriceGroupsProducts ON tdDiscountMatrix.PriceGroupProduct=tdPriceGroupsProducts.PriceGroupName "
					+ "WHERE "
					+ msGetClause(oClientInfo, sParams)
					+ "ORDER BY tdDiscountMatrix.PriceGroupCustomer, tdDiscountMatrix.PriceGroupProduct, tdDiscountMatrix.Quantity";
			}

			bool bResetValues;
			string sRtpName = Xml.XmlFunctions.gsGetXMLText(sParams, "Report");
			bool bTranslateDescription = DataTypeFunctions.gbCBool(Xml.XmlFunctions.gsGetXMLText(sParams, "chkTranslateDesc"));
			
			// Values are rewritten on the copy, rsTemp, and that copy is the recordset returned.
			rsCountries = Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lRecordsTotal, sSql);

			rsTemp = Data.DataTools.grsCopyRecordset(rsCountries);

			// The comparison values are seeded from the first row of this page, so each page
			// starts a fresh run and its first row always shows its group.
			if(rsTemp.EOF==false)
			{
				sOldPriceGroup = rsTemp.get_Fields("PriceGroup").sValue;
				sOldPriceGroupProduct = rsTemp.get_Fields("RptGroupPriceGroup").sValue;
			}
			bResetValues = true;
			
			while(rsTemp.EOF == false)
			{

				//Standard price group - hide the values.
				if(rsTemp.get_Fields("PriceGroup").sValue == "*") 
				{
					rsTemp.get_Fields("PriceGroup").Value = Main.Dictionary.gsTranslate(oClientInfo, "Standard");

					if(Xml.XmlFunctions.gsGetXMLText(sParams, "cboViewBy") == "0")
						rsTemp.get_Fields("EntityPriceGroupsCustomers").Value = null;
					else
						rsTemp.get_Fields("EntityPriceGroupsProducts").Value = null;
				}

				// A run ends when either the listed group or the report group changes. For rows
				// (P1,C1,10), (P1,C1,50), (P1,C2,10), the first and third rows show their group
				// and the second is blanked.
				if(sOldPriceGroup != rsTemp.get_Fields("PriceGroup").sValue ||
					sOldPriceGroupProduct != rsTemp.get_Fields("RptGroupPriceGroup").sValue)
				{
					bResetValues = true;
					sOldPriceGroup = rsTemp.get_Fields("PriceGroup").sValue;
					sOldPriceGroupProduct = rsTemp.get_Fields("RptGroupPriceGroup").sValue;

				}

				if(bResetValues)
				{
					bResetValues = false;

					// Only the first row of a run is translated, because the rows after it are
					// blanked anyway.
					if(bTranslateDescription)
					{
						rsTemp.get_Item("PriceGroup").Value = Main.Dictionary.gsTranslateUserLanguageCache(oClientInfo, rsTemp.get_Item("PriceGroup").sValue, oClientInfo.oClientProperties.sCurrentLanguage);
						rsTemp.get_Item("PriceGroupDesc").Value = Main.Dictionary.gsTranslateUserLanguageCache(oClientInfo, rsTemp.get_Item("PriceGroupDesc").sValue, oClientInfo.oClientProperties.sCurrentLanguage);
					}
				}
				else
				{
					// Later rows of the same run keep only quantity and discount visible.
					rsTemp.get_Fields("PriceGroup").Value = null;
					rsTemp.get_Fields("PriceGroupDesc").Value = "";

					if(Xml.XmlFunctions.gsGetXMLText(sParams, "cboViewBy") == "0")
						rsTemp.get_Fields("EntityPriceGroupsCustomers").Value = "";
					else
						rsTemp.get_Fields("EntityPriceGroupsProducts").Value = null;
				}
				
				rsTemp.MoveNext();

			}

			return rsTemp;
		}

		/// <summary>
		/// The report has no footer.
		/// </summary>
		wfIRptInterface.clsRptFooter wfIRptInterface.IRptInterface.goGetRptFooter(Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			return null;
		}

		/// <summary>
		/// No group footers are produced.
		/// </summary>
		wfIRptInterface.clsRptFooter wfIRptInterface.IRptInterface.goGetRptGroupFooter(Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}

		int wfIRptInterface.IRptInterface.glGetRptPageCount(Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			// The count uses the body's WHERE clause, and the result is rounded up: 45 records
			// with a page size of 20 give (44 / 20) + 1 = 3 pages, and zero records give 0 pages.
			int lRecordsTotal = Data.DataMethods.glGetDBCount(oClientInfo, "tdDiscountMatrix", msGetClause(oClientInfo, sParams));
			if(lRecordsTotal>0)
			{
				int lRecordsPerpage = Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
				return ((lRecordsTotal - 1) / lRecordsPerpage) + 1;
			}
			else
				return 0;
		}

		/// <summary>
		/// The main matrix condition is always present. The customer and product group conditions
		/// are added only when their parameters are not empty, with each value quoted by gsStr2Sql.
		/// </summary>
		private string msGetClause(Data.ClientInfo oClientInfo, string sParams)
		{
			//Main Matrix
			string sReturn = "MainMatrixID="
					+ DataTypeFunctions.glCInt(Xml.XmlFunctions.gsGetXMLText(sParams, "cboMainMatrixID")).ToString();

			//PriceGroupCustomers
			string sValue = Xml.XmlFunctions.gsGetXMLText(sParams, "cboPriceGroupCustomers");
			sReturn = Data.DataTools.gsClauseAnd(sReturn, "PriceGroupCustomer=" + Data.DataTools.gsStr2Sql(sValue), sValue.bIsNotNullOrEmpty());

			//PriceGroupProducts
			sValue = Xml.XmlFunctions.gsGetXMLText(sParams, "cboPriceGroupProducts");
			sReturn = Data.DataTools.gsClauseAnd(sReturn, "PriceGroupProduct=" + Data.DataTools.gsStr2Sql(sValue), sValue.bIsNotNullOrEmpty());
			
			//Return the string with Clausule.
			return sReturn;
		}

	}
}
