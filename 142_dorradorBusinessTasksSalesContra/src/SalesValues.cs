/*
 * Calculates the monthly sales values of active sales contracts for the year stored in client
 * value SalesContractValuesCalcYear, as a server process. bOpenServerProcess takes an exclusive
 * system lock and deletes that year's rows from tsTempSalesContractValues. bGetItemList supplies
 * contract IDs, which bProcessItem parses and turns into twelve month values via
 * GetSalesContractValues before inserting them. bCloseServerProcess stores the calculation date
 * and releases the lock taken at open. Every step rereads the same client value, so the year must
 * stay unchanged for the whole run.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

using static dorrador.Sys.Tools.DataTypeFunctions;

namespace dorrador.BusinessTasks.Sales.Contracts
{
    public class SalesValues : IServerProcess
    {
        public bool bOpenServerProcess(ClientInfo oClientInfo, String sParams)
		{
			String sErrorMessage = "";

			int lYear = ClientValues.glGetClientValue(oClientInfo, "SalesContractValuesCalcYear");

			// These are the periods containing 1 January and 31 December, so the delete covers
			// every period of the year.
			int lLastPeriod = Period.glDate2Period(oClientInfo, DateSerial(lYear, 1, 1));
			int lCurrPeriod = Period.glDate2Period(oClientInfo, DateSerial(lYear, 12, 31));

			// If the exclusive lock cannot be set, the error is added and false is returned before
			// anything is deleted.
			if (!SysLocks.gbSetSysLock(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumSysLockTypes.wfSysLockTypeExclusive, "SalesContractValues", "Calc", ref sErrorMessage))
			{
				oClientInfo.oErrors.bAdd(sErrorMessage);
				return false;
			}

			DataMethods2.glDBDelete(oClientInfo, "tsTempSalesContractValues", "SalesPeriod>=" + lLastPeriod + " AND SalesPeriod<=" + lCurrPeriod);


			return true;

		}


		/// <summary>
		/// Lists contracts with Active=-1 whose EndDate is empty or later than 1 January of the
		/// year, ordered by ContractID. The result looks like 12;15;40, and is empty when no
		/// contract matches.
		/// </summary>
		public bool bGetItemList(ClientInfo oClientInfo, String sParams, ref String sItemList)
		{
			Recordset rs;

			String sClause;

			FastString oString = new FastString();
			bool bAppend = false;

			int lYear = ClientValues.glGetClientValue(oClientInfo, "SalesContractValuesCalcYear");

			sClause = "Active=-1 AND (EndDate IS NULL OR EndDate>" + DataTools.gsDate2Sql(DateSerial(lYear, 1, 1)) + ")";

			rs = DataMethods.grsGetDBRecordset(oClientInfo, "ContractID", "tdSalesOrderContracts", sClause, "", "ContractID");

			while (!rs.EOF) {

				if (bAppend) {
					oString.bAppend(";");

				} else {
					bAppend = true;

				}

				oString.bAppend(rs.get_Item("ContractID").lValue);

				rs.MoveNext();

			}

			sItemList = oString.sString;

			return true;
		
		}


		/// <summary>
		/// Returns 14 slots, of which indexes 1 to 12 hold the value booked in each month of lYear;
		/// indexes 0 and 13 stay zero. Returns null when the contract is missing or its
		/// PositionType is not 0 to 5.
		/// </summary>
		public static decimal[] GetSalesContractValues(ClientInfo oClientInfo, int lContractID, int lYear)
		{
			String sClause;

			sClause = "ContractID=" + lContractID;


			Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "StartDate, PositionType, OrderID, EndDate", "tdSalesOrderContracts", sClause);

			if (rs.EOF) {
				return null;
				
			}

			DateTime dtStartDate = rs.get_Fields("StartDate").dtValue;
			DateTime dtEndDate = rs.get_Fields("EndDate").dtValue;

			// A missing end date is treated as 31 December of the following year. Open-ended
			// contracts therefore cover the whole calculation year.
			if (!gbDate(dtEndDate)) {
				dtEndDate = DateSerial(lYear + 1, 12, 31);
				
			}
			
			sClause = "OrderID=" + rs.get_Item("OrderID").lValue + " AND PosType IN (1,2)";

			var oAddParams = new DynamicObject();
			oAddParams.set_Prop("Clause", sClause);
			oAddParams.set_Prop("Year", lYear);
			oAddParams.set_Prop("ContractID", lContractID);

			// Handlers of the SalesContractValues GetClause event receive Year and ContractID and
			// may change Clause. The clause is read back before the sum is taken.
			SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesContractValues", "GetClause", "", oAddParams);

			sClause = oAddParams.get_sProp("Clause", "");

			decimal cMonthlyValue = DataMethods.gcGetDBValue(oClientInfo, "SUM(InternalTurnover)", "tdSalesOrderPos", sClause);

			// PositionType scales the summed InternalTurnover to a monthly value. For a sum of
			// 120, type 0 gives 3600, type 1 about 520, type 2 stays 120, type 3 gives 40, type 4
			// gives 20 and type 5 gives 10.
			switch (rs.get_Item("PositionType").lValue) {

				case 0:
					cMonthlyValue *= 30;
					break;

				case 1:
					cMonthlyValue *= gcCCur(4.3333333333333333333333333);
					break;

				case 2:
					// do nothing
					break;

				case 3:
					cMonthlyValue /= 3;
					break;

				case 4:
					cMonthlyValue /= 6;
					break;

				case 5:
					cMonthlyValue /= 12;
					break;

				default:
					return null;
				}


			decimal[] cMonth = new decimal[13 + 1];

			int lStartPeriod = Period.glDate2Period(oClientInfo, DateSerial(lYear, 1, 1));

			int lPeriod;
			int lMonth;
			int lEndMonth = 12;;


			// Each contract order, joined to its term and order type, is processed on its own.
			// Interval types 3 to 5 add into cMonth, while types 0 to 2 assign and so overwrite
			// earlier values for those months.
			String sFields = "soco.DueDateFirst, soct.IntervallValue, soct.IntervallType, soct.StandardIntervall, soct.SplitOrders, sot.StateOutput ";
			String sTable = "tdSalesOrderContractOrders soco " + " INNER JOIN tdSalesOrderContractTerms soct " + " ON soco.ContractTermID = soct.TermID" + " INNER JOIN tdSalesOrderTypes sot " + " ON soco.OrderType = sot.OrderType";

			sClause = "soco.ContractID = " + lContractID;

			rs = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTable, sClause);
			while (!rs.EOF) {

				decimal cValue = 0;
				// Only order types whose StateOutput has bit 4 set contribute. A negative
				// StateOutput makes the value negative, so -4 gives -cMonthlyValue.
				if ((Math.Abs(rs.get_Item("StateOutput").lValue) & 4) != 0) {
					if (rs.get_Item("StateOutput").lValue < 0) {
						cValue = -cMonthlyValue;

					} else {
						cValue = cMonthlyValue;

					}

				}

				// A contract that starts after the year or ends before it contributes nothing,
				// whatever its order type.
				if (dtStartDate > DateSerial(lYear, 12, 31) | dtEndDate < DateSerial(lYear, 1, 1)) {
					cValue = 0;
					
				}

				if (cValue != 0) {

					switch (rs.get_Item("IntervallType").lValue) {

						case 0:
						case 1:
						case 2:

							for (lMonth = 1; lMonth <= lEndMonth; lMonth++) {

								lPeriod = Period.glDate2Period(oClientInfo, DateSerial(lYear, lMonth, 1));


								bool bDateOver;
								// A month receives the full value when the contract covers its
								// whole period, from the first period date through the last.
								if (dtStartDate <= Period.gdtPeriod2Date(oClientInfo, lPeriod, true) & dtEndDate >= Period.gdtPeriod2Date(oClientInfo, lPeriod, false)) {
									cMonth[lMonth] = cValue;

									bDateOver = false;
								} else {
									bDateOver = true;

								}


								// A partly covered month is prorated only when SplitOrders is set
								// and IntervallType is 2. Otherwise it keeps its previous value.
								if (bDateOver) {
									bDateOver = rs.get_Item("SplitOrders").bValue;
								}

								if (bDateOver) {
									bDateOver = rs.get_Item("IntervallType").lValue == 2;

								}

								if (bDateOver) {

									if (dtStartDate > Period.gdtPeriod2Date(oClientInfo, lPeriod, true) & dtStartDate <= Period.gdtPeriod2Date(oClientInfo, lPeriod, false)) {

										// A start on the 15th bills half a month. Any other start
										// bills the remaining days over 30; a start on 21 June
										// with a 30 June period end gives 10 days, so
										// cValue*10/30.
										if (Day(dtStartDate) == 15) {
											cMonth[lMonth] = cValue / 2;

										} else {
											int lDays = DateDiff("d", dtStartDate, Period.gdtPeriod2Date(oClientInfo, lPeriod, false)) + 1;
											cMonth[lMonth] = cValue * lDays / 30;

										}

									}


									// The end check runs after the start check and replaces its
									// result when both dates fall in the same month. An end on 10
									// March with a 1 March period start gives cValue*10/30.
									if (dtEndDate > Period.gdtPeriod2Date(oClientInfo, lPeriod, true) & dtEndDate <= Period.gdtPeriod2Date(oClientInfo, lPeriod, false)) {

										if (Day(dtEndDate) == 15) {
											cMonth[lMonth] = cValue / 2;

										} else {
											int lDays = DateDiff("d", Period.gdtPeriod2Date(oClientInfo, lPeriod, true), dtEndDate) + 1;
											cMonth[lMonth] = cValue * lDays / 30;

										}

									}

								}
							}

							break;

						case 5:

							// A contract covering the whole year books 12 months in January when
							// due first, otherwise in December. A partial year books into its
							// first or last covered month. With SplitOrders, a start on 1 April
							// running to year end counts 9 months; without it, 12 are always
							// booked.
							if (rs.get_Item("StandardIntervall").bValue) {

								if (dtStartDate <= DateSerial(lYear, 1, 1) & dtEndDate >= DateSerial(lYear, 12, 31)) {

									if (rs.get_Item("DueDateFirst").bValue) {
										cMonth[1] += cValue * 12;

									} else {
										cMonth[12] += cValue * 12;

									}

								} else {

									int lMonths;

									int lMonth1;
									int lMonth2;

									if (dtStartDate > DateSerial(lYear, 1, 1)) {
										lMonth1 = Month(dtStartDate);

									} else {
										lMonth1 = 1;

									}

									if (dtEndDate < DateSerial(lYear, 12, 31)) {
										lMonth2 = Month(dtEndDate);

									} else {
										lMonth2 = 12;

									}

									lMonths = lMonth2 - lMonth1 + 1;

									if (!rs.get_Item("SplitOrders").bValue) {
										lMonths = 12;
										
									}

									if (rs.get_Item("DueDateFirst").bValue) {
										cMonth[lMonth1] += cValue * lMonths;

									} else {
										cMonth[lMonth2] += cValue * lMonths;

									}

								}
							} else {


								// Without StandardIntervall the yearly charge is anchored on the
								// start month. Due first books it in that month; otherwise it goes
								// in the month before, with January wrapping to December.
								int lMonth1 = Month(dtStartDate);

								if (rs.get_Item("DueDateFirst").bValue) {

									// Due-first booking needs a start in this year, or an end
									// later than the first of the start month in this year.
									if (Year(dtStartDate) == lYear | (dtEndDate > DateSerial(lYear, lMonth1, 1))) {

										int lMonth2 = Month(dtEndDate);
										// An end in a later year adds 12, so the covered-month
										// count runs past December and is then capped at 12.
										if (Year(dtEndDate) > lYear) {
											lMonth2 += 12;
											
										}

										int lMonths = lMonth2 - lMonth1 + 1;

										if (lMonths > 12) {
											lMonths = 12;
											
										}

										if (!rs.get_Item("SplitOrders").bValue) {
											lMonths = 12;
											
										}

										cMonth[lMonth1] += cValue * lMonths;
									}

								} else if (Year(dtEndDate) >= lYear) {

									int lMonth2 = lMonth1 - 1;
									int lMonths;

									if (lMonth2 == 0) {
										lMonth2 = 12;
										
									}

									// If the month before the start lies after the end date,
									// booking moves to the end month with only the covered months
									// counted.
									if (DateSerial(lYear, lMonth2, 1) > dtEndDate) {
										lMonth2 = Month(dtEndDate);
										lMonths = lMonth2 - lMonth1 + 1;

									} else {
										lMonths = 12;

									}

									if (!rs.get_Item("SplitOrders").bValue) {
										lMonths = 12;
										
									}

									cMonth[lMonth2] += cValue * lMonths;

								}

							}

							break;

						case 4: // halb-jährlich

							// Standard half-yearly billing splits the year after June and books
							// each covered half at its first or last covered month. Coverage March
							// to September with SplitOrders gives 4 months in March and 3 in July
							// when due first, or in June and September when due last.
							if (rs.get_Item("StandardIntervall").bValue) {

								if (dtStartDate <= DateSerial(lYear, 1, 1) & dtEndDate >= DateSerial(lYear, 12, 31)) {

									if (rs.get_Item("DueDateFirst").bValue) {
										cMonth[1] += cValue * 6;
										cMonth[7] += cValue * 6;

									} else {
										cMonth[6] += cValue * 6;
										cMonth[12] += cValue * 6;

									}

								} else {

									int lMonths;

									int lMonth1;
									int lMonth2;

									int i;

									if (dtStartDate > DateSerial(lYear, 1, 1)) {
										lMonth1 = Month(dtStartDate);

									} else {
										lMonth1 = 1;

									}

									if (dtEndDate < DateSerial(lYear, 12, 31)) {
										lMonth2 = Month(dtEndDate);

									} else {
										lMonth2 = 12;

									}

									if (lMonth1 < 7) {
										i = lMonth1;
										int j = lMonth2;
										if (j > 6) {
											j = 6;
											
										}
										lMonths = j - i + 1;

										if (!rs.get_Item("SplitOrders").bValue) {
											lMonths = 6;
											
										}

										if (rs.get_Item("DueDateFirst").bValue) {
											cMonth[i] += cValue * lMonths;

										} else {
											cMonth[j] += cValue * lMonths;

										}

									}


									if (lMonth2 > 6) {
										int j = lMonth2;
										i = lMonth1;
										if (i < 7) {
											i = 7;
											
										}

										lMonths = j - i + 1;

										if (!rs.get_Item("SplitOrders").bValue) {
											lMonths = 6;
											
										}

										if (rs.get_Item("DueDateFirst").bValue) {
											cMonth[i] += cValue * lMonths;

										} else {
											cMonth[j] += cValue * lMonths;

										}

									}

								}
							} else {

								// Non-standard half-yearly billing runs 6-month blocks from the
								// start month. The start month is moved back by 6 when the
								// contract began in an earlier year, and an end in a later year
								// adds 12 to lMonth2.
								int lMonth1 = Month(dtStartDate);
								int lMonth2 = Month(dtEndDate);
								int i;
								int lMonths;

								if (Year(dtEndDate) > lYear) {
									lMonth2 += 12;
									
								}

								if (lYear > Year(dtStartDate)) {
									if (lMonth1 > 6) {
										lMonth1 -= 6;
										
									}
								}

								if (rs.get_Item("DueDateFirst").bValue) {
									i = lMonth1;

									// Due first books at each block start while the block is
									// within the year and not past the end month. A start in
									// February of an earlier year, running past this year, books 6
									// months in February and 6 in August.
									for (int j = 1; j <= 2; j++) {
										if ((i < 13) & (i <= lMonth2)) {

											lMonths = lMonth2 - i + 1;

											if (lMonths > 6) {
												lMonths = 6;
												
											}

											if (!rs.get_Item("SplitOrders").bValue) {
												lMonths = 6;
												
											}

											cMonth[i] += cValue * lMonths;

										}

										i += 6;

									}

								} else {

									// Due last books at each block's sixth month, or at the end
									// month for a shorter block. The i<8 guard keeps i+5 within
									// December; a start in March of an earlier year, running past
									// this year, books in February and August.
									if (Year(dtStartDate) < lYear) {
										if (lMonth1 > 1) {
											lMonth1 -= 6;
											
										}
									}

									i = lMonth1;

									for (int j = 1; j <= 3; j++) {
										if ((i < 13) & (i <= lMonth2)) {


											lMonths = lMonth2 - i + 1;

											if (lMonths > 6) {
												lMonths = 6;
												
											}

											if (!rs.get_Item("SplitOrders").bValue) {
												lMonths = 6;
												
											}


											if ((i + 5) <= lMonth2) {
												if (i < 8) {

													cMonth[i + 5] += cValue * lMonths;

												}
											} else if (lMonth2 < 13) {
												cMonth[lMonth2] += cValue * lMonths;

											}

										}

										i += 6;

									}

								}

							}

							break;

						case 3:

							// Quarterly standard billing follows the half-yearly scheme with
							// blocks 1-3, 4-6, 7-9 and 10-12. Each covered block books at its
							// first or last covered month.
							if (rs.get_Item("StandardIntervall").bValue) {
								if (dtStartDate <= DateSerial(lYear, 1, 1) & dtEndDate >= DateSerial(lYear, 12, 31)) {
									if (rs.get_Item("DueDateFirst").bValue) {
										cMonth[1] += cValue * 3;
										cMonth[4] += cValue * 3;
										cMonth[7] += cValue * 3;
										cMonth[10] += cValue * 3;

									} else {
										cMonth[3] += cValue * 3;
										cMonth[6] += cValue * 3;
										cMonth[9] += cValue * 3;
										cMonth[12] += cValue * 3;

									}

								} else {

									int lMonths;

									int lMonth1;
									int lMonth2;

									int i;

									if (dtStartDate > DateSerial(lYear, 1, 1)) {
										lMonth1 = Month(dtStartDate);

									} else {
										lMonth1 = 1;

									}

									if (dtEndDate < DateSerial(lYear, 12, 31)) {
										lMonth2 = Month(dtEndDate);

									} else {
										lMonth2 = 12;

									}

									if (lMonth1 < 4) {
										i = lMonth1;
										int j = lMonth2;
										if (j > 3) {
											j = 3;
											
										}
										lMonths = j - i + 1;

										if (!rs.get_Item("SplitOrders").bValue) {
											lMonths = 3;
											
										}

										if (rs.get_Item("DueDateFirst").bValue) {
											cMonth[i] += cValue * lMonths;

										} else {
											cMonth[j] += cValue * lMonths;

										}

									}

									if (lMonth1 < 7) {
										if (lMonth2 > 3) {
											i = lMonth1;
											int j = lMonth2;
											if (i < 4) {
												i = 4;
												
											}
											if (j > 6) {
												j = 6;
												
											}
											lMonths = j - i + 1;

											if (!rs.get_Item("SplitOrders").bValue) {
												lMonths = 3;
												
											}

											if (rs.get_Item("DueDateFirst").bValue) {
												cMonth[i] += cValue * lMonths;

											} else {
												cMonth[j] += cValue * lMonths;

											}

										}
									}

									if (lMonth1 < 10) {
										if (lMonth2 > 6) {
											i = lMonth1;
											int j = lMonth2;
											if (i < 7) {
												i = 7;
												
											}
											if (j > 9) {
												j = 9;
												
											}
											lMonths = j - i + 1;

											if (!rs.get_Item("SplitOrders").bValue) {
												lMonths = 3;
												
											}

											if (rs.get_Item("DueDateFirst").bValue) {
												cMonth[i] += cValue * lMonths;

											} else {
												cMonth[j] += cValue * lMonths;

											}

										}
									}

									if (lMonth2 > 9) {
										i = lMonth1;
										int j = lMonth2;
										if (i < 10) {
											i = 10;
											
										}
										if (j > 12) {
											j = 12;
											
										}
										lMonths = j - i + 1;

										if (!rs.get_Item("SplitOrders").bValue) {
											lMonths = 3;
											
										}

										if (rs.get_Item("DueDateFirst").bValue) {
											cMonth[i] += cValue * lMonths;

										} else {
											cMonth[j] += cValue * lMonths;

										}

									}

								}
							} else {

								int lMonth1 = Month(dtStartDate);
								int lMonth2 = Month(dtEndDate);
								int lMonths;

								if (Year(dtEndDate) > lYear) {
									lMonth2 += 12;
									
								}

								// For a contract started in an earlier year, these three steps
								// bring the start month into 1 to 3; November becomes 2 and May
								// becomes 2.
								if (lYear > Year(dtStartDate)) {
									if (lMonth1 > 9) {
										lMonth1 -= 9;
										
									}
								}

								if (lYear > Year(dtStartDate)) {
									if (lMonth1 > 6) {
										lMonth1 -= 6;
										
									}
								}

								if (lYear > Year(dtStartDate)) {
									if (lMonth1 > 3) {
										lMonth1 -= 3;
										
									}
								}

								if (rs.get_Item("DueDateFirst").bValue) {

									int i = lMonth1;


									for (int j = 1; j <= 4; j++) {
										if ((i < 13) & (i <= lMonth2)) {

											lMonths = lMonth2 - i + 1;

											if (lMonths > 3) {
												lMonths = 3;
												
											}

											if (!rs.get_Item("SplitOrders").bValue) {
												lMonths = 3;
												
											}

											// mbValid skips bookings into months where the
											// contract is not yet or no longer running on the 2nd.
											if (mbValid(lYear, i, dtStartDate, dtEndDate)) {

												cMonth[i] += cValue * lMonths;

											}

										}

										i += 3;

									}

								} else {

									// Due last shifts the anchor back one quarter for earlier
									// starts and books each quarter at its third month, or at the
									// end month for a shorter quarter.
									if (Year(dtStartDate) < lYear) {
										if (lMonth1 > 1) {
											lMonth1 -= 3;
											
										}
									}

									int i = lMonth1;

									for (int j = 1; j <= 5; j++) {

										if ((i < 13) & (i <= lMonth2)) {


											lMonths = lMonth2 - i + 1;

											if (lMonths > 3) {
												lMonths = 3;
												
											}

											if (!rs.get_Item("SplitOrders").bValue) {
												lMonths = 3;
												
											}

											if ((i + 2) <= lMonth2) {
												if (i < 11) {
													if (mbValid(lYear, i + 2, dtStartDate, dtEndDate)) {

														cMonth[i + 2] += cValue * lMonths;

													}
												}
											} else {
												if (mbValid(lYear, lMonth2, dtStartDate, dtEndDate)) {
													cMonth[lMonth2] += cValue * lMonths;

												}
											}

										}

										i += 3;

									}

								}
							}

							break;
					}
				}

				rs.MoveNext();

			}

			// Pausen prüfen und ggfls einen Monatswert auf null setzen, wenn die Rechnung im Monat nicht erstellt werden kann

			DateTime dtFirstDate = DateSerial(lYear, 1, 1);
			DateTime dtLastDate = DateSerial(lYear, 12, 31);

			rs = DataMethods.grsGetDBRecordset(oClientInfo, "DateFrom, DateTo", "tdSalesOrderContractPauses", "ContractID=" + lContractID + " AND (DateFrom<" + dtLastDate.gs2Sql() + " OR DateTo>" + dtFirstDate.gs2Sql() + ")");

			// Each pause is clipped to 1 January and to the contract's end date. The months it
			// touches are then zeroed, but only when both clipped dates fall in lYear; a pause
			// from 10 March to 5 May zeroes March, April and May.
			while (!rs.EOF) {

				DateTime dtP1 = dtFirstDate;
				DateTime dtP2 = dtEndDate;

				if (gbDate(rs.get_Item("DateFrom").dtValue))
				{
					if (rs.get_Item("DateFrom").dtValue > dtFirstDate)
					{
						dtP1 = rs.get_Item("DateFrom").dtValue;
					}
				}

				if (gbDate(rs.get_Item("DateTo").dtValue))
				{
					if (rs.get_Item("DateTo").dtValue < dtEndDate)
					{
						dtP2 = rs.get_Item("DateTo").dtValue;
					}
				}

				if (Year(dtP1) == lYear && Year(dtP2) == lYear) {
				
					int lMonth2 = Month(dtP2);

					for (lMonth = Month(dtP1); lMonth <= lMonth2; lMonth++)
						cMonth[lMonth] = 0;

				}
					


				rs.MoveNext();

			}

			return cMonth;
			
		}


		/// <summary>
		/// Inserts one row per month with a non-zero value. When two months map to the same period,
		/// lLastPeriod stops the second insert, so only the first month's value is stored.
		/// </summary>
		public bool bProcessItem(ClientInfo oClientInfo, String sParams, DynamicObject oParams, String sItemID)
		{
			int lContractID = DataTypeFunctions.glCInt(sItemID);

			int lYear = ClientValues.glGetClientValue(oClientInfo, "SalesContractValuesCalcYear");

			decimal[] cMonth = GetSalesContractValues(oClientInfo, lContractID, lYear);

			if (cMonth != null) {

				int lLastPeriod = 0;

				for (int i = 1; i <= 12; i++) {

					if (cMonth[i] != 0) {

						int lPeriod = Period.glDate2Period(oClientInfo, DateSerial(lYear, i, 1));
						
						if (lPeriod != lLastPeriod) {
							lLastPeriod = lPeriod;

							DataMethods2.glDBExecute(oClientInfo, " INSERT INTO tsTempSalesContractValues(SalesPeriod,ContractID,SalesValue)" +
								 " VALUES ( " + lPeriod + ", " + lContractID + ", " + Str(cMonth[i]) + ")");


						}

					}

				}
			}

			return true;
		}

		/// <summary>
		/// True when the contract is running on the 2nd of the month. A contract starting on 3
		/// April is therefore not valid for April.
		/// </summary>
		private static bool mbValid(int lYear, int lMonth, DateTime dtStartDate, DateTime dtEndDate)
		{
			var dtMonthDate = DateSerial(lYear, lMonth, 2);

			if (dtStartDate > dtMonthDate)
			{
				return false;
			}

			if (dtEndDate < dtMonthDate)
			{
				return false;
			}

			return true;

		}


		/// <summary>
		/// Stores today's date under a property name with the year appended and releases the lock
		/// from bOpenServerProcess. bCancel does not change either step.
		/// </summary>
		public bool bCloseServerProcess(ClientInfo oClientInfo, String sParams, bool bCancel)
		{

			int lYear = ClientValues.glGetClientValue(oClientInfo, "SalesContractValuesCalcYear");

			GeneralProperties.gbSetGeneralProperty(oClientInfo, "SalesContractValuesCalcDate" + lYear, DateTime.Today.ToShortDateString());

			SysLocks.gReleaseSysLock(oClientInfo, "SalesContractValues", "Calc");

			return true;

		}

		/// <summary>
		/// The batch hooks do no work and always report success.
		/// </summary>
		public bool bOpenBatch(ClientInfo oClientInfo, String sParams, DynamicObject oParams)
		{

			return true;

		}


		public bool bCloseBatch(ClientInfo oClientInfo, String sParams, DynamicObject oParams)
		{

			return true;

		}


	}

}
