using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

using dorrador.BusinessTasks.Accounting.Main;
using dorrador.FrontendSystem.AspSystem;
using dorrador.Sys.Data;
using dorrador.Sys.Eval;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

using DateInterval = Microsoft.VisualBasic.DateInterval;

namespace dorrador.BusinessTasks.Accounting.AccountingLiquidity
{
	public class Calculation
	{
		#region private fields/properties

		/// <summary>
		/// Passed to every database, translation and error call; all constructors set it first.
		/// </summary>
		private ClientInfo moClientInfo;
		/// <summary>
		/// Raw period count; only IntervalCount and gbInitProcess clamp it.
		/// </summary>
		private Int64 mlIntervalCount;
		/// <summary>
		/// Start of the overdue column when the columns are built by moGetIntervals; set only by
		/// gbInit, otherwise left at DateTime.MinValue.
		/// </summary>
		private DateTime mdtDateFrom;
		private DateTime mdtEndDate;

		/// <summary>
		/// Built lazily by the Intervals getter, or eagerly by the parameter constructor once
		/// gbInit succeeds.
		/// </summary>
		private List<Interval> mIntervals;

		#endregion

		#region public properties

		/// <summary>
		/// Interval die in den LiquidityManual-INfogrids genutzt werden kann
		/// </summary>
		public int Interval { get; set; }

		/// <summary>
		/// Stored in the header row as -1 when true and 0 otherwise; when false, the account
		/// balance is limited to the current division.
		/// </summary>
		public bool AllDivisions { get; set; }

		public string Description { get; set; }

		public decimal LiquidFunds { get; set; }

		/// <summary>
		/// PaymentCondition, PosID, MethodID and PosValue are overwritten for each schema position
		/// in glCreateCalculation, so a liquidity method reads the values of the position currently
		/// being processed through the Calculation instance it receives.
		/// </summary>
		public int PaymentCondition { get; set; }

		public int PosID { get; set; }

		public int MethodID { get; set; }

		public string PosValue { get; set; }

		/// <summary>
		/// Zero means no schema was chosen; glCreateCalculation and gbInit both reject that case.
		/// </summary>
		public int SchemaID { get; private set; }

		public int CalcID { get; private set; }

		/// <summary>
		/// Zero makes FirstDate fall back to StartDate, the start of the period; any other value
		/// keeps FirstDate at today.
		/// </summary>
		public int LiquidityBegin { get; private set; }

		/// <summary>
		/// DateInterval, das den Zeitraum der Intervalle bestimmt
		/// </summary>
		public DateInterval DateInterval { get; private set; }

		/// <summary>
		/// Anzahl der Intervalle in der Liquiditätsplanung
		/// </summary>
		public Int64 IntervalCount
		{
			get
			{
				// Values above 60 are cut to 60 and one error entry is added. Later reads return
				// 60 without adding another entry, because the field itself has been changed.
				if (mlIntervalCount > 60)
				{
					mlIntervalCount = 60;
					string warning = Dictionary.gsTranslate(moClientInfo, "Anzahl von Perioden auf 60 begrenzt.");
					moClientInfo.oErrors.bAdd(0, warning, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
				}
				return mlIntervalCount;
			}
		}

		/// <summary>
		/// Datum des ersten Wertes
		/// </summary>
		public DateTime FirstDate { get; private set; }

		/// <summary>
		/// Datum von dem aus gerechnet wird (Springt nach KW/Monatslogik auf erste KW bzw Monatserstag)
		/// </summary>
		public DateTime StartDate { get; private set; }

		/// <summary>
		/// Datum bis zu dem die Rechung läuft
		/// </summary>
		public DateTime EndDate
		{
			get { return mdtEndDate; }
		}

		/// <summary>
		/// Liste alle Intervalle mit im Record Set
		/// </summary>
		public List<Interval> Intervals
		{
			get
			{
				// Built on first access, so the dates and IntervalCount must be set before the
				// first read.
				if (mIntervals == null)
					mIntervals = moGetIntervals(moClientInfo);
				return mIntervals;
			}
		}

		/// <summary>
		/// Stays null until mGetPrepaymentReferenceOrders runs.
		/// </summary>
		public HashSet<int> PrepaymentReferenceOrders { get; private set; }
		#endregion

		#region Constructors
		public Calculation(ClientInfo oClientInfo)
		{
			moClientInfo = oClientInfo;
		}

		/// <summary>
		/// Builds the intervals only when gbInit accepts the parameters. If it fails, the errors
		/// are in oClientInfo.oErrors and Intervals is built later on first access.
		/// </summary>
		public Calculation(ClientInfo oClientInfo, DynamicObject oParameters)
			: this(oClientInfo)
		{
			if (gbInit(oParameters))
				mIntervals = moGetIntervals(moClientInfo);
		}

		/// <summary>
		/// Derives the dates from today and the given count, without gbInit's validation. The
		/// interval codes are 1 for weeks, 2 for months and anything else for days.
		/// </summary>
		public Calculation(ClientInfo oClientInfo, int lSchemaID, int lInterval, int lIntervalCount, int lLiquidityBegin, bool bAllDivisions)
			:this(oClientInfo)
		{
			SchemaID = lSchemaID;
			Interval = lInterval;
			mlIntervalCount = lIntervalCount;
			AllDivisions = bAllDivisions;
			LiquidityBegin = lLiquidityBegin;

			DateTime today = DateTime.Today;
			switch (Interval)
			{
				case 1:
					DateInterval = DateInterval.Weekday;
					// Moves back to Monday, since DayOfWeek counts from Sunday = 0. A Wednesday
					// (3) gives AddDays(-2).
					StartDate = today.AddDays(1 - (int)today.DayOfWeek);
					mdtEndDate = today.AddDays(7 * lIntervalCount);
					// Snaps the end date to the Monday of its own week, the same way as StartDate.
					mdtEndDate = EndDate.AddDays(1 - (int)EndDate.DayOfWeek);
					break;
				case 2:
					DateInterval = DateInterval.Month;
					StartDate = new DateTime(today.Year, today.Month, 1);
					// Example: with a count of 3 and today in the middle of a month, the end
					// becomes the first day of the fourth month after the current one.
					mdtEndDate = today.AddMonths(lIntervalCount);
					mdtEndDate = new DateTime(EndDate.Year, EndDate.Month, 1);
					mdtEndDate = EndDate.AddMonths(1);
					break;
				default:				// Tag ist default
					DateInterval = DateInterval.Day;
					StartDate = today;
					mdtEndDate = today.AddDays(lIntervalCount);
					break;
			}
			// FirstDate is the boundary between the overdue column and the first period.
			if (lLiquidityBegin == 0)
				FirstDate = StartDate;
			else
				FirstDate = today;

			// A stored "LiquidFunds" setting takes precedence; otherwise the balance of the
			// favourite accounts is computed.
			string sLiquidFunds = InfoViewTools.gsGetInfoViewSetting(oClientInfo, "LiquidityInfo", "LiquidFunds");
			if (string.IsNullOrEmpty(sLiquidFunds))
			{
				LiquidFunds = gcGetAccountBalance(oClientInfo, bAllDivisions);
			}
			else
			{
				LiquidFunds = DataTypeFunctions.gcCCur(sLiquidFunds);
			}
		}

		/// <summary>
		/// Collects reference order numbers only for the sources whose MethodID (5 or 10) appears
		/// in the schema. UnionWith removes duplicates, so an order found by both sources is kept
		/// once.
		/// </summary>
		internal void mGetPrepaymentReferenceOrders()
		{
			PrepaymentReferenceOrders = new HashSet<int>();

			if (mbMethodExists(moClientInfo, SchemaID, 5))
			{
				PrepaymentReferenceOrders.UnionWith(
					SalesOrdersChargeableOrders.mGetReferenceOrders(moClientInfo, this, "RA"));
			}
			if (mbMethodExists(moClientInfo, SchemaID, 10))
			{
				PrepaymentReferenceOrders.UnionWith(
					DeliverableOrders.mGetReferenceOrders(moClientInfo, this, "RA"));
			}
		}
		#endregion

		#region Create Calculation
		/// <summary>
		/// Builds and stores a full calculation from an already configured instance. Returns the
		/// new CalcID, or -1 once an error has been added to oClientInfo.oErrors. Rows inserted
		/// before a failure stay in the tables until the next run for the same schema and user
		/// deletes them.
		/// </summary>
		public static int glCreateCalculation(ClientInfo oClientInfo, Calculation oParams)
		{
			if (oParams.SchemaID == 0)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Es wurde keine Schema gewählt."));
				return -1;
			}

			// The old rows are deleted before the new header is inserted, so only the newest
			// calculation per schema and user remains.
			oParams.mEmptyOldLiquidityCalculations(oClientInfo);
			int CalcID = oParams.mlAddLiquidityCalculation(oClientInfo);
			if (CalcID == -1)
				return -1;

			// An unparsable or missing setting leaves dateFrom at DateTime.MinValue, so column 0
			// then covers everything before FirstDate. A date later than FirstDate is pulled back
			// to FirstDate.
			DateTime dateFrom = DateTime.MinValue;
			string sDateFrom = InfoViewTools.gsGetInfoViewSetting(oClientInfo, "LiquidityInfo", "DateFrom");
			if (!string.IsNullOrEmpty(sDateFrom))
			{
				if (DateTime.TryParse(sDateFrom, out dateFrom))
				{
					if (dateFrom > oParams.FirstDate)
					{
						dateFrom = oParams.FirstDate;
					}
				}
			}

			// Column index 0 is always the overdue column; bCalculateValue uses that index to skip
			// some position types.
			Interval interval0 = new Interval(oClientInfo, dateFrom, oParams.FirstDate, Dictionary.gsTranslate(oClientInfo, "Überfällig"));
			mbAddLiquidityCalcColumn(oClientInfo, CalcID, 0, interval0.Description);

			List<Interval> columns = new List<Interval>();
			columns.Add(interval0);

			// Each period starts at the previous period's EndDate. The first one is stretched or
			// shortened to start at FirstDate, so it joins the overdue column without a gap.
			// Reading IntervalCount can cap the loop at 60.
			DateTime startDate = oParams.StartDate;
			Int64 lMax = oParams.IntervalCount;
			for (Int64 i = 1; i <= lMax; i++)
			{
				Interval currentInterval = new Interval(oClientInfo, startDate, oParams.DateInterval);
				if (i == 1)
					currentInterval.StartDate = oParams.FirstDate;
				mbAddLiquidityCalcColumn(oClientInfo, CalcID, i, currentInterval.Description);
				startDate = currentInterval.EndDate;
				columns.Add(currentInterval);
			}

			// Only the three position types handled by the switch below are fetched, so
			// liquidityMethod is never left null after the switch.
			string sWhere = "SchemaID=" + oParams.SchemaID + " AND PosTypeID IN (" + (int)PublicEnums.wfEnumPosType.PeriodenWerte + "," + (int)PublicEnums.wfEnumPosType.DorradorWert + "," + (int)PublicEnums.wfEnumPosType.ManuelleEingabe + ")";
			string sOrderBy = "PosIndex";
			string sColumns = "PosID, PosTypeID, MethodID, PosDescription, PaymentCondition, PosValue";
			string sInfoGrid = "tdLiquiditySchemaPos";
			Recordset SchemaPos = DataMethods.grsGetDBRecordset(oClientInfo, sColumns, sInfoGrid, sWhere, "", sOrderBy, PublicEnums.wfEnumDataSources.wfDataSourceData);
			while (!SchemaPos.EOF)
			{
				int PosID = SchemaPos["PosID"].lValue;
				int PosTypeID = SchemaPos["PosTypeID"].lValue;
				// Each position sets its own fields on oParams before its values are computed.
				// Values are inserted as they are produced, so a later position in PosIndex order
				// can read earlier ones from tdLiquidityCalcValues.
				BaseLiquidityMethod liquidityMethod = null;
				switch (PosTypeID)
				{
					case (int)PublicEnums.wfEnumPosType.DorradorWert:	// Methode
						int MethodID = SchemaPos["MethodID"].lValue;
						liquidityMethod = BaseLiquidityMethod.goGetLiquidityMethodInstance(oClientInfo, MethodID);
						// An unknown MethodID aborts the whole run after reporting the position
						// description.
						if (liquidityMethod == null)
						{
							oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Position Bezeichnung") + ":");
							oClientInfo.oErrors.bAdd(SchemaPos["PosDescription"].sValue);
							return -1;
						}
						oParams.PosValue = SchemaPos["PosValue"].sValue;
						oParams.MethodID = MethodID;
						oParams.PosID = PosID;
						break;
					case (int)PublicEnums.wfEnumPosType.PeriodenWerte: // Kalkulation
						oParams.MethodID = SchemaPos["MethodID"].lValue;
						liquidityMethod = new LiquidityPeriodicValues();
						break;
					case (int)PublicEnums.wfEnumPosType.ManuelleEingabe: // User
						liquidityMethod = new LiquidityManualValues();
						oParams.PosID = SchemaPos["PosID"].lValue;
						break;
				}

				int ColumnIndex = 0;
				// PaymentCondition is set after the switch but before the column loop, so every
				// position type gets its own value.
				oParams.PaymentCondition = SchemaPos["PaymentCondition"].lValue;
				foreach (Interval column in columns)
				{
					decimal value;
					// When bCalculateValue returns false, 0 is stored instead of calling the
					// method, so every position still has one row per column.
					if (bCalculateValue(ColumnIndex, PosTypeID, liquidityMethod))
						value = liquidityMethod.gcGetLiquidityValue(oClientInfo, column.StartDate, column.EndDate, oParams);
					else
						value = 0;
					if (!mbAddLiquidityValue(oClientInfo, CalcID, PosID, ColumnIndex, value))
					{
						oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern der Daten") + ": " + "mbAddLiquidityValue");
						return -1;
					}
					ColumnIndex++;
				}
				SchemaPos.MoveNext();
			}
			SchemaPos.Close();

			return CalcID;
		}

		/// <summary>
		/// Parameter-driven variant: gbInit validates and derives the dates, and the columns come
		/// from the Intervals list. Column 0 therefore begins at the form's "txtDateFrom" instead
		/// of the info view setting.
		/// </summary>
		public static int glCreateCalculation(ClientInfo oClientInfo, DynamicObject oParameter)
		{
			Calculation oParams = new Calculation(oClientInfo);
			if (!oParams.gbInit(oParameter))
				return -1;
			
			oParams.mEmptyOldLiquidityCalculations(oClientInfo);
			int CalcID = oParams.mlAddLiquidityCalculation(oClientInfo);
			if (CalcID == -1)
				return -1;
			// Must be set before mAddLiquidityCalcColumns, which reads the CalcID property instead
			// of taking a parameter.
			oParams.CalcID = CalcID;

			oParams.mAddLiquidityCalcColumns(oClientInfo, oParams.Intervals);

			string sWhere = "SchemaID=" + oParams.SchemaID + " AND PosTypeID IN (" + (int)PublicEnums.wfEnumPosType.PeriodenWerte + "," + (int)PublicEnums.wfEnumPosType.DorradorWert + "," + (int)PublicEnums.wfEnumPosType.ManuelleEingabe + ")";
			string sOrderBy = "PosIndex";
			string sColumns = "PosID, PosTypeID, MethodID, PosDescription, PaymentCondition, PosValue";
			string sInfoGrid = "tdLiquiditySchemaPos";
			Recordset SchemaPos = DataMethods.grsGetDBRecordset(oClientInfo, sColumns, sInfoGrid, sWhere, "", sOrderBy, PublicEnums.wfEnumDataSources.wfDataSourceData);
			while (!SchemaPos.EOF)
			{
				int PosID = SchemaPos["PosID"].lValue;
				int PosTypeID = SchemaPos["PosTypeID"].lValue;
				BaseLiquidityMethod liquidityMethod = null;
				switch (PosTypeID)
				{
					case (int)PublicEnums.wfEnumPosType.DorradorWert:	// Methode
						int MethodID = SchemaPos["MethodID"].lValue;
						liquidityMethod = BaseLiquidityMethod.goGetLiquidityMethodInstance(oClientInfo, MethodID);
						if (liquidityMethod == null)
						{
							oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Position Bezeichnung") + ":");
							oClientInfo.oErrors.bAdd(SchemaPos["PosDescription"].sValue);
							return -1;
						}
						oParams.PosValue = SchemaPos["PosValue"].sValue;
						oParams.MethodID = MethodID;
						oParams.PosID = PosID;
						break;
					case (int)PublicEnums.wfEnumPosType.PeriodenWerte: // Kalkulation
						oParams.MethodID = SchemaPos["MethodID"].lValue;
						liquidityMethod = new LiquidityPeriodicValues();
						break;
					case (int)PublicEnums.wfEnumPosType.ManuelleEingabe: // User
						liquidityMethod = new LiquidityManualValues();
						oParams.PosID = SchemaPos["PosID"].lValue;
						break;
				}

				int ColumnIndex = 0;
				oParams.PaymentCondition = SchemaPos["PaymentCondition"].lValue;
				// Iterates the same Intervals list that produced the column rows, so ColumnIndex
				// matches the stored ColumnIndex.
				foreach (Interval column in oParams.Intervals)
				{
					decimal value;
					if (bCalculateValue(ColumnIndex, PosTypeID, liquidityMethod))
						value = liquidityMethod.gcGetLiquidityValue(oClientInfo, column.StartDate, column.EndDate, oParams);
					else
						value = 0;
					if (!mbAddLiquidityValue(oClientInfo, CalcID, PosID, ColumnIndex, value))
					{
						oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern der Daten") + ": " + "mbAddLiquidityValue");
						return -1;
					}
					ColumnIndex++;
				}
				SchemaPos.MoveNext();
			}
			SchemaPos.Close();

			return CalcID;
		}
		#endregion

		/// <summary>
		/// Reads the form fields into this instance. Returns false after adding a translated error
		/// when the schema is missing, "txtDateTo" is not a date, "txtDateFrom" lies after today,
		/// or the derived period count is below 1.
		/// </summary>
		internal bool gbInit(DynamicObject oParameters)
		{
			SchemaID = oParameters.get_lProp("txtLiquiditySchema", 0);
			if (SchemaID == 0)
			{
				moClientInfo.oErrors.bAdd(Dictionary.gsTranslate(moClientInfo, "Es wurde keine Schema gewählt."));
				return false;
			}

			LiquidityBegin = oParameters.get_lProp("cboLiquidityBegin", 0);
			// FirstDate starts as today so the "from" date check and the period alignment below
			// work from today.
			FirstDate = DateTime.Today;
			if (!DateTime.TryParse(oParameters.get_sProp("txtDateTo", ""), out mdtEndDate))
			{
				moClientInfo.oErrors.bAdd(Dictionary.gsTranslate(moClientInfo, "Bitte geben Sie ein gültiges Planungsdatum ein."));
				return false;
			}

			mdtDateFrom = DateTime.MinValue;
			// An empty or unparsable "from" date is allowed and leaves mdtDateFrom at
			// DateTime.MinValue.
			if (DateTime.TryParse(oParameters.get_sProp("txtDateFrom", ""), out mdtDateFrom))
			{
				if (mdtDateFrom > FirstDate)
				{
					moClientInfo.oErrors.bAdd(Dictionary.gsTranslate(moClientInfo, "Das Datum für Belege darf nur in der Vergangenheit liegen."));
					return false;
				}
			}

			Interval = oParameters.get_lProp("cboInterval", 0);
			switch (Interval)
			{
				case 1:                 // Woche
					DateInterval = DateInterval.Weekday;
					// Moves to the Monday on or before FirstDate. Sunday gives 1 - 0 = 1, which is
					// turned into -6, so a Sunday maps back to the Monday six days earlier instead
					// of the next day.
					int dayFix = 1 - (int)FirstDate.DayOfWeek;
					if (dayFix > 0)
						dayFix -= 7;
					StartDate = FirstDate.AddDays(dayFix);
					// Moves the end date forward to the next Monday, or keeps it if it already is
					// one. A Wednesday gives -2 + 7 = 5 days.
					dayFix = 1 - (int)mdtEndDate.DayOfWeek;
					if (dayFix < 0)
						dayFix += 7;
					mdtEndDate = mdtEndDate.AddDays(dayFix);
					break;
				case 2:					// Monat
					DateInterval = DateInterval.Month;
					// Both dates become first days of a month, and the end is pushed to the month
					// after "txtDateTo", so that month is included in full.
					StartDate = new DateTime(FirstDate.Year, FirstDate.Month, 1);
					mdtEndDate = new DateTime(mdtEndDate.Year, mdtEndDate.Month, 1);
					mdtEndDate = mdtEndDate.AddMonths(1);
					break;
				default:				// Tag ist default
					DateInterval = DateInterval.Day;
					StartDate = FirstDate;
					break;
			}
			if (LiquidityBegin == 0)
				FirstDate = StartDate;

			// With both dates aligned, DateDiff counts whole periods. Monday to the Monday three
			// weeks later gives 3, and the first of one month to the first of the month after next
			// gives 2.
			mlIntervalCount = Microsoft.VisualBasic.DateAndTime.DateDiff(DateInterval, StartDate, mdtEndDate, Microsoft.VisualBasic.FirstDayOfWeek.Monday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1);
			// Example: with daily periods and "txtDateTo" equal to today, the count is 0 and
			// initialisation fails.
			if (mlIntervalCount < 1)
			{
				moClientInfo.oErrors.bAdd(string.Format(Dictionary.gsTranslate(moClientInfo, "Bitte geben Sie ein Datum größer als {0} ein."), oParameters.get_sProp("txtDateTo", "")));
				return false;
			}

			// A blank manual amount falls back to the computed amount in "txtLiquidFundsCalc".
			if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty((oParameters.get_sProp("txtLiquidFunds", ""))))
				LiquidFunds = oParameters.get_cProp("txtLiquidFundsCalc", 0);
			else
				LiquidFunds = oParameters.get_cProp("txtLiquidFunds", 0);

			// The checkbox reports -1 when it is ticked.
			AllDivisions = oParameters.get_lProp("chkLiquidityAllDivisions", 0) == -1;
			Description = oParameters.get_sProp("txtDescription", "");

			return true;
		}

		/// <summary>
		/// True when the schema contains at least one position that uses the given method.
		/// </summary>
		private static bool mbMethodExists(ClientInfo oClientInfo, int lSchemaID, int lMethodID)
		{
			return DataMethods.gbDBExists(oClientInfo, "1", "tdLiquiditySchemaPos",
				"SchemaID=" + lSchemaID + " AND MethodID=" + lMethodID, PublicEnums.wfEnumDataSources.wfDataSourceData);
		}

		/// <summary>
		/// Prepares a calculation for later processing: validates, caps the count at 60, replaces
		/// the old rows and inserts the header and the columns. The warning and the CalcID, which
		/// may be -1, are stored as client values either way.
		/// </summary>
		internal bool gbInitProcess(DynamicObject oParameters)
		{
			if (gbInit(oParameters))
			{
				string warning = string.Empty;
				// Clamping the field here means a later read of IntervalCount adds no error entry,
				// so the warning goes only to the client value.
				if (mlIntervalCount > 60)
				{
					mlIntervalCount = 60;
					warning = Dictionary.gsTranslate(moClientInfo, "Anzahl von Perioden auf 60 begrenzt.");
				}

				mEmptyOldLiquidityCalculations(moClientInfo);
				CalcID = mlAddLiquidityCalculation(moClientInfo);
				ClientValues.gbSetClientValue(moClientInfo, "AccountingLiquidityCalculationWarning", warning);
				ClientValues.gbSetClientValue(moClientInfo, "AccountingLiquidity_CalcID", CalcID);
				if (CalcID > -1)
				{
					mAddLiquidityCalcColumns(moClientInfo, Intervals);
					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// Column 0 runs from mdtDateFrom to FirstDate. The first period starts at its end, and
		/// every further period starts at the previous period's EndDate, giving IntervalCount + 1
		/// entries in all.
		/// </summary>
		private List<Interval> moGetIntervals(ClientInfo oClientinfo)
		{
			List<Interval> intervals = new List<Interval>();
			Interval interval0 = new Interval(oClientinfo, mdtDateFrom, FirstDate, Dictionary.gsTranslate(oClientinfo, "Überfällig"));
			intervals.Add(interval0);
			if (IntervalCount > 0)
			{
				Interval current = new Interval(oClientinfo, StartDate, DateInterval);
				current.StartDate = interval0.EndDate;
				intervals.Add(current);
				for (Int64 i = 2; i <= IntervalCount; i++)
				{
					current = new Interval(oClientinfo, current.EndDate, DateInterval);
					intervals.Add(current);
				}
			}
			return intervals;
		}

		/// <summary>
		/// Nutzt Namen in der Formeln anstelle von I DD, um ein besser lesbare Formel zu bekommen.
		/// </summary>
		public static string gsReplaceCalcFormulaText(ClientInfo oClientinfo, string sText, int lSchemaID)
		{
			// Positions without a description keep their "[PosID]" text; the input is returned
			// unchanged when it contains no IDs.
			string sTextOut = sText;
			List<int> ids = moStripAllIdsFromFormula(sText);
			if (ids.Count > 0)
			{
				string sColumns = "PosID,PosDescription";
				string sInfoGrid = "tdLiquiditySchemaPos";
				// The IDs are integers parsed by moStripAllIdsFromFormula, and the lookup is
				// limited to the given schema.
				string sWhere = "PosID IN (" + string.Join(",", ids) + ") AND SchemaID=" + lSchemaID;
				Recordset schemaPos = DataMethods.grsGetDBRecordset(oClientinfo, sColumns, sInfoGrid, sWhere, sColumns, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
				while (!schemaPos.EOF)
				{
					string value = schemaPos["PosDescription"].sValue;
					if (!string.IsNullOrEmpty(value))
						sTextOut = StringFunctions.Replace(sTextOut, "[" + schemaPos["PosID"].sValue + "]", "[" + value + "]", true);
					schemaPos.MoveNext();
				}
				schemaPos.Close();
			}
			return sTextOut;
		}

		/// <summary>
		/// Nutzt Werte der Liquiditätsplanung in der Formeln anstelle von IDs, um zu errechnen.
		/// </summary>
		public static decimal gcExecuteFormula(ClientInfo oClientinfo, string sText, int lColumnIndex, int lCalcID)
		{
			// Each "[PosID]" is replaced by the value stored for that CalcID and column, and the
			// text is then evaluated and converted to a currency value.
			List<int> ids = moStripAllIdsFromFormula(sText);
			if (ids.Count > 0)
			{
				string sColumns = "PosID,Value";
				string sInfoGrid = "tdLiquidityCalcValues";
				string sWhere = "PosID IN (" + string.Join(",", ids) + ") AND ColumnIndex=" + lColumnIndex + " AND CalcID=" + lCalcID;
				Recordset rs = DataMethods.grsGetDBRecordset(oClientinfo, sColumns, sInfoGrid, sWhere, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
				while (!rs.EOF)
				{
					// The parentheses keep signs intact: "[1]-[2]" with value 2 equal to -3
					// becomes "(…)-(-3.00)". The invariant culture makes the decimal point a dot,
					// for example 1234.5 becomes "1234.50".
					sText = StringFunctions.Replace(sText, "[" + rs["PosID"].sValue + "]", "(" + rs["Value"].cValue.ToString("#0.00##", CultureInfo.InvariantCulture) + ")", true);
					rs.MoveNext();
				}
				rs.Close();
			}

			EvalFunctions eval = new EvalFunctions();
			return DataTypeFunctions.gcCCur(eval.Evaluate(sText));
		}

		#region methods for Accounting-LiquidityManual data
		/// <summary>
		/// Sums the balances of the favourite accounts of type 4 as of today. Returns 0 when there
		/// are none.
		/// </summary>
		public static decimal gcGetAccountBalance( ClientInfo oClientInfo, bool bAllDivisions )
		{
			string sInfoGrid = "tdImpersonalAccounts";
			string sUniqueFields = "AccountID";
			string sWhere = "IsFavorite=-1 AND AccountType=4";

			decimal favouriteAccountsBalance = 0;
			DateTime todaysDate = System.DateTime.Today;
			int divisionNr = 0;

			// Division number 0 is passed when all divisions are wanted; otherwise the current
			// division is used.
			if (bAllDivisions == false)
				divisionNr = oClientInfo.oClientProperties.lDivisionNr;

			FastRecordset frsFavAccounts = DataMethods.gfrsGetFastRecordset( oClientInfo, sUniqueFields, sInfoGrid, sWhere, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData );

			while (!frsFavAccounts.EOF)
			{
				favouriteAccountsBalance += Main.Balance.gcGetAccountBalanceInternal(oClientInfo,
					frsFavAccounts[0].lValue, wfEnumAccountTypes.wfLeadingAccount, divisionNr, todaysDate);
				frsFavAccounts.MoveNext();
			}
			return favouriteAccountsBalance;
		} // gcGetAccountBalance

		/// <summary>
		/// Collects the distinct non-zero integers written between square brackets, in order of
		/// appearance. Example: "[3]*[3]+[x]" gives just 3, provided "x" converts to 0.
		/// </summary>
		private static List<int> moStripAllIdsFromFormula(string sText)
		{
			List<int> ids = new List<int>();
			string sCheck = sText;
			// The StringFunctions helpers use 1-based positions, so the search starts at 1.
			int lIndex = 1;
			bool bEnd = false;

			while (!bEnd)
			{
				int lStartPos = StringFunctions.InStr(lIndex, sText, "[", true);
				if (lStartPos > 0)
				{
					// The next search for "[" continues from the closing bracket. A "[" without a
					// matching "]" ends the scan.
					lIndex = StringFunctions.InStr(lStartPos + 1, sText, "]", true);
					if (lIndex > 0)
					{
						string sPos = StringFunctions.Mid(sText, lStartPos + StringFunctions.Len("["),
							lIndex - lStartPos - StringFunctions.Len("["));
						int lPosition = DataTypeFunctions.glCInt(sPos);
						if (lPosition != 0)
						{
							if (!ids.Contains(lPosition))
								ids.Add(lPosition);
						}
					}
					else
						bEnd = true;
				}
				else
					bEnd = true;
			}
			return ids;
		}
		#endregion

		#region methods for Accounting-LiquidityCalculation data
		/// <summary>
		/// Deletes every calculation of the current user for this schema. Values and columns are
		/// deleted first, through a join on the header, because the schema and user filter only
		/// matches while the header rows still exist.
		/// </summary>
		internal void mEmptyOldLiquidityCalculations(ClientInfo oClientInfo)
		{
			// Delete entries from table tdLiquidityCalcValues
			string sEmptyWhere = "SchemaID=" + SchemaID.ToString();
			sEmptyWhere = DataTools.gsClauseAnd(sEmptyWhere, "UserName = " + (oClientInfo.oClientProperties.sCurrentUser).gs2Sql());

			string sInfoGrid = "tdLiquidityCalcValues FROM tdLiquidityCalcValues v INNER JOIN " +
				"tdLiquidityCalculations c ON v.CalcID = c.CalcID";
			DataMethods2.glDBDelete(oClientInfo, sInfoGrid, sEmptyWhere);

			// Delete entries from table tdLiquidityCalcColumns
			sInfoGrid = "tdLiquidityCalcColumns FROM tdLiquidityCalcColumns cc INNER JOIN " +
				"tdLiquidityCalculations c ON cc.CalcID = c.CalcID";
			DataMethods2.glDBDelete(oClientInfo, sInfoGrid, sEmptyWhere);

			// Table tdLiquidityCalculations at last
			DataMethods2.glDBDelete(oClientInfo, "tdLiquidityCalculations", sEmptyWhere);
		} // mEmptyOldLiquidityCalculations

		/// <summary>
		/// Inserts the header row under a new record ID and returns that ID only when exactly one
		/// row was written. Exceptions are logged, and every failure adds an error and returns -1.
		/// </summary>
		internal int mlAddLiquidityCalculation(ClientInfo oClientInfo)
		{
			string sInfoGrid = "tdLiquidityCalculations";
			int lNewCalcID = RecordID.glGetNextRecordID(oClientInfo, sInfoGrid);
			int lAllDivisions = 0;
			if (AllDivisions)
				lAllDivisions = -1;

			FastString fsSQLInsert = new FastString();
			fsSQLInsert.bAppend("INSERT ");
			fsSQLInsert.bAppend(sInfoGrid);  // Physikalischer Name
			fsSQLInsert.bAppend(" (CalcID,UserName,CalcDescription,SchemaID,LiquidFunds,AllDivisions,Interval,StartDate,FirstDate) VALUES (");
			fsSQLInsert.bAppend(lNewCalcID);
			fsSQLInsert.bAppend(",");
			fsSQLInsert.bAppend(oClientInfo.oClientProperties.sCurrentUser.gs2Sql());
			fsSQLInsert.bAppend(",");
			fsSQLInsert.bAppend(Description.gs2Sql());
			fsSQLInsert.bAppend(",");
			fsSQLInsert.bAppend(SchemaID);
			fsSQLInsert.bAppend(",");
			fsSQLInsert.bAppend(LiquidFunds.gs2Sql());
			fsSQLInsert.bAppend(",");
			fsSQLInsert.bAppend(lAllDivisions);
			fsSQLInsert.bAppend(",");
			fsSQLInsert.bAppend(Interval);
			fsSQLInsert.bAppend(",");
			fsSQLInsert.bAppend(DataTools.gsDate2Sql( StartDate ));
			fsSQLInsert.bAppend(",");
			fsSQLInsert.bAppend(DataTools.gsDate2Sql( FirstDate ));
			fsSQLInsert.bAppend(")");

			try
			{
				if (DataMethods2.glDBExecute(oClientInfo, fsSQLInsert.sString) == 1)
					return lNewCalcID;
			}
			catch (Exception exc)
			{
				oClientInfo.LogSysEvent(exc.ToString());
			}
			oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler aufgetreten") + ": " + "mlAddLiquidityCalculation");
			return -1;
		} // mlAddLiquidityCalculation

		/// <summary>
		/// Returns true only when exactly one row was written.
		/// </summary>
		private static bool mbAddLiquidityCalcColumn(ClientInfo oClientInfo, int lCalcID, Int64 lColumnIndex, string sColumnDescription)
		{
			string sInfoGrid = "tdLiquidityCalcColumns";

			FastString fsSQLInsert = new FastString();
			fsSQLInsert.bAppend("INSERT ");
			fsSQLInsert.bAppend(sInfoGrid);  // Physikalischer Name
			fsSQLInsert.bAppend(" (CalcID, ColumnIndex, ColumnDescription) VALUES (");
			fsSQLInsert.bAppend(lCalcID);
			fsSQLInsert.bAppend(",");
			fsSQLInsert.bAppend(lColumnIndex.ToString());
			fsSQLInsert.bAppend(",");
			fsSQLInsert.bAppend(sColumnDescription.gs2Sql());
			fsSQLInsert.bAppend(")");
			if (DataMethods2.glDBExecute(oClientInfo, fsSQLInsert.sString) == 1)
				return true;
			else
				return false;
		} // mbAddLiquidityCalcColumn

		/// <summary>
		/// The running index matches the ColumnIndex used for the values, so entry 0 of the list is
		/// the overdue column. Relies on CalcID already being set.
		/// </summary>
		private bool mAddLiquidityCalcColumns(ClientInfo oClientInfo, List<Interval> oIntervals)
		{
			int i = 0;
			foreach (Interval column in oIntervals)
			{
				mbAddLiquidityCalcColumn(oClientInfo, CalcID, i, column.Description);
				i++;
			}
			return true;
		} // mAddLiquidityCalcColumns

		/// <summary>
		/// Returns false unless exactly one row was written; glCreateCalculation then aborts.
		/// </summary>
		internal static bool mbAddLiquidityValue(ClientInfo oClientInfo, int lCalcID, int lPosID,
			int lColumnIndex, decimal cValue)
		{
			string sInfoGrid = "tdLiquidityCalcValues";

			FastString fsSQLInsert = new FastString();
			fsSQLInsert.bAppend("INSERT ");
			fsSQLInsert.bAppend(sInfoGrid);  // Physikalischer Name
			fsSQLInsert.bAppend(" (CalcID, PosID, ColumnIndex, Value) VALUES (");
			fsSQLInsert.bAppend(lCalcID);
			fsSQLInsert.bAppend(",");
			fsSQLInsert.bAppend(lPosID);
			fsSQLInsert.bAppend(",");
			fsSQLInsert.bAppend(lColumnIndex);
			fsSQLInsert.bAppend(",");
			fsSQLInsert.bAppend(cValue.gs2Sql());
			fsSQLInsert.bAppend(")");
			if (DataMethods2.glDBExecute(oClientInfo, fsSQLInsert.sString) == 1)
				return true;
			else
				return false;
		} // mbAddLiquidityValue

		/// <summary>
		/// Returns false only for column 0 when the position holds periodic values or uses the
		/// method types named PurchaseProposals or SalesOpportunities. The method instance is
		/// inspected only for method positions.
		/// </summary>
		internal static bool bCalculateValue(int lColumnIndex, int lPosTypeID, BaseLiquidityMethod oLiquidityMethod)
		{
			// Wenn die Liquidität der Vergangenheit nicht in der Grafik angezeigt wird, können auch nicht alle Perioden berechnet werden.
			if (lColumnIndex==0 && ( 
					lPosTypeID == (int)PublicEnums.wfEnumPosType.PeriodenWerte ||
					( lPosTypeID == (int)PublicEnums.wfEnumPosType.DorradorWert &&
					  ( oLiquidityMethod.GetType().Name == "PurchaseProposals" ||
					    oLiquidityMethod.GetType().Name == "SalesOpportunities"
					  )
					)
				) )
			{
				return false;
			}
			return true;
		}
		#endregion
	}
}
