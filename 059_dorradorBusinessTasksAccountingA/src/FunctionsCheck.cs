/*
 * Closes a fiscal year after a series of checks, and stores the result of each check as a
 * requirement row under the year's tdYearsClosed entry. gbFiscalYearClose runs
 * gbFiscalYearValidToClose and, only if that passes, mbSetYearClosed sets the year's IsClosed
 * flag. Validation first walks the earlier years in ascending order. It closes those without
 * journal bookings automatically and stops at the first open year that has bookings. It then
 * refuses a year that is already closed and runs the period, balance, carry-booking and print
 * checks. Each check records its outcome through gbSetCheckMessage, and errors go to oErrors; a
 * year is taken as Period/1000, so 2023005 belongs to 2023.
 */
using System;
using System.Collections.Generic;

using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;

using PublicEnums = dorrador.Sys.Data.PublicEnums;
namespace dorrador.BusinessTasks.Accounting.AccountingYearClose
{
	/// <summary>
	/// Holds only static functions and keeps no state between calls; all state lives in the
	/// database tables it reads and writes.
	/// </summary>
	public class FunctionsCheck
	{

		#region Public Functions


		/// <summary>
		/// Abschluss eines Geschäftsjahres
		/// </summary>
		/// <param name="oclientinfo"></param>
		/// <param name="lFiscalYear"></param>
		/// <returns></returns>
		public static bool gbFiscalYearClose(ClientInfo oclientinfo, int lFiscalYear)
		{
			// Validation has side effects even when it returns false: it may close earlier years
			// and it writes requirement rows for this year.
			if (!gbFiscalYearValidToClose(oclientinfo, lFiscalYear)) return false;
			// IsClosed is set only after every validation step has passed.
			if (!mbSetYearClosed(oclientinfo, lFiscalYear)) return false;
			return true;
		}


		/// <summary>
		/// Test ob das Jahr abgeschlossen werden kann.
		/// </summary>
		/// <param name="oclientinfo"></param>
		/// <param name="lFiscalYear"></param>
		/// <returns></returns>
		public static bool gbFiscalYearValidToClose(ClientInfo oclientinfo, int lFiscalYear)
		{
			Recordset rsFiscalYearst;
			int lFiscalYeart;
			bool bIsClosedt;
			string sMsgt;


			// Results are collected in bCheck so that all four checks run and each one records its
			// requirement row, even after an earlier check fails.
			bool bCheck = true;

			// alle vorhaltenden Geschäftsjahre die noch offen sind werden zuerst geprüft
			rsFiscalYearst = mrsGetFiscalYears(oclientinfo, false, lFiscalYear);
			// The recordset holds every year before lFiscalYear, open and closed alike (bOnlyOpen
			// is false), in ascending order, so older years are handled first.
			while (!rsFiscalYearst.EOF)
			{
				lFiscalYeart = rsFiscalYearst["FiscalYear"].lValue;
				bIsClosedt = rsFiscalYearst["IsClosed"].bValue;
				
				if (!bIsClosedt)
				{
					// An open earlier year that has bookings must be closed on its own first. The
					// loop stops here, but earlier years this loop has already closed stay closed.
					if (mbYearHasToClose(oclientinfo, lFiscalYeart))
					{
						sMsgt = Dictionary.gsTranslate(oclientinfo, "Dieses Geschäftsjahr kann nicht abgeschlossen werden, da das Jahr $1$ nicht abgeschlossen wurde.");
						sMsgt = StringFunctions.Replace(sMsgt, "$1$", lFiscalYeart, true);
						oclientinfo.oErrors.bAdd(sMsgt);
						return false;
					}

					// A year without bookings is closed automatically: its open regular periods
					// are closed, NoBooking is recorded, and then IsClosed is set. For example,
					// closing 2024 with an empty, open 2023 closes 2023 on the way.
					if(!mbAutoCloseYear(oclientinfo, lFiscalYeart)) return false;
					if (!mbSetYearClosed(oclientinfo, lFiscalYeart)) return false;
				}
				
				rsFiscalYearst.MoveNext();
			}


			// Ist das angeforderte Jahr abgeschlossen ?
			rsFiscalYearst = DataMethods.grsGetDBRecordset(oclientinfo, "IsClosed,DateClosed,UserClosed,Username", "tdYearsClosed left join tsDatabaseusers on tsDatabaseusers.UserInitials = tdYearsClosed.UserClosed", "YearNumber=" + lFiscalYear, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			// With no tdYearsClosed row the year was never touched, so validation goes on; only a
			// row with IsClosed set stops it here.
			if (!rsFiscalYearst.EOF)
			{
				if (rsFiscalYearst["IsClosed"].bValue)
				{
					sMsgt = Dictionary.gsTranslate(oclientinfo, "Dieses Geschäftsjahr wurde schon am $1$ von '$2$' abgeschlossen.");
					// DateClosed and UserClosed hold the values written when the row was inserted,
					// either by gbSetCheckMessage or by mbSetYearClosed. The update path in
					// mbSetYearClosed leaves them as they are.
					sMsgt = StringFunctions.Replace(sMsgt, "$1$", DataTypeFunctions.gsCStr(rsFiscalYearst["DateClosed"].dtValue), true);
					sMsgt = StringFunctions.Replace(sMsgt, "$2$", rsFiscalYearst["UserName"].sValue, true);
					oclientinfo.oErrors.bAdd(sMsgt);
					return false;
				}
			}

			// alle Perioden abgeschlossen?
			if (!mbCheckPeriods(oclientinfo, lFiscalYear)) bCheck = false;

			// Bilanz ausgeglichen?
			if (!mbCheckBalance(oclientinfo, lFiscalYear)) bCheck = false;

			// Saldovortragsbuchungen erstellt?
			if (!mbCheckBookings(oclientinfo, lFiscalYear)) bCheck = false;

			// Journal- und Kontenblätter drucken (wenn kein Archiv)?
			if (!mbCheckPrintReports(oclientinfo, lFiscalYear)) bCheck = false;

			if (!bCheck) return false;

			return true;
		}



		/// <summary>
		/// Records one requirement result for a year. It first makes sure the year has a
		/// tdYearsClosed row, then replaces any row for the same year and key with a fresh one.
		/// Returns false if the insert affects no rows or an exception is thrown.
		/// </summary>
		public static bool gbSetCheckMessage(ClientInfo oClientInfo, int lFiscalYear, string sRequirementKey, string sCheckMessage, bool bIsChecked)
		{
			string sSQLt;
			string sMsgt;
			int lYearCloseIDt;
			int lCheckOrderText = 0;

			try
			{
				// Prüfen ob schon ein Jahr ist
				lYearCloseIDt = DataMethods.glGetDBValue(oClientInfo, "YearCloseID", "tdYearsClosed", "YearNumber=" + lFiscalYear, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

				// Zero means the year has no row yet. It is inserted with IsClosed 0, which gives
				// the requirement rows a YearCloseID to hang on and lets later checks find a
				// non-zero id.
				if (lYearCloseIDt == 0)
				{
					lYearCloseIDt = RecordID.glGetNextRecordID(oClientInfo, "tdYearsClosed");
					sSQLt = "INSERT tdYearsClosed(YearCloseID,YearNumber,IsClosed,UserClosed,DateClosed) VALUES($1$,$2$,$3$,$4$,$5$)";
					sSQLt = StringFunctions.Replace(sSQLt, "$1$", lYearCloseIDt, true);
					sSQLt = StringFunctions.Replace(sSQLt, "$2$", lFiscalYear, true);
					sSQLt = StringFunctions.Replace(sSQLt, "$3$", 0, true);
					sSQLt = StringFunctions.Replace(sSQLt, "$4$", DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), true);
					sSQLt = StringFunctions.Replace(sSQLt, "$5$", DataTools.gsDate2Sql(DateTime.Now), true);
					try
					{
						// Zero affected rows returns false without adding an error message.
						if (DataMethods2.glDBExecute(oClientInfo, sSQLt) == 0) return false;
					}
					catch (Exception e)
					{
						sMsgt = Dictionary.gsTranslate(oClientInfo, "Fehler beim Abschluss des Geschäftsjahres $1$.") + StringFunctions.vbCrLf() + e.Message;
						sMsgt = StringFunctions.Replace(sMsgt, "$1$", lFiscalYear, true);
						oClientInfo.oErrors.bAdd(sMsgt);
						return false;
					}
				}

				// CheckOrder sets the display order of the requirements, for example CheckBalance
				// gives 20. An unknown key keeps 0, the same as NoBooking.
				switch (sRequirementKey)
				{
					case "NoBooking":
						lCheckOrderText = 0;
						break;
					case "CheckPeriods":
						lCheckOrderText = 10;
						break;
					case "CheckBalance":
						lCheckOrderText = 20;
						break;
					case "CheckBookings":
						lCheckOrderText = 30;
						break;
					case "CheckJournals":
						lCheckOrderText = 40;
						break;
					case "CheckAccounts":
						lCheckOrderText = 50;
						break;
				}

				// Deleting first means a re-run of a check replaces its row instead of adding a
				// second one with the same key.
				DataMethods2.glDBDelete(oClientInfo, "tdYearsClosedRequirements", "YearCloseID=" + lYearCloseIDt + " AND RequirementKey=" + DataTools.gsStr2Sql(sRequirementKey));
				sSQLt = "INSERT tdYearsClosedRequirements(YearCloseID,RequirementKey,UserChecked,CheckedDate,IsChecked,CheckOrder) VALUES($1$,$2$,$3$,$4$,$5$,$6$)";
				sSQLt = StringFunctions.Replace(sSQLt, "$1$", lYearCloseIDt, true);
				sSQLt = StringFunctions.Replace(sSQLt, "$2$", DataTools.gsStr2Sql(sRequirementKey), true);
				// An unchecked row gets an empty user and the null date, so only passed checks
				// show who checked them and when.
				if (!bIsChecked)
				{
					sSQLt = StringFunctions.Replace(sSQLt, "$3$", DataTools.gsStr2Sql(""), true);
					sSQLt = StringFunctions.Replace(sSQLt, "$4$", DataTools.gsDate2Sql(DataTypeFunctions.dtNull), true);
				}
				else
				{
					sSQLt = StringFunctions.Replace(sSQLt, "$3$", DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), true);
					sSQLt = StringFunctions.Replace(sSQLt, "$4$", DataTools.gsDate2Sql(DateTime.Now), true);
				}
				sSQLt = StringFunctions.Replace(sSQLt, "$5$", DataTypeFunctions.glCInt(bIsChecked), true);
				sSQLt = StringFunctions.Replace(sSQLt, "$6$", lCheckOrderText, true);
				if (DataMethods2.glDBExecute(oClientInfo, sSQLt) == 0) return false;

				// The message is written as a memo in a separate update, and only when it is
				// non-empty; with an empty message the new row's CheckMessage is left unset.
				if (sCheckMessage.bIsNotNullOrEmpty())
				    DataMethods2.gbUpdateMemo(oClientInfo, "tdYearsClosedRequirements", "CheckMessage", sCheckMessage, "YearCloseID=" + lYearCloseIDt + " AND RequirementKey=" + DataTools.gsStr2Sql(sRequirementKey));

				return true;
			}
			catch (Exception e)
			{
				// Exceptions from the lookup, the delete or the insert are reported with their raw
				// message only.
				oClientInfo.oErrors.bAdd(e.Message);
				return false;
			}
		}




		#endregion


		#region Private Functions

		/// <summary>
		/// Passes when every period of the year except year-end periods is closed. For 2023 the
		/// range is Period 2023001 to 2023998. Only the first open period found is recorded in an
		/// unchecked message. On a pass, CheckPeriods is stored as checked with no message, and a
		/// year with no periods passes.
		/// </summary>
		private static bool mbCheckPeriods(ClientInfo oclientinfo, int lFiscalYear)
		{
			Recordset rsPeriodst = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdPeriods", "Period > " + lFiscalYear + "000 AND Period < " + lFiscalYear + "999", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			string sMsgt;

			while (!rsPeriodst.EOF)
			{
				if (!rsPeriodst["PeriodClosed"].bValue && !rsPeriodst["YearEndPeriod"].bValue)
				{
					sMsgt = Dictionary.gsTranslate(oclientinfo , "Periode '$1$' ist nicht abgeschlossen");
					sMsgt = StringFunctions.Replace(sMsgt, "$1$", rsPeriodst["PeriodDesc"].sValue , true);
					// If recording the failure itself fails, an extra error is added; the check
					// returns false either way.
					if (!gbSetCheckMessage(oclientinfo, lFiscalYear, "CheckPeriods", sMsgt, false))
					{
						sMsgt = Dictionary.gsTranslate(oclientinfo, "Fehler bei der Prüfung der Periode $1$ (Bedingung: $2$):") + StringFunctions.vbCrLf();
						sMsgt = StringFunctions.Replace(sMsgt, "$1$", rsPeriodst["PeriodDesc"].sValue, true);
						sMsgt = StringFunctions.Replace(sMsgt, "$2$", "'CheckPeriods'", true);
						oclientinfo.oErrors.bAdd(sMsgt);
						return false;
					}

					return false;
				}
				
				rsPeriodst.MoveNext();
			}

			// Ok passt auch wieder einmal einsetzen
			if (!gbSetCheckMessage(oclientinfo, lFiscalYear, "CheckPeriods", "", true))
			{
				sMsgt = Dictionary.gsTranslate(oclientinfo, "Fehler bei der erfolgreicher Prüfung der Perioden (Geschäftsjahr: $1$):") + StringFunctions.vbCrLf();
				sMsgt = StringFunctions.Replace(sMsgt, "$1$", lFiscalYear, true);
				oclientinfo.oErrors.bAdd(sMsgt);
				return false;
			}

			return true;
		}


		/// <summary>
		/// Computes the balance for the year and compares the totals of the two position trees; a
		/// difference after rounding to cents fails the check. Every outcome, including a missing
		/// balance or a failed calculation, is recorded under CheckBalance.
		/// </summary>
		private static bool mbCheckBalance(ClientInfo oclientinfo, int lFiscalYear)
		{
			int lBalanceIDt;
			decimal cMainValuet;
			decimal cPassivet;
			string sMsgt;
			int lMainPeriodMax;
			string sBalanceDesct;

			DynamicObject otElement = new DynamicObject();


			// Welche Bilanz?
			lBalanceIDt = GeneralProperties.glGetGeneralProperty(oclientinfo, "AccountingYearClose_CheckBalance",0, oclientinfo.oClientProperties.lDivisionNr);
			// The division's AccountingYearClose_CheckBalance property selects the balance; when
			// it is 0, a tdBalances entry with BalanceType=1 is used instead.
			if (lBalanceIDt == 0)
				lBalanceIDt = DataMethods.glGetDBValue(oclientinfo, "BalanceID", "tdBalances", "BalanceType=1", 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

			if (lBalanceIDt == 0)
			{
				sMsgt = Dictionary.gsTranslate(oclientinfo, "Es ist keine Bilanz hinterlegt.");
				if (!gbSetCheckMessage(oclientinfo, lFiscalYear, "CheckBalance", sMsgt, false))
				{
					sMsgt = Dictionary.gsTranslate(oclientinfo, "Fehler bei der Prüfung der Bilanz (Geschäftsjahr: $1$):") + StringFunctions.vbCrLf();
					sMsgt = StringFunctions.Replace(sMsgt, "$1$", lFiscalYear, true);
					oclientinfo.oErrors.bAdd(sMsgt);
					return false;
				}

				return false;
			}


			// Balance berechnen
			string sClausePeriod;

			// Unless AccountingYearClose_CheckBalanceAllPeriods is set, year-end periods are left
			// out of the range. For example, with periods 2023001–2023012 plus a year-end 2023013,
			// MainPeriodTo is 2023012, or 2023013 when the property is set.
			sClausePeriod = "Period > " + lFiscalYear + "000 AND Period < " + lFiscalYear + "999";
			if (!GeneralProperties.gbGetGeneralProperty(oclientinfo, "AccountingYearClose_CheckBalanceAllPeriods", false, oclientinfo.oClientProperties.lDivisionNr))
			{
				sClausePeriod = sClausePeriod.gsClauseAnd("YearEndPeriod=0");
			}
			lMainPeriodMax = DataMethods.glGetDBValue(oclientinfo, "MAX(Period)", "tdPeriods", sClausePeriod, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

			// MainPeriodFrom is built by string concatenation, so 2023 gives "2023001".
			otElement.set_Prop("MainPeriodFrom", lFiscalYear + "001");
			otElement.set_Prop("MainPeriodTo", lMainPeriodMax);
			otElement.set_Prop("BalanceValueType", BusinessTasks.Accounting.Balance.wfEnumBalanceValueType.wfEnumBalanceValueTypeBalance);

			if (!BusinessTasks.Accounting.Balance.BalanceFunctions.gbCalculationBalance(oclientinfo, lBalanceIDt, otElement))
			{
				sMsgt = Dictionary.gsTranslate(oclientinfo, "Die Bilanz kann nicht berechnet werden.");
				if (!gbSetCheckMessage(oclientinfo, lFiscalYear, "CheckBalance", sMsgt, false))
				{
					sMsgt = Dictionary.gsTranslate(oclientinfo, "Fehler bei der Prüfung der Bilanz (Geschäftsjahr: $1$):") + StringFunctions.vbCrLf();
					sMsgt = StringFunctions.Replace(sMsgt, "$1$", lFiscalYear, true);
					oclientinfo.oErrors.bAdd(sMsgt);
					return false;
				}

				return false;
			}

			// After the calculation, the assets total is read from tsTempBalanceResult for this
			// balance and the current user's initials at position tree '0001.0001.'; the
			// liabilities total is read at '0001.0002.'. A missing value counts as 0.
			cMainValuet = DataMethods.gcGetDBValue(oclientinfo, "MainValue",
						"tsTempBalanceResult INNER JOIN tdBalancePositions ON " +
						" tdBalancePositions.BalancePosID = tsTempBalanceResult.BalancePosID",
						"tsTempBalanceResult.BalanceID=" + lBalanceIDt + " AND PositionTree = '0001.0001.' " + " AND UserInitials = " + oclientinfo.oClientProperties.sCurrentUser.gs2Sql() + " order by PosIndex desc"
						, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

			cPassivet = DataMethods.gcGetDBValue(oclientinfo, "MainValue",
						"tsTempBalanceResult INNER JOIN tdBalancePositions ON " +
						" tdBalancePositions.BalancePosID = tsTempBalanceResult.BalancePosID",
						"tsTempBalanceResult.BalanceID=" + lBalanceIDt + " AND PositionTree = '0001.0002.' " + " AND UserInitials = " + oclientinfo.oClientProperties.sCurrentUser.gs2Sql() + " order by PosIndex desc"
						, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

			// Rounding both values to two decimals before comparing keeps sub-cent differences
			// from failing the check; for example, 1500.004 and 1500.001 both become 1500.00.
			cMainValuet = DataTypeFunctions.gcRound(cMainValuet, 2, DataTypeFunctions.wfEnumRoundMode.wfRoundModeBusiness);
			cPassivet = DataTypeFunctions.gcRound(cPassivet, 2, DataTypeFunctions.wfEnumRoundMode.wfRoundModeBusiness);
			if (cMainValuet != cPassivet)
			{
				sMsgt = Dictionary.gsTranslate(oclientinfo, "Die Bilanz ist nicht ausgeglichen. Aktiva: $1$ <> Passiva: $2$");
				sMsgt = StringFunctions.Replace(sMsgt, "$1$", DataTypeFunctions.gsCStr(cMainValuet), true);
				sMsgt = StringFunctions.Replace(sMsgt, "$2$", DataTypeFunctions.gsCStr(cPassivet), true);
				if (!gbSetCheckMessage(oclientinfo, lFiscalYear, "CheckBalance", sMsgt, false))
				{
					sMsgt = Dictionary.gsTranslate(oclientinfo, "Fehler bei der Prüfung der Bilanz (Geschäftsjahr: $1$):") + StringFunctions.vbCrLf();
					sMsgt = StringFunctions.Replace(sMsgt, "$1$", lFiscalYear, true);
					oclientinfo.oErrors.bAdd(sMsgt);
					return false;
				}

				return false;
			}
			else
			{
				// On a pass, the stored message names the balance that was checked and both
				// totals.
				sBalanceDesct = DataMethods.gsGetDBValue(oclientinfo, "BalanceDesc", "tdBalances", "BalanceID=" + lBalanceIDt, "", PublicEnums.wfEnumDataSources.wfDataSourceData);

				sMsgt = Dictionary.gsTranslate(oclientinfo, "Geprüfte Bilanz: $3$ (Aktiva: $1$ = Passiva: $2$)");
				sMsgt = StringFunctions.Replace(sMsgt, "$1$", DataTypeFunctions.gsCStr(cMainValuet), true);
				sMsgt = StringFunctions.Replace(sMsgt, "$2$", DataTypeFunctions.gsCStr(cPassivet), true);
				sMsgt = StringFunctions.Replace(sMsgt, "$3$", sBalanceDesct, true);
				if (!gbSetCheckMessage(oclientinfo, lFiscalYear, "CheckBalance", sMsgt, true))
				{
					sMsgt = Dictionary.gsTranslate(oclientinfo, "Fehler bei der erfolgreicher Prüfung der Bilanz (Geschäftsjahr: $1$):") + StringFunctions.vbCrLf();
					sMsgt = StringFunctions.Replace(sMsgt, "$1$", lFiscalYear, true);
					oclientinfo.oErrors.bAdd(sMsgt);
					return false;
				}

				return true;
			}
		}




		/// <summary>
		/// Passes only when a CheckBookings row exists for the year and has IsChecked set; this
		/// function itself only ever stores it as unchecked. When called from validation, the
		/// earlier checks have normally created the tdYearsClosed row already.
		/// </summary>
		private static bool mbCheckBookings(ClientInfo oclientinfo, int lFiscalYear)
		{
			string sMsgt;
			int lYearCloseIDt = DataMethods.glGetDBValue(oclientinfo, "YearCloseID", "tdYearsClosed", "YearNumber=" + lFiscalYear, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

			// A missing CheckBookings row is written unchecked with the message; the year passes
			// only once the carry run has ticked it (IsChecked). If the year has no tdYearsClosed
			// row, the id is 0 and no row matches.
			if (!DataMethods.gbDBExists(oclientinfo, "YearCloseID", "tdYearsClosedRequirements", "RequirementKey='CheckBookings' and YearCloseID=" + lYearCloseIDt, PublicEnums.wfEnumDataSources.wfDataSourceData))
			{
				sMsgt = Dictionary.gsTranslate(oclientinfo, "Saldovortragsbuchungen aus dem Geschäftsjahr $1$ wurden noch nicht erstellt");
				sMsgt = StringFunctions.Replace(sMsgt, "$1$", lFiscalYear, true);
				if (!gbSetCheckMessage(oclientinfo, lFiscalYear, "CheckBookings", sMsgt, false))
				{
					sMsgt = Dictionary.gsTranslate(oclientinfo, "Fehler bei der Prüfung der Saldovortragsbuchungen für $1$");
					sMsgt = StringFunctions.Replace(sMsgt, "$1$", lFiscalYear, true);
					oclientinfo.oErrors.bAdd(sMsgt);
					return false;
				}

				return false;
			}

			return DataMethods.gbGetDBValue(oclientinfo, "IsChecked", "tdYearsClosedRequirements", "RequirementKey='CheckBookings' and YearCloseID=" + lYearCloseIDt, false, PublicEnums.wfEnumDataSources.wfDataSourceData);
		}



		/// <summary>
		/// Makes sure CheckJournals and CheckAccounts rows exist, creating missing ones as
		/// unchecked with no message. Existing rows are left alone, so a tick set elsewhere is
		/// kept. The check passes only when both rows are ticked.
		/// </summary>
		private static bool mbCheckPrintReports(ClientInfo oclientinfo, int lFiscalYear)
		{

			string sMsgt;
			// The id is read once. If it is 0, the rows created below belong to a new
			// tdYearsClosed entry, but the IsChecked lookups still use 0, find nothing, and return
			// false.
			int lYearCloseIDt = DataMethods.glGetDBValue(oclientinfo, "YearCloseID", "tdYearsClosed", "YearNumber=" + lFiscalYear, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

			// Journale drucken
			if (!DataMethods.gbDBExists(oclientinfo, "YearCloseID", "tdYearsClosedRequirements", "RequirementKey='CheckJournals' and YearCloseID=" + lYearCloseIDt, PublicEnums.wfEnumDataSources.wfDataSourceData))
			{
				if (!gbSetCheckMessage(oclientinfo, lFiscalYear, "CheckJournals", "", false))
				{
					sMsgt = Dictionary.gsTranslate(oclientinfo, "Fehler bei der Prüfung des Journaldrucks von $1$") + StringFunctions.vbCrLf();
					sMsgt = StringFunctions.Replace(sMsgt, "$1$", lFiscalYear, true);
					oclientinfo.oErrors.bAdd(sMsgt);
					return false;
				}
			}


			// Kontenblätter drucken
			if (!DataMethods.gbDBExists(oclientinfo, "YearCloseID", "tdYearsClosedRequirements", "RequirementKey='CheckAccounts' and YearCloseID=" + lYearCloseIDt, PublicEnums.wfEnumDataSources.wfDataSourceData))
			{
				if (!gbSetCheckMessage(oclientinfo, lFiscalYear, "CheckAccounts", "", false))
				{
					sMsgt = Dictionary.gsTranslate(oclientinfo, "Fehler bei der Prüfung des Kontenblätterdrucks von $1$") + StringFunctions.vbCrLf();
					sMsgt = StringFunctions.Replace(sMsgt, "$1$", lFiscalYear, true);
					oclientinfo.oErrors.bAdd(sMsgt);
					return false;
				}
			}

			// A missing row reads as the default false, so both requirements must be ticked
			// explicitly.
			if (!DataMethods.gbGetDBValue(oclientinfo, "IsChecked", "tdYearsClosedRequirements", "RequirementKey='CheckJournals' and YearCloseID=" + lYearCloseIDt, false, PublicEnums.wfEnumDataSources.wfDataSourceData))
				return false;

			if (!DataMethods.gbGetDBValue(oclientinfo, "IsChecked", "tdYearsClosedRequirements", "RequirementKey='CheckAccounts' and YearCloseID=" + lYearCloseIDt, false, PublicEnums.wfEnumDataSources.wfDataSourceData))
				return false;


			return true;
		}

		/// <summary>
		/// Closes each open, non-year-end period of the year through gbClosePeriod and then records
		/// NoBooking as checked. The first period that fails to close stops the loop; periods
		/// already closed stay closed.
		/// </summary>
		private static bool mbAutoCloseYear(ClientInfo oclientinfo, int lFiscalYear)
		{
			string sMsgt;
			Recordset rsPeriodst = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdPeriods", "Period > " + lFiscalYear + "000 AND Period < " + lFiscalYear + "999", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			while (!rsPeriodst.EOF)
			{
				if (!rsPeriodst["PeriodClosed"].bValue && !rsPeriodst["YearEndPeriod"].bValue)
				{
					if (!BusinessTasks.Accounting.Main.BasicFunctions.gbClosePeriod(oclientinfo, rsPeriodst["Period"].lValue))
					{
						sMsgt = Dictionary.gsTranslate(oclientinfo, "Fehler beim Abschluss der Periode $1.") + StringFunctions.vbCrLf();
						sMsgt = StringFunctions.Replace(sMsgt, "$1", rsPeriodst["Period"].lValue , true);
						oclientinfo.oErrors.bAdd(sMsgt);
						return false;
					}
				}

				rsPeriodst.MoveNext();
			}

			// Ok passt auch wieder einmal "Nicht erforderlich" einsetzen
			sMsgt = Dictionary.gsTranslate(oclientinfo, "Nicht erforderlich");
			// Records NoBooking as checked with CheckOrder 0. This also creates the year's
			// tdYearsClosed row with IsClosed 0 if it is missing, before mbSetYearClosed sets the
			// flag.
			if (!gbSetCheckMessage(oclientinfo, lFiscalYear, "NoBooking", sMsgt , true))
			{
				sMsgt = Dictionary.gsTranslate(oclientinfo, "Fehler beim Abschluss des Geschäftsjahres $1$ (Bedingung: $2$):") + StringFunctions.vbCrLf();
				sMsgt = StringFunctions.Replace(sMsgt, "$1$", lFiscalYear, true);
				sMsgt = StringFunctions.Replace(sMsgt, "$2$", "'NoBooking'", true);
				oclientinfo.oErrors.bAdd(sMsgt);
				return false;
			}

			return true;
		}



		/// <summary>
		/// True if any tdBookingJournalPos row has a BookingPeriod in the year's range, year-end
		/// periods included; for 2022 that is 2022001 to 2022998.
		/// </summary>
		private static bool mbYearHasToClose(ClientInfo oclientinfo, int lFiscalYear)
		{
			return DataMethods.gbDBExists(oclientinfo, "PosID", "tdBookingJournalPos", "BookingPeriod > " + lFiscalYear + "000 and BookingPeriod < " + lFiscalYear + "999", PublicEnums.wfEnumDataSources.wfDataSourceData);
		}





		/// <summary>
		/// Returns one row per year taken from tdPeriods as Period/1000, left-joined to
		/// tdYearsClosed, with IsClosed as the minimum over the year's rows. bOnlyOpen keeps years
		/// with no tdYearsClosed row or a 0 flag. A non-zero lFirstOpenFiscalYear keeps only
		/// earlier years, so 2024 with periods in 2022–2024 gives the rows 2022 and 2023, grouped
		/// and ordered by year.
		/// </summary>
		private static Recordset mrsGetFiscalYears(ClientInfo oClientInfo, bool bOnlyOpen, int lFirstOpenFiscalYear)
		{
			string sHaving = "";
			if (bOnlyOpen) sHaving = DataTools.gsClauseAnd(sHaving, "isNull(min(IsClosed),0)=0");
			if (lFirstOpenFiscalYear != 0) sHaving = DataTools.gsClauseAnd(sHaving, "Period/1000 < " + lFirstOpenFiscalYear);
			// HAVING is added only when at least one condition was set; with none, every year is
			// returned.
			if (sHaving.bIsNotNullOrEmpty()) sHaving = " HAVING " + sHaving;
			return DataMethods.grsGetDBRecordset(oClientInfo, "Period/1000 AS FiscalYear,min(IsClosed) as IsClosed", "tdPeriods left join tdYearsClosed on tdYearsClosed.YearNumber = tdPeriods.Period/1000", "", "Period/1000" + sHaving, "Period/1000", PublicEnums.wfEnumDataSources.wfDataSourceData);
		}

		/// <summary>
		/// Sets IsClosed to -1 for the year. A missing tdYearsClosed row is inserted with the
		/// current user and time. An existing row gets only IsClosed changed, so its UserClosed and
		/// DateClosed keep the values from when it was inserted.
		/// </summary>
		private static bool mbSetYearClosed(ClientInfo oClientInfo, int lFiscalYear)
		{
			string sSQLt;
			string sMsgt;
			int lYearCloseIDt;

			try
			{

				// Prüfen ob schon ein Jahr ist
				lYearCloseIDt = DataMethods.glGetDBValue(oClientInfo, "YearCloseID", "tdYearsClosed", "YearNumber=" + lFiscalYear, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

				// New log entry
				if (lYearCloseIDt == 0)
				{
					lYearCloseIDt = RecordID.glGetNextRecordID(oClientInfo, "tdYearsClosed");
					sSQLt = "INSERT tdYearsClosed(YearCloseID,YearNumber,IsClosed,UserClosed,DateClosed) VALUES($1$,$2$,$3$,$4$,$5$)";
					sSQLt = StringFunctions.Replace(sSQLt, "$1$", lYearCloseIDt, true);
					sSQLt = StringFunctions.Replace(sSQLt, "$2$", lFiscalYear, true);
					sSQLt = StringFunctions.Replace(sSQLt, "$3$", -1, true);
					sSQLt = StringFunctions.Replace(sSQLt, "$4$", DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), true);
					sSQLt = StringFunctions.Replace(sSQLt, "$5$", DataTools.gsDate2Sql(DateTime.Now), true);
					try
					{
						// An insert that affects no rows returns false without an error message,
						// unlike the update path below.
						if (DataMethods2.glDBExecute(oClientInfo, sSQLt) == 0) return false;
					}
					catch (Exception e)
					{
						sMsgt = Dictionary.gsTranslate(oClientInfo, "Fehler beim Abschluss des Geschäftsjahres $1$.") + StringFunctions.vbCrLf() + e.Message;
						sMsgt = StringFunctions.Replace(sMsgt, "$1$", lFiscalYear, true);
						oClientInfo.oErrors.bAdd(sMsgt);
						return false;
					}
				}
				else
				{
					// Update log entry
					if (DataMethods2.glDBUpdate(oClientInfo, "tdYearsClosed", "IsClosed=-1", "YearCloseID=" + lYearCloseIDt) == 0)
					{
						sMsgt = Dictionary.gsTranslate(oClientInfo, "Fehler beim Abschluss des Geschäftsjahres $1$.");
						sMsgt = StringFunctions.Replace(sMsgt, "$1$", lFiscalYear, true);
						oClientInfo.oErrors.bAdd(sMsgt);
						return false;
					}
				}

				return true;

			}
			catch (Exception e)
			{
				sMsgt = Dictionary.gsTranslate(oClientInfo, "Fehler beim Abschluss des Geschäftsjahres $1$.") + StringFunctions.vbCrLf() + e.Message;
				sMsgt = StringFunctions.Replace(sMsgt, "$1$", lFiscalYear, true);
				oClientInfo.oErrors.bAdd(sMsgt);
				return false;
			}
		}


		#endregion
	}
}
