/*
 * Produces a cost center journal report through the report interface, with a detail view of
 * individual cost accounting journal lines or a compact view that totals them per account. Every
 * part of the report reads its options from the same XML parameter string. The header, body, page
 * count and footers all use the filter from msGetClause, so they cover the same rows. The header
 * sets the column layout, and the body, group footer and grand total footer add cells to match it.
 * The header also stores a report name variant in the session cache.
 */
using System;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using static dorrador.Sys.Main.PublicEnums;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Reporting.CostAccounting {
    /// <summary>
    /// The report engine calls these interface methods, passing in the client context and the
    /// parameter XML, and this class keeps no state between calls.
    /// </summary>
    public class CostCenterJournalMult : IRptInterface {
        /// <summary>
        /// Liefert Berichtsüberschrift und evtl. Einschränkungen
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <returns></returns>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams) {
            int plngCostCenterFrom;
            // An empty cost center number means that end of the range is open, so the lowest
            // existing cost center number is looked up below instead.
            string psCostCenterFromExt = XmlFunctions.gsGetXMLText(sParams, "txtCostCenterFromExt", "");
            if (psCostCenterFromExt.Length > 0) {
                // The typed number is quoted by gsStr2Sql before it is used in the SQL condition,
                // and the ID defaults to 0 when no cost center has that number.
                plngCostCenterFrom = DataMethods.glGetDBValue(oClientInfo, "CostCenterID", "tdCostCenter", "CostCenterNumber=" + DataTools.gsStr2Sql(psCostCenterFromExt), 0, wfEnumDataSources.wfDataSourceData);
            } else {
                // With no lower bound the caption shows the lowest cost center number in the
                // table, which matches the unfiltered query that msGetClause builds.
                plngCostCenterFrom = DataMethods.glGetDBValue(oClientInfo, "CostCenterID", "tdCostCenter", "CostCenterNumber= (select MIN(CostCenterNumber)  from tdCostCenter)", 0, wfEnumDataSources.wfDataSourceData);
            }
            int plngCostCenterTo;
            string psCostCenterToExt = XmlFunctions.gsGetXMLText(sParams, "txtCostCenterToExt", "");
            if (psCostCenterToExt.Length > 0) {
                plngCostCenterTo = DataMethods.glGetDBValue(oClientInfo, "CostCenterID", "tdCostCenter", "CostCenterNumber=" + DataTools.gsStr2Sql(psCostCenterToExt), 0, wfEnumDataSources.wfDataSourceData);
            } else {
                // With no upper bound the highest cost center number is used in the same way.
                plngCostCenterTo = DataMethods.glGetDBValue(oClientInfo, "CostCenterID", "tdCostCenter", "CostCenterNumber= (select MAX(CostCenterNumber)  from tdCostCenter)", 0, wfEnumDataSources.wfDataSourceData);
            }
            const string cEntity = "CostCenter";
            // Both ends use the wfDescBoth description of the cost center, placed around the
            // translated words for "from" and "to".
            string psCaption = Dictionary.gsTranslate(oClientInfo, "Kostenstellenjournale von") + " " + 
                               Entities.gsGetEntityDesc(oClientInfo, cEntity, plngCostCenterFrom, wfEnumEntityDescType.wfDescBoth) + " " + 
                               Dictionary.gsTranslate(oClientInfo, "bis") + " " + 
                               Entities.gsGetEntityDesc(oClientInfo, cEntity, plngCostCenterTo, wfEnumEntityDescType.wfDescBoth);
            return psCaption;
        }

        /// <summary>
        /// Liefert eine Infostring zu bestimmten Stellen
        /// z.B. Gruppenstrings
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <param name="nInfoString"></param>
        /// <returns></returns>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString) {
            // Initialisierung
            string psInfoString = String.Empty;
            // Only the group title is handled here, and every other requested info string comes
            // back empty.
            switch (nInfoString) {
                case wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle:
                    // Gruppenstring für Gruppenkopf nach Kostenstelle
                    int pnCostCenterID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", ""));
                    // Kostenstelle
                    psInfoString = psInfoString + " " + Dictionary.gsTranslate(oClientInfo, "Kostenstelle:") + " " + Entities.gsGetEntityDesc(oClientInfo, "CostCenter", pnCostCenterID, wfEnumEntityDescType.wfDescBoth);
                    // This checkbox is compared with "-1", while the other checkboxes in this
                    // class only count as set when their value is not empty.
                    if (XmlFunctions.gsGetXMLText(sParams, "chkNewPage", "") == "-1") {
                        // The $PageBreak$ marker goes at the very start of the title, ahead of the
                        // text.
                        psInfoString = "$PageBreak$" + psInfoString;
                    }
                    break;
            }
            return psInfoString;
        }


        /// <summary>
        /// Liefert die Struktur für den Berichtsheader
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <returns></returns>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams) {
            // The currency columns depend only on chkCurr having some non-empty value.
            bool pbDisplayCurrencyAmounts = XmlFunctions.gsGetXMLText(sParams, "chkCurr", "").bIsNotNullOrEmpty();
            clsRptHeader poRptHeader = new clsRptHeader();
            // sDetailType is built from the REPORT parameter plus suffixes and is saved at the end
            // of this method.
            string sDetailType = XmlFunctions.gsGetXMLText(sParams, "REPORT" , "");
            string sView = XmlFunctions.gsGetXMLText(sParams, "cboView", "");
            // The compact view leaves out the five booking-level columns, because its rows are
            // totals per account, not single bookings.
            if ( sView == "Compact") {
                sDetailType += "Compact";
            } else {
                sDetailType += "Detail";
                poRptHeader.gAddItem("70", "Buchungsdatum", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
                poRptHeader.gAddItem("90", "Belegnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
                poRptHeader.gAddItem("90", "Buchungsnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512);
                poRptHeader.gAddItem("70", "Belegdatum", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
                poRptHeader.gAddItem("150", "Buchungstext", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            }
            // These five columns appear in both views, so the detail view has ten base columns and
            // the compact view has five.
            poRptHeader.gAddItem("80", "Konto", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            poRptHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            poRptHeader.gAddItem("60", "Soll", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 4);
            poRptHeader.gAddItem("60", "Haben", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 4);
            poRptHeader.gAddItem("60", "Differenz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 4);
            // Adding Curr changes the stored name and adds four columns for currency, debit,
            // credit and difference. Both footers add four cells in the same case.
            if (pbDisplayCurrencyAmounts) {
                sDetailType += "Curr";
                poRptHeader.gAddItem("30", "Wkz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
                poRptHeader.gAddItem("60", "Soll", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 4);
                poRptHeader.gAddItem("60", "Haben", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 4);
                poRptHeader.gAddItem("60", "Differenz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 4);
            }
            // Header-Tabelle übersetzen
            poRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");

            // This saves the layout variant in the session. For example, a REPORT value of R with
            // the compact view and currency shown gives RCompactCurr.
            oClientInfo.oSessionCache.gbSetValue("Reporting", "Settings", "Name", sDetailType);

            // Gib Objekt zurück
            return poRptHeader;
        }

        /// <summary>
        /// Liefert den Rumpf des Berichts in ein Recordset
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <param name="lPage"></param>
        /// <returns></returns>
		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage) {
			Recordset poRecordset;
            // Berichtszeilen zur Seite einlesen
			int pnPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
            // The body query includes ORDER BY, so each page is a stable slice of rows that are
            // sorted with the cost center first.
            poRecordset = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, pnPageSize, msGetSQL(oClientInfo, sParams, true));
            return poRecordset;
        }

        /// <summary>
        /// Liefert den Abschluss des Berichts
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <param name="sRepeatParam"></param>
        /// <returns></returns>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam) {
            // sRepeatParam works as a toggle. An empty value builds the grand total footer and
            // sets it to "1", and the next call resets it to "" and returns null, so only one
            // total footer appears.
            bool pbDisplayCurrencyAmounts = XmlFunctions.gsGetXMLText(sParams, "chkCurr", "").bIsNotNullOrEmpty();
            bool blnOneWKZ = false;
            string psCurrUnit = "";
            decimal psSumDebit = 0;
            decimal psSumCredit = 0;
            decimal plngSumDebitInternal = 0;
            decimal plngSumCreditInternal = 0;
            // Nach der Gesamtsumme keine weiteren Seiten
            if (sRepeatParam.bIsNullOrEmpty()) {
                clsRptFooter poRptFooter = new clsRptFooter();
                // The internal-currency totals are always summed. The foreign-currency sums are
                // only added when currency columns are shown, and only those named columns are
                // read later.
                string Summen ="SUM(jc.DebitAmountInternal) AS SumDebitInternal,SUM(jc.CreditAmountInternal) AS SumCreditInternal";
                if (pbDisplayCurrencyAmounts) {
                    Summen += ",SUM(jc.DebitAmount) AS SumDebit,SUM(jc.CreditAmount) AS SumCredit";
                }
               // These joins match the compact view's FROM clause, and the WHERE filter is the
               // same one the body uses, so the totals cover the same journal lines.
               string DataTables = "tdBookingJournalCostAcc jc LEFT JOIN tdBookingJournalPos j ON jc.JournalPosID=j.PosID LEFT JOIN tdImpersonalAccounts i on jc.ImpersonalAccountID=i.AccountID INNER JOIN tdCostCenter cc on jc.CostCenter=cc.CostCenterID ";
               string Clause = msGetClause(oClientInfo,sParams);

                // Because this aggregate has no GROUP BY it returns one row of sums, so the EOF
                // check only guards against an empty recordset.
                Recordset recSum = DataMethods.grsGetDBRecordset(oClientInfo, Summen, DataTables,  Clause, "", "", wfEnumDataSources.wfDataSourceData);
                if (!recSum.EOF)
                {
                    // Both internal totals stay 0 when no sums are read.
                    plngSumDebitInternal = recSum["SumDebitInternal"].cValue;
                    plngSumCreditInternal = recSum["SumCreditInternal"].cValue;                   
                    if (pbDisplayCurrencyAmounts) {
                        psSumDebit = recSum["SumDebit"].cValue;
                        psSumCredit = recSum["SumCredit"].cValue;
                        // This second query groups by jc.CurrUnit, so it returns one row for each
                        // distinct currency among the filtered lines.
                        recSum = DataMethods.grsGetDBRecordset(oClientInfo,"jc.CurrUnit" , DataTables, Clause, "jc.CurrUnit", "" , wfEnumDataSources.wfDataSourceData);
                        // The foreign totals are only shown when exactly one currency appears. For
                        // example, lines in EUR and USD give two rows, and mixed sums would mean
                        // nothing, so four blank cells are used instead.
                        if ( recSum.RecordCount == 1 ) {
                            psCurrUnit = recSum[0].sValue;
                            blnOneWKZ = true;
                        }
                    }
                }

                // Internen Währungscode zum Buchungszeitraum holen
                string psCurrUnitInt = Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);
                // This check must match the header's view check, or the footer cells would no
                // longer sit under the right columns.
                string cboView = XmlFunctions.gsGetXMLText(sParams, "cboView", "");
                if (cboView != "Compact") {
                    // These five blank cells sit under the five detail-only columns.
                    poRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                    poRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                    poRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                    poRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                    poRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                }
                poRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                // The label goes in the Bezeichnung column, right after the blank cell for the
                // account column.
                poRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Summe Total"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                poRptFooter.gAddItem(Currencies.gsCurrFormat(oClientInfo, plngSumDebitInternal, psCurrUnitInt, -1), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                poRptFooter.gAddItem(Currencies.gsCurrFormat(oClientInfo, plngSumCreditInternal, psCurrUnitInt, -1), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                // The difference is debit minus credit. For example, debit 500 and credit 320 give
                // 180, formatted in the internal currency of the current period.
                poRptFooter.gAddItem(Currencies.gsCurrFormat(oClientInfo, plngSumDebitInternal-plngSumCreditInternal, psCurrUnitInt, -1), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                if (pbDisplayCurrencyAmounts) {
                    if (blnOneWKZ) {
                        poRptFooter.gAddItem(psCurrUnit, wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                        poRptFooter.gAddItem(Currencies.gsCurrFormat(oClientInfo, psSumDebit, psCurrUnit, -1), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                        poRptFooter.gAddItem(Currencies.gsCurrFormat(oClientInfo, psSumCredit, psCurrUnit, -1), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                        poRptFooter.gAddItem(Currencies.gsCurrFormat(oClientInfo, psSumDebit-psSumCredit, psCurrUnit, -1), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                    } else {
                        // The blank cells keep the cell count equal to the header's column count
                        // when there is no single currency or no data.
                        poRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                        poRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                        poRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                        poRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                    }
                }
                // Setting this value makes the engine call the method again, and that call takes
                // the else branch.
                sRepeatParam = "1";
                return poRptFooter;
            } else {
                // Clearing the value resets the toggle, so a later run of the report gets its
                // total footer again.
                sRepeatParam = "";
                return null;
            }
        }

        /// <summary>
        /// Liefent die Gesamtanzahl der Seiten
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <param name="sInfoText"></param>
        /// <returns></returns>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText) {
            int lngRetVal;
            // The unordered SQL is wrapped as a derived table named list, and the number of its
            // rows is counted. In the compact view that is the number of grouped rows, not the
            // number of journal lines.
            int lngCount = DataMethods.glGetDBCount(oClientInfo, "(" + msGetSQL(oClientInfo, sParams, false) + ") as list", "", "*", wfEnumDataSources.wfDataSourceData);
            if (lngCount > 0) {
                // Größe der Seitenausschnitte einholen
                int lngPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
                // This is ceiling division without floating point. With 100 rows and a page size
                // of 50, (99/50)+1 gives 2, and 101 rows give 3.
                lngRetVal = ((lngCount - 1) / lngPageSize) + 1;
            } else {
                // With no rows the page count is 0 rather than 1.
                lngRetVal = 0;
            }
            return lngRetVal;
        }
        #region "Methoden zum Anlegen der SQL-Strings"
        /// <summary>
        /// Builds the full statement from the helper methods and adds each optional clause only
        /// when its text is not empty. Every helper reads the parameters again on each call.
        /// bWithOrder is false for the page count, where sorting does not affect the count.
        /// </summary>
        private string msGetSQL(ClientInfo oClientInfo, string sParams, bool bWithOrder) {
            return "SELECT " + msGetSqlColumns(oClientInfo, sParams) + " FROM " + msGetSqlTable(oClientInfo, sParams) + (msGetSqlClause(oClientInfo, sParams).Length > 0 ? (" WHERE " + msGetSqlClause(oClientInfo, sParams)) : "") + (msGetSqlGroupBy(oClientInfo, sParams).Length > 0 ? (" GROUP BY " + msGetSqlGroupBy(oClientInfo, sParams)) : "") + (bWithOrder && msGetSqlOrder(oClientInfo, sParams).Length > 0 ? (" ORDER BY " + msGetSqlOrder(oClientInfo, sParams)) : "");
        }

        /// <summary>
        /// The selected columns must line up with the header columns that goGetRptHeader sets for
        /// the same view and chkCurr value.
        /// </summary>
        private string msGetSqlColumns(ClientInfo oClientInfo, string sParams) {
            bool pbDisplayCurrencyAmounts = XmlFunctions.gsGetXMLText(sParams, "chkCurr", "").bIsNotNullOrEmpty();
            string psSelect = "";
            string cboView = XmlFunctions.gsGetXMLText(sParams, "cboView", "");
            if (cboView == "Compact") {
                // This SQL leaves the balance columns blank with ''. In the compact view the sums
                // rely on msGetSqlGroupBy grouping by account and cost center.
                psSelect = "cc.CostCenterID AS rptGroupValue , i.AccountID AS EntityImpersonalAccounts,i.AccountNumber , AccountDesc, SUM(jc.DebitAmountInternal) AS SumDebitAmountInternal, SUM(jc.CreditAmountInternal) AS SumCreditAmountInternal ,'' AS SumSaldoInternal";
                
                if (pbDisplayCurrencyAmounts) {
                    // jc.CurrUnit is selected without an aggregate, which is allowed because
                    // msGetSqlGroupBy adds it to the GROUP BY in this same case.
                    psSelect += ", jc.CurrUnit, SUM(jc.DebitAmount) AS SumDebitAmount, SUM(jc.CreditAmount) AS SumCreditAmount,'' AS SumSaldo";
                }
            } else {
                // BookingNumber takes the journal session position and falls back to the cost
                // booking position. BookingText joins the session text and the split text, and if
                // no session position is joined that expression is null and the cost booking text
                // is used instead.
                psSelect = " cc.CostCenterID AS rptGroupValue ,jc.BookingDate, j.DocumentNumber,coalesce(j.SessionPosID,csp.PosID) as BookingNumber,csp.PosID AS EntityCostBookingSessionPos, j.DocumentDate, j.SessionPosID AS EntityBookingSessionPos,coalesce(sp.BookingText + ' ' + ISNULL(s.SplitBookingText,''),csp.BookingText) AS BookingText,i.AccountID AS EntityImpersonalAccounts,i.AccountNumber , i.AccountDesc, jc.DebitAmountInternal, jc.CreditAmountInternal,'' AS SaldoInternal";
                if (pbDisplayCurrencyAmounts) {
                    psSelect += ",jc.CurrUnit, jc.DebitAmount, jc.CreditAmount,'' AS Saldo";
                }
            }
            return psSelect;
        }


		private string msGetSqlTable(ClientInfo oClientInfo, string sParams) {
			string psTable = "";
			string cboView = XmlFunctions.gsGetXMLText(sParams, "cboView", "");
			if (cboView == "Compact") {
        	    // The compact view only needs the account and cost center, so the joins for
        	    // session, split and cost booking positions are left out.
        	    psTable = "tdBookingJournalCostAcc jc  LEFT JOIN tdBookingJournalPos j ON jc.JournalPosID=j.PosID LEFT JOIN tdImpersonalAccounts i on jc.ImpersonalAccountID=i.AccountID INNER JOIN tdCostCenter cc on jc.CostCenter=cc.CostCenterID ";
        	} else {
        	    // The split and session position joins only match when the line has no cost
        	    // session position and a positive journal position. The cost booking position
        	    // matches either through CostSessionPosID or, for lines with a ReferenceMainPosID,
        	    // through SessionPosID.
        	    psTable = "tdBookingJournalCostAcc jc  LEFT JOIN tdBookingJournalPos j ON jc.JournalPosID=j.PosID LEFT JOIN tdImpersonalAccounts i on jc.ImpersonalAccountID=i.AccountID LEFT JOIN tdBookingSessionPosSplit s ON jc.SessionPosSplitID=s.SplitPosID AND (jc.CostSessionPosID IS NULL AND jc.JournalPosID>0) LEFT JOIN tdBookingSessionPos sp ON jc.SessionPosID=sp.PosID AND (jc.CostSessionPosID IS NULL AND jc.JournalPosID>0) INNER JOIN tdCostCenter cc on jc.CostCenter=cc.CostCenterID LEFT JOIN tdCostBookingSessionPos csp ON jc.CostSessionPosID=csp.PosID OR (jc.ReferenceMainPosID IS NOT NULL AND jc.SessionPosID=csp.PosID)";
        	}
			return psTable;
		}

        /// <summary>
        /// The body, the page count and both footers all filter through msGetClause, so they cover
        /// the same rows.
        /// </summary>
        private string msGetSqlClause(ClientInfo oClientInfo, string sParams) {
            return msGetClause(oClientInfo, sParams);
        }

		/// <summary>
		/// Only the compact view aggregates rows, so the detail view gets no GROUP BY.
		/// </summary>
		private string msGetSqlGroupBy(ClientInfo oClientInfo, string sParams) {
			string psGroupBy = "";
			string cboView = XmlFunctions.gsGetXMLText(sParams, "cboView", "");
			if (cboView == "Compact") {
    				// CostCenterNumber is grouped even though it is not selected, because the
    				// compact ORDER BY sorts by it.
    				psGroupBy = "AccountNumber, AccountDesc, i.AccountID, cc.CostCenterID, CostCenterNumber";
				bool pbDisplayCurrencyAmounts = XmlFunctions.gsGetXMLText(sParams, "chkCurr", "").bIsNotNullOrEmpty();
				// With currency shown, each account gets one row per currency, so amounts in
				// different currencies are never summed together.
				if(pbDisplayCurrencyAmounts){psGroupBy +=", jc.CurrUnit";}
			}
			return psGroupBy;
		}

		/// <summary>
		/// Both views sort by CostCenterNumber first, which keeps the rows of each cost center
		/// together for the group header and footer.
		/// </summary>
		private string msGetSqlOrder(ClientInfo oClientInfo, string sParams) {
			string psOrder = string.Empty;
			string cboView = XmlFunctions.gsGetXMLText(sParams, "cboView", "");
			if (cboView == "Compact") {
				psOrder += "CostCenterNumber, i.AccountNumber ";
			} else {
				// cboSorting is put into the ORDER BY as raw text, so it is checked character by
				// character first.
				string psSorting = XmlFunctions.gsGetXMLText(sParams, "cboSorting", "");
				foreach (char pcChar in psSorting) {
					// A single character that is not a letter, digit, period, comma, underscore or
					// space drops the whole sort text. For example, "i.AccountNumber,
					// jc.BookingDate" is kept and "x;y" is dropped.
					if (!(char.IsLetterOrDigit(pcChar) || pcChar == '.' || pcChar == ',' || pcChar == '_' || pcChar == ' ')) { psSorting = ""; break; }
				}
				// A sort text that is only spaces adds nothing after CostCenterNumber.
				psOrder += "CostCenterNumber" + (psSorting.Trim().Length > 0 ? ", " + psSorting : "");
			}
			return psOrder;
		}
        #endregion

        /// <summary>
        /// Gruppenfußzeile
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <param name="vntGroupValue"></param>
        /// <returns></returns>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue) {
            // Builds the totals row for one cost center. The engine gives the group value, which
            // is turned into a cost center ID and added to the shared filter.
            clsRptFooter poRptFooter = new clsRptFooter();
            bool pbDisplayCurrencyAmounts;
            bool blnOneWKZ = false;
            string psCurrUnit = "";
            string psCurrUnitInt = "";
            decimal psSumDebit = 0;
            decimal psSumCredit = 0;
            decimal plngSumDebitInternal = 0;
            decimal plngSumCreditInternal = 0;
            // vntGroupValue comes from the rptGroupValue column, which holds cc.CostCenterID in
            // both views.
            int pnCostCenterID = DataTypeFunctions.glCInt(vntGroupValue);

            pbDisplayCurrencyAmounts = XmlFunctions.gsGetXMLText(sParams, "chkCurr", "").bIsNotNullOrEmpty();
            
              string Summen ="SUM(jc.DebitAmountInternal) AS SumDebitInternal, SUM(jc.CreditAmountInternal) AS SumCreditInternal";
              if (pbDisplayCurrencyAmounts)
               {
                Summen += ",SUM(jc.DebitAmount) AS SumDebit, SUM(jc.CreditAmount) AS SumCredit";
               }
             // These are the same joins the grand total footer uses, so the sum of all group
             // footers matches the grand total.
             string DataTables = "tdBookingJournalCostAcc jc  LEFT JOIN tdBookingJournalPos j ON jc.JournalPosID=j.PosID LEFT JOIN tdImpersonalAccounts i on jc.ImpersonalAccountID=i.AccountID INNER JOIN tdCostCenter cc on jc.CostCenter=cc.CostCenterID ";
              string lsClause = msGetClause(oClientInfo, sParams);
               // Adding the cost center ID to the report filter limits the sums to this group.
               lsClause = DataTools.gsClauseAnd(lsClause, "cc.CostCenterID =" + pnCostCenterID );
             Recordset recSum = DataMethods.grsGetDBRecordset(oClientInfo, Summen, DataTables,  lsClause, "", "", wfEnumDataSources.wfDataSourceData);

            if (!recSum.EOF)
            {
                plngSumDebitInternal = recSum["SumDebitInternal"].cValue;
                plngSumCreditInternal = recSum["SumCreditInternal"].cValue;                   

                if (pbDisplayCurrencyAmounts)
                {
                    psSumDebit = recSum["SumDebit"].cValue;
                    psSumCredit = recSum["SumCredit"].cValue;
                    // As in the grand total, a single CurrUnit row means one currency, and only
                    // then are the foreign-currency totals shown.
                    recSum = DataMethods.grsGetDBRecordset(oClientInfo,"jc.CurrUnit" , DataTables, lsClause, "jc.CurrUnit", "" , wfEnumDataSources.wfDataSourceData);
                    if ( recSum.RecordCount == 1 ) {
                        psCurrUnit = recSum[0].sValue;
                        blnOneWKZ = true;
                    }
                }
            }

            // Internen Währungscode zum Buchungszeitraum holen
            psCurrUnitInt = Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);
            string cboView = XmlFunctions.gsGetXMLText(sParams, "cboView", "");
            // This is the cost center description, put after the translated blank text and a
            // space.
            string psNameGroup = Dictionary.gsTranslate(oClientInfo, " ") + " " + Entities.gsGetEntityDesc(oClientInfo, "CostCenter", pnCostCenterID, wfEnumEntityDescType.wfDescBoth);
            // Follows the header layout, giving five blank cells in the detail view only.
            if (cboView != "Compact") {
                poRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                poRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                poRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                poRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                poRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
            }
            poRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
            // "Summe" and the group name are joined first, and the whole string is then passed to
            // the translation.
            poRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Summe" + psNameGroup), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
            poRptFooter.gAddItem(Currencies.gsCurrFormat(oClientInfo, plngSumDebitInternal, psCurrUnitInt, -1), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
            poRptFooter.gAddItem(Currencies.gsCurrFormat(oClientInfo, plngSumCreditInternal, psCurrUnitInt, -1), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
            // The difference is computed the same way as in the grand total, debit minus credit in
            // the internal currency.
            poRptFooter.gAddItem(Currencies.gsCurrFormat(oClientInfo, plngSumDebitInternal-plngSumCreditInternal, psCurrUnitInt, -1), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
            if (pbDisplayCurrencyAmounts) {
                if (blnOneWKZ) {
                    poRptFooter.gAddItem(psCurrUnit, wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                    poRptFooter.gAddItem(Currencies.gsCurrFormat(oClientInfo, psSumDebit, psCurrUnit, -1), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                    poRptFooter.gAddItem(Currencies.gsCurrFormat(oClientInfo, psSumCredit, psCurrUnit, -1), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                    poRptFooter.gAddItem(Currencies.gsCurrFormat(oClientInfo, psSumDebit-psSumCredit, psCurrUnit, -1), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                } else {
                    poRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                    poRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                    poRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                    poRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                }
            }
            // Unlike the grand total, this method needs no repeat toggle and builds a new footer
            // on every call.
            return poRptFooter;
        }
        /// <summary>
        /// Builds the WHERE text shared by every query in the report. With no parameters the only
        /// condition is the division filter, unless chkAllDivisions is set, and then the result is
        /// empty and msGetSQL adds no WHERE.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams) {
            // gsClauseAnd adds each condition to this text one after another.
            string psClause = String.Empty;

            string psCostCenterFromExt = XmlFunctions.gsGetXMLText(sParams, "txtCostCenterFromExt", "");
            string psCostCenterToExt = XmlFunctions.gsGetXMLText(sParams, "txtCostCenterToExt", "");

            // The cost center range compares quoted number strings, so the order follows the
            // database's string comparison.
            if (psCostCenterFromExt.Length > 0) {
                psClause = DataTools.gsClauseAnd(psClause, "cc.CostCenterNumber>=" + DataTools.gsStr2Sql(psCostCenterFromExt));
            }
            if (psCostCenterToExt.Length > 0) {
                psClause = DataTools.gsClauseAnd(psClause, "cc.CostCenterNumber<=" + DataTools.gsStr2Sql(psCostCenterToExt));
            }
            //User-Defines Kontonummer
            string psFromExt = XmlFunctions.gsGetXMLText(sParams, "txtImpersonalAccountFromExt", ""); 
            string psToExt = XmlFunctions.gsGetXMLText(sParams, "txtImpersonalAccountToExt", "");
            // Each end of the account number range is only applied when it is given, so one end
            // can stay open.
            if ( psFromExt.bIsNotNullOrEmpty() ) {
                psClause = DataTools.gsClauseAnd(psClause, "i.AccountNumber >=" + psFromExt.gs2Sql());
            }
            if ( psToExt.bIsNotNullOrEmpty() ) {
                psClause = DataTools.gsClauseAnd(psClause, "i.AccountNumber <=" + psToExt.gs2Sql());
            }
            string psDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", "");
            // A date that cannot be parsed is ignored, so it does not break the filter.
            if (DataTypeFunctions.IsDate(psDateFrom)) {
                psClause = DataTools.gsClauseAnd(psClause, "jc.BookingDate>=" + DataTools.gsDate2Sql(psDateFrom));
            }
            string psDateTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo", "");
            if (DataTypeFunctions.IsDate(psDateTo)) {
                psClause = DataTools.gsClauseAnd(psClause, "jc.BookingDate<=" + DataTools.gsDate2Sql(psDateTo));
            }
            // When the box is not set, the report only covers the client's current division.
            if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty()) {
                psClause = DataTools.gsClauseAnd(psClause, "jc.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);
            }
            // Kostenstellengruppen
            string psCostCenterGroup = XmlFunctions.gsGetXMLText(sParams, "cboCostCenterGroup", "");
            // The group name is quoted once here and used in both the exact and the subgroup
            // condition.
            if (psCostCenterGroup.bIsNotNullOrEmpty()) {
                // Filter eingestellt
                psCostCenterGroup = psCostCenterGroup.gs2Sql();
                // With chkSubGroups not set, only cost centers assigned directly to the group
                // match.
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty()) {
                    psClause = DataTools.gsClauseAnd(psClause, "cc.CostCenterGroup=" + psCostCenterGroup);
                } else {
                    // inkl. Untergruppen
                    string psParentGroup = DataMethods.gsGetDBValue(oClientInfo, "CostCenterGroupTree", "tdCostCenterGroups", "CostCenterGroupName=" + psCostCenterGroup, "", wfEnumDataSources.wfDataSourceData);
                    // Groups whose tree path starts with the selected group's path match, so the
                    // prefix covers the group and all groups below it. An empty path falls back to
                    // the exact match.
                    if (psParentGroup.bIsNotNullOrEmpty()) {
                        psClause = DataTools.gsClauseAnd(psClause, "cc.CostCenterGroup IN (SELECT CostCenterGroupName FROM tdCostCenterGroups WHERE CostCenterGroupTree LIKE " + (psParentGroup + "%").gs2Sql() + ")");
                    } else
                        psClause = DataTools.gsClauseAnd(psClause, "cc.CostCenterGroup=" + psCostCenterGroup);
                }
            }
            //Kontoarten
            int lngCostTypeID = XmlFunctions.glGetXMLTextValue(sParams, "txtAccountingCostType", 0);
            // A cost type ID of 0 means no cost type filter. Otherwise the journal account must be
            // listed for that cost type in tdAccountingCostTypeAccounts.
            if (lngCostTypeID != 0) {
                psClause = psClause.gsClauseAnd("exists(select 1 from tdAccountingCostTypeAccounts a where a.AccountID=jc.ImpersonalAccountID and a.CostTypeID=" + lngCostTypeID + ")");
            }

            return psClause;
        }
    }
}
