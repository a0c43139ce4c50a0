/*
 * Builds a paged list of impersonal accounts for the reporting interface. The page count and the
 * body share msGetClause, and the body fetches one page ordered by account number and ID. After
 * fetching, grsGetRptBody walks the rows of that page and writes a translated text for each
 * account's cost accounting code into a placeholder column. The filter covers range and list
 * selections from sParams and an active/inactive choice. Footers and the info string are empty.
 */
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Reporting.BaseLists
{
	/// <summary>
	/// Sachkontenliste
	/// </summary>
	public class FMSImpersonalAccountsList : wfIRptInterface.IRptInterface
	{
		private string msWithCostsBudgetInfo;
		private string msWithDATEVInfo;

		//==  wfIRptInterface.PageCount  =====================================
		/// <summary>
		/// Sachkontenliste
		/// </summary>
		/// <param name="sInfoText"> Info für Exportdatei</param>
		public int glGetRptPageCount(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{	
			int lCount = 0;			

			msWithCostsBudgetInfo = Sys.Xml.XmlFunctions.gsGetXMLText(sParams,"chkWithCostsBudgetInfo","");
			msWithDATEVInfo = Sys.Xml.XmlFunctions.gsGetXMLText(sParams,"chkWithDATEVInfo","");

			//Anzahl der Datensätze abfragen
			lCount = dorrador.Sys.Data.DataMethods.glGetDBCount(oClientInfo, "tdImpersonalAccounts", msGetClause(oClientInfo, sParams), "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			// Every column that msGetClause refers to belongs to tdImpersonalAccounts, so counting
			// that table alone is enough. Pages are rounded up: 45 rows with a page size of 20
			// give (45 - 1) / 20 + 1 = 3.
			if(lCount > 0)
			{
				int lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
				return ((lCount - 1) / lPageSize + 1);
			}
			else
				return 0;
		}

		//==  wfIRptInterface.glRptFooter  =====================================
		public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter goGetRptFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			// There is no report footer.
			return null;
		}

		//==  wfIRptInterface.RptGroupFooter  =====================================
		public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter goGetRptGroupFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			// There are no group footers.
			return null;
		}

		//==  wfIRptInterface.RptHeader  =====================================
		public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader goGetRptHeader(Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			wfIRptInterface.clsRptHeader rptHeader = new wfIRptInterface.clsRptHeader();
			
			// The 14 items match, in order, the fields after EntityImpersonalAccounts that
			// grsGetRptBody selects, skipping hiddenCostAcc. Keep both lists in step when a column
			// is added or moved.
			rptHeader.gAddItem("90", "Sachkontonr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
			rptHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
			rptHeader.gAddItem("100", "Sachkontoart", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
			rptHeader.gAddItem("110", "Steuerschlüssel", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
			rptHeader.gAddItem("45", "Wkz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
			rptHeader.gAddItem("100", "UStVa Pos", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
			rptHeader.gAddItem("100", "Direkt bebuchbar", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignCenter, "", 0);
			rptHeader.gAddItem("120", "Betriebsstätte", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
			rptHeader.gAddItem("60", "Inaktiv", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignCenter, "", 0);
			rptHeader.gAddItem("100", "Kostenrechnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignCenter, "", 0);			
			rptHeader.gAddItem("100", "Kostenstelle", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);			
			rptHeader.gAddItem("100", "Kostenträger", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);			
			rptHeader.gAddItem("80", "DATEV-Ktnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);		
			rptHeader.gAddItem("80", "DATEV-Auto", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignCenter, "", 0);		
			return rptHeader;
		}

		//==  wfIRptInterface.RptBody  =====================================
		/// <summary>Datenfüllung des RecordSets mit Sachkontendaten</summary>
		public dorrador.Sys.Data.Recordset grsGetRptBody(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
		{
			dorrador.Sys.Data.Recordset rsDataSource;
			string sClause, sFields, sTables;
			// AccountID breaks ties between equal account numbers, so rows do not change places
			// from one page to the next.
			string sOrder = "tdImpersonalAccounts.AccountNumber, tdImpersonalAccounts.AccountID";
			int lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

			sClause = msGetClause(oClientInfo, sParams);
			// Account type, tax key, VAT position and division are fetched by scalar subselects
			// rather than joins, so an account with no match still appears, with NULL. The 'x'
			// subselects mark accounts whose DirectPosting, InActive or DATEVAutomatic flag is -1.
			sTables = "tdImpersonalAccounts ";

			// Felder

			sFields = "AccountID AS EntityImpersonalAccounts, AccountNumber, AccountDesc, " +
				"(SELECT tdImpersonalAccountTypes.TypeDesc FROM tdImpersonalAccountTypes WHERE " +
				"tdImpersonalAccountTypes.TypeID=tdImpersonalAccounts.AccountType) AS AccTypeName, " +
				"(SELECT tdTaxKeys.TaxKey FROM tdTaxKeys WHERE tdTaxKeys.TaxKey=tdImpersonalAccounts.TaxCode) AS TaxName, CurrUnit, " +
				"(SELECT tdVATDeclarationPos.PosNr FROM tdVATDeclarationPos WHERE tdVATDeclarationPos.PosNr=tdImpersonalAccounts.VATDeclarationPos) AS VATPosText" +
				",(SELECT 'x' FROM tdImpersonalAccounts B WHERE B.AccountID=tdImpersonalAccounts.AccountID AND B.DirectPosting=-1) AS DirektPosting,"+
				"(SELECT tdDivisions.DivisionDesc FROM tdDivisions WHERE tdDivisions.DivisionID=tdImpersonalAccounts.DivisionNr) AS DivisionName," +
				"(SELECT 'x' FROM tdImpersonalAccounts C WHERE C.AccountID=tdImpersonalAccounts.AccountID AND C.InActive=-1 ) AS NotActive";

			//Kostenrechnung
			sFields += ", '' AS CostAccInfo,  tdImpersonalAccounts.CostAcc AS hiddenCostAcc, tdCostCenter.CostCenterDesc, tdCostObjectives.CostObjectiveDesc ";
			// CostAccInfo starts as an empty string column that the loop below fills.
			// hiddenCostAcc carries the raw code that the text is derived from. The left joins
			// keep accounts that have no cost center or cost objective.
			sTables += "LEFT OUTER JOIN tdCostCenter ON tdCostCenter.CostCenterID=tdImpersonalAccounts.CostCenter " +
				"LEFT OUTER JOIN tdCostObjectives ON tdCostObjectives.CostObjectiveID=tdImpersonalAccounts.CostObjective ";
			
			//DATEV
			sFields += ", tdImpersonalAccounts.DATEVAccount, " +
				"(SELECT 'x' FROM tdImpersonalAccounts D WHERE D.AccountID=tdImpersonalAccounts.AccountID AND D.DATEVAutomatic=-1 ) AS DATEVAuto ";
			
			rsDataSource = Sys.Data.DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTables, sClause, "", sOrder, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				

			string[] Ret;

			// Ret is passed by ref so it is translated in place. Its order fixes the mapping in
			// the loop: code 2 maps to Ret[0] "Nein", -1 to Ret[1] "Ja" and 0 to Ret[2] "Nach
			// Kontoart".
			Ret = new string[]{"Nein", "Ja", "Nach Kontoart"};
			Sys.Main.Dictionary.gbTranslateArray(oClientInfo, ref Ret);
			
			while(!rsDataSource.EOF)
			{
				// Only the rows of the fetched page are visited. Any code other than 2, -1 or 0
				// leaves the empty string that the query put in CostAccInfo.
				if(rsDataSource["hiddenCostAcc"].lValue == 2){
					rsDataSource["CostAccInfo"].Value = Ret[0];
				} else if(rsDataSource["hiddenCostAcc"].lValue == -1){
					rsDataSource["CostAccInfo"].Value = Ret[1];
				}else if(rsDataSource["hiddenCostAcc"].lValue == 0){
					rsDataSource["CostAccInfo"].Value = Ret[2];
				}

				rsDataSource.MoveNext();
			}

			return rsDataSource;
		}

		//==  wfIRptInterface.RptCaption  =====================================
		
		public string gsGetRptCaption(Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			// The caption is looked up through Dictionary.gsTranslate for oClientInfo.
			return Sys.Main.Dictionary.gsTranslate(oClientInfo, "Sachkontenliste");
		}

		//==  wfIRptInterface.glRptInfoString  =====================================
		public string gsGetRptInfoString(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{

			return "";

		}

		/// <summary>
		/// Holt die gesamte SQL-Where Clause
		/// </summary>
		private string msGetClause(Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			string sClause = "";
			string strWhere;

			//Filtern nach csParams
			strWhere = "txtImpersonalAccFromExt: tdImpersonalAccounts.AccountNumber >='$1';txtImpersonalAccToExt: " + 
				"tdImpersonalAccounts.AccountNumber <='$1';cboImpersonalAccType: tdImpersonalAccounts.AccountType =$1;" +
				"txtTaxKey: tdImpersonalAccounts.TaxCode =$1;cboCurrency: tdImpersonalAccounts.CurrUnit ='$1';" +
				"txtVATDeclarationPos: tdImpersonalAccounts.VATDeclarationPos ='$1';cboDivision: tdImpersonalAccounts.DivisionNr =$1;";

			// Each strWhere entry is a parameter name, a colon and an SQL fragment with a $1
			// placeholder, and entries are separated by semicolons. The string is passed together
			// with sParams to gsBuildClauseFromXML. Unlike the customer list, no entity permission
			// clause is added here.
			sClause = Sys.Data.DataTools.gsClauseAnd(sClause, Sys.Xml.XmlFunctions.gsBuildClauseFromXML(strWhere, sParams));

			int lShowInActive = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboShowInActive", ""));
		
			// A value of 1 keeps only active accounts (InActive=0) and 2 keeps only inactive ones
			// (-1). Any other value adds no condition.
			switch(lShowInActive)
			{
				case 1:
					sClause = sClause.gsClauseAnd("tdImpersonalAccounts.InActive=0");
					break;
				case 2:
					sClause = sClause.gsClauseAnd("tdImpersonalAccounts.InActive=-1");
					break;
			}		

			return sClause;
		}
	}
}
