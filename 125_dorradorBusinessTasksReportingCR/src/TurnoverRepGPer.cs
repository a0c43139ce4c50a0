/*
 * Produces a per-period sales report for representative groups over one year through the report
 * interface: caption, column header, paged body rows, page count and a totals footer. Each method
 * reads its options from the XML parameter string. cboYear picks the year; cboRepresentativeGroup,
 * chkSubGroups and chkAllDivisions narrow the rows; cboCurrency sets the display currency;
 * cboCompareValues adds previous-year or budget columns; cboCompareMode adds a percentage column
 * for each measure. The body returns one row per tdPeriods entry, filled by correlated subqueries
 * into the statistics or budget tables, while the footer sums the same tables for the whole year.
 * Header and body build their columns in the same order under the same option tests, so a change
 * to one needs the same change in the other.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using RptEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using MainEnums = dorrador.Sys.Main.PublicEnums;
using DataEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{
	/// <summary>
	/// Statistik Umsatzstatistik/ Umsätze Vertretergruppen
	/// </summary>
	public class TurnoverRepGPer: IRptInterface
	{
		/// <summary>
		/// Builds the title from the selected group, or from all groups when none is chosen. When
		/// cboCompareValues is not "0" it adds a line break and comparison wording, and any value
		/// other than "1" is worded as a plan comparison. It always ends with a currency suffix.
		/// </summary>
		string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo,string sParams)
		{
		string sCaption,sGroup;
		string sCompareMode=XmlFunctions.gsGetXMLText(sParams,"cboCompareValues","0");

			sGroup=XmlFunctions.gsGetXMLText(sParams,"cboRepresentativeGroup","");
			// The translated text must keep its $1 placeholder, because the group name is
			// substituted into it.
			if (sGroup.bIsNotNullOrEmpty()) sCaption=StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo,"Umsätze Vertretergruppe $1 nach Perioden "),"$1",sGroup,true);
			else  sCaption=Dictionary.gsTranslate(oClientInfo,"Umsätze aller Vertretergruppen nach Perioden");
			if (sCompareMode!="0")
			{
				sCaption+="<BR>";
				if (sCompareMode=="1") sCaption+=" "+Dictionary.gsTranslate(oClientInfo,"im Vergleich zu Vorjahreswerten");
				else sCaption+=" "+Dictionary.gsTranslate(oClientInfo,"im Vergleich zu Planwerten");
			}
			string sCurrency=XmlFunctions.gsGetXMLText(sParams,"cboCurrency","");
			// The rate info is taken for the client's current period, not for the year in cboYear.
			// When it comes back empty, the caption shows only the currency.
			string sCurrRateInfo=Currencies.gsCurrRateInfo(oClientInfo,oClientInfo.oClientProperties.lCurrentPeriod,sCurrency,0);
			sCaption+=" ("+Dictionary.gsTranslate(oClientInfo,"in")+" "+sCurrency;
			if (sCurrRateInfo.bIsNotNullOrEmpty()) sCaption+=" - "+Dictionary.gsTranslate(oClientInfo,"Kurs")+": "+sCurrRateInfo;
			sCaption+=" )";
			return sCaption;
		}


		/// <summary>
		/// No extra info string is supplied for any info kind.
		/// </summary>
		string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, RptEnums.wfEnumRptInfoStrings nInfoString)
		{
			return "";
		}
		
		/// <summary>
		/// The column set depends on cboCompareValues. "0" gives period, description, quantity,
		/// turnover and gross revenue. "1" and "2" pair each measure with its previous-year or plan
		/// value, and a cboCompareMode other than "0" adds a % column after each pair. Any other
		/// value leaves the header with no columns.
		/// </summary>
		clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo,string sParams)
		{
		int lRevenueStyle=0;
		bool bCompareMode=XmlFunctions.gsGetXMLText(sParams,"cboCompareMode","0")!="0";
		clsRptHeader oRptHeader=new clsRptHeader();

			// Without the SalesRevenue task permission, the revenue columns get style 8, the same
			// value mnQuantityStyle returns when quantities are switched off.
			if (!Permissions.gbCheckTaskPermission(oClientInfo,"SalesRevenue","")) lRevenueStyle=8;
			
			switch (XmlFunctions.gsGetXMLText(sParams,"cboCompareValues","0"))
			{
				case "0":	// keine Vergleichswerte
				{
					oRptHeader.gAddItem("100","Periode",RptEnums.wfEnumAligns.wfALeft);
					oRptHeader.gAddItem("*","Bezeichnung",RptEnums.wfEnumAligns.wfALeft);
					oRptHeader.gAddItem("100","Menge",RptEnums.wfEnumAligns.wfARight,"",mnQuantityStyle(oClientInfo));
					oRptHeader.gAddItem("100","Umsatz",RptEnums.wfEnumAligns.wfARight);
					oRptHeader.gAddItem("100","Roherlös",RptEnums.wfEnumAligns.wfARight,"",lRevenueStyle);
					break;
				}
				case "1":	// Vorjahr
				{
					oRptHeader.gAddItem("70","Periode",RptEnums.wfEnumAligns.wfALeft);
					oRptHeader.gAddItem("*","Bezeichnung",RptEnums.wfEnumAligns.wfALeft);

					oRptHeader.gAddItem("70","Menge",RptEnums.wfEnumAligns.wfARight,"",mnQuantityStyle(oClientInfo));
					oRptHeader.gAddItem("70","Vergl.Menge",RptEnums.wfEnumAligns.wfARight,"",mnQuantityStyle(oClientInfo));
					// These % columns line up with CompQuantity, CompTurnover and CompRevenue,
					// which grsGetRptBody adds under the same cboCompareMode test.
					if (bCompareMode) oRptHeader.gAddItem("60","%",RptEnums.wfEnumAligns.wfARight,"",mnQuantityStyle(oClientInfo));

					oRptHeader.gAddItem("70","Umsatz",RptEnums.wfEnumAligns.wfARight);
					oRptHeader.gAddItem("70","Vergl.Umsatz",RptEnums.wfEnumAligns.wfARight);
					if (bCompareMode) oRptHeader.gAddItem("60","%",RptEnums.wfEnumAligns.wfARight);

					oRptHeader.gAddItem("70","Roherlös",RptEnums.wfEnumAligns.wfARight,"",lRevenueStyle);
					oRptHeader.gAddItem("70","Vergl.Erlös",RptEnums.wfEnumAligns.wfARight,"",lRevenueStyle);
					if (bCompareMode) oRptHeader.gAddItem("60","%",RptEnums.wfEnumAligns.wfARight,"",lRevenueStyle);

					break;
				}
				case "2":	// Planwerte
				{
					oRptHeader.gAddItem("70","Periode",RptEnums.wfEnumAligns.wfALeft);
					oRptHeader.gAddItem("*","Bezeichnung",RptEnums.wfEnumAligns.wfALeft);

					oRptHeader.gAddItem("70","Menge",RptEnums.wfEnumAligns.wfARight,"",mnQuantityStyle(oClientInfo));
					oRptHeader.gAddItem("70","Planmenge",RptEnums.wfEnumAligns.wfARight,"",mnQuantityStyle(oClientInfo));
					if (bCompareMode) oRptHeader.gAddItem("60","%",RptEnums.wfEnumAligns.wfARight,"",mnQuantityStyle(oClientInfo));

					oRptHeader.gAddItem("70","Umsatz",RptEnums.wfEnumAligns.wfARight);
					oRptHeader.gAddItem("70","Planumsatz",RptEnums.wfEnumAligns.wfARight);
					if (bCompareMode) oRptHeader.gAddItem("60","%",RptEnums.wfEnumAligns.wfARight);

					oRptHeader.gAddItem("70","Roherlös",RptEnums.wfEnumAligns.wfARight,"",lRevenueStyle);
					oRptHeader.gAddItem("70","Planerlös",RptEnums.wfEnumAligns.wfARight,"",lRevenueStyle);
					if (bCompareMode) oRptHeader.gAddItem("60","%",RptEnums.wfEnumAligns.wfARight,"",lRevenueStyle);

					break;
				}
			}
			oRptHeader.gbTranslateDescriptions(oClientInfo,"","*");
			return oRptHeader;
		}	



		/// <summary>
		/// Returns one row per period of the selected year from tdPeriods. Each measure is computed
		/// by a correlated subquery from msGetQuerySub and scaled by the currency multiplier. lPage
		/// goes to the paged fetch together with the reporting page size.
		/// </summary>
		Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo,string sParams,int lPage)
		{
			Recordset rsData;
			string sSql="";
			string sPageSize;
			string sCompareValues=XmlFunctions.gsGetXMLText(sParams,"cboCompareValues","0");
			string sCompareMode=XmlFunctions.gsGetXMLText(sParams,"cboCompareMode","0");
			sPageSize=Convert.ToString(Settings.glGetPageSize(oClientInfo,MainEnums.wfEnumPageSize.wfPageSizeReporting));
			string sCurrMul=msGetCurrencyMultiplier(oClientInfo,sParams);
			
			switch (sCompareValues)
			{
				case "0":	// keine Vergleichswerte
				{

					// Example: cboYear 2023 selects periods 2023000 up to 2023999, and each SUM
					// subquery matches statistics rows whose SalesPeriod equals that Period.
					sSql="SELECT Period,PeriodDesc,"+
						" CONVERT(Money,("+msGetQuerySub(oClientInfo,sParams,"Quantity",0)+")) AS SumQuantity,"+
						" CONVERT(Money,("+msGetQuerySub(oClientInfo,sParams,"Turnover",0)+") "+
						sCurrMul+") AS SumTurnover,"+
						" CONVERT(Money,("+msGetQuerySub(oClientInfo,sParams,"Revenue",0)+") "+
						sCurrMul+") AS SumRevenue"+
						" FROM tdPeriods "+
						" WHERE "+msGetPeriodClause(oClientInfo,sParams,false,false)+" ORDER BY Period";
					break;
				}
				case "1":	// Vorjahr
				case "2":	// Planung
				{
					// For "1" and "2", the numeric mode passed to msGetQuerySub switches the
					// comparison subquery to the previous year's rows or to the budget table.
					sSql="SELECT Period,PeriodDesc,"+
						" CONVERT(Money,("+msGetQuerySub(oClientInfo,sParams,"Quantity",0)+")) AS SumQuantity,"+
						" CONVERT(Money,("+msGetQuerySub(oClientInfo,sParams,"Quantity",Convert.ToInt16(sCompareValues))+")) AS SumQuantityBudget,";
					// The Comp columns start as zero placeholders and are filled in after the
					// fetch, once both values of each pair are known.
					if (sCompareMode!="0") sSql+=" CONVERT(Money,0.0) AS CompQuantity,";
					sSql+=" CONVERT(Money,("+msGetQuerySub(oClientInfo,sParams,"Turnover",0)+") "+
						sCurrMul+") AS SumTurnover,"+
						" CONVERT(Money,("+msGetQuerySub(oClientInfo,sParams,"Turnover",Convert.ToInt16(sCompareValues))+") "+
						sCurrMul+") AS SumTurnoverBudget,";
					if (sCompareMode!="0") sSql+=" CONVERT(Money,0.0) AS CompTurnover,";
					sSql+=" CONVERT(Money,("+msGetQuerySub(oClientInfo,sParams,"Revenue",0)+") "+
						sCurrMul+") AS SumRevenue,"+
						" CONVERT(Money,("+msGetQuerySub(oClientInfo,sParams,"Revenue",Convert.ToInt16(sCompareValues))+") "+
						sCurrMul+") AS SumRevenueBudget";
					if (sCompareMode!="0") sSql+=", CONVERT(Money,0.0) AS CompRevenue";
					sSql+=" FROM tdPeriods "+
						" WHERE "+msGetPeriodClause(oClientInfo,sParams,false,false)+" ORDER BY Period";
				
					break;
				}
			}

			rsData=DataMethods.grsGetDBRecordsetPageDirect(oClientInfo,lPage,Convert.ToInt32(sPageSize),sSql);

			// Percentages are computed row by row in C# through mcCompare, which yields 0 when the
			// comparison value is zero.
			if ((sCompareValues!="0")&&(sCompareMode!="0"))
			{
				Recordset rsData2;
				// When lPage is -1, the loop writes into a copy made by
				// DataTools.grsCopyRecordset, and that copy is returned instead of the fetched
				// set.
				if (lPage==-1)
				{
					rsData2=DataTools.grsCopyRecordset(rsData);
					rsData=null;
					rsData=rsData2;
				}
				while (!rsData.EOF)
				{
					rsData.get_Fields("CompQuantity").Value=mcCompare(rsData.get_Fields("SumQuantity").cValue,
						rsData.get_Fields("SumQuantityBudget").cValue,sCompareMode);
					rsData.get_Fields("CompTurnover").Value=mcCompare(rsData.get_Fields("SumTurnover").cValue,
						rsData.get_Fields("SumTurnoverBudget").cValue,sCompareMode);
					rsData.get_Fields("CompRevenue").Value=mcCompare(rsData.get_Fields("SumRevenue").cValue,
						rsData.get_Fields("SumRevenueBudget").cValue,sCompareMode);
					rsData.MoveNext();
				}
				// Rewinds the recordset so the caller starts reading at the first row.
				rsData.MoveFirst();
			}
			return rsData;
		}

		/// <summary>
		/// Builds the totals row: a blank period cell, the translated "Gesamt" label, then one cell
		/// per shown measure formatted as #,##0.00. rsTmp holds the year's actual sums. rsTmp2
		/// holds the comparison sums and stays null when cboCompareValues is "0"; every read of
		/// rsTmp2 sits behind that same test. sRepeatParam is not changed.
		/// </summary>
		clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo,string sParams,ref string sRepeatParam)
		{

			clsRptFooter oRptFooter;
			Recordset rsTmp;
			Recordset rsTmp2=null;
			string sCompareValues=XmlFunctions.gsGetXMLText(sParams,"cboCompareValues","0");
			string sCompareMode=XmlFunctions.gsGetXMLText(sParams,"cboCompareMode","0");
			string sSql;
			string sCurrMul=msGetCurrencyMultiplier(oClientInfo,sParams);
			
			// Unlike the body, the totals filter on SalesPeriod directly across the whole year,
			// using the same group and division filter as the subqueries.
			sSql="SELECT CONVERT(Money,SUM(Quantity) ) AS SumQuantity,"+
				" CONVERT(Money,SUM(Turnover) "+sCurrMul+") AS SumTurnover,"+
				" CONVERT(Money,SUM(Revenue) "+sCurrMul+") AS SumRevenue"+
				" FROM tdStatSalesRepresentativeGroups AS tdSub "+
				" WHERE "+msGetPeriodClause(oClientInfo,sParams,true,false)+msGetClauseSub(oClientInfo,sParams);
			rsTmp=DataMethods.grsGetDBRecordsetDirect(oClientInfo,sSql);
			if (sCompareValues!="0")
			{
				// Previous-year totals shift the period range back one year. Budget totals read
				// the *Budget columns of the budget table for the same year, under the same
				// aliases, so the code below reads both kinds alike.
				if (sCompareValues=="1")
					sSql="SELECT CONVERT(Money,SUM(Quantity) ) AS SumQuantity,"+
						" CONVERT(Money,SUM(Turnover) "+sCurrMul+") AS SumTurnover,"+
						" CONVERT(Money,SUM(Revenue) "+sCurrMul+") AS SumRevenue"+
						" FROM tdStatSalesRepresentativeGroups AS tdSub "+
						" WHERE "+msGetPeriodClause(oClientInfo,sParams,true,true)+msGetClauseSub(oClientInfo,sParams);
				else 
					sSql="SELECT CONVERT(Money,SUM(QuantityBudget) ) AS SumQuantity,"+
						" CONVERT(Money,SUM(TurnoverBudget) "+sCurrMul+") AS SumTurnover,"+
						" CONVERT(Money,SUM(RevenueBudget) "+sCurrMul+") AS SumRevenue"+
						" FROM tdBudgetSalesRepresentativeGroups AS tdSub "+
						" WHERE "+msGetPeriodClause(oClientInfo,sParams,true,false)+msGetClauseSub(oClientInfo,sParams);
				rsTmp2=DataMethods.grsGetDBRecordsetDirect(oClientInfo,sSql);
			}

			oRptFooter=new clsRptFooter();

			oRptFooter.gAddItem("",RptEnums.wfEnumAligns.wfARight,"");
			oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo,"Gesamt"),RptEnums.wfEnumAligns.wfARight,"");

			// Quantity cells are left out entirely when the SingleQuantities property is 0,
			// whereas the header keeps its quantity columns and only gives them style 8.
			if (mbQuantity(oClientInfo))
			{
				oRptFooter.gAddItem(StringFunctions.Format(rsTmp.get_Fields("SumQuantity").cValue,"#,##0.00"),RptEnums.wfEnumAligns.wfARight,"");
				if (sCompareValues!="0")
				{
					oRptFooter.gAddItem(StringFunctions.Format(rsTmp2.get_Fields("SumQuantity").cValue,"#,##0.00"),RptEnums.wfEnumAligns.wfARight,"");
					if (sCompareMode!="0") oRptFooter.gAddItem(StringFunctions.Format(mcCompare(rsTmp.get_Fields("SumQuantity").cValue,rsTmp2.get_Fields("SumQuantity").cValue,sCompareMode),"#,##0.00"),RptEnums.wfEnumAligns.wfARight,"");
				}
			}
			oRptFooter.gAddItem(StringFunctions.Format(rsTmp.get_Fields("SumTurnover").cValue,"#,##0.00"),RptEnums.wfEnumAligns.wfARight,"");
			if (sCompareValues!="0")
			{
				oRptFooter.gAddItem(StringFunctions.Format(rsTmp2.get_Fields("SumTurnover").cValue,"#,##0.00"),RptEnums.wfEnumAligns.wfARight,"");
				if (sCompareMode!="0") oRptFooter.gAddItem(StringFunctions.Format(mcCompare(rsTmp.get_Fields("SumTurnover").cValue,rsTmp2.get_Fields("SumTurnover").cValue,sCompareMode),"#,##0.00"),RptEnums.wfEnumAligns.wfARight,"");
			}


			// Revenue cells appear only with the SalesRevenue permission, which is checked again
			// here rather than taken from the header.
			if (Permissions.gbCheckTaskPermission(oClientInfo,"SalesRevenue",""))
			{
				oRptFooter.gAddItem(StringFunctions.Format(rsTmp.get_Fields("SumRevenue").cValue,"#,##0.00"),RptEnums.wfEnumAligns.wfARight,"");
				if (sCompareValues!="0")
				{
					oRptFooter.gAddItem(StringFunctions.Format(rsTmp2.get_Fields("SumRevenue").cValue,"#,##0.00"),RptEnums.wfEnumAligns.wfARight,"");
					if (sCompareMode!="0") oRptFooter.gAddItem(StringFunctions.Format(mcCompare(rsTmp.get_Fields("SumRevenue").cValue,rsTmp2.get_Fields("SumRevenue").cValue,sCompareMode),"#,##0.00"),RptEnums.wfEnumAligns.wfARight,"");
				}
			}
			return oRptFooter;
		}

		/// <summary>
		/// The page count is the number of tdPeriods rows for the year divided by the page size,
		/// rounded up. For example, 12 periods with a page size of 10 give (11/10)+1 = 2 pages, and
		/// no rows give 0.
		/// </summary>
		int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
		int lPageSize=Settings.glGetPageSize(oClientInfo,MainEnums.wfEnumPageSize.wfPageSizeReporting);
		int lCount=DataMethods.glGetDBCount(oClientInfo,"tdPeriods",msGetPeriodClause(oClientInfo,sParams,false,false),"*",DataEnums.wfEnumDataSources.wfDataSourceData);
			
			if (lCount>0)
				return ((lCount-1)/lPageSize)+1;
			else return 0;
		}

		/// <summary>
		/// No group footers are produced.
		/// </summary>
		clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}


		/// <summary>
		/// Turns cboYear into a range over the period code, which is the year followed by three
		/// digits: 2023 gives &gt;=2023000 AND &lt;2024000. bSalesPeriods selects the SalesPeriod
		/// column of the statistics tables instead of Period of tdPeriods, and bPrevYear moves the
		/// range back one year.
		/// </summary>
		private string msGetPeriodClause(ClientInfo oClientInfo,string sParams,bool bSalesPeriods,bool bPrevYear)
		{
		int lPeriod=Convert.ToInt32(XmlFunctions.gsGetXMLText(sParams,"cboYear",""));

			
			if (bPrevYear) lPeriod--;
			if (bSalesPeriods)
				return " SalesPeriod>="+lPeriod.ToString()+"000 AND SalesPeriod<"+(lPeriod+1).ToString()+"000";
			else
				return " Period>="+lPeriod.ToString()+"000 AND Period<"+(lPeriod+1).ToString()+"000";
		}

		/// <summary>
		/// Builds a scalar subquery that sums sField for the current tdPeriods row. nMode 0 reads
		/// the statistics table for the same period, 1 reads it for the period one year earlier,
		/// and 2 reads the budget table's column named sField plus "Budget".
		/// </summary>
		private string msGetQuerySub(ClientInfo oClientInfo,string sParams, string sField,short nMode)
		{
		string sSql;
		string sTableName;

			if (nMode==2) // budgets?
			{
				sField+="Budget";
				sTableName="tdBudgetSalesRepresentativeGroups";
			}
			else sTableName="tdStatSalesRepresentativeGroups";
			
			sSql=" SELECT SUM("+sField+") FROM "+sTableName+" AS tdSub";
			// Adding 1000 shifts a period code by one year, so statistics for 2022005 land on
			// report row 2023005.
			if (nMode==1)
				sSql+=" WHERE tdPeriods.Period = tdSub.SalesPeriod+1000 ";
			else
				sSql+=" WHERE tdPeriods.Period = tdSub.SalesPeriod ";

			// The group and division filter is appended here so that every subquery and the footer
			// totals select the same rows.
			sSql+=msGetClauseSub(oClientInfo,sParams);
			return sSql;
		}


		/// <summary>
		/// Returns extra AND conditions on tdSub, or an empty string when no group is chosen and
		/// all divisions are requested.
		/// </summary>
		private string msGetClauseSub(ClientInfo oClientInfo,string sParams)
		{
		string sRepresentativeGroup;
		string sRepresentativeGroupTree;
		string sRetVal="";

			sRepresentativeGroup=XmlFunctions.gsGetXMLText(sParams,"cboRepresentativeGroup","");
			if (sRepresentativeGroup.bIsNotNullOrEmpty())
			{
				// With chkSubGroups empty, only the named group matches. Otherwise every group
				// whose RepresentativeGroupTree starts with the chosen group's tree value matches,
				// including the group itself. If the group has no tree value, the filter falls
				// back to the single group.
				if (XmlFunctions.gsGetXMLText(sParams,"chkSubGroups","").bIsNullOrEmpty())
					sRetVal=" AND tdSub.RepresentativeGroup="+sRepresentativeGroup.gs2Sql();
				else
				{
					sRepresentativeGroupTree=DataMethods.gsGetDBValue(oClientInfo,"RepresentativeGroupTree","tdRepresentativeGroups","RepresentativeGroupName="+sRepresentativeGroup.gs2Sql(),"",DataEnums.wfEnumDataSources.wfDataSourceData);
					if (sRepresentativeGroupTree.bIsNotNullOrEmpty())
						sRetVal=" AND tdSub.RepresentativeGroup IN (SELECT RepresentativeGroupName FROM tdRepresentativeGroups WHERE RepresentativeGroupTree LIKE "+(sRepresentativeGroupTree+"%").gs2Sql()+")";
					else sRetVal=" AND tdSub.RepresentativeGroup="+sRepresentativeGroup.gs2Sql();
				}
				
			}
			// Unless chkAllDivisions is set, rows are limited to the client's current division
			// number.
			if (XmlFunctions.gsGetXMLText(sParams,"chkAllDivisions","").bIsNullOrEmpty())
				sRetVal+=" AND tdSub.DivisionNr="+oClientInfo.oClientProperties.lDivisionNr.ToString();
			return sRetVal;
		}


		/// <summary>
		/// Returns the SQL text appended after each SUM to convert from the internal storage
		/// currency to the display currency, or an empty string when the two match. The factor is
		/// taken for the client's current period.
		/// </summary>
		private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
		{
		string sDispCurr=XmlFunctions.gsGetXMLText(sParams,"cboCurrency","");
		string sStorageCurrency;
		int lPeriod;

			lPeriod=oClientInfo.oClientProperties.lCurrentPeriod;
			sStorageCurrency=Currencies.gsCurrUnitInternal(oClientInfo,lPeriod);
			if (sDispCurr==sStorageCurrency) return "";
			return " * "+DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo,lPeriod,sStorageCurrency,0,sDispCurr,0));
		}

		/// <summary>
		/// Mode "1" gives cData as a percentage of cDataComp: 150 against 120 gives 125. Mode "2"
		/// gives the percentage change: (150-120)*100/120 = 25. Any other mode yields 0, and so
		/// does a zero cDataComp, because the decimal division throws and the exception is caught.
		/// </summary>
		private decimal mcCompare(decimal cData,decimal cDataComp,string sCompareMode)
		{
		
			try 
			{
				switch (sCompareMode) 
				{
					case "1":
						return (cData*100)/(cDataComp);
					case "2":
						return ((cData-cDataComp)*100)/(cDataComp);
				}
			}
			catch 
			{
			}
			return 0;
		}


		/// <summary>
		/// Tells the footer whether to emit quantity cells, based on the SingleQuantities general
		/// property.
		/// </summary>
		private bool mbQuantity(ClientInfo oClientInfo)
		{
			if (DataMethods.glGetDBValue(oClientInfo,"PropertyValue","tdGeneralProperties","PropertyName='SingleQuantities'",0,DataEnums.wfEnumDataSources.wfDataSourceData)!=0) //Все таки используем количество
				return true;
			return false;
		}

		/// <summary>
		/// Kept in step with mbQuantity: the header gives quantity columns style 8 exactly when the
		/// footer drops the quantity cells.
		/// </summary>
		private int mnQuantityStyle(ClientInfo oClientInfo)
		{
			if (DataMethods.glGetDBValue(oClientInfo,"PropertyValue","tdGeneralProperties","PropertyName='SingleQuantities'",0,DataEnums.wfEnumDataSources.wfDataSourceData)==0) //SingleQuantity=0 - статистику по артикульному количеству не вести, скрываем колонку
				return 8;
			return 0;
		}


	}
}
