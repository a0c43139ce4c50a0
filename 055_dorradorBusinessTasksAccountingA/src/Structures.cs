/*
 * Builds the figures for a liquidity calculation. Interval describes one time slice of a forecast
 * and builds a display label for it on first use. Each BaseLiquidityMethod subclass turns a date
 * window and a Calculation parameter into one decimal, mostly by building a SQL field, table and
 * filter and letting the data layer sum them. The shared window convention is half-open:
 * dtDateFrom equal to DateTime.MinValue drops the lower bound, and dtDateTo is always exclusive.
 * Static helpers store manual values per schema, position and date, and nested enums give the
 * interval and payment-condition codes the methods switch on.
 */
using System;
using System.Text;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using static dorrador.BusinessTasks.Accounting.AccountingLiquidity.PublicEnums;

namespace dorrador.BusinessTasks.Accounting.AccountingLiquidity
{
	/// <summary>
	/// One forecast time slice, running from StartDate up to EndDate, with a label derived from its
	/// start date and interval kind unless a label is supplied.
	/// </summary>
	public class Interval
	{
		//Private Variables

		#region Variables

		private ClientInfo moClientInfo;
		/// <summary>
		/// EndDate is the exclusive end: for a day slice it is the next midnight, so a query with
		/// "Date&lt;EndDate" covers exactly the slice.
		/// </summary>
		private DateTime dtStartDate;
		private DateTime dtEndDate;
		private string msDescription;
		private Microsoft.VisualBasic.DateInterval mlInterval;

		#endregion Variables

		// Properties

		public int lInterval
		{
			// Exposes the Visual Basic DateInterval as its plain integer value for callers that
			// store or compare codes.
			get { return (int)mlInterval; }
		}

		public DateTime StartDate
		{
			get { return dtStartDate; }
			set { dtStartDate = value; }
		}

		public DateTime EndDate
		{
			get { return dtEndDate; }
			set { dtEndDate = value; }
		}

		public string Description
		{
			get
			{
				// The label is built once and cached in msDescription, so changing StartDate
				// afterwards does not change an already built label; assigning an empty string
				// forces a rebuild.
				if (string.IsNullOrEmpty(msDescription))
				{
					switch (mlInterval)
					{
						case Microsoft.VisualBasic.DateInterval.Day:
							// Day slices use German culture formatting of the day number plus
							// short weekday name, and that text is then passed through the
							// dictionary translation.
							msDescription = Dictionary.gsTranslate(moClientInfo, dtStartDate.ToString("d ddd", System.Globalization.CultureInfo.CreateSpecificCulture("de-DE")));
							break;

						case Microsoft.VisualBasic.DateInterval.Weekday:
							// Week slices (passed as Weekday) become the translated "KW" text
							// followed by the week number from glDateToWeek.
							msDescription = Dictionary.gsTranslate(moClientInfo, "KW") + " " + dorrador.Sys.Tools.DataTypeFunctions.glDateToWeek(dtStartDate).ToString();
							break;

						case Microsoft.VisualBasic.DateInterval.Month:
							msDescription = Dictionary.gsTranslate(moClientInfo, dtStartDate.ToString("MMM yy", System.Globalization.CultureInfo.CreateSpecificCulture("de-DE")));
							break;

						default:
							// Any other interval kind falls back to the current culture's short
							// date of the start.
							msDescription = dtStartDate.ToShortDateString();
							break;
					}
				}

				return msDescription;
			}
			set { msDescription = value; }
		}

		// Constructors

		// Constructor - Period
		public Interval(ClientInfo oClientInfo, DateTime dtStartDate, Microsoft.VisualBasic.DateInterval lInterval)
		{
			// The end date follows from the interval: Day adds one day, Weekday seven days and
			// Month one calendar month, so a slice starting on the 31st of a month ends on the
			// last day of the following month when that month is shorter.
			moClientInfo = oClientInfo;
			this.dtStartDate = dtStartDate;

			mlInterval = lInterval;

			switch (lInterval)
			{
				case Microsoft.VisualBasic.DateInterval.Day:
					dtEndDate = dtStartDate.AddDays(1);
					break;

				case Microsoft.VisualBasic.DateInterval.Weekday:
					dtEndDate = dtStartDate.AddDays(7);
					break;

				case Microsoft.VisualBasic.DateInterval.Month:
					dtEndDate = dtStartDate.AddMonths(1);
					break;

				default:
					// Unhandled interval kinds give an end equal to the start, which yields an
					// empty window under "Date>=start AND Date<end" filters.
					dtEndDate = dtStartDate;
					break;
			}
		}

		// Constructor - Besonderes Intervall
		public Interval(ClientInfo oClientInfo, DateTime dtStartDate, DateTime dtEndDate, string sDescription)
		{
			// Start, end and label come straight from the caller; client info and the interval
			// kind are not set here and keep their default values.
			this.dtStartDate = dtStartDate;
			this.dtEndDate = dtEndDate;

			msDescription = sDescription;
		}
	}

	/// <summary>
	/// Sums and maintains values typed in by hand, stored per schema, position and date in
	/// tdLiquidityManualValues.
	/// </summary>
	public class LiquidityManualValues : BaseLiquidityMethod
	{
		public override decimal gcGetLiquidityValue(ClientInfo oClientInfo, DateTime dtDateFrom, DateTime dtDateTo, Calculation oParameter)
		{
			const string tables = "tdLiquidityManualValues";
			const string field = "SUM(Value)";

			// Rows are matched on the parameter's SchemaID and PosID; the date filter below then
			// restricts them to the window, and the data layer returns 0 as the default when
			// nothing matches.
			var sWhere = "SchemaID=" + oParameter.SchemaID;
			sWhere = DataTools.gsClauseAnd(sWhere, "PosID=" + oParameter.PosID);

			if (dtDateFrom != DateTime.MinValue)
				sWhere = DataTools.gsClauseAnd(sWhere, "Date>=" + DataTools.gsDate2Sql(dtDateFrom));
			sWhere = DataTools.gsClauseAnd(sWhere, "Date<" + DataTools.gsDate2Sql(dtDateTo));

			return DataMethods.gcGetDBValue(oClientInfo, field, tables, sWhere, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
		}

		/// <summary>
		/// Stores a manual value for the lCount-th interval of a calculation: the calculation row
		/// supplies start date, interval code and schema, and mdtGetDate turns these into the exact
		/// date the value is keyed by. Returns false when no calculation row exists for lCalcID.
		/// </summary>
		public static bool gbUpdateManualValue(ClientInfo oClientInfo, int lCalcID, int lPosID, int lCount, decimal cValue)
		{
			var fields = "StartDate,Interval,SchemaID";
			var tables = "tdLiquidityCalculations";
			var where = "CalcID=" + lCalcID;

			var frs = DataMethods.gfrsGetFastRecordset(oClientInfo, fields, tables, where, nDataSource: dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

			if (!frs.EOF)
			{
				// Columns are read by position, so index 0, 1 and 2 must stay StartDate, Interval
				// and SchemaID in the field list above.
				var dtDate = mdtGetDate(oClientInfo, frs[0].dtValue, frs[1].lValue, lCount);

				if (dtDate != DateTime.MinValue)
				{
					var sUpdate = "Value=" + cValue.gs2Sql();
					int lSchemaID = frs[2].lValue;

	                var sWHere = "SchemaID=" + lSchemaID;
		            sWHere = DataTools.gsClauseAnd(sWHere, "PosID=" + lPosID);
			        sWHere = DataTools.gsClauseAnd(sWHere, "Date=" + DataTools.gsDate2Sql(dtDate));

					// Works as update-or-insert: when the update touches no row, a new row is
					// inserted for the same schema, position and date, and the result of that
					// insert is returned.
					if (DataMethods2.glDBUpdate(oClientInfo, "tdLiquidityManualValues", sUpdate, sWHere) == 0)
						return gbInsertManualValue(oClientInfo, lSchemaID, lPosID, dtDate, cValue);

					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// Inserts one manual value; numbers and date are turned into SQL literals by gs2Sql and
		/// gsDate2Sql.
		/// </summary>
		public static bool gbInsertManualValue(ClientInfo oClientInfo, int lSchemaID, int lPosID, DateTime dtDate, decimal cValue)
		{
			var sb = new FastString();

			sb.bAppend("INSERT INTO tdLiquidityManualValues (SchemaID, PosID, Value, Date) VALUES (");
			sb.bAppend(lSchemaID);
			sb.bAppend(",");
			sb.bAppend(lPosID);
			sb.bAppend(",");
			sb.bAppend(cValue.gs2Sql());
			sb.bAppend(",");
			sb.bAppend(DataTools.gsDate2Sql(dtDate));
			sb.bAppend(")");

			// Success means the statement reports exactly one affected row.
			return DataMethods2.glDBExecute(oClientInfo, sb.sString) == 1;
		}

		/// <summary>
		/// Removes the manual value of the lCount-th interval; returns true only when exactly one
		/// row was deleted, and false when the calculation is missing or its SchemaID is not
		/// positive.
		/// </summary>
		public static bool gbDeleteManualValue(ClientInfo oClientInfo, int lCalcID, int lPosID, int lCount)
		{
			var fields = "StartDate,Interval,SchemaID";
			var tables = "tdLiquidityCalculations";
			var where = "CalcID=" + lCalcID;

			var frs = DataMethods.gfrsGetFastRecordset(oClientInfo, fields, tables, where, nDataSource: dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

			if (!frs.EOF)
			{
				var iSchemaID = frs[2].lValue;

				// A calculation without a positive schema id has no manual values to delete, so
				// the method stops here with false.
				if (iSchemaID > 0)
				{
					var dtDate = mdtGetDate(oClientInfo, frs[0].dtValue, frs[1].lValue, lCount);

					if (dtDate != DateTime.MinValue)
					{
						var sWHere = "SchemaID=" + iSchemaID;
						sWHere = DataTools.gsClauseAnd(sWHere, "PosID=" + lPosID);
						sWHere = DataTools.gsClauseAnd(sWHere, "Date=" + DataTools.gsDate2Sql(dtDate));

						return DataMethods2.glDBDelete(oClientInfo, "tdLiquidityManualValues", sWHere) == 1;
					}
				}
			}
			return false;
		}

		/// <summary>
		/// Maps an interval index to its start date: for a weekly calculation, lCount 3 gives the
		/// start date plus 21 days; for a monthly one, lCount 3 gives the start plus three months.
		/// </summary>
		private static DateTime mdtGetDate(ClientInfo oClientInfo, DateTime dtStartDate, int lInterval, int lCount)
		{
			switch (lInterval)
			{
				case (int)wfInterval.Woche:
					return dtStartDate.AddDays(7 * lCount);

				case (int)wfInterval.Monat:
					return dtStartDate.AddMonths(lCount);

				default:
					// Every other interval code, including Quartal, Halbjahr, Jahr and Einmal,
					// steps by whole days.
					return dtStartDate.AddDays(lCount);
			}
		}
	}

	/// <summary>
	/// Reads one periodic value definition by MethodID and lets the base class spread it over the
	/// requested window.
	/// </summary>
	public class LiquidityPeriodicValues : BaseLiquidityMethod
	{
		public override decimal gcGetLiquidityValue(ClientInfo oClientInfo, DateTime dtDateFrom, DateTime dtDateTo, Calculation oParameter)
		{
			const string tables = "tdLiquidityPeriodicValues";
			const string fields = "Interval,FirstDate,LastDate,Value";

			var interval = wfInterval.Einmal;
			var dtFirstDate = DateTime.MinValue;
			var dtLastDate = DateTime.MinValue;
			decimal cValue = 0;

			string sWhere = "ID=" + oParameter.MethodID;

			Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, fields, tables, sWhere, nDataSource: dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

			if (!rs.EOF)
			{
				interval = (wfInterval)rs["Interval"].lValue;
				// DateTime.TryParse sets the out value to DateTime.MinValue on failure, so an
				// empty or unparsable date simply reaches the base method as MinValue.
				if (!DateTime.TryParse(rs["FirstDate"].sValue, out dtFirstDate))
				{
					// ignore
				}
				if (!DateTime.TryParse(rs["LastDate"].sValue, out dtLastDate))
				{
					// ignore
				}

				cValue = rs["Value"].cValue;
			}

			// When no definition row is found, the call still runs with interval Einmal, both
			// dates at MinValue and a value of 0.
			return gcGetLiquidityPeriodicValue(oClientInfo, dtDateFrom, dtDateTo, dtFirstDate, dtLastDate, interval, cValue);
		}
	}

	/// <summary>
	/// Read-only holder for one position of a liquidity schema; the show and sign-change flags
	/// always start at 0.
	/// </summary>
	public class LiquiditySchemaPos
	{
		//Private Variables
		private int mlPosID;
		private int mlPosTypeID;
		private int mlSchemaID;
		private int mlShowPos;
		private int mlChangeSign;
		private string msColorNegativeValues;


		// Properties

		public int lPosID
		{
			get { return mlPosID; }
		}

		public int lPosTypeID
		{
			get { return mlPosTypeID; }
		}

		public int lSchemaID
		{
			get { return mlSchemaID; }
		}

		public int lShowPos
		{
			get { return mlShowPos; }
		}

		public int lChangeSign
		{
			get { return mlChangeSign; }
		}

		public string sColorNegativeValues
		{
			get { return msColorNegativeValues; }
		}

		// Constructors

		public LiquiditySchemaPos(int lPosID, int lSchemaID, int lPosTypeID, string sColorNegativeValues)
		{
			mlPosID = lPosID;
			mlSchemaID = lSchemaID;
			mlPosTypeID = lPosTypeID;
			msColorNegativeValues = sColorNegativeValues;

			mlChangeSign = 0;
			mlShowPos = 0;
		}

		/// <summary>
		/// This shorter form leaves position id and schema id at 0 and only carries the type and
		/// the colour text.
		/// </summary>
		public LiquiditySchemaPos(int lPosTypeID, string sColorNegativeValues)
		{
			mlPosTypeID = lPosTypeID;
			msColorNegativeValues = sColorNegativeValues;
		}
	}

	/// <summary>
	/// Open customer items whose sales order type has NumberRange 'RA', summed either as gross open
	/// amounts or, when PosValue is "-1", as their net share.
	/// </summary>
	public class RACustomerOpenItems : BaseLiquidityMethod
	{
		/// <summary>
		/// Open items are linked to their sales order by InitialSalesOrderID, or, when that id is
		/// null or 0, by the same customer plus OpenItemNr equal to OrderNumber.
		/// </summary>
		private const string _tables =
			"tdOpenItemsDebtMain oi INNER JOIN tdSalesOrders so ON oi.InitialSalesOrderID=so.OrderID OR (ISNULL(oi.InitialSalesOrderID,0)=0 AND oi.CustomerID=so.CustomerID AND oi.OpenItemNr=so.OrderNumber)";
		const string _defWhere = "t.NumberRange='RA' AND oi.Completed=0";

		public override decimal gcGetLiquidityValue(ClientInfo oClientInfo, DateTime dtDateFrom, DateTime dtDateTo, Calculation oParameter)
		{
			var paymentCondition = oParameter.PaymentCondition;
			var tables = _tables + " INNER JOIN tdSalesOrderTypes t ON so.OrderType=t.OrderType";

			string field = null;
			var sWhere = _defWhere;
			// With PosValue "-1" the query returns order gross sum, order tax sum and the open
			// amount per row instead of one SUM, so the net share can be worked out in code.
			var calcNetValues = oParameter.PosValue == "-1";
			if (calcNetValues)
			{
				// Both branches leave one opening parenthesis unclosed; the optional discount
				// factor is appended and the closing parenthesis is added after the switch.
				field = "so.OrderSumGross, so.TaxSum, ((SumInvoicedInternal-SumPayedInternal-SumCashDiscountInternal)";
			}
			else
			{
				field = "SUM((SumInvoicedInternal-SumPayedInternal-SumCashDiscountInternal)";
			}

			if (!oParameter.AllDivisions)
				sWhere = sWhere.gsClauseAnd("oi.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);

		    string dueDate;
			switch (paymentCondition)
			{
				case (int) PublicEnums.wfPaymentCondition.DueDateCashDiscount1:
					// Discount factor for condition 1: if the first discount date equals the
					// invoice date, that discount is treated as absent and the second one is
					// tried; if both are absent the factor is 1. Example: 1000 open with 3 percent
					// first discount gives 1000 * 0.97 = 970.
					field +=
						"* (case DueDateCashDiscount1 when InitialDate then (case DueDateCashDiscount2 when InitialDate then 1 else (1-CashDiscountPercentage2/100) end) else (1-CashDiscountPercentage1/100) end)";
					// The due date follows the same choice, so the amount and the date it falls on
					// come from the same discount step, with DueDate used when neither discount
					// exists.
					dueDate =
						"(case DueDateCashDiscount1 when InitialDate then (case DueDateCashDiscount2 when InitialDate then DueDate else DueDateCashDiscount2 end) else DueDateCashDiscount1 end)";
					break;

				case (int) PublicEnums.wfPaymentCondition.DueDateCashDiscount2:
					field +=
						"* (case DueDateCashDiscount2 when InitialDate then (case DueDateCashDiscount1 when InitialDate then 1 else (1-CashDiscountPercentage1/100) end) else (1-CashDiscountPercentage2/100) end)";
					dueDate =
						"(case DueDateCashDiscount2 when InitialDate then (case DueDateCashDiscount1 when InitialDate then DueDate else DueDateCashDiscount1 end) else DueDateCashDiscount2 end)";
					break;

				case (int) PublicEnums.wfPaymentCondition.DueDate:
					dueDate = "DueDate";
					break;

				default:
					dueDate = "InitialDate";
					break;
			}
			// Closes the SUM, or in the net variant the open-amount expression; the field text is
			// invalid without it.
			field += ")";

			if (dtDateFrom != DateTime.MinValue)
				sWhere = sWhere.gsClauseAnd(dueDate + ">=" + DataTools.gsDate2Sql(dtDateFrom));
			sWhere = sWhere.gsClauseAnd(dueDate + "<" + DataTools.gsDate2Sql(dtDateTo));

			if (calcNetValues)
			{
				decimal value = 0;
				var rs = DataMethods.grsGetDBRecordset(oClientInfo, field, tables, sWhere, nDataSource: dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				while (!rs.EOF)
				{
					// Column 2 is the open amount, column 0 the order gross sum and column 1 the
					// order tax sum, following the field order built above.
					decimal grossTotal = rs[2].cValue;
					decimal totalinvoiced = rs[0].cValue;
					decimal taxSum = rs[1].cValue;
					decimal netInvoiced = totalinvoiced - taxSum;
					if (grossTotal != 0 && totalinvoiced != 0)
					{
						// The open amount is scaled by net over gross of the order: open 119 on an
						// order of gross 119 with tax 19 gives 119 * 100 / 119 = 100. A zero open
						// amount or zero gross falls back to adding the open amount unchanged.
						value += ((grossTotal*netInvoiced)/totalinvoiced);
					}
					else
					{
						value += grossTotal;
					}
					rs.MoveNext();
				}
				return value;
			}
			else
			{
				// Without the net variant the database does the summing and returns 0 when nothing
				// matches.
				return DataMethods.gcGetDBValue(oClientInfo, field, tables, sWhere, 0,
					dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			}
		}
	}

	/// <summary>
	/// Shared open-items sum for any table with the open-item columns; subclasses only name the
	/// table through Table.
	/// </summary>
	public abstract class OpenItems : BaseLiquidityMethod
	{
		public abstract string Table { get; }

		public override decimal gcGetLiquidityValue(ClientInfo oClientInfo, DateTime dtDateFrom, DateTime dtDateTo, Calculation oParameter)
		{
			var paymentCondition = oParameter.PaymentCondition;

			var field = "SUM((SumInvoicedInternal-SumPayedInternal-SumCashDiscountInternal)";
			var sWhere = "Completed=0";
			// The WaitState condition is passed together with a flag that is true when PosValue is
			// "-1", so that flag decides its use in the filter.
			sWhere = sWhere.gsClauseAnd("WaitState=0", oParameter.PosValue == "-1");

			// Mandant-Spezifisch
			if (!oParameter.AllDivisions)
				sWhere = sWhere.gsClauseAnd("DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);

			string dueDate;
			switch (paymentCondition)
			{
				case (int)PublicEnums.wfPaymentCondition.DueDateCashDiscount1:
					field += "* (case DueDateCashDiscount1 when InitialDate then (case DueDateCashDiscount2 when InitialDate then 1 else (1-CashDiscountPercentage2/100) end) else (1-CashDiscountPercentage1/100) end)";
					dueDate = "(case DueDateCashDiscount1 when InitialDate then (case DueDateCashDiscount2 when InitialDate then DueDate else DueDateCashDiscount2 end) else DueDateCashDiscount1 end)";
					break;

				case (int)PublicEnums.wfPaymentCondition.DueDateCashDiscount2:
					field += "* (case DueDateCashDiscount2 when InitialDate then (case DueDateCashDiscount1 when InitialDate then 1 else (1-CashDiscountPercentage1/100) end) else (1-CashDiscountPercentage2/100) end)";
					dueDate = "(case DueDateCashDiscount2 when InitialDate then (case DueDateCashDiscount1 when InitialDate then DueDate else DueDateCashDiscount1 end) else DueDateCashDiscount2 end)";
					break;

				case (int)PublicEnums.wfPaymentCondition.DueDate:
					dueDate = "DueDate";
					break;

				default:
					dueDate = "InitialDate";
					break;
			}
			field += ")";

			if (dtDateFrom != DateTime.MinValue)
				sWhere = sWhere.gsClauseAnd(dueDate + ">=" + DataTools.gsDate2Sql(dtDateFrom));
			sWhere = sWhere.gsClauseAnd(dueDate + "<" + DataTools.gsDate2Sql(dtDateTo));

			// The same field, payment-condition factor and due-date filter as the customer variant
			// are applied, but against the subclass table and without an order join.
			return DataMethods.gcGetDBValue(oClientInfo, field, Table, sWhere, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
		}
	}

	/// <summary>
	/// Sums the value of purchase order quantities not yet delivered in the window, with the
	/// payment condition taken from each order's default payment row.
	/// </summary>
	public class OpenOffers : BaseLiquidityMethod
	{
		public override decimal gcGetLiquidityValue(ClientInfo oClientInfo, DateTime dtDateFrom, DateTime dtDateTo, Calculation oParameter)
		{
            FastString sTables = new FastString(); sTables.bAppend("tdPurchaseOrders ");
            sTables.bAppend("INNER JOIN tdPurchaseOrderPos ON tdPurchaseOrders.OrderID=tdPurchaseOrderPos.OrderID ");
            sTables.bAppend("INNER JOIN tdPurchaseOrderMainPos ON tdPurchaseOrderPos.MainPosID=tdPurchaseOrderMainPos.MainPositionID ");
            sTables.bAppend("AND tdPurchaseOrderMainPos.InitialOrderID=tdPurchaseOrders.OrderID ");
            sTables.bAppend("INNER JOIN tdPurchaseOrderTypes ON tdPurchaseOrders.OrderType=tdPurchaseOrderTypes.OrderType ");
            sTables.bAppend("LEFT JOIN tdPurchaseOrderPayments p ON p.OrderID=tdPurchaseOrders.OrderID AND p.IsDefault=-1");

			// Per row the value is turnover per base unit times the open quantity State1 minus
			// State2; the SUM and the inner parenthesis are closed once the payment term text is
			// appended.
			var sField = "SUM((tdPurchaseOrderPos.InternalTurnover * (tdPurchaseOrderMainPos.State1-tdPurchaseOrderMainPos.State2)/tdPurchaseOrderPos.BaseQuantity)";

            var sWhere = new FastString(); sWhere.bAppend("tdPurchaseOrders.OrderID=tdPurchaseOrderMainPos.InitialOrderID ");
            sWhere.bAppend("AND tdPurchaseOrders.Completed=0 ");
            sWhere.bAppend("AND tdPurchaseOrders.OrderCompleted1=0 ");
            sWhere.bAppend("AND tdPurchaseOrders.OrderCompleted=0 ");
            sWhere.bAppend("AND tdPurchaseOrderTypes.StateOutput=1 ");
            sWhere.bAppend("AND tdPurchaseOrderMainPos.State1>tdPurchaseOrderMainPos.State2 ");
            sWhere.bAppend("AND tdPurchaseOrderMainPos.Completed1=0 ");
            // The filter keeps only rows with positive base quantity, which keeps the division in
            // the field from dividing by zero, and only rows where State1 exceeds State2.
            sWhere.bAppend("AND tdPurchaseOrderPos.BaseQuantity>0 ");

			// Mandant-Spezifisch
			if (!oParameter.AllDivisions)
            {
                sWhere.bAppend("AND tdPurchaseOrders.DivisionNr=");
                sWhere.bAppend(oClientInfo.oClientProperties.lDivisionNr);
            }

            var sDate = "tdPurchaseOrderPos.DeliveryDate";
			// sDate is passed by reference, so the date filter below uses whatever date expression
			// gsGetPaymentCoefficient leaves there, and its returned text is appended to the sum
			// field.
			var sDueDate = BaseLiquidityMethod.gsGetPaymentCoefficient(ref sDate, "p",
				oParameter.PaymentCondition);
            sField += sDueDate + ")";

			if (dtDateFrom != DateTime.MinValue)
			{
                sWhere.bAppend(" AND ");
                sWhere.bAppend(sDate);
                sWhere.bAppend(">=");
                sWhere.bAppend(DataTools.gsDate2Sql(dtDateFrom));
            }
            sWhere.bAppend(" AND ");
            sWhere.bAppend(sDate);
            sWhere.bAppend("<");
            sWhere.bAppend(DataTools.gsDate2Sql(dtDateTo));

			return DataMethods.gcGetDBValue(oClientInfo, sField, sTables.sString, sWhere.sString, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
		}
	}

	/// <summary>
	/// Projects recurring bookings into the window: each active position contributes its discounted
	/// amount once if one of its occurrences falls inside the window.
	/// </summary>
	public class PeriodicBooking : BaseLiquidityMethod
	{
		public override decimal gcGetLiquidityValue(ClientInfo oClientInfo, DateTime dtDateFrom, DateTime dtDateTo, Calculation oParameter)
		{
			var sTables = "tdPeriodicBookingPos bp LEFT JOIN tdPaymentConditions p ON bp.PaymentCondition=p.ConditionID";

			var paymentCondition = oParameter.PaymentCondition;
			var posValue = oParameter.PosValue;

			var fields = new FastString(); fields.bAppend("(BookingAmountInternal*BookingDirection) AS BookingAmountInternal,StartPeriod,EndPeriod,IntervalType,BookingDate");
			// The payment condition picks which discount days and percent are read; DueDate uses
			// the payment target days with no discount, and any other code uses none.
			switch (paymentCondition)
			{
				case (int)PublicEnums.wfPaymentCondition.DueDateCashDiscount1:
					fields.bAppend(",CashDiscountDuration1 AS DiscountDuration,CashDiscountPercent1 AS DiscountPercent");
					break;
				case (int)PublicEnums.wfPaymentCondition.DueDateCashDiscount2:
					fields.bAppend(",CashDiscountDuration2 AS DiscountDuration,CashDiscountPercent2 AS DiscountPercent");
					break;
				case (int)PublicEnums.wfPaymentCondition.DueDate:
					fields.bAppend(",PaymentTarget AS DiscountDuration,0 AS DiscountPercent");
					break;
				default:
					fields.bAppend(",0 AS DiscountDuration,0 AS DiscountPercent");
					break;
			}

			var sWhere = "bp.InActive=0 AND BookingDirection<>0";
			if (!oParameter.AllDivisions)
				sWhere = sWhere.gsClauseAnd("DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);

			if (!string.IsNullOrEmpty(posValue))
				sWhere = sWhere.gsClauseAnd("PeriodicBookingGroup=" + posValue.gs2Sql());

			if (dtDateFrom != DateTime.MinValue)
			{
				var iPeriod = Period.glDate2Period(oClientInfo, dtDateFrom);
				sWhere = sWhere.gsClauseAnd("StartPeriod<=" + iPeriod);
			}
			var periodTo = Period.glDate2Period(oClientInfo, dtDateTo);
			// Positions must have started by the period of dtDateFrom and, when an end period is
			// set, must still run in the period of dtDateTo.
			sWhere = sWhere.gsClauseAnd("(EndPeriod IS NULL OR EndPeriod=0 OR EndPeriod>=" + periodTo + ")");

			// Positions that already have a journal booking with account type 2 or 3 on either
			// side inside the window are left out, so an executed booking is not counted twice.
			sWhere += " AND bp.PosID NOT IN (select pbj.PosID from tdPeriodicBookingJournal pbj ";
			sWhere += "INNER JOIN tdBookingJournalPos bjp ON pbj.SessionPosID=bjp.SessionPosID ";
			sWhere += "WHERE (AccountType IN (2,3) OR ContraAccountType IN(2,3)) AND bjp.BookingDate<";
			sWhere += dtDateTo.gs2Sql();
			if (dtDateFrom != DateTime.MinValue)
			{
				sWhere += " AND bjp.BookingDate>=";
				sWhere += dtDateFrom.gs2Sql();
			}
			sWhere += ")";

			decimal value = 0;
			var rs = DataMethods.grsGetDBRecordset(oClientInfo, fields.sString, sTables, sWhere, nDataSource: dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			while (!rs.EOF)
			{
				var iStartPeriod = rs["StartPeriod"].lValue;
				var iEndPeriod = rs["EndPeriod"].lValue;
				var iIntervalType = rs["IntervalType"].lValue;
				var discountPercent = rs["DiscountPercent"].cValue;
				var discountDuration = rs["DiscountDuration"].lValue;
				// The signed amount is reduced by the discount percent: 200 with 2 percent gives
				// 196.
				var cAmount = rs["BookingAmountInternal"].cValue * (1 - discountPercent / 100);

				var dtBookingDate = rs["BookingDate"].dtValue;

				// Months between occurrences. IntervalType is the periodic booking's own code:
				// 0 monthly, 1 every two months, 2 quarterly, 3 half-yearly, 4 yearly. Any other
				// value leaves 0, and mcGetBookingAmount then does not shift the first date.
				int iMonths = 0;
				switch (iIntervalType)
				{
					case 0:
						iMonths = 1;
						break;

					case 1:
						iMonths = 2;
						break;

					case 2:
						iMonths = 3;
						break;

					case 3:
						iMonths = 6;
						break;

					case 4:
						iMonths = 12;
						break;
				}

				DateTime dtFirstDate;

				// Without an explicit booking date the first occurrence is the date from
				// Period.gdtPeriod2Date for the start period.
				if (dtBookingDate == DateTime.MinValue)
					dtFirstDate = Period.gdtPeriod2Date(oClientInfo, iStartPeriod, true);
				else
					dtFirstDate = dtBookingDate;

				// Both first and last dates are moved by the discount or payment days, so
				// occurrences are counted on the day they are paid.
				dtFirstDate = dtFirstDate.AddDays(discountDuration);

				DateTime dtLastDate;
				// End period 0 means the booking never ends.
				if (iEndPeriod == 0)
					dtLastDate = DateTime.MaxValue;
				else
				{
					dtLastDate = Period.gdtPeriod2Date(oClientInfo, iEndPeriod, true);
					if (dtBookingDate > DateTime.MinValue)
					{
						// Booking days after 28 move the last date to one month later minus one
						// day, so months without that day number do not make the constructor fail;
						// other days keep the booking's day of month in the end period's month.
						if (dtBookingDate.Day > 28)
							dtLastDate = dtLastDate.AddMonths(1).AddDays(-1);
						else
						{
							dtLastDate = new DateTime(dtLastDate.Year, dtLastDate.Month, dtBookingDate.Day);
						}
					}
					dtLastDate = dtLastDate.AddDays(discountDuration);
				}

				value += mcGetBookingAmount(oClientInfo, dtDateFrom, dtDateTo, dtFirstDate, dtLastDate, iMonths, cAmount);
				rs.MoveNext();
			}
			return value;
		}

		/// <summary>
		/// Decides whether one occurrence falls into [dtDateFrom, dtDateTo): it jumps from the
		/// first date to the latest occurrence not later than the clamped last date and tests only
		/// that one.
		/// </summary>
		private decimal mcGetBookingAmount(ClientInfo oClientInfo, DateTime dtDateFrom, DateTime dtDateTo, DateTime dtFirstDate, DateTime dtLastDate, int lMonths, decimal cValue)
		{
			// An open-ended window counts nothing here, unlike the other methods, which treat
			// MinValue as no lower bound.
			if (dtDateFrom == DateTime.MinValue)
				return 0;

			if (dtFirstDate > dtDateTo || dtLastDate < dtDateFrom)
				return 0;

			// dtLastDate muss bis maximal zum letzten Tag von dtDateRange gehen
			if (dtLastDate >= dtDateTo)
				dtLastDate = dtDateTo.AddDays(-1);

			// DateDiff with Month counts calendar month boundaries crossed, ignoring the day of
			// month.
			var lRange = Microsoft.VisualBasic.DateAndTime.DateDiff(Microsoft.VisualBasic.DateInterval.Month, dtFirstDate, dtLastDate, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1);

			// Example, quarterly (3): first date on the 10th of month 1, window covering month 8;
			// the range is 7 months, rounded down to 6, so the first date becomes the 10th of
			// month 7, which lies before the window and yields 0. For a window covering month 10
			// the range is 9 and the 10th of month 10 counts.
			if (lRange > 0 && lMonths > 0)
			{
				// auf den Monat runden, in dem buchungsdatum im buchungsinterval liegt
				lRange = (lRange / lMonths) * lMonths;

				// Datum auf Range-Beginn-Datum setzen
				dtFirstDate = dtFirstDate.AddMonths(Convert.ToInt32(lRange));
			}

			// When no interval applies or the range is not positive, the first date itself is
			// tested.
			return dtFirstDate >= dtDateFrom && dtFirstDate <= dtLastDate ? cValue : 0;
		}
	}

	/// <summary>
	/// Nested enums used by the liquidity methods, added to the base data enums.
	/// </summary>
	public class PublicEnums : dorrador.Sys.Data.PublicEnums
	{
		public enum wfEnumPosType
		{
			Text = 0,
			Formel = 1,
			PeriodenWerte = 2,
			DorradorWert = 3,
			Teilsummenposition = 4,
			Summenposition = 5,
			VoraussichtlicheLiquideMittel = 6,
			Gesamtsumme = 7,
			ManuelleEingabe = 8
		}

		public enum wfInterval
		{
			Einmal = -1,
			Tag = 0,
			Woche = 1,
			Monat = 2,
			Quartal = 3,
			Halbjahr = 4,
			Jahr = 5
		}

		public enum wfLiquidityBegin
		{
			PeriodBegin = 0,
			Today = 1
		}

		/// <summary>
		/// Payment-condition codes; any other value, such as 0, makes the methods fall back to the
		/// invoice date and no discount.
		/// </summary>
		public enum wfPaymentCondition
		{
			DueDate = 1,
			DueDateCashDiscount1 = 2,
			DueDateCashDiscount2 = 3
		}
	}

	/// <summary>
	/// Supplies table joins and value field for purchase blanket orders to the OpenBlanketOrders
	/// base.
	/// </summary>
	public class PurchaseOpenBlanketOrders : OpenBlanketOrders
	{
		public override string Tables
		{
			get
			{
				var sb = new StringBuilder("tdBlanketPurchaseOrders bo");
				sb.Append(" INNER JOIN tdBlanketPurchaseOrderProducts bop ON bop.BlanketOrderID=bo.BlanketOrderID");
				sb.Append(" INNER JOIN tdPurchaseOrderPos sop ON bop.InitialPurchaseOrderPosID=sop.OrderPosID");
				sb.Append(" INNER JOIN tdPurchaseOrders so ON bo.PurchaseOrderID=so.OrderID");

				return sb.ToString();
			}
		}

		public override string Field
		{
			get
			{
				var sb = new StringBuilder("sop.InternalTurnover");
				// Turnover per base unit, with a null or zero quantity treated as 1, times the
				// quantity still open, which is the base quantity minus the summed State1 of main
				// positions linked to this blanket product.
				sb.Append("/(case when sop.BaseQuantity is null or sop.BaseQuantity=0 then 1 else sop.BaseQuantity end)");
				sb.Append("*(sop.BaseQuantity -");
				sb.Append("(SELECT ISNULL(SUM(State1),0) FROM tdPurchaseOrderMainPos mp");
				sb.Append(" WHERE mp.MainPositionID IN (SELECT MainPosID FROM tdBlanketPurchaseOrderProductPos bopp");
				sb.Append(" WHERE bopp.BlanketOrderProductID=bop.BlanketOrderProductID)))");

				return sb.ToString();
			}
		}
	}

	/// <summary>
	/// Sums unprocessed purchase proposals due for delivery in the window, converted into the
	/// internal currency.
	/// </summary>
	public class PurchaseProposals : BaseLiquidityMethod
	{
		public override decimal gcGetLiquidityValue(ClientInfo oClientInfo, DateTime dtDateFrom, DateTime dtDateTo, Calculation oParameter)
		{
			var sTables = "tdPurchaseProposalBatches ppb INNER JOIN tdPurchaseProposals pp ON pp.BatchID=ppb.BatchID INNER JOIN tdProducts p ON pp.ProductID=p.ProductID";
			// Proposal value is quantity per price unit times price, minus the discount percent,
			// with price unit 0 read as 1: quantity 10, price unit 1, price 5 and discount 10 give
			// 50 - 5 = 45.
			var sFields = "pp.CurrUnit, ((pp.Quantity/(CASE pp.PriceUnit WHEN 0 THEN 1 ELSE pp.PriceUnit END))*pp.Price)-((((pp.Quantity/(CASE pp.PriceUnit WHEN 0 THEN 1 ELSE pp.PriceUnit END))*pp.Price)*pp.Discount)/100) [wfSum]";
			var sWhere = "pp.ProcessDate IS NULL";

			// Mandant-Spezifisch
			if (!oParameter.AllDivisions)
				sWhere = sWhere.gsClauseAnd("ppb.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);

			if (dtDateFrom != DateTime.MinValue)
				sWhere = DataTools.gsClauseAnd(sWhere, "pp.DeliveryDate>=" + DataTools.gsDate2Sql(dtDateFrom));
			sWhere = DataTools.gsClauseAnd(sWhere, "pp.DeliveryDate<" + DataTools.gsDate2Sql(dtDateTo));

			string sCurrUnit = Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);
			Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sWhere, nDataSource: dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			decimal cValue = 0;
			while (!rs.EOF)
			{
				// Each row is converted from its own currency into the internal currency of the
				// current period at the client's booking date before adding, so rows in different
				// currencies can be summed.
				cValue += Currencies.gcCurrConvert(oClientInfo, rs.get_Fields("wfSum").cValue, oClientInfo.oClientProperties.dtBookingDate, rs.get_Fields("CurrUnit").sValue, 0, sCurrUnit, 0, true);
				rs.MoveNext();
			}
			return cValue;
		}
	}
}
