/*
 * Builds and runs the SQL for a sales statistics report that totals quantity, turnover and revenue
 * per value of one chosen row dimension (products, customers, representatives, their groups,
 * periods, calendar parts or order sources), optionally against a compare period or a plan, or as
 * a matrix against a second dimension. The page count, body and footer each read their options
 * from the sParams XML, pick statistics, budget and entity tables for the row dimension, and call
 * mGetFilterData to merge the client's stored filter into the WHERE clause, which may redirect
 * them to another table or to tdStatSalesDetail. msGetClause then adds the period, division and
 * set conditions. In matrix mode msMatrixSubQry and mcolMatrixColumns supply one correlated
 * subquery per column value, and the header, body and footer must count and cut off those columns
 * the same way. gCreateGraph2 fills a chart from XML on its own.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Filter;
using dorrador.Sys.Main;
using dorrador.FrontendSystem.AspChart;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using wfEnumAligns = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns;
using wfEnumRptInfoStrings = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings;
using wfEnumDataSources = dorrador.Sys.Data.PublicEnums.wfEnumDataSources;
using wfEnumPageSize = dorrador.Sys.Main.PublicEnums.wfEnumPageSize;

namespace dorrador.BusinessTasks.Reporting.ChiefInfo
{
	//************************************************************
	//** Klasse ChiefInfo  ***************************************
	//************************************************************
	public class ChiefInfo : IRptInterface
    {

		/// <summary>
		/// Each matrix column adds lColCount to a running total (1, plus one per filter table, plus
		/// two per address join); once the total passes this limit a literal '...' column is
		/// emitted and no further columns follow, in the header as well as in the subqueries.
		/// </summary>
		const int MAXCOLS = 230;  // maximale Anzahl Spalten in der Matrix

		//********************************************************
		//* private Methoden                                     *
		//********************************************************
		private void mGetFilterData(ref ClientInfo oClientInfo, ref bool bDetailStatTable, ref string sTableStat, ref string sTableBudget, ref bool bEntityTable, ref bool bNeedsEntityField, ref string sTableEntity, ref bool bAddressCustomers, ref bool bAddressRepresentatives, ref bool bOrderSource, ref string sTableFilter, ref bool bCompare, ref string sClause)
		{
			// Reads the client's stored filter ('ChiefInfoFilter') and ANDs every item into
			// sClause, listing the extra tables it needs in sTableFilter. Almost all parameters
			// are in/out: callers pass the stat, budget and entity tables they chose, and this
			// method may move sTableStat/sTableBudget to another per-dimension table, set
			// bDetailStatTable to force tdStatSalesDetail, or set bEntityTable/bNeedsEntityField.
			// bCompare makes each condition hold for both aliases s and c of a FULL OUTER JOIN.
			CombinedFilter oFilter = new CombinedFilter();
			// Tables referenced by query-type filters, each added with its own name as key. The
			// count of this list decides below whether the caller's stat table can still serve,
			// and its entries are then appended to the FROM list.
			Collection colTableFilter = new Collection();
			// Key-select dimensions that have their own per-dimension stat table (products,
			// customers, representatives and their groups); two or more of them force the detail
			// table.
			Collection colDummy = new Collection();
			CombinedFilterItem oFilterItem;
			string sItem;
			string sItemField = "";
			string sItemKeys;
			int lServerFirstDay;
			bool bMultiString;
			bool bDateFilter = false;
			int lCountAttr, i;
			string[,] asValuesWeeks = null;
			string[] asKeySelect;
			int[] alKeySelect = null;

			string sFilterDims = ClientValues.gsGetClientValue(oClientInfo, "ChiefInfoFilter", "");

			oFilter.bInit(oClientInfo, sFilterDims);

			for (int lItem = 1; lItem <= oFilter.lItemCount; lItem++)
			{
				// lItem runs from 1 to lItemCount while oItem is indexed from 0, hence lItem - 1.
				oFilterItem = oFilter.oItem(lItem - 1);

				// Key-select items carry a list of chosen keys and become 'field IN (keys)'; the
				// else branch uses the item's ready-made SQL and scans its definition for the
				// tables it references.
				if (oFilterItem.bKeySelect)
				{
					bMultiString = false;

					// Maps the dimension to the SQL expression on alias s that the keys are
					// matched against. bMultiString marks keys that are quoted as a string list;
					// the others are parsed as integers.
					switch (StringFunctions.LCase(oFilterItem.sItem))
					{
						case "products":
							sItemField = "s.ProductID";
							break;

						case "productgroups":
							sItemField = "s.ProductGroup";
							bMultiString = true;
							break;

						case "customers":
							sItemField = "s.CustomerID";
							break;

						case "customergroups":
							sItemField = "s.CustomerGroup";
							bMultiString = true;
							break;

						case "representatives":
							sItemField = "s.RepresentativeID";
							break;

						case "representativegroups":
							sItemField = "s.RepresentativeGroup";
							bMultiString = true;
							break;

						case "salesdates":
							sItemField = "s.SalesDate";
							bMultiString = true;
							break;

						case "periods":
							sItemField = "s.SalesPeriod";
							break;

						case "fiscalquarters":
							// Integer arithmetic on the period: for SalesPeriod 1234005,
							// LEFT(...,4) gives '1234', 1234005 % 1000 is 5 and (5 - 1) / 3 + 1 is
							// 2, so the compared key is '12342'. Keys stored for this filter must
							// use the same concatenated form.
							sItemField = "(LEFT(CONVERT(VARCHAR,s.SalesPeriod),4)+CONVERT(VARCHAR,((s.SalesPeriod%1000)-1)/3+1))";
							bMultiString = true;
							break;

						case "fiscalyears":
							sItemField = "LEFT(s.SalesPeriod, 4)";
							bMultiString = true;
							break;

						case "days":
							sItemField = "DATEPART(day, s.SalesDate)";
							break;

						case "weekdays":
							sItemField = "DATEPART(weekday, s.SalesDate)";
							break;

						case "weeks":
							// The result of fnIsoWeek is taken modulo 100, so only its last two
							// digits are compared with the selected week keys.
							sItemField = "(dbo.fnIsoWeek(s.SalesDate)%100)";
							break;

						case "months":
							sItemField = "DATEPART(month, s.SalesDate)";
							break;

						case "quarters":
							sItemField = "DATEPART(quarter, s.SalesDate)";
							break;

						case "years":
							sItemField = "DATEPART(year, s.SalesDate)";
							break;

						case "salesordersources":
							// Not a column but a condition fragment: with ' IN (keys)' appended it
							// reads 'so.OrderID = s.OrderID AND so.OrderSource is not null AND
							// so.OrderSource IN (...)', which also ties s to alias so.
							// bOrderSource tells callers to add tdSalesOrders under that alias
							// (renamed xo inside matrix subqueries).
							sItemField = "so.OrderID = s.OrderID AND so.OrderSource is not null AND so.OrderSource";
							bMultiString = true;
							bOrderSource = true;
							break;
					}

					sItemKeys = oFilterItem.sItemKeys;

					if (bMultiString)
					{
						// String keys become a quoted SQL list via gsSeparetedStringToSQL; integer
						// keys are normalised by msNumericKeysToSQL, which throws on a key that is
						// not an integer instead of passing it into the SQL text.
						sItemKeys = DataTools.gsSeparetedStringToSQL(sItemKeys, ",");
					}
					else
					{
						sItemKeys = msNumericKeysToSQL(sItemKeys);
					}

					// Weekday keys are treated as numbered for a server first weekday of 1. When
					// the server's first day differs, each key k becomes k - first + 1, wrapped
					// into 1..7. Example with first day 7: key 1 gives 1 - 7 + 1 = -5, plus 7 = 2,
					// the value DATEPART(weekday) returns for that same day on such a server.
					if (StringFunctions.LCase(oFilterItem.sItem) == "weekdays")
					{
						lServerFirstDay = DataTools.glGetServerDateFirst(oClientInfo);

						if (lServerFirstDay > 1)
						{
							asKeySelect = StringFunctions.Split(sItemKeys, ",");
							alKeySelect = new int[asKeySelect.Length];
							for (i = 0; i <= BasicFunctions.UBound(asKeySelect); i++)
							{
								alKeySelect[i] = Convert.ToInt32(asKeySelect[i]);
							}

							for (i = 0; i <= BasicFunctions.UBound(alKeySelect); i++)
							{
								alKeySelect[i] = alKeySelect[i] - lServerFirstDay + 1;

								if (alKeySelect[i] < 1)
								{
									alKeySelect[i] += 7;
								}
							}

							for (i = 0; i <= BasicFunctions.UBound(alKeySelect); i++)
							{
								asKeySelect[i] = Convert.ToString(alKeySelect[i]);
							}

							sItemKeys = StringFunctions.Join(asKeySelect, ",");
						}
					}

					// With a comparison the condition is applied to both sides of the FULL OUTER
					// JOIN, each allowing its side to be absent (SalesPeriod NULL); a plain
					// condition on s would drop rows that exist only in c.
					if (bCompare)
					{
						sClause = DataTools.gsClauseAnd(sClause, "(" + sItemField + " IN (" + sItemKeys + ") OR s.SalesPeriod IS NULL)");
						// Every 's.' in the expression, including inside functions such as
						// DATEPART, becomes 'c.' for the second copy.
						sItemField = StringFunctions.Replace(sItemField, "s.", "c.", false);
						sClause = DataTools.gsClauseAnd(sClause, "(" + sItemField + " IN (" + sItemKeys + ") OR c.SalesPeriod IS NULL)");
					}
					else
					{
						sClause = DataTools.gsClauseAnd(sClause, sItemField + " IN (" + sItemKeys + ")");
					}

					// Records what kind of dimension the key filter was on: entity dimensions go
					// into colDummy (a repeated Add that throws is ignored by the empty catch),
					// calendar and order-source dimensions set bDateFilter, and periods and fiscal
					// quarters or years set neither.
					switch (StringFunctions.LCase(oFilterItem.sItem))
					{
						case "products":
						case "productgroups":
						case "customers":
						case "customergroups":
						case "representatives":
						case "representativegroups":
							try
							{
								colDummy.Add(oFilterItem.sItem, oFilterItem.sItem);
							}
							catch
							{
							}
							break;

						case "salesordersources":
						case "salesdates":
						case "days":
						case "weekdays":
						case "weeks":
						case "months":
						case "quarters":
						case "years":
							bDateFilter = true;
							break;
					}
				}
				else
				{
					// A query-type filter contributes its SQL unchanged; its definition XML is
					// then read to learn which tables that SQL refers to.
					sClause = DataTools.gsClauseAnd(sClause, oFilterItem.sQuery);

					if (XmlFunctions.gbConvertXML2Array(oFilterItem.sFilterDef, ref asValuesWeeks))
					{
						for (i = 0; i <= BasicFunctions.UBound(asValuesWeeks, 0); i++)
						{
							// Column 1 of each definition row holds a table-qualified name; the
							// part before the first '.' is the table.
							sItem = StringFunctions.gsParse(asValuesWeeks[i, 1], 1, ".");
							// tdAddresses serves both customer and representative addresses, so
							// its references in the clause are renamed to AdrCust or AdrRepr and
							// the matching flag makes the caller add that address join. The switch
							// compares the item name case-sensitively, unlike the lower-cased
							// key-select switch above.
							if (sItem == "tdAddresses")
							{
								switch (oFilterItem.sItem)
								{
									case "Customers":
										bAddressCustomers = true;
										sClause = StringFunctions.Replace(sClause, "tdAddresses", "AdrCust", false);
										break;
									case "Representatives":
										bAddressRepresentatives = true;
										sClause = StringFunctions.Replace(sClause, "tdAddresses", "AdrRepr", false);
										break;
								}
							}

							try
							{
								colTableFilter.Add(sItem, sItem);
							}
							catch
							{
							}
						}
					}

					// Attribute filters name their own table, which joins the list like the
					// others.
					if (oFilterItem.sAttributesQuery.bIsNotNullOrEmpty())
					{
						sItem = oFilterItem.sAttributesTable;

						try
						{
							colTableFilter.Add(sItem, sItem);
						}
						catch
						{
						}
					}
				}
			}

			// Decides whether the caller's stat table still serves: no filter table changes
			// nothing, one may switch to that dimension's stat table or to the entity table, two
			// are accepted only for an address filter reached through the entity table, and three
			// or more always force tdStatSalesDetail.
			if (bDetailStatTable == false)
			{
				switch (colTableFilter.Count())
				{
					case 0:
						break;
					case 1:
						// No entity table is in use, so a single filter table selects its own
						// per-dimension stat table (and budget table when comparing) and asks for
						// the entity key field. Example: a filter only on tdProducts turns
						// sTableStat into tdStatSalesProducts.
						if (sTableEntity.bIsNullOrEmpty() && bNeedsEntityField == false)
						{
							switch (DataTypeFunctions.gsCStr(colTableFilter[0]))
							{
								case "tdAddresses":
									// Customer and representative addresses together cannot be
									// served by one per-dimension table.
									if (bAddressCustomers && bAddressRepresentatives)
									{
										bDetailStatTable = true;
									}
									else
									{
										if (bAddressCustomers)
										{
											sTableStat = "tdStatSalesCustomers";
											if (bCompare)
											{
												sTableBudget = "tdBudgetSalesCustomers";
											}
											bNeedsEntityField = true;
										}
										else
										{
											sTableStat = "tdStatSalesRepresentatives";
											if (bCompare)
											{
												sTableBudget = "tdBudgetSalesRepresentatives";
											}
											bNeedsEntityField = true;
										}
									}
									break;
								case "tdCustomers":
									sTableStat = "tdStatSalesCustomers";
									if (bCompare)
									{
										sTableBudget = "tdBudgetSalesCustomers";
									}
									bNeedsEntityField = true;
									break;
								case "tdProducts":
									sTableStat = "tdStatSalesProducts";
									if (bCompare)
									{
										sTableBudget = "tdBudgetSalesProducts";
									}
									bNeedsEntityField = true;
									break;
								case "tdRepresentatives":
									sTableStat = "tdStatSalesRepresentatives";
									if (bCompare)
									{
										sTableBudget = "tdBudgetSalesRepresentatives";
									}
									bNeedsEntityField = true;
									break;
								case "vwSalesDates":
									bDetailStatTable = true;
									break;
							}
						}
						else
						{
							// The caller already joins an entity table: the filter can reuse it
							// only if it is that same table, or tdAddresses reached through that
							// entity; anything else needs the detail table.
							switch (DataTypeFunctions.gsCStr(colTableFilter[0]))
							{
								case "tdAddresses":
									if (((bAddressCustomers && sTableEntity == "tdCustomers") || (bAddressRepresentatives && sTableEntity == "tdRepresentatives")) == true)
									{
										bEntityTable = true;
									}
									else
									{
										bDetailStatTable = true;
									}
									break;
								default:
									if (DataTypeFunctions.gsCStr(colTableFilter[0]) == sTableEntity)
									{
										bEntityTable = true;
									}
									else
									{
										bDetailStatTable = true;
									}
									break;
							}
						}
						break;
					case 2:
						// Accepted only when the customer (or representative) address filter runs
						// through the matching entity table and that entity table is one of the
						// two filter tables; then tdProducts as the other table still forces the
						// detail table, any other table keeps the entity join.
						if (((bAddressCustomers && sTableEntity == "tdCustomers") && (Convert.ToString(colTableFilter[0]) == "tdCustomers" || Convert.ToString(colTableFilter[1]) == "tdCustomers")) || ((bAddressRepresentatives && sTableEntity == "tdRepresentatives") && (Convert.ToString(colTableFilter[0]) == "tdRepresentatives" || Convert.ToString(colTableFilter[1]) == "tdRepresentatives")))
						{
							if (Convert.ToString(colTableFilter[0]) == "tdProducts" || Convert.ToString(colTableFilter[1]) == "tdProducts")
							{
								bDetailStatTable = true;
							}
							else
							{
								bEntityTable = true;
							}
						}
						else
						{
							bDetailStatTable = true;
						}
						break;
					default:
						bDetailStatTable = true;
						break;
				}
			}

			// Key-select filters: any calendar or order-source key, or keys on two or more entity
			// dimensions, need the detail table. A single entity dimension moves the tables to
			// tdStatSales<item>/tdBudgetSales<item>, unless an entity table or entity field is
			// already required, in which case the detail table is used. Example: a key filter on
			// 'CustomerGroups' sets sTableStat to tdStatSalesCustomerGroups.
			if (bDetailStatTable == false)
			{
				if (bDateFilter || colDummy.Count() > 1)
				{
					bDetailStatTable = true;
				}
				else if (colDummy.Count() == 1)
				{
					if (sTableStat != ("tdStatSales" + Convert.ToString(colDummy[0])))
					{
						if (bEntityTable | bNeedsEntityField)
						{
							bDetailStatTable = true;
						}
						else
						{
							sTableStat = "tdStatSales" + Convert.ToString(colDummy[0]);
						}
					}

					// Same rule for the budget table; an empty sTableBudget never equals the built
					// name, so it is either set here or, when an entity table or field is
					// required, forces the detail table.
					if (sTableBudget != ("tdBudgetSales" + Convert.ToString(colDummy[0])))
					{
						if (bEntityTable | bNeedsEntityField)
						{
							bDetailStatTable = true;
						}
						else
						{
							sTableBudget = "tdBudgetSales" + Convert.ToString(colDummy[0]);
						}
					}
				}
			}

			// Appends each filter table except the entity table and the address tables to the FROM
			// list as 'name, ' and joins it to s on the key from msJoinField. The entity table is
			// only flagged, since callers add it under alias e; the trailing ', ' lets callers
			// append further tables.
			lCountAttr = colTableFilter.Count() - 1;
			for (i = 0; i <= lCountAttr; i++)
			{
				sItem = Convert.ToString(colTableFilter[i]);

				if (sItem == sTableEntity)
				{
					bEntityTable = true;
				}
				else
				{
					if ((sItem == "tdAddresses") || (sItem == "tdCustomers" & bAddressCustomers) || sItem == "tdRepresentatives" & bAddressRepresentatives)
					{
						// alles ok, tdAddresses ist schon durch die anderen Joins drin
					}
					else
					{
						sTableFilter = sTableFilter + sItem + ", ";

						if (bCompare)
						{
							// With a comparison the join is written for both s and c, each
							// tolerating its side being absent. Example for tdProducts:
							// (s.ProductID=tdProducts.ProductID OR s.SalesPeriod IS NULL) and the
							// same with c.
							sClause = DataTools.gsClauseAnd(sClause, "(s." + msJoinField(ref sItem) + "=" + sItem + "." + msJoinField(ref sItem) + " OR s.SalesPeriod IS NULL)");
							sClause = DataTools.gsClauseAnd(sClause, "(c." + msJoinField(ref sItem) + "=" + sItem + "." + msJoinField(ref sItem) + " OR c.SalesPeriod IS NULL)");
						}
						else
						{
							sClause = DataTools.gsClauseAnd(sClause, sItem + "." + msJoinField(ref sItem) + "=s." + msJoinField(ref sItem));
						}
					}
				}
			}
		}

		/// <summary>
		/// Returns the period, division and set conditions read from sParams. With bComparePeriods
		/// and not bFooter it constrains both aliases of a FULL OUTER JOIN, each allowing NULL for
		/// a missing side; otherwise it returns a single-table clause on s, using the compare
		/// period range when bComparePeriods is set, which the footer's separate comparison query
		/// relies on. Callers set bSets only for tdStatSalesDetail and the product stat or budget
		/// tables.
		/// </summary>
		private string msGetClause(ClientInfo oClientInfo, string sParams, bool bComparePeriods, bool bFooter, bool bSets)
		{
			string sClause = "";
			string sXMLClauseSchema;
			string sXMLClause;

			// Each schema entry pairs a parameter element with a condition template, so s gets the
			// main period range and c the compare period range.
			if (bComparePeriods && !bFooter)
			{
				sXMLClauseSchema = "cboPeriodFrom:s.SalesPeriod>=$1;cboPeriodTo:s.SalesPeriod<=$1";
				sXMLClause = XmlFunctions.gsBuildClauseFromXML(sXMLClauseSchema, sParams);
				sClause = DataTools.gsClauseAnd(sClause, "((" + sXMLClause + ") OR s.SalesPeriod IS NULL)", sXMLClause.bIsNotNullOrEmpty());

				sXMLClauseSchema = "cboComparePeriodFrom:c.SalesPeriod>=$1;cboComparePeriodTo:c.SalesPeriod<=$1";
				sXMLClause = XmlFunctions.gsBuildClauseFromXML(sXMLClauseSchema, sParams);
				sClause = DataTools.gsClauseAnd(sClause, "((" + sXMLClause + ") OR c.SalesPeriod IS NULL)", sXMLClause.bIsNotNullOrEmpty());

				// An empty chkAllDivisions limits both sides to the client's division; NULL is
				// allowed for the missing side of the outer join.
				if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
				{
					sClause = DataTools.gsClauseAnd(sClause, "(s.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString() + " OR s.DivisionNr IS NULL)");
					sClause = DataTools.gsClauseAnd(sClause, "(c.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString() + " OR c.DivisionNr IS NULL)");
				}

				if (bSets)
				{
					// chkSplitSets decides which CombinationsMark rows count: unchecked keeps 0 or
					// 1, checked keeps 0 or 2, on both sides.
					if (XmlFunctions.gsGetXMLText(sParams, "chkSplitSets", "").bIsNullOrEmpty())
					{
						sClause = DataTools.gsClauseAnd(sClause, "(s.CombinationsMark=0 OR s.CombinationsMark=1 OR s.CombinationsMark IS NULL)");
						sClause = DataTools.gsClauseAnd(sClause, "(c.CombinationsMark=0 OR c.CombinationsMark=1 OR c.CombinationsMark IS NULL)");
					}
					else
					{
						sClause = DataTools.gsClauseAnd(sClause, "(s.CombinationsMark=0 OR s.CombinationsMark=2 OR s.CombinationsMark IS NULL)");
						sClause = DataTools.gsClauseAnd(sClause, "(c.CombinationsMark=0 OR c.CombinationsMark=2 OR c.CombinationsMark IS NULL)");
					}
				}
			}
			else
			{
				// Single-table form: the compare period range is used when bComparePeriods is set,
				// otherwise the main range.
				if (bComparePeriods)
				{
					sXMLClauseSchema = "cboComparePeriodFrom:s.SalesPeriod>=$1;cboComparePeriodTo:s.SalesPeriod<=$1";
				}
				else
				{
					sXMLClauseSchema = "cboPeriodFrom:s.SalesPeriod>=$1;cboPeriodTo:s.SalesPeriod<=$1";
				}
				sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sXMLClauseSchema, sParams));

				// Unlike the two-sided form above, no NULL is allowed here, since there is no
				// outer join.
				if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
				{
					sClause = DataTools.gsClauseAnd(sClause, "s.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
				}

				if (bSets)
				{
					if (XmlFunctions.gsGetXMLText(sParams, "chkSplitSets", "").bIsNullOrEmpty())
					{
						sClause = DataTools.gsClauseAnd(sClause, "(s.CombinationsMark=0 OR s.CombinationsMark=1)");
					}
					else
					{
						sClause = DataTools.gsClauseAnd(sClause, "(s.CombinationsMark=0 OR s.CombinationsMark=2)");
					}
				}
			}
			return sClause;
		}
		/// <summary>
		/// Normalises a comma-separated list of integer keys: each entry is trimmed, parsed with
		/// the invariant culture and written back, so ' 12, 007' becomes '12,7'. A non-integer
		/// entry makes long.Parse throw, and an empty list is returned unchanged.
		/// </summary>
		private string msNumericKeysToSQL(string sItemKeys)
		{
			if (sItemKeys.bIsNullOrEmpty())
			{
				return sItemKeys;
			}

			string[] asKeys = StringFunctions.Split(sItemKeys, ",");
			for (int i = 0; i <= BasicFunctions.UBound(asKeys); i++)
			{
				asKeys[i] = long.Parse(asKeys[i].Trim(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture);
			}

			return StringFunctions.Join(asKeys, ",");
		}
		/// <summary>
		/// Maps a table to the key column that links it to the stat tables. Master group tables use
		/// the name column while stat and budget tables use the group column, e.g. tdCustomerGroups
		/// joins on CustomerGroupName but tdStatSalesCustomerGroups on CustomerGroup. Any other
		/// table, such as tdStatSalesDetail or a division table, gives an empty string, which some
		/// callers test before adding a join; sTable is not changed.
		/// </summary>
		private string msJoinField(ref string sTable)
		{
			string sJoinField = "";

			switch (sTable)
			{
				case "tdCustomers":
				case "tdStatSalesCustomers":
				case "tdBudgetSalesCustomers":
					sJoinField = "CustomerID";
					break;
				case "tdCustomerGroups":
					sJoinField = "CustomerGroupName";
					break;
				case "tdStatSalesCustomerGroups":
				case "tdBudgetSalesCustomerGroups":
					sJoinField = "CustomerGroup";
					break;
				case "tdProducts":
				case "tdStatSalesProducts":
				case "tdBudgetSalesProducts":
					sJoinField = "ProductID";
					break;
				case "tdProductGroups":
					sJoinField = "ProductGroupName";
					break;
				case "tdStatSalesProductGroups":
				case "tdBudgetSalesProductGroups":
					sJoinField = "ProductGroup";
					break;
				case "tdRepresentatives":
				case "tdStatSalesRepresentatives":
				case "tdBudgetSalesRepresentatives":
					sJoinField = "RepresentativeID";
					break;
				case "tdRepresentativeGroups":
					sJoinField = "RepresentativeGroupName";
					break;
				case "tdStatSalesRepresentativeGroups":
				case "tdBudgetSalesRepresentativeGroups":
					sJoinField = "RepresentativeGroup";
					break;
				case "vwSalesDates":
					sJoinField = "SalesDate";
					break;
			}

			return sJoinField;
		}
		/// <summary>
		/// Returns an SQL suffix that converts amounts from the internal currency of the client's
		/// current period into the currency chosen in cboCurrency: empty when both are equal,
		/// otherwise '*' followed by the conversion factor. Callers put it inside CONVERT(Money,
		/// ...), so a factor f turns SUM(s.Turnover) into SUM(s.Turnover)*f. The rate of the
		/// current period is applied to every period in the report.
		/// </summary>
		private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
		{
			int lInternCurrencyPeriod;
			string sMultiplySymbol;

			string sTargetCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");

			lInternCurrencyPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
			string sInternCurrency = Currencies.gsCurrUnitInternal(oClientInfo, lInternCurrencyPeriod);

			if (sTargetCurrency == sInternCurrency)
			{
				sMultiplySymbol = "";
			}
			else
			{
				sMultiplySymbol = "*" + DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, lInternCurrencyPeriod, sInternCurrency, 0d, sTargetCurrency, 0d));
			}

			return sMultiplySymbol;
		}
		/// <summary>
		/// Footer percentage for one measure. Mode '1' gives the value as a percentage of the
		/// comparison, mode '2' the change against it: 50 against 200 gives 25 in mode 1 and (50 -
		/// 200) * 100 / 200 = -75 in mode 2. A zero comparison value or any other mode gives 0.
		/// </summary>
		private decimal mcCompare(decimal cData, decimal cDataComp, string sCompareMode)
		{
			if (cDataComp == decimal.Zero)
			{
				return decimal.Zero;
			}
			else
			{
				switch (sCompareMode)
				{
					case "1":
						return (cData * 100M) / cDataComp;
					case "2":
						return ((cData - cDataComp) * 100) / cDataComp;
				}
				return decimal.Zero;
			}
		}

		/// <summary>
		/// Picks the name for a DATEPART(weekday) value from a Monday-first list of seven names,
		/// given the server's first weekday. Index = weekday + first - 2, wrapped by 7: with first
		/// 7, weekday 1 gives 6 (the last name) and weekday 2 gives 7, wrapped to 0 (the first);
		/// with first 1, weekday 1 gives 0. lServerFirstDay is not changed.
		/// </summary>
		private string msWeekDayDesc(string[] asDesc, int nWeekDay, ref int lServerFirstDay)
		{
			nWeekDay = nWeekDay + lServerFirstDay - 2; // -2 wg. Null basiertem Array und Monday mit Wert 2

			if (nWeekDay >= 7)
				nWeekDay -= 7;

			return asDesc[nWeekDay];
		}

		/// <summary>
		/// Lists the distinct values of the matrix column dimension for the selected period,
		/// division and filter. With bSubQuery it returns values ready to paste into SQL (string
		/// keys quoted) and sets sMatrixColID to the expression they are compared with; without it,
		/// it returns display labels for the header, with the description after '&lt;BR&gt;' when
		/// chkDescription is set. Header labels and body subqueries are matched by position, so
		/// both calls must produce the same values in the same order.
		/// </summary>
		private Collection mcolMatrixColumns(ClientInfo oClientInfo, string sParams, string sColumnViewMatrix, bool bSubQuery, ref string sMatrixColID)
		{
			Collection colMatrixColumns = new Collection();
			Recordset rs;
			string[] asWeekDays;
			string sField, sQry;
			string sClause = "";
			string sRet;
			string sJoinField = "";
			string sMatrixColKeyValue = "";
			string sMatrixColKeyDesc = "";
			string sMatrixColKeyValueHidden = "";
			string sMatrixColMatchcode = "";
			string sMatrixColKeyTable = "";
			string sMatrixColTable = "";
			string sTableFilter = "";
			string sMatrixFilter = "";
			bool bNeedsEntityField = false;
			bool bDescription;
			bool bAddressCustomers = false;
			bool bAddressRepresentatives = false;
			bool bOrderSource = false;
			bool bGroupStatTable = false;
			bool bEntityTable = false;
			bool bSets = false;
			bool bStringKey = false;
			short lWeekDay;
			int lServerFirstDay;
			int lMonth;

			// Each dimension sets its key column on s (sMatrixColKeyValue), its label
			// (sMatrixColKeyDesc), an optional hidden key for comparing and sorting, the master
			// table with join field and description column, and the stat table that holds it.
			// Calendar dimensions and order sources have no per-dimension table and use
			// tdStatSalesDetail (bGroupStatTable).
			switch (StringFunctions.LCase(sColumnViewMatrix))
			{
				case "products":
					sJoinField = "e.ProductID";
					sMatrixColKeyValue = "ProductID";
					sMatrixColKeyDesc = "e.ProductNumber";
					sMatrixColMatchcode = "e.Matchcode";
					sMatrixColKeyTable = "tdProducts";
					sMatrixColTable = "tdStatSalesProducts";
					break;
				case "productgroups":
					sJoinField = "e.ProductGroupName";
					sMatrixColKeyValue = "ProductGroup";
					sMatrixColKeyDesc = "s.ProductGroup";
					sMatrixColMatchcode = "e.ProductGroupDesc";
					sMatrixColKeyTable = "tdProductGroups";
					sMatrixColTable = "tdStatSalesProductGroups";
					bNeedsEntityField = true;
					bStringKey = true;
					break;
				case "customers":
					sJoinField = "e.CustomerID";
					sMatrixColKeyValue = "CustomerID";
					sMatrixColKeyDesc = "e.CustomerNumber";
					sMatrixColMatchcode = "AdrCust.Matchcode";
					sMatrixColKeyTable = "tdCustomers";
					bAddressCustomers = true;
					sMatrixColTable = "tdStatSalesCustomers";
					break;
				case "customergroups":
					sJoinField = "e.CustomerGroupName";
					sMatrixColKeyValue = "CustomerGroup";
					sMatrixColKeyDesc = "s.CustomerGroup";
					sMatrixColMatchcode = "e.CustomerGroupDesc";
					sMatrixColKeyTable = "tdCustomerGroups";
					sMatrixColTable = "tdStatSalesCustomerGroups";
					bNeedsEntityField = true;
					bStringKey = true;
					break;
				case "representatives":
					sJoinField = "e.RepresentativeID";
					sMatrixColKeyValue = "RepresentativeID";
					sMatrixColKeyDesc = "e.RepresentativeNumber";
					sMatrixColMatchcode = "AdrRepr.Matchcode";
					sMatrixColKeyTable = "tdRepresentatives";
					bAddressRepresentatives = true;
					sMatrixColTable = "tdStatSalesRepresentatives";
					// Representative 0 never becomes a column; msMatrixSubQry excludes it from its
					// rows and sums in the same way.
					sMatrixFilter = "s.RepresentativeID<>0";
					break;
				case "representativegroups":
					sJoinField = "e.RepresentativeGroupName";
					sMatrixColKeyValue = "RepresentativeGroup";
					sMatrixColKeyDesc = "s.RepresentativeGroup";
					sMatrixColMatchcode = "e.RepresentativeGroupDesc";
					sMatrixColKeyTable = "tdRepresentativeGroups";
					sMatrixColTable = "tdStatSalesRepresentativeGroups";
					bNeedsEntityField = true;
					bStringKey = true;
					break;
				case "salesdates":
					sMatrixColKeyDesc = "s.SalesDate";
					bGroupStatTable = true;
					bStringKey = true;
					break;
				case "periods":
					sMatrixColKeyDesc = "s.SalesPeriod";
					sMatrixColTable = "tdStatSalesCustomerGroups";
					break;
				case "fiscalquarters":
					// The label reads '1234/Quartal II' for period 1234005, while the hidden key
					// '12342' is what subqueries compare and what the header sorts by.
					sMatrixColKeyDesc = "(LEFT(CONVERT(VARCHAR, s.SalesPeriod), 4) + '/Quartal ' + case ((s.SalesPeriod % 1000)-1)/3+1 when 1 then 'I'  when 2 then 'II'  when 3 then 'III'  when 4 then 'IV'  end)";
					sMatrixColKeyValueHidden = "(LEFT(CONVERT(VARCHAR,s.SalesPeriod),4)+CONVERT(VARCHAR,((s.SalesPeriod%1000)-1)/3+1))";
					sMatrixColTable = "tdStatSalesCustomerGroups";
					bStringKey = true;
					break;
				case "fiscalyears":
					sMatrixColKeyDesc = "LEFT(s.SalesPeriod, 4)";
					sMatrixColTable = "tdStatSalesCustomerGroups";
					bStringKey = true;
					break;
				case "days":
					sMatrixColKeyDesc = "DATEPART(day, s.SalesDate)";
					bGroupStatTable = true;
					break;
				case "weekdays":
					lServerFirstDay = DataTools.glGetServerDateFirst(oClientInfo);
					// Builds a CASE that turns each weekday value 1..7 into its translated name,
					// shifted by the server's first weekday through msWeekDayDesc. The raw number
					// stays as hidden key, so columns keep weekday order rather than alphabetical
					// order.
					asWeekDays = StringFunctions.Split("Montag,Dienstag,Mittwoch,Donnerstag,Freitag,Samstag,Sonntag", ",");
					Dictionary.gbTranslateArray(oClientInfo, ref asWeekDays);
					sMatrixColKeyDesc = "case DATEPART(weekday, s.SalesDate)";
					for (lWeekDay = 1; lWeekDay <= 7; lWeekDay++)
						sMatrixColKeyDesc += " when " + lWeekDay.ToString() + " then " + msWeekDayDesc(asWeekDays, lWeekDay, ref lServerFirstDay).gs2Sql();

					sMatrixColKeyDesc += " end";

					sMatrixColKeyValueHidden = "DATEPART(weekday, s.SalesDate)";
					bGroupStatTable = true;
					break;
				case "weeks":
					sMatrixColKeyDesc = "dbo.fnIsoWeek(s.SalesDate)";
					bGroupStatTable = true;
					break;
				case "months":
					// The same array variable now holds the twelve translated month names, mapped
					// from DATEPART(month) 1..12 with the number kept as hidden key.
					asWeekDays = StringFunctions.Split("Januar,Februar,März,April,Mai,Juni,Juli,August,September,Oktober,November,Dezember", ",");
					Dictionary.gbTranslateArray(oClientInfo, ref asWeekDays);
					sMatrixColKeyDesc = "case DATEPART(month, s.SalesDate)";
					for (lMonth = 1; lMonth <= 12; lMonth++)
						sMatrixColKeyDesc += " when " + lMonth.ToString() + " then " + asWeekDays[lMonth - 1].gs2Sql();

					sMatrixColKeyDesc += " end";

					sMatrixColKeyValueHidden = "DATEPART(month, s.SalesDate)";
					bGroupStatTable = true;
					break;
				case "quarters":
					sMatrixColKeyDesc = "'Quartal ' + case DATEPART(quarter, s.SalesDate) when 1 then 'I'  when 2 then 'II'  when 3 then 'III'  when 4 then 'IV'  end";
					sMatrixColKeyValueHidden = "DATEPART(quarter, s.SalesDate)";
					bGroupStatTable = true;
					break;
				case "years":
					sMatrixColKeyDesc = "DATEPART(year, s.SalesDate)";
					bGroupStatTable = true;
					break;
				case "salesordersources":
					sMatrixColKeyDesc = "so.OrderSource";
					sMatrixColKeyTable = "tdSalesOrderSources";
					sJoinField = "e.SourceName";
					sMatrixColMatchcode = "e.SourceDesc";
					bStringKey = true;
					bOrderSource = true;
					bGroupStatTable = true;
					break;
			}

			// Descriptions are shown only when requested and the dimension has a description
			// column. The address flags set above are cleared unless descriptions are shown,
			// because here they only supply the matchcode; mGetFilterData may set them again for
			// address filters.
			bDescription = XmlFunctions.gsGetXMLText(sParams, "chkDescription", "").bIsNotNullOrEmpty() && sMatrixColMatchcode.bIsNotNullOrEmpty();

			bAddressCustomers = bDescription & bAddressCustomers;
			bAddressRepresentatives = bDescription & bAddressRepresentatives;

			// Subqueries need the entity only when the key itself is an entity column ('e.');
			// labels also need it for the description.
			if (sMatrixColKeyTable.bIsNotNullOrEmpty())
			{
				if (bSubQuery)
				{
					if (StringFunctions.Left(sMatrixColKeyDesc, 2) == "e.")
					{
						bNeedsEntityField = true;
					}
				}
				else
				{
					if ((StringFunctions.Left(sMatrixColKeyDesc, 2) == "e.") | bDescription)
					{
						bEntityTable = true;
					}
				}
			}

			// No comparison here, so sTableBudget is scratch; the key table goes in as the entity
			// table so a filter on that same table can reuse alias e.
			string sTableBudget = "";
			bool bCompare = false;
			mGetFilterData(ref oClientInfo, ref bGroupStatTable, ref sMatrixColTable, ref sTableBudget, ref bEntityTable, ref bNeedsEntityField, ref sMatrixColKeyTable, ref bAddressCustomers, ref bAddressRepresentatives, ref bOrderSource, ref sTableFilter, ref bCompare, ref sClause);

			// Subquery mode selects the hidden key if there is one, else the key column of s, else
			// the label expression; sMatrixColID returns that same expression for msMatrixSubQry
			// to compare against.
			if (bSubQuery)
			{
				if (sMatrixColKeyValueHidden.bIsNotNullOrEmpty())
				{
					sField = sMatrixColKeyValueHidden;
				}
				else if (sMatrixColKeyValue.bIsNotNullOrEmpty())
				{
					sField = "s." + sMatrixColKeyValue;
				}
				else
				{
					sField = sMatrixColKeyDesc;
				}

				sMatrixColID = sField;

				sQry = "SELECT DISTINCT " + sField;

				if (sMatrixColKeyValue.bIsNotNullOrEmpty())
				{
					sQry += ",s." + sMatrixColKeyValue;
				}

				sQry += " FROM " + sTableFilter;

				if (bEntityTable)
				{
					sQry += sMatrixColKeyTable + " AS e, ";
					// Filter text that names the entity table is rewritten to alias e before the
					// join condition is added.
					sClause = StringFunctions.Replace(sClause, sMatrixColKeyTable, "e", false);
					sClause = DataTools.gsClauseAnd(sClause, sJoinField + "=s." + sMatrixColKeyValue);
				}

				if (bAddressCustomers)
				{
					if (bEntityTable && (sMatrixColKeyTable == "tdCustomers"))
					{
						sQry += "tdAddresses AS AdrCust, ";
						sClause = DataTools.gsClauseAnd(sClause, "AdrCust.AddressID=e.AddressID");
					}
					else
					{
						sQry += "tdCustomers, tdAddresses AS AdrCust, ";
						sClause = DataTools.gsClauseAnd(sClause, "(AdrCust.AddressID=tdCustomers.AddressID) AND (tdCustomers.CustomerID=s.CustomerID)");
					}
				}

				if (bAddressRepresentatives)
				{
					if (bEntityTable && (sMatrixColKeyTable == "tdRepresentatives"))
					{
						sQry += "tdAddresses AS AdrRepr, ";
						sClause = DataTools.gsClauseAnd(sClause, "AdrRepr.AddressID=e.AddressID");
					}
					else
					{
						sQry += "tdRepresentatives, tdAddresses AS AdrRepr, ";
						sClause = DataTools.gsClauseAnd(sClause, "(AdrRepr.AddressID=tdRepresentatives.AddressID) AND (tdRepresentatives.RepresentativeID=s.RepresentativeID)");
					}
				}

				// Order sources use alias xo in subquery mode, in the clause, the query and
				// sMatrixColID, so the values match the xo alias that msMatrixSubQry gives
				// tdSalesOrders; 's.' in sMatrixColID becomes 'x.' for the same reason.
				if (bOrderSource)
				{
					sClause = StringFunctions.Replace(sClause, "so.", "xo.", false);
					sMatrixColID = StringFunctions.Replace(sMatrixColID, "so.", "xo.", false);
					sMatrixColID = StringFunctions.Replace(sMatrixColID, "s.", "x.", false);
					sMatrixColKeyDesc = StringFunctions.Replace(sMatrixColKeyDesc, "so.", "xo.", false);
					sQry = StringFunctions.Replace(sQry, "s.SourceName", "xo.OrderSource", false);
					sQry = StringFunctions.Replace(sQry, "so.OrderSource", "xo.OrderSource", false);
					sClause = StringFunctions.Replace(sClause, "s.SourceName", "xo.OrderSource", false);
					sQry += "tdSalesOrders AS xo, ";
					sClause = DataTools.gsClauseAnd(sClause, "(s.OrderID=xo.OrderID) AND (xo.OrderSource is not null)");
				}

				// bSets is set only for the tables that get the CombinationsMark filter from
				// msGetClause: the detail table and the two product stat tables.
				if (bGroupStatTable)
				{
					sQry += "tdStatSalesDetail AS s";
					bSets = true;
				}
				else
				{
					sQry += sMatrixColTable + " AS s";
					switch (sMatrixColTable)
					{
						case "tdStatSalesProducts":
							bSets = true;
							break;
						case "tdStatSalesProductGroups":
							bSets = true;
							break;
					}
				}

				// Columns come from the main period only, so bComparePeriods is false.
				sClause = DataTools.gsClauseAnd(sClause, msGetClause(oClientInfo, sParams, false, false, bSets));
				sClause = DataTools.gsClauseAnd(sClause, sMatrixFilter);

				if (sClause.bIsNotNullOrEmpty())
				{
					sQry += " WHERE " + sClause;
				}

				sQry += " ORDER BY " + sField;
			}
			else
			{
				sField = sMatrixColKeyDesc;
				if (bDescription)
				{
					// ISNULL keeps the label when there is no matchcode, since concatenating NULL
					// in SQL yields NULL.
					sField += " + '<BR>' + ISNULL(" + sMatrixColMatchcode + ",'')";
					sMatrixColKeyDesc = sField;
				}

				sQry = "SELECT DISTINCT " + sField;

				if (sMatrixColKeyValueHidden.bIsNotNullOrEmpty())
				{
					sQry += ", " + sMatrixColKeyValueHidden;
				}

				if (sMatrixColKeyValue.bIsNotNullOrEmpty())
				{
					sQry += ",s." + sMatrixColKeyValue;
				}

				sQry += " FROM " + sTableFilter;

				if (bEntityTable)
				{
					sQry += sMatrixColKeyTable + " AS e, ";
					sClause = StringFunctions.Replace(sClause, sMatrixColKeyTable, "e", false);

					if (bAddressCustomers | bAddressRepresentatives)
					{
						sClause = DataTools.gsClauseAnd(sClause, sJoinField + "=s." + sMatrixColKeyValue);
					}
					else if (bOrderSource)
					{
						sClause = DataTools.gsClauseAnd(sClause, sJoinField + "=so.OrderSource");
					}
					else
					{
						sClause = DataTools.gsClauseAnd(sClause, sJoinField + "=s." + sMatrixColKeyValue);
					}
				}

				if (bAddressCustomers)
				{
					if (bEntityTable && (sMatrixColKeyTable == "tdCustomers"))
					{
						sQry += "tdAddresses AS AdrCust, ";
						sClause = DataTools.gsClauseAnd(sClause, "AdrCust.AddressID=e.AddressID");
					}
					else
					{
						sQry += "tdCustomers, tdAddresses AS AdrCust, ";
						sClause = DataTools.gsClauseAnd(sClause, "(AdrCust.AddressID=tdCustomers.AddressID) AND (tdCustomers.CustomerID=s.CustomerID)");
					}
				}

				if (bAddressRepresentatives)
				{
					if (bEntityTable && (sMatrixColKeyTable == "tdRepresentatives"))
					{
						sQry += "tdAddresses AS AdrRepr, ";
						sClause = DataTools.gsClauseAnd(sClause, "AdrRepr.AddressID=e.AddressID");
					}
					else
					{
						sQry += "tdRepresentatives, tdAddresses AS AdrRepr, ";
						sClause = DataTools.gsClauseAnd(sClause, "(AdrRepr.AddressID=tdRepresentatives.AddressID) AND (tdRepresentatives.RepresentativeID=s.RepresentativeID)");
					}
				}

				if (bOrderSource)
				{
					sQry = StringFunctions.Replace(sQry, "s.SourceName", "so.OrderSource", false);
					sClause = StringFunctions.Replace(sClause, "s.SourceName", "so.OrderSource", false);

					sQry += "tdSalesOrders AS so, ";
					sClause = DataTools.gsClauseAnd(sClause, "(s.OrderID=so.OrderID) AND (so.OrderSource is not null)");
				}

				if (bGroupStatTable)
				{
					sQry += "tdStatSalesDetail AS s";
					bSets = true;
				}
				else
				{
					sQry += sMatrixColTable + " AS s";
					switch (sMatrixColTable)
					{
						case "tdStatSalesProducts":
							bSets = true;
							break;
						case "tdStatSalesProductGroups":
							bSets = true;
							break;
					}
				}

				sClause = DataTools.gsClauseAnd(sClause, msGetClause(oClientInfo, sParams, false, false, bSets));
				sClause = DataTools.gsClauseAnd(sClause, sMatrixFilter);

				if (sClause.bIsNotNullOrEmpty())
				{
					sQry += " WHERE " + sClause;
				}

				// Header labels are ordered by the hidden key, then the key column, then the
				// label, the same priority the subquery values use.
				sQry += " ORDER BY ";

				if (sMatrixColKeyValueHidden.bIsNotNullOrEmpty())
				{
					sQry += sMatrixColKeyValueHidden;
				}
				else if (sMatrixColKeyValue.bIsNotNullOrEmpty())
				{
					sQry += "s." + sMatrixColKeyValue;
				}
				else
				{
					sQry += sMatrixColKeyDesc;
				}
			}

			rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQry, wfEnumDataSources.wfDataSourceData);

			while (!rs.EOF)
			{
				// Rows with a NULL first column never become matrix columns.
				if (!DataTypeFunctions.IsDBNull(rs.get_Fields(0).Value))
				{
					sRet = rs.get_Fields(0).sValue;
					// Only string keys in subquery mode are quoted via gs2Sql; numeric keys and
					// header labels are used as read.
					if (bSubQuery & bStringKey)
					{
						colMatrixColumns.Add(sRet.gs2Sql(), "");
					}
					else
					{
						colMatrixColumns.Add(sRet, "");
					}
				}
				rs.MoveNext();
			}

			return colMatrixColumns;
		}

		/// <summary>
		/// Builds the matrix select list: one subquery per matrix column, each summing the measure
		/// chosen in cboDataMatrix over alias x for that column value, then a RowSum subquery
		/// without the column condition. When sMatrixRowID is set (body), each subquery is tied to
		/// the outer row by 'x.key=s.key'; when it is empty (footer), the sums run over all rows
		/// and give column totals.
		/// </summary>
		private string msMatrixSubQry(ref ClientInfo oClientInfo, ref string sParams, ref string sCurrMult, ref string sRowView, ref string sMatrixRowID)
		{
			Collection colMatrixColumns;
			string sMatrixColView;
			string sMatrixColID = "";
			string sMatrixRowFilter;
			string sRowTable = "";
			string sRowTable2 = "";
			string sColTable = "";
			string sTableFilter = "";
			string sQry;
			string sClause = "";
			string sMatrixRowOuterJoin = "";
			string sMatrixFilter = "";
			bool bNeedsEntityField = false;
			bool bRowStatTable = false;
			bool bColStatTable = false;
			bool bAddressCustomers = false;
			bool bAddressRepresentatives = false;
			bool bOrderSource = false;
			bool bGroupStatTable = false;
			bool bSets = false;
			int lMatrixColCount = 0;
			int lColCount = 1;
			string sRowQry = "";

			sMatrixColView = XmlFunctions.gsGetXMLText(sParams, "cboColViewMatrix", "");
			sMatrixRowFilter = XmlFunctions.gsGetXMLText(sParams, "cboDataMatrix", "");

			// Chooses the stat table for the row dimension; calendar and order-source rows need
			// the detail table.
			switch (StringFunctions.LCase(sRowView))
			{

				case "products":
					sRowTable2 = "tdStatSalesProducts";
					bRowStatTable = true;
					break;

				case "productgroups":
					sRowTable2 = "tdStatSalesProductGroups";
					bRowStatTable = true;
					break;

				case "customers":
					sRowTable2 = "tdStatSalesCustomers";
					bRowStatTable = true;
					break;

				case "customergroups":
					sRowTable2 = "tdStatSalesCustomerGroups";
					bRowStatTable = true;
					break;

				case "representatives":
					sRowTable2 = "tdStatSalesRepresentatives";
					bRowStatTable = true;
					// Without an outer row key (footer), rows with no representative are left out
					// of the sums; representative 0 is excluded in every case.
					sMatrixRowOuterJoin = "x.RepresentativeID IS NOT NULL";
					sMatrixFilter = "x.RepresentativeID<>0";
					break;

				case "representativegroups":
					sRowTable2 = "tdStatSalesRepresentativeGroups";
					bRowStatTable = true;
					sMatrixRowOuterJoin = "x.RepresentativeGroup IS NOT NULL";
					break;

				case "salesordersources":
					bOrderSource = true;
					bGroupStatTable = true;
					break;

				case "salesdates":
				case "days":
				case "weekdays":
				case "weeks":
				case "months":
				case "quarters":
				case "years":
					bGroupStatTable = true;
					break;

				case "periods":
				case "fiscalquarters":
				case "fiscalyears":
					sRowTable2 = "tdStatSalesCustomerGroups";
					break;
			}

			// Row and column dimension must be served by one table: the same dimension or the same
			// table reuses it, two different per-dimension stat tables force the detail table, and
			// if only one side has its own stat table that table is used with the entity key field
			// required. In the same-dimension branch bColStatTable is still false, so
			// bNeedsEntityField follows bRowStatTable.
			if (bGroupStatTable == false)
			{
				if (StringFunctions.LCase(sRowView) == StringFunctions.LCase(sMatrixColView))
				{
					sRowTable = sRowTable2;
					bNeedsEntityField = bRowStatTable | bColStatTable;
				}
				else
				{
					switch (StringFunctions.LCase(sMatrixColView))
					{

						case "products":
							sColTable = "tdStatSalesProducts";
							bColStatTable = true;
							break;

						case "productgroups":
							sColTable = "tdStatSalesProductGroups";
							bColStatTable = true;
							break;

						case "customers":
							sColTable = "tdStatSalesCustomers";
							bColStatTable = true;
							break;

						case "customergroups":
							sColTable = "tdStatSalesCustomerGroups";
							bColStatTable = true;
							break;

						case "representatives":
							sColTable = "tdStatSalesRepresentatives";
							bColStatTable = true;
							sMatrixFilter = "x.RepresentativeID<>0";
							break;

						case "representativegroups":
							sColTable = "tdStatSalesRepresentativeGroups";
							bColStatTable = true;
							break;

						case "salesordersources":
							bOrderSource = true;
							bGroupStatTable = true;
							break;

						case "salesdates":
						case "days":
						case "weekdays":
						case "weeks":
						case "months":
						case "quarters":
						case "years":
							bGroupStatTable = true;
							break;

						case "periods":
						case "fiscalquarters":
						case "fiscalyears":
							sColTable = "tdStatSalesCustomerGroups";
							break;
					}

					if (bGroupStatTable == false)
					{
						if (sRowTable2 == sColTable)
						{
							sRowTable = sRowTable2;
							bNeedsEntityField = bRowStatTable | bColStatTable;
						}
						else
						{
							if (bRowStatTable & bColStatTable)
							{
								bGroupStatTable = true;
							}
							else if (bRowStatTable)
							{
								sRowTable = sRowTable2;
								bNeedsEntityField = true;
							}
							else
							{
								sRowTable = sColTable;
								bNeedsEntityField = true;
							}
						}
					}
				}
			}

			string sDummy = "";
			bool bDummy = false;
			// Budget, entity and compare outputs are not needed here, so scratch variables fill
			// those ref slots; sDummy and bDummy are shared across several of them.
			mGetFilterData(ref oClientInfo, ref bGroupStatTable, ref sRowTable, ref sDummy, ref bDummy, ref bNeedsEntityField, ref sDummy, ref bAddressCustomers, ref bAddressRepresentatives, ref bOrderSource, ref sTableFilter, ref bDummy, ref sClause);

			sQry = "SELECT ";

			// The measure is summed over alias x; Turnover and Revenue get the currency factor
			// inside CONVERT(Money, ...).
			switch (sMatrixRowFilter)
			{
				case "Quantity":
					sQry += "SUM(x.Quantity)";
					break;
				case "Turnover":
					if (sCurrMult.bIsNullOrEmpty())
					{
						sQry += "SUM(x.Turnover)";
					}
					else
					{
						sQry = sQry + "CONVERT(Money,SUM(x.Turnover)" + sCurrMult + ")";
					}
					break;
				case "Revenue":
					if (!sCurrMult.bIsNullOrEmpty())
					{
						sQry = sQry + "CONVERT(Money,SUM(x.Revenue)" + sCurrMult + ")";
					}
					else
					{
						sQry += "SUM(x.Revenue)";
					}
					break;
			}

			sQry = sQry + " FROM " + sTableFilter;
			// Builds the per-column cost: 1, plus one per filter table, plus two per address join.
			// sTableFilter ends with ', ', so 'tdProducts, vwSalesDates, ' splits into three parts
			// with UBound 2, giving lColCount 3. goGetRptHeader repeats this count so its '...'
			// falls on the same column.
			if (sTableFilter.bIsNotNullOrEmpty())
			{
				string[] asKeySelect = StringFunctions.Split(sTableFilter, ",");
				lColCount += BasicFunctions.UBound(asKeySelect);
			}

			if (bAddressCustomers)
			{
				sQry += "tdCustomers, tdAddresses AS AdrCust, ";
				sClause = DataTools.gsClauseAnd(sClause, "(AdrCust.AddressID=tdCustomers.AddressID) AND (tdCustomers.CustomerID=x.CustomerID)");
				lColCount += 2;
			}

			if (bAddressRepresentatives)
			{
				sQry += "tdRepresentatives, tdAddresses AS AdrRepr, ";
				sClause = DataTools.gsClauseAnd(sClause, "(AdrRepr.AddressID=tdRepresentatives.AddressID) AND (tdRepresentatives.RepresentativeID=x.RepresentativeID)");
				lColCount += 2;
			}

			// Order sources also enter when they are the column dimension, so the xo alias that
			// mcolMatrixColumns puts into sMatrixColID exists in every subquery.
			if (bOrderSource || StringFunctions.LCase(sMatrixColView) == "salesordersources")
			{
				sQry = StringFunctions.Replace(sQry, "s.SourceName", "xo.OrderSource", false);
				sClause = StringFunctions.Replace(sClause, "s.SourceName", "xo.OrderSource", false);
				sClause = StringFunctions.Replace(sClause, "so.", "xo.", false);
				sQry += "tdSalesOrders AS xo, ";
				sClause = DataTools.gsClauseAnd(sClause, "(s.OrderID=xo.OrderID) AND (xo.OrderSource is not null)");
			}

			if (bGroupStatTable)
			{
				sQry += "tdStatSalesDetail AS x"; // alle verwenden Detail Tabelle für sub select
				bSets = true;
			}
			else
			{
				sQry += sRowTable + " AS x";
				switch (sRowTable)
				{
					case "tdStatSalesProducts":
						bSets = true;
						break;
					case "tdStatSalesProductGroups":
						bSets = true;
						break;
				}
			}

			// bFooter true gives the single-table clause on s for the main period, which the
			// replacements below move to x.
			sClause = DataTools.gsClauseAnd(sClause, msGetClause(oClientInfo, sParams, false, true, bSets));

			// The clause was written for alias s; moving it to x keeps the subquery from binding
			// to the outer query's s. Only 's.' after '=', a space, '(' or ',' or at the very
			// start is changed, e.g. '(s.DivisionNr=5)' becomes '(x.DivisionNr=5)'.
			sClause = StringFunctions.Replace(sClause, "=s.", "=x.", false);
			sClause = StringFunctions.Replace(sClause, " s.", " x.", false);
			sClause = StringFunctions.Replace(sClause, "(s.", "(x.", false);
			sClause = StringFunctions.Replace(sClause, ",s.", ",x.", false);
			if (StringFunctions.Left(sClause, 2) == "s.")
			{
				sClause = "x." + sClause.Substring(2);
			}

			// Correlates the subquery with the outer row, e.g. 'x.ProductID=s.ProductID'. For
			// order-source rows the outer key is the entity column e.SourceName, compared with
			// xo.OrderSource.
			if (sMatrixRowID.bIsNotNullOrEmpty())
			{
				if (sMatrixRowID == "s.SourceName")
				{
					sClause = DataTools.gsClauseAnd(sClause, StringFunctions.Replace(sMatrixRowID, "s.", "e.", false) + "=" + StringFunctions.Replace(sMatrixRowID, "s.SourceName", "xo.OrderSource", false));
				}
				else
				{
					sClause = DataTools.gsClauseAnd(sClause, StringFunctions.Replace(sMatrixRowID, "s.", "x.", false) + "=" + sMatrixRowID);
				}
			}
			else
			{
				sClause = DataTools.gsClauseAnd(sClause, sMatrixRowOuterJoin, sMatrixRowOuterJoin.bIsNotNullOrEmpty());
			}

			sClause = DataTools.gsClauseAnd(sClause, sMatrixFilter);

			sQry = sQry + " WHERE " + sClause;

			colMatrixColumns = mcolMatrixColumns(oClientInfo, sParams, sMatrixColView, true, ref sMatrixColID);

			sMatrixColID = StringFunctions.Replace(sMatrixColID, "s.", "x.", false);

			// Each column adds lColCount to the running cost; past MAXCOLS a literal '...' column
			// ends the list. With lColCount 3, 76 columns cost 228 and the 77th would reach 231,
			// so it becomes '...'. Each subquery appends 'AND colID=value' to the shared WHERE.
			foreach (string vntMatrixCol in colMatrixColumns)
			{
				lMatrixColCount += lColCount;
				if (lMatrixColCount > MAXCOLS)
				{
					sRowQry += " '...',";
					break;
				}

				sRowQry = sRowQry + "(" + sQry + " AND " + sMatrixColID + "=" + vntMatrixCol + "), ";
			}

			// For representative columns the RowSum subquery also gets the condition that the
			// representative is not 0.
			if (sMatrixColID == "x.RepresentativeID")
				sRowQry = sRowQry + "(" + sQry + " AND " + sMatrixColID + "<>0 ) AS RowSum";
			else
				sRowQry = sRowQry + "(" + sQry + ") AS RowSum";

			return sRowQry;
		}
		/// <summary>
		/// Returns the translated caption of a dimension for the Key column header; the matrix
		/// header joins the row and column captions with ' / '.
		/// </summary>
		private string msViewDescription(ref ClientInfo oClientInfo, ref string sView)
		{
			string sDesc = "";

			switch (StringFunctions.LCase(sView))
			{
				case "products":
					sDesc = "Artikelnummer";
					break;
				case "productgroups":
					sDesc = "Artikelgruppe";
					break;
				case "customers":
					sDesc = "Kundennummer";
					break;
				case "customergroups":
					sDesc = "Kundengruppe";
					break;
				case "representatives":
					sDesc = "Vertreternummer";
					break;
				case "representativegroups":
					sDesc = "Vertretergruppe";
					break;
				case "salesdates":
					sDesc = "Datum";
					break;
				case "periods":
					sDesc = "Periode";
					break;
				case "fiscalquarters":
					sDesc = "Geschäftsquartal";
					break;
				case "fiscalyears":
					sDesc = "Geschäftsjahr";
					break;
				case "days":
					sDesc = "Tag";
					break;
				case "weekdays":
					sDesc = "Wochentag";
					break;
				case "weeks":
					sDesc = "Woche";
					break;
				case "months":
					sDesc = "Monat";
					break;
				case "quarters":
					sDesc = "Kalenderquartal";
					break;
				case "years":
					sDesc = "Kalenderjahr";
					break;
				case "salesordersources":
					sDesc = "Belegherkunft";
					break;
			}

			return Dictionary.gsTranslate(oClientInfo, sDesc);
		}

		/// <summary>
		/// Fills oChart from the XML in sParams: cboGraphType sets the chart type, each
		/// GraphData/Row becomes a chart row and each GraphLegend/Col a legend column, and the
		/// legend is switched on. Invalid XML returns at once and leaves the chart untouched. It is
		/// static and does not use the report queries.
		/// </summary>
		public static void gCreateGraph2(ClientInfo oClientInfo, string sParams, AspChart oChart)
		{
			XmlDocument oXMLDocument = new XmlDocument();
			if (!oXMLDocument.loadXML(sParams))
			{
				return;
			}

			XmlNode oXMLNode;
			oXMLNode = oXMLDocument.documentElement.selectSingleNode("cboGraphType");
			if (oXMLNode != null)
			{
				oChart.oStyle.lChartType = (wfChartType)DataTypeFunctions.glCInt(oXMLNode.text);
			}

			int lCols, lRows;
			int lStartCell = 1;

			// If any row has a Desc element, values start at the third child instead of the
			// second. Example: children Key, Desc, 10, 20 give values 10 and 20 at positions 0 and
			// 1.
			oXMLNode = oXMLDocument.documentElement.selectSingleNode("GraphData/Row/Desc");
			if (oXMLNode != null)
			{
				lStartCell = 2;
			}

			XmlNodeList oXMLNodes;
			oXMLNodes = oXMLDocument.documentElement.selectNodes("GraphData/Row");
			AspChartRow oRowItem;
			AspChartCol oColItem;
			for (lRows = 0; lRows <= oXMLNodes.length - 1; lRows++)
			{
				XmlNode oXMLNode2;
				oXMLNode = oXMLNodes[lRows];
				oRowItem = new AspChartRow();
				oChart.oRows.bAdd(oRowItem);

				oXMLNode2 = oXMLNode.childNodes()[0];
				// The first child labels the row when there are several rows; with a single row it
				// becomes the chart caption instead.
				if (oXMLNodes.length > 1)
				{
					oRowItem.sDesc = oXMLNode2.text;
				}
				else
				{
					oChart.oStyle.sTranslatedCaption = oXMLNode2.text;
				}

				for (lCols = lStartCell; lCols <= oXMLNode.childNodes().length - 1; lCols++)
				{
					oXMLNode2 = oXMLNode.childNodes()[lCols];
					// Empty cells are stored as zero.
					if (oXMLNode2.text.bIsNullOrEmpty())
						oRowItem.set_cValue(lCols - lStartCell, decimal.Zero);
					else
						oRowItem.set_cValue(lCols - lStartCell, DataTypeFunctions.gcCCur(oXMLNode2.text));
				}
			}

			oXMLNodes = oXMLDocument.documentElement.selectNodes("GraphLegend/Col");
			for (lCols = 0; lCols <= oXMLNodes.length - 1; lCols++)
			{
				oXMLNode = oXMLNodes[lCols];
				oColItem = new AspChartCol();
				oChart.oCols.bAdd(oColItem);
				oColItem.sDesc = oXMLNode.text;
			}

			oChart.oStyle.bShowLegend = true;

		}

		//**********************************************************
		//** Schnittstelle IRptInterface   *************************
		//**********************************************************
		string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			// This report supplies no caption of its own.
			return "";
		}

		/// <summary>
		/// Counts distinct row keys using the same table choice and filters as grsGetRptBody, then
		/// converts the count into pages: 45 keys with page size 20 give (45 - 1) / 20 + 1 = 3
		/// pages, and no keys give 0. A plan comparison on a dimension that needs the detail table
		/// returns 0 with an info text instead.
		/// </summary>
		int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			Recordset rs;
			string sQry = "";
			string sQryFilter = "";
			string sJoinField = "";
			string sViewEntity = "";
			string sTableStat = "";
			string sTableBudget = "";
			string sTableFilter = "";
			string sFilterPeriodMultiselect = "";
			int lPageSize;
			int lPageCount;

			bool bNeedsEntityField = false;
			bool bAddressCustomers = false;
			bool bAddressRepresentatives = false;
			bool bOrderSource = false;
			bool bGroupStatTable = false;
			bool bSets = false;

			lPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);

			string sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", ""); // Keine = 0, Periode = 1, Plan = 2

			// The row dimension sets the key expression to count and the stat and budget tables.
			// Products, customers and representatives count the key column of s here, so no entity
			// table is joined for the count.
			switch (StringFunctions.LCase(XmlFunctions.gsGetXMLText(sParams, "cboRowView", "")))
			{
				case "products":
					sJoinField = "ProductID";
					sViewEntity = "s.ProductID";
					sTableStat = "tdStatSalesProducts";
					sTableBudget = "tdBudgetSalesProducts";
					bNeedsEntityField = true;
					break;
				case "productgroups":
					sJoinField = "ProductGroup";
					sViewEntity = "s.ProductGroup";
					sTableStat = "tdStatSalesProductGroups";
					sTableBudget = "tdBudgetSalesProductGroups";
					bNeedsEntityField = true;
					break;
				case "customers":
					sJoinField = "CustomerID";
					sViewEntity = "s.CustomerID";
					sTableStat = "tdStatSalesCustomers";
					sTableBudget = "tdBudgetSalesCustomers";
					bNeedsEntityField = true;
					break;
				case "customergroups":
					sJoinField = "CustomerGroup";
					sViewEntity = "s.CustomerGroup";
					sTableStat = "tdStatSalesCustomerGroups";
					sTableBudget = "tdBudgetSalesCustomerGroups";
					bNeedsEntityField = true;
					break;
				case "representatives":
					sJoinField = "RepresentativeID";
					sViewEntity = "s.RepresentativeID";
					sTableStat = "tdStatSalesRepresentatives";
					sTableBudget = "tdBudgetSalesRepresentatives";
					bNeedsEntityField = true;
					break;
				case "representativegroups":
					sJoinField = "RepresentativeGroup";
					sViewEntity = "s.RepresentativeGroup";
					sTableStat = "tdStatSalesRepresentativeGroups";
					sTableBudget = "tdBudgetSalesRepresentativeGroups";
					bNeedsEntityField = true;
					break;
				case "salesdates":
					sViewEntity = "s.SalesDate";
					bGroupStatTable = true;
					break;
				case "periods":
					sViewEntity = "s.SalesPeriod";
					sTableStat = "tdStatSalesCustomerGroups";
					sTableBudget = "tdBudgetSalesDivisions";
					break;
				case "fiscalquarters":
					sViewEntity = "(LEFT(CONVERT(VARCHAR,s.SalesPeriod),4)+CONVERT(VARCHAR,((s.SalesPeriod%1000)-1)/3+1))";
					sTableStat = "tdStatSalesCustomerGroups";
					sTableBudget = "tdBudgetSalesDivisions";
					break;
				case "fiscalyears":
					sViewEntity = "LEFT(s.SalesPeriod, 4)";
					sTableStat = "tdStatSalesCustomerGroups";
					sTableBudget = "tdBudgetSalesDivisions";
					break;
				case "days":
					sViewEntity = "DATEPART(day, s.SalesDate)";
					bGroupStatTable = true;
					break;
				case "weekdays":
					sViewEntity = "DATEPART(weekday, s.SalesDate)";
					bGroupStatTable = true;
					break;
				case "weeks":
					sViewEntity = "dbo.fnIsoWeek(s.SalesDate)";
					bGroupStatTable = true;
					break;
				case "months":
					sViewEntity = "DATEPART(month, s.SalesDate)";
					bGroupStatTable = true;
					break;
				case "quarters":
					sViewEntity = "DATEPART(quarter, s.SalesDate)";
					bGroupStatTable = true;
					break;
				case "years":
					sViewEntity = "DATEPART(year, s.SalesDate)";
					bGroupStatTable = true;
					break;
				case "salesordersources":
					sViewEntity = "so.OrderSource";
					bGroupStatTable = true;
					bOrderSource = true;
					break;
			}

			string sTableEntity = "";
			bool bEntityTable = false;
			// Any value other than "0", including an empty one, counts as a comparison for the
			// filter clauses. The switch below, however, handles only "0", "1" and "2".
			// Matrix mode shows no comparison columns, so the count ignores them as the body does.
			if (XmlFunctions.gsGetXMLText(sParams, "chkMatrix", "").bIsNotNullOrEmpty())
				sCompareValues = "0";
			bool bCompare = sCompareValues != "0";
			mGetFilterData(ref oClientInfo, ref bGroupStatTable, ref sTableStat, ref sTableBudget, ref bEntityTable, ref bNeedsEntityField, ref sTableEntity, ref bAddressCustomers, ref bAddressRepresentatives, ref bOrderSource, ref sTableFilter, ref bCompare, ref sQryFilter);
			switch (sCompareValues)
			{
				// keine Vergleichswerte
				case "0":
					// Without a comparison only the key of s is counted over the single stat
					// table.
					sQry = "SELECT COUNT (DISTINCT " + sViewEntity + ")";
					sQry = sQry + " FROM " + sTableFilter;

					if (bAddressCustomers)
					{
						sQry += "tdCustomers, tdAddresses AS AdrCust, ";
						sQryFilter = DataTools.gsClauseAnd(sQryFilter, "(AdrCust.AddressID=tdCustomers.AddressID) AND (tdCustomers.CustomerID=s.CustomerID)");
					}

					if (bAddressRepresentatives)
					{
						sQry += "tdRepresentatives, tdAddresses AS AdrRepr, ";
						sQryFilter = DataTools.gsClauseAnd(sQryFilter, "(AdrRepr.AddressID=tdRepresentatives.AddressID) AND (tdRepresentatives.RepresentativeID=s.RepresentativeID)");
					}

					if (bOrderSource)
					{
						sQry = StringFunctions.Replace(sQry, "s.SourceName", "so.OrderSource", false);
						sQryFilter = StringFunctions.Replace(sQryFilter, "s.SourceName", "so.OrderSource", false);

						sQry += "tdSalesOrders AS so, ";
						sQryFilter = DataTools.gsClauseAnd(sQryFilter, "(so.OrderID=s.OrderID) AND (so.OrderSource is not null)");
					}

					if (bGroupStatTable)
					{
						sQry += "tdStatSalesDetail AS s";
						bSets = true;
					}
					else
					{
						sQry = sQry + sTableStat + " AS s";
						switch (sTableStat)
						{
							case "tdStatSalesProducts":
								bSets = true;
								break;
							case "tdStatSalesProductGroups":
								bSets = true;
								break;
						}
					}

					sQryFilter = DataTools.gsClauseAnd(sQryFilter, msGetClause(oClientInfo, sParams, false, false, bSets));
					break;

				// Vergleichsperiode oder Vergleichsplan
				case "1":
				case "2":
					// With a comparison the FULL OUTER JOIN can leave either side NULL, so the key
					// is taken from s or, if that is NULL, from c. Example: a product sold only in
					// the compare period has s.ProductID NULL and is counted by c.ProductID.
					sQry = "SELECT COUNT (DISTINCT ISNULL(" + sViewEntity + ", " + StringFunctions.Replace(sViewEntity, "s.", "c.", false) + "))";
					sQry = sQry + " FROM " + sTableFilter;

					if (bAddressCustomers)
					{
						sQry += "tdCustomers, tdAddresses AS AdrCust, ";
						sQryFilter = DataTools.gsClauseAnd(sQryFilter, " AdrCust.AddressID=tdCustomers.AddressID AND tdCustomers.CustomerID = ISNULL(s.CustomerID, c.CustomerID)");
					}

					if (bAddressRepresentatives)
					{
						sQry += "tdRepresentatives, tdAddresses AS AdrRepr, ";
						// Each side is tied to the representative only when that side is present,
						// as in the body's comparison query.
						sQryFilter = DataTools.gsClauseAnd(sQryFilter, "(AdrRepr.AddressID=tdRepresentatives.AddressID) AND (s.RepresentativeID=tdRepresentatives.RepresentativeID OR s.SalesPeriod IS NULL) AND (c.RepresentativeID=tdRepresentatives.RepresentativeID OR c.SalesPeriod IS NULL)");
					}

					if (bOrderSource)
					{
						sQry = StringFunctions.Replace(sQry, "s.SourceName", "so.OrderSource", false);
						sQryFilter = StringFunctions.Replace(sQryFilter, "s.SourceName", "so.OrderSource", false);
						sQry += "tdSalesOrders AS so, ";
						sQryFilter = DataTools.gsClauseAnd(sQryFilter, "(so.OrderID=s.OrderID) AND (so.OrderSource is not null)");
					}
					// Both period ranges go into the ON clause of the outer join below, so each
					// side is limited to its own range before rows are paired.
					sFilterPeriodMultiselect = "cboPeriodFrom:s.SalesPeriod>=$1;cboPeriodTo:s.SalesPeriod<=$1;cboComparePeriodFrom:c.SalesPeriod>=$1;cboComparePeriodTo:c.SalesPeriod<=$1";
					break;
			}

			switch (sCompareValues)
			{
				// Vergleichsperiode
				case "1":
					if (bGroupStatTable)
					{
						bSets = true;
						// Detail rows are paired by order position (OrderPosID and
						// OrderPosCombID); the ON clause is left open so the period ranges can be
						// added before it is closed.
						sQry += "tdStatSalesDetail AS s FULL OUTER JOIN tdStatSalesDetail AS c ON (s.OrderPosID=c.OrderPosID AND s.OrderPosCombID=c.OrderPosCombID";
						sQry = DataTools.gsClauseAnd(sQry, XmlFunctions.gsBuildClauseFromXML(sFilterPeriodMultiselect, sParams)) + ")";
					}
					else
					{
						// Per-dimension tables are paired on period, division, the key from
						// msJoinField and, for product tables, CombinationsMark.
						sQry = sQry + sTableStat + " AS s FULL OUTER JOIN " + sTableStat + " AS c ON (s.SalesPeriod=c.SalesPeriod AND s.DivisionNr=c.DivisionNr";
						if (msJoinField(ref sTableStat).bIsNotNullOrEmpty())
							sQry = sQry + " AND s." + msJoinField(ref sTableStat) + "=c." + msJoinField(ref sTableStat);

						switch (sTableStat)
						{
							case "tdStatSalesProducts":
								bSets = true;
								sQry += " AND s.CombinationsMark=c.CombinationsMark";
								break;
							case "tdStatSalesProductGroups":
								bSets = true;
								sQry += " AND s.CombinationsMark=c.CombinationsMark";
								break;
						}

						sQry = DataTools.gsClauseAnd(sQry, XmlFunctions.gsBuildClauseFromXML(sFilterPeriodMultiselect, sParams)) + ")";
					}

					sQryFilter = DataTools.gsClauseAnd(sQryFilter, msGetClause(oClientInfo, sParams, true, false, bSets));
					break;

				// Vergleichsplan
				case "2":
					// Plan values are paired from budget tables only, so a dimension that needs
					// tdStatSalesDetail ends the count with an info text and zero pages.
					if (bGroupStatTable)
					{
						sInfoText = Dictionary.gsTranslate(oClientInfo, "Keine Planwerte für aktuelle Auswahl vorhanden.");
						return 0;
					}

					sQry = sQry + sTableStat + " AS s FULL OUTER JOIN " + sTableBudget + " AS c ON (s.SalesPeriod=c.SalesPeriod AND s.DivisionNr=c.DivisionNr";
					// tdBudgetSalesDivisions is paired on period and division only, with no key
					// column.
					if (sTableBudget != "tdBudgetSalesDivisions")
					{
						if (msJoinField(ref sTableStat).bIsNotNullOrEmpty())
							sQry = sQry + " AND s." + msJoinField(ref sTableStat) + "=c." + msJoinField(ref sTableBudget);
					}
					switch (sTableBudget)
					{
						case "tdBudgetSalesProducts":
							bSets = true;
							sQry += " AND s.CombinationsMark=c.CombinationsMark";
							break;
						case "tdBudgetSalesProductGroups":
							bSets = true;
							sQry += " AND s.CombinationsMark=c.CombinationsMark";
							break;
					}
					sQry = DataTools.gsClauseAnd(sQry, XmlFunctions.gsBuildClauseFromXML(sFilterPeriodMultiselect, sParams)) + ")";
					sQryFilter = DataTools.gsClauseAnd(sQryFilter, msGetClause(oClientInfo, sParams, true, false, bSets));
					break;
			}

			if (sQryFilter.bIsNotNullOrEmpty())
			{
				sQry = sQry + " WHERE " + sQryFilter;
			}

			rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQry);
			// The query returns a single COUNT value in its first field.
			lPageCount = Convert.ToInt32(rs.get_Fields(0).Value);

			if (lPageCount > 0)
			{
				return (lPageCount - 1) / lPageSize + 1;
			}
			else
			{
				return 0;
			}
		}

		/// <summary>
		/// Describes the report columns. The IDs ('Key', 'Desc', 'Quantity', 'QuantityComp', 'Col1'
		/// and so on) and their order must match the items goGetRptFooter adds. In matrix mode the
		/// columns come from mcolMatrixColumns and end with a total; otherwise they follow the
		/// chosen measures and comparison settings.
		/// </summary>
		clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRptHeader;
            Collection colMatrixColumns;
            string sRowView;
            string sMatrixColView;
            string sRowKeyHeader = "";
            string sDesc;
            short lCompareValues;
            string[] asColHeader;
            int lMatrixColCount = 0;
            bool bMatrix;
            bool bCompareMode;
            bool bBaseUnit = false;

            sRowView = XmlFunctions.gsGetXMLText(sParams, "cboRowView", "");
            sMatrixColView = XmlFunctions.gsGetXMLText(sParams, "cboColViewMatrix", "");
            bMatrix = XmlFunctions.gsGetXMLText(sParams, "chkMatrix", "").bIsNotNullOrEmpty();
            // Header captions are picked from this translated list by position, so its order must
            // not change.
            asColHeader = StringFunctions.Split("Kurzbezeichnung,Bezeichnung,Gesamt,Menge,Vergl.Menge,Planmenge,BME,Umsatz,Vergl.Umsatz,Planumsatz,Roherlös,Vergl.Erlös,Planerlös,Belegherkunft", ",");
            Dictionary.gbTranslateArray(oClientInfo, ref asColHeader);

            // Header
            oRptHeader = new clsRptHeader();

            oRptHeader.bUseFieldIDs = true;
            // An unnamed leading column, matching the body's CheckboxGraph column and the footer's
            // first item.
            oRptHeader.gAddItem("10", "", 0, "", 0);
            // Only dimensions with a description column get a caption for the description column;
            // products also get a base unit column.
            switch (StringFunctions.LCase(sRowView))
            {
                case "products":
                    sRowKeyHeader = asColHeader[0];
                    bBaseUnit = true;
                    break;
                case "productgroups":
                case "customergroups":
                case "representativegroups":
                    sRowKeyHeader = asColHeader[1];
                    break;
                case "customers":
                case "representatives":
                    sRowKeyHeader = asColHeader[0];
                    break;
                case "salesordersources":
                    sRowKeyHeader = asColHeader[13];
                    break;
            }

            sDesc = msViewDescription(ref oClientInfo, ref sRowView);
            if (bMatrix)
            {
                sDesc += " / " + msViewDescription(ref oClientInfo, ref sMatrixColView);
            }

            // The Key caption combines the row and, in matrix mode, the column dimension, e.g. row
            // caption + ' / ' + column caption.
            oRptHeader.gAddItem("100", sDesc, 0, "Key", 0);

            if (sRowKeyHeader.bIsNotNullOrEmpty())
            {
                if (XmlFunctions.gsGetXMLText(sParams, "chkDescription", "").bIsNotNullOrEmpty())
                    oRptHeader.gAddItem("*", sRowKeyHeader, 0, "Desc", 0);
            }

            int lColCount = 1;
            if (bMatrix)
            {
                string sTableFilter = "";
                bool bAddressCustomers = false;
                bool bAddressRepresentatives = false;
                bool bOrderSource = false;
                string sDummy = "";
                bool bDummy = false;
                // Filter data is read only to count filter tables and address joins for lColCount;
                // the other outputs are discarded.
                bool bNeedsEntityField = true;

                mGetFilterData(ref oClientInfo, ref bDummy, ref sDummy, ref sDummy, ref bDummy, ref bNeedsEntityField, ref sDummy, ref bAddressCustomers, ref bAddressRepresentatives, ref bOrderSource, ref sTableFilter, ref bDummy, ref sDummy);

                if (sTableFilter.bIsNotNullOrEmpty())
                {
                    string[] asKeySelect = StringFunctions.Split(sTableFilter, ",");
                    lColCount += BasicFunctions.UBound(asKeySelect);
                }
                if (bAddressCustomers) lColCount += 2;
                if (bAddressRepresentatives) lColCount += 2;

                string sMatrixColID = "";
                colMatrixColumns = mcolMatrixColumns(oClientInfo, sParams, sMatrixColView, false, ref sMatrixColID);
                // Same running cost and cutoff as msMatrixSubQry, so the header and the body's
                // subqueries end at the same column.
                foreach (string vntMatrixCol in colMatrixColumns)
                {
                    lMatrixColCount += lColCount;
                    if (lMatrixColCount > MAXCOLS)
                    {
                        // The id is the column index derived from the running cost, matching the
                        // field position in the footer. Both loops must advance identically.
                        oRptHeader.gAddItem("100", "...", wfEnumAligns.wfAlgRight, "Col" + (lMatrixColCount / lColCount).ToString(), 0);
                        break;
                    }
                    oRptHeader.gAddItem("100", vntMatrixCol, wfEnumAligns.wfAlgRight, "Col" + (lMatrixColCount / lColCount).ToString(), 0);
                }
                oRptHeader.gAddItem("100", asColHeader[2], wfEnumAligns.wfAlgRight, "Sum", 1);
            }
            else
            {
                // cboCompareValues picks the comparison columns and a cboCompareMode other than
                // '0' adds a '%' column per measure. Narrower widths are used when comparison
                // columns share the space.
                lCompareValues = Convert.ToInt16(XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", ""));
                bCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "") != "0";

                // Quantity
                if (XmlFunctions.gsGetXMLText(sParams, "chkQuantity", "").bIsNotNullOrEmpty())
                {
                    switch (lCompareValues)
                    {
                        case 0:
                            oRptHeader.gAddItem("100", asColHeader[3], wfEnumAligns.wfAlgRight, "Quantity", 0);
                            // The base unit column appears only for product rows, after the
                            // quantity columns.
                            if (bBaseUnit) oRptHeader.gAddItem("40", asColHeader[6], 0, "BME", 0);
                            break;
                        case 1:
                            oRptHeader.gAddItem("70", asColHeader[3], wfEnumAligns.wfAlgRight, "Quantity", 0);
                            oRptHeader.gAddItem("70", asColHeader[4], wfEnumAligns.wfAlgRight, "QuantityComp", 0);
                            if (bBaseUnit) oRptHeader.gAddItem("40", asColHeader[6], 0, "BME", 0);
                            if (bCompareMode) oRptHeader.gAddItem("60", "%", wfEnumAligns.wfAlgRight, "QuantityProz", 0);
                            break;
                        case 2:
                            oRptHeader.gAddItem("70", asColHeader[3], wfEnumAligns.wfAlgRight, "Quantity", 0);
                            oRptHeader.gAddItem("70", asColHeader[5], wfEnumAligns.wfAlgRight, "QuantityComp", 0);
                            if (bBaseUnit) oRptHeader.gAddItem("40", asColHeader[6], 0, "BME", 0);
                            if (bCompareMode) oRptHeader.gAddItem("60", "%", wfEnumAligns.wfAlgRight, "QuantityProz", 0);
                            break;
                    }
                }

                // Turnover
                if (XmlFunctions.gsGetXMLText(sParams, "chkTurnover", "").bIsNotNullOrEmpty())
                {
                    switch (lCompareValues)
                    {
                        case 0:
                            oRptHeader.gAddItem("100", asColHeader[7], wfEnumAligns.wfAlgRight, "Turnover", 0);
                            break;
                        case 1:
                            oRptHeader.gAddItem("70", asColHeader[7], wfEnumAligns.wfAlgRight, "Turnover", 0);
                            oRptHeader.gAddItem("70", asColHeader[8], wfEnumAligns.wfAlgRight, "TurnoverComp", 0);
                            if (bCompareMode) oRptHeader.gAddItem("60", "%", wfEnumAligns.wfAlgRight, "TurnoverProz", 0);
                            break;
                        case 2:
                            oRptHeader.gAddItem("70", asColHeader[7], wfEnumAligns.wfAlgRight, "Turnover", 0);
                            oRptHeader.gAddItem("70", asColHeader[9], wfEnumAligns.wfAlgRight, "TurnoverComp", 0);
                            if (bCompareMode) oRptHeader.gAddItem("60", "%", wfEnumAligns.wfAlgRight, "TurnoverProz", 0);
                            break;
                    }
                }

                // Revenue
                if (XmlFunctions.gsGetXMLText(sParams, "chkRevenue", "").bIsNotNullOrEmpty())
                {
                    switch (lCompareValues)
                    {
                        case 0:
                            oRptHeader.gAddItem("100", asColHeader[10], wfEnumAligns.wfAlgRight, "Revenue", 0);
                            break;
                        case 1:
                            oRptHeader.gAddItem("70", asColHeader[10], wfEnumAligns.wfAlgRight, "Revenue", 0);
                            oRptHeader.gAddItem("70", asColHeader[11], wfEnumAligns.wfAlgRight, "RevenueComp", 0);
                            if (bCompareMode) oRptHeader.gAddItem("60", "%", wfEnumAligns.wfAlgRight, "RevenueProz", 0);
                            break;
                        case 2:
                            oRptHeader.gAddItem("70", asColHeader[10], wfEnumAligns.wfAlgRight, "Revenue", 0);
                            oRptHeader.gAddItem("70", asColHeader[12], wfEnumAligns.wfAlgRight, "RevenueComp", 0);
                            if (bCompareMode) oRptHeader.gAddItem("60", "%", wfEnumAligns.wfAlgRight, "RevenueProz", 0);
                            break;
                    }
                }
            }

            return oRptHeader;
        }

		/// <summary>
		/// Builds and runs the paged row query. Without matrix it selects one row per key with the
		/// chosen measures, optionally over a FULL OUTER JOIN of s with c from the same stat table
		/// (compare period) or from the budget table (plan). Matrix mode puts msMatrixSubQry's
		/// correlated subqueries in place of the measures and uses DISTINCT instead of GROUP BY. It
		/// returns a copy of the page with the graph flags and percent columns filled in, or null
		/// for a plan comparison that needs the detail table.
		/// </summary>
		Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset rs, rsTmp;
			string[] asKeySelect;
			string sRowView;
			string sMatrixColView;
			string sCompareValues;
			string sCompareMode;
			string sCurrMult;
			string sQry = "";
			string sQryFilter = "";
			string sQryGroupBy = "";
			string sRowOrder;
			string sFilterPeriodMultiselect = "";
			string sMatrixRowID;
			string sQryJoinField = "";
			string sJoinField = "";
			string sViewEntity = "";
			string sQryViewField = "";
			string sQryRowField = "";
			string sQryRowCompField = "";
			string sQryRowMatchcodeField = "";
			string sQryField = "";
			string sTableEntity = "";
			string sTableStat = "";
			string sTableBudget = "";
			string sTableFilter = "";
			string sQryOrderField = "";
			bool bMatrix;
			bool bNeedsEntityField = false;
			bool bDescription;
			bool bAddressCustomers = false;
			bool bAddressRepresentatives = false;
			bool bOrderSource = false;
			bool bGroupStatTable = false;
			bool bEntityTable = false;
			bool bSets = false;
			bool bBaseUnit = false;
			int lPageSize;
			int lRow;
			int lServerFirstDay;

			bMatrix = XmlFunctions.gsGetXMLText(sParams, "chkMatrix", "").bIsNotNullOrEmpty();
			sRowView = XmlFunctions.gsGetXMLText(sParams, "cboRowView", "");
			sMatrixColView = XmlFunctions.gsGetXMLText(sParams, "cboColViewMatrix", "");
			sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "");
			sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "");
			sCurrMult = msGetCurrencyMultiplier(oClientInfo, sParams);
			sRowOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
			// sRowOrder is pasted into ORDER BY, so only identifier characters are accepted.
			// Anything else, or nothing, falls back to ordering by key. A null value keeps its null.
			if (sRowOrder != null && !System.Text.RegularExpressions.Regex.IsMatch(sRowOrder, "^[A-Za-z0-9_]+$"))
				sRowOrder = "Key";

			// Matrix mode never shows comparison columns.
			if (bMatrix)
				sCompareValues = "0";

			// For each row dimension: sQryJoinField is the key on entity alias e, sJoinField the
			// matching column on s, sViewEntity the label without comparison, sQryViewField the
			// label when either side may be missing, sQryRowField/sQryRowCompField an optional
			// hidden key for sorting, plus the entity, stat and budget tables.
			switch (StringFunctions.LCase(sRowView))
			{
				case "products":
					sQryJoinField = "e.ProductID";
					sJoinField = "ProductID";
					sViewEntity = "e.ProductNumber";
					sQryRowMatchcodeField = "e.Matchcode";
					sTableEntity = "tdProducts";
					sTableStat = "tdStatSalesProducts";
					sTableBudget = "tdBudgetSalesProducts";
					bBaseUnit = true;
					break;
				case "productgroups":
					sQryJoinField = "e.ProductGroupName";
					sJoinField = "ProductGroup";
					sViewEntity = "s.ProductGroup";
					sQryViewField = "ISNULL(s.ProductGroup, c.ProductGroup)";
					sQryRowMatchcodeField = "e.ProductGroupDesc";
					sTableEntity = "tdProductGroups";
					sTableStat = "tdStatSalesProductGroups";
					sTableBudget = "tdBudgetSalesProductGroups";
					bNeedsEntityField = true;
					break;
				case "customers":
					sQryJoinField = "e.CustomerID";
					sJoinField = "CustomerID";
					sViewEntity = "e.CustomerNumber";
					sQryRowMatchcodeField = "AdrCust.Matchcode";
					sTableEntity = "tdCustomers";
					bAddressCustomers = true;
					sTableStat = "tdStatSalesCustomers";
					sTableBudget = "tdBudgetSalesCustomers";
					break;
				case "customergroups":
					sQryJoinField = "e.CustomerGroupName";
					sJoinField = "CustomerGroup";
					sViewEntity = "s.CustomerGroup";
					sQryViewField = "ISNULL(s.CustomerGroup, c.CustomerGroup)";
					sQryRowMatchcodeField = "e.CustomerGroupDesc";
					sTableEntity = "tdCustomerGroups";
					sTableStat = "tdStatSalesCustomerGroups";
					sTableBudget = "tdBudgetSalesCustomerGroups";
					bNeedsEntityField = true;
					break;
				case "salesordersources":
					sQryJoinField = "e.SourceName";
					sJoinField = "SourceName";
					sViewEntity = "e.SourceName";
					sQryViewField = "so.OrderSource";
					sQryRowMatchcodeField = "e.SourceDesc";
					sTableEntity = "tdSalesOrderSources";
					bGroupStatTable = true;
					bOrderSource = true;
					break;
				case "representatives":
					sQryJoinField = "e.RepresentativeID";
					sJoinField = "RepresentativeID";
					sViewEntity = "e.RepresentativeNumber";
					sQryRowMatchcodeField = "AdrRepr.Matchcode";
					sTableEntity = "tdRepresentatives";
					bAddressRepresentatives = true;
					sTableStat = "tdStatSalesRepresentatives";
					sTableBudget = "tdBudgetSalesRepresentatives";
					break;
				case "representativegroups":
					sQryJoinField = "e.RepresentativeGroupName";
					sJoinField = "RepresentativeGroup";
					sViewEntity = "s.RepresentativeGroup";
					sQryViewField = "ISNULL(s.RepresentativeGroup, c.RepresentativeGroup)";
					sQryRowMatchcodeField = "e.RepresentativeGroupDesc";
					sTableEntity = "tdRepresentativeGroups";
					sTableStat = "tdStatSalesRepresentativeGroups";
					sTableBudget = "tdBudgetSalesRepresentativeGroups";
					bNeedsEntityField = true;
					break;
				case "salesdates":
					sViewEntity = "s.SalesDate";
					sQryViewField = "ISNULL(s.SalesDate, c.SalesDate)";
					bGroupStatTable = true;
					break;
				case "periods":
					sViewEntity = "s.SalesPeriod";
					sQryViewField = "ISNULL(s.SalesPeriod, c.SalesPeriod)";
					// Period dimensions read vwStatSalesDivisions and compare against
					// tdBudgetSalesDivisions.
					sTableStat = "vwStatSalesDivisions";
					sTableBudget = "tdBudgetSalesDivisions";
					break;
				case "fiscalquarters":
					sViewEntity = "(LEFT(CONVERT(VARCHAR, s.SalesPeriod), 4) + '/Quartal ' + case ((s.SalesPeriod % 1000)-1)/3+1 when 1 then 'I'  when 2 then 'II'  when 3 then 'III'  when 4 then 'IV'  end)";
					sQryViewField = "ISNULL((LEFT(CONVERT(VARCHAR, s.SalesPeriod), 4) + '/Quartal ' + case ((s.SalesPeriod % 1000)-1)/3+1 when 1 then 'I'  when 2 then 'II'  when 3 then 'III'  when 4 then 'IV'  end), (LEFT(CONVERT(VARCHAR, c.SalesPeriod), 4) + '/Quartal ' + case ((c.SalesPeriod % 1000)-1)/3+1 when 1 then 'I'  when 2 then 'II'  when 3 then 'III'  when 4 then 'IV'  end))";
					sQryRowField = "(LEFT(CONVERT(VARCHAR,s.SalesPeriod),4)+CONVERT(VARCHAR,((s.SalesPeriod%1000)-1)/3+1))";
					sQryRowCompField = "ISNULL((LEFT(CONVERT(VARCHAR,s.SalesPeriod),4)+CONVERT(VARCHAR,((s.SalesPeriod%1000)-1)/3+1)), (LEFT(CONVERT(VARCHAR,c.SalesPeriod),4)+CONVERT(VARCHAR,((c.SalesPeriod%1000)-1)/3+1)))";
					sTableStat = "vwStatSalesDivisions";
					sTableBudget = "tdBudgetSalesDivisions";
					break;
				case "fiscalyears":
					sViewEntity = "LEFT(s.SalesPeriod, 4)";
					sQryViewField = "ISNULL(LEFT(s.SalesPeriod, 4), LEFT(c.SalesPeriod, 4))";
					sTableStat = "vwStatSalesDivisions";
					sTableBudget = "tdBudgetSalesDivisions";
					break;
				case "days":
					sViewEntity = "DATEPART(day, s.SalesDate)";
					sQryViewField = "ISNULL(DATEPART(day, s.SalesDate), DATEPART(day, c.SalesDate))";
					bGroupStatTable = true;
					break;
				case "weekdays":
					lServerFirstDay = DataTools.glGetServerDateFirst(oClientInfo);
					asKeySelect = StringFunctions.Split("Montag,Dienstag,Mittwoch,Donnerstag,Freitag,Samstag,Sonntag", ",");
					Dictionary.gbTranslateArray(oClientInfo, ref asKeySelect);
					// Same weekday CASE as in mcolMatrixColumns, built once for s alone and once
					// over ISNULL(s, c) for comparison rows.
					sViewEntity = "case DATEPART(weekday, s.SalesDate)";
					for (lRow = 1; lRow <= 7; lRow++)
						sViewEntity = sViewEntity + " when " + lRow.ToString() + " then " + msWeekDayDesc(asKeySelect, lRow, ref lServerFirstDay).gs2Sql();
					sViewEntity += " end";

					sQryViewField = "case ISNULL(DATEPART(weekday, s.SalesDate), DATEPART(weekday, c.SalesDate))";
					for (lRow = 1; lRow <= 7; lRow++)
					{
						sQryViewField = sQryViewField + " when " + lRow.ToString() + " then " + msWeekDayDesc(asKeySelect, lRow, ref lServerFirstDay).gs2Sql();
					}
					sQryViewField += " end";
					sQryRowField = "DATEPART(weekday, s.SalesDate)";
					sQryRowCompField = "ISNULL(DATEPART(weekday, s.SalesDate), DATEPART(weekday, c.SalesDate))";
					bGroupStatTable = true;
					break;
				case "weeks":
					sViewEntity = "dbo.fnIsoWeek(s.SalesDate)";
					sQryViewField = "ISNULL(dbo.fnIsoWeek(s.SalesDate), dbo.fnIsoWeek(c.SalesDate))";
					bGroupStatTable = true;
					break;
				case "months":
					asKeySelect = StringFunctions.Split("Januar,Februar,März,April,Mai,Juni,Juli,August,September,Oktober,November,Dezember", ",");
					Dictionary.gbTranslateArray(oClientInfo, ref asKeySelect);
					sViewEntity = "case DATEPART(month, s.SalesDate)";
					for (lRow = 1; lRow <= 12; lRow++)
						sViewEntity = sViewEntity + " when " + lRow.ToString() + " then " + asKeySelect[lRow - 1].gs2Sql();
					sViewEntity += " end";

					sQryViewField = "case ISNULL(DATEPART(month, s.SalesDate), DATEPART(month, c.SalesDate))";
					for (lRow = 1; lRow <= 12; lRow++)
					{
						sQryViewField = sQryViewField + " when " + lRow.ToString() + " then " + asKeySelect[lRow - 1].gs2Sql();
					}
					sQryViewField += " end";
					sQryRowField = "DATEPART(month, s.SalesDate)";
					sQryRowCompField = "ISNULL(DATEPART(month, s.SalesDate), DATEPART(month, c.SalesDate))";
					bGroupStatTable = true;
					break;
				case "quarters":
					sViewEntity = "'Quartal ' + case DATEPART(quarter, s.SalesDate) when 1 then 'I'  when 2 then 'II'  when 3 then 'III'  when 4 then 'IV'  end";
					sQryViewField = "'Quartal ' + case ISNULL(DATEPART(quarter, s.SalesDate), DATEPART(quarter, c.SalesDate)) when 1 then 'I'  when 2 then 'II'  when 3 then 'III'  when 4 then 'IV'  end";
					sQryRowField = "DATEPART(quarter, s.SalesDate)";
					sQryRowCompField = "ISNULL(DATEPART(quarter, s.SalesDate), DATEPART(quarter, c.SalesDate))";
					bGroupStatTable = true;
					break;
				case "years":
					sViewEntity = "DATEPART(year, s.SalesDate)";
					sQryViewField = "ISNULL(DATEPART(year, s.SalesDate), DATEPART(year, c.SalesDate))";
					bGroupStatTable = true;
					break;
			}

			// The outer row key for the matrix correlation: the hidden key, else the key column of
			// s, else the label expression. Example: products give 's.ProductID', months give
			// 'DATEPART(month, s.SalesDate)'.
			if (bMatrix)
			{
				if (sQryRowField.bIsNotNullOrEmpty())
				{
					sMatrixRowID = sQryRowField;
				}
				else if (sJoinField.bIsNotNullOrEmpty())
				{
					sMatrixRowID = "s." + sJoinField;
				}
				else
				{
					sMatrixRowID = sViewEntity;
				}

				sQryField = msMatrixSubQry(ref oClientInfo, ref sParams, ref sCurrMult, ref sRowView, ref sMatrixRowID);
			}
			else
			{
				// Quantity
				if (XmlFunctions.gsGetXMLText(sParams, "chkQuantity", "").bIsNotNullOrEmpty())
				{
					switch (sCompareValues)
					{
						case "0":   // Keine
							sQryField = "SUM(s.Quantity) AS Quantity";
							if (bBaseUnit) sQryField += ", e.BaseUnit";
							break;

						case "1":   // Periode
							sQryField = "SUM(s.Quantity) AS Quantity, SUM(c.Quantity) AS QuantityComp";
							if (bBaseUnit) sQryField += ", e.BaseUnit";
							// Diff columns hold the measure * 100 (mode 1) or the difference * 100
							// (mode 2); division by the comparison value happens after paging in
							// the loop at the end. Example: 150 against 120 stores 15000 (later
							// 125) in mode 1 and 3000 (later 25) in mode 2.
							switch (sCompareMode)
							{
								case "1":    // prozentualer Vergleich
									sQryField += ", (SUM(s.Quantity)*100) AS QuantityDiff";
									if (sRowOrder == "QuantityDiff")
									{
										// Sorting on a Diff column needs the finished ratio, so a
										// separate DiffOrder column computes it in SQL, with 0 for
										// an empty comparison, and the order switches to that
										// column.
										sQryOrderField += ", CASE ISNULL(SUM(c.Quantity),0) WHEN 0 THEN 0 ELSE (SUM(s.Quantity)*100)/SUM(c.Quantity) END AS QuantityDiffOrder";
										sRowOrder = "QuantityDiffOrder";
									}
									break;
								case "2":     // Wertevergleich
									sQryField += ", ((SUM(s.Quantity)-SUM(c.Quantity))*100) AS QuantityDiff";
									if (sRowOrder == "QuantityDiff")
									{
										sQryOrderField += ", CASE ISNULL(SUM(c.Quantity),0) WHEN 0 THEN 0 ELSE ((SUM(s.Quantity)-SUM(c.Quantity))*100)/SUM(c.Quantity) END AS QuantityDiffOrder";
										sRowOrder = "QuantityDiffOrder";
									}
									break;
							}

							break;

						case "2":   // Plan
							// A plan comparison reads the budget column QuantityBudget from c.
							sQryField = "SUM(s.Quantity) AS Quantity, SUM(c.QuantityBudget) AS QuantityComp";
							if (bBaseUnit) sQryField += ", e.BaseUnit";
							switch (sCompareMode)
							{
								case "1":    // prozentualer Vergleich
									sQryField = sQryField + ", (SUM(s.Quantity)*100) AS QuantityDiff";
									if (sRowOrder == "QuantityDiff")
									{
										sQryOrderField += ", CASE ISNULL(SUM(c.QuantityBudget),0) WHEN 0 THEN 0 ELSE (SUM(s.Quantity)*100)/SUM(c.QuantityBudget) END AS QuantityDiffOrder";
										sRowOrder = "QuantityDiffOrder";
									}
									break;
								case "2":     // Wertevergleich
									sQryField = sQryField + ", ((SUM(s.Quantity)-SUM(c.QuantityBudget))*100) AS QuantityDiff";
									if (sRowOrder == "QuantityDiff")
									{
										sQryOrderField += ", CASE ISNULL(SUM(c.QuantityBudget),0) WHEN 0 THEN 0 ELSE ((SUM(s.Quantity)-SUM(c.QuantityBudget))*100)/SUM(c.QuantityBudget) END AS QuantityDiffOrder";
										sRowOrder = "QuantityDiffOrder";
									}
									break;
							}
							break;
					}
				}

				// Turnover
				if (XmlFunctions.gsGetXMLText(sParams, "chkTurnover", "").bIsNotNullOrEmpty())
				{
					// Measures are joined by ', ' only when a previous one was added.
					if (sQryField.bIsNotNullOrEmpty())
						sQryField += ", ";

					switch (sCompareValues)
					{
						case "0":   // Keine
							if (sCurrMult.bIsNullOrEmpty())
							{
								sQryField += "SUM(s.Turnover) AS Turnover";
							}
							else
							{
								// The currency factor goes inside CONVERT(Money, ...) for both
								// sides; the Diff columns use the unconverted sums.
								sQryField = sQryField + "CONVERT(Money,SUM(s.Turnover)" + sCurrMult + ") AS Turnover";
							}
							break;

						case "1":   // Periode
							if (sCurrMult.bIsNullOrEmpty())
							{
								sQryField += "SUM(s.Turnover) AS Turnover, SUM(c.Turnover) AS TurnoverComp";
							}
							else
							{
								sQryField = sQryField + "CONVERT(Money,SUM(s.Turnover)" + sCurrMult + ") AS Turnover, CONVERT(Money,SUM(c.Turnover)" + sCurrMult + ") AS TurnoverComp";
							}
							switch (sCompareMode)
							{
								case "1":    // prozentualer Vergleich
									sQryField += ", (SUM(s.Turnover)*100) AS TurnoverDiff";
									if (sRowOrder == "TurnoverDiff")
									{
										sQryOrderField += ", CASE ISNULL(SUM(c.Turnover),0) WHEN 0 THEN 0 ELSE (SUM(s.Turnover)*100)/SUM(c.Turnover) END AS TurnoverDiffOrder";
										sRowOrder = "TurnoverDiffOrder";
									}
									break;
								case "2":     // Wertevergleich
									sQryField += ", ((SUM(s.Turnover)-SUM(c.Turnover))*100) AS TurnoverDiff";
									if (sRowOrder == "TurnoverDiff")
									{
										sQryOrderField += ", CASE ISNULL(SUM(c.Turnover),0) WHEN 0 THEN 0 ELSE ((SUM(s.Turnover)-SUM(c.Turnover))*100)/SUM(c.Turnover) END AS TurnoverDiffOrder";
										sRowOrder = "TurnoverDiffOrder";
									}
									break;
							}
							break;

						case "2":   // Plan
							if (sCurrMult.bIsNullOrEmpty())
							{
								sQryField += "SUM(s.Turnover) AS Turnover, SUM(c.TurnoverBudget) AS TurnoverComp";
							}
							else
							{
								sQryField = sQryField + "CONVERT(Money,SUM(s.Turnover)" + sCurrMult + ") AS Turnover, CONVERT(Money,SUM(c.TurnoverBudget)" + sCurrMult + ") AS TurnoverComp";
							}
							switch (sCompareMode)
							{
								case "1":    // prozentualer Vergleich
									sQryField += ", (SUM(s.Turnover)*100) AS TurnoverDiff";
									if (sRowOrder == "TurnoverDiff")
									{
										sQryOrderField += ", CASE ISNULL(SUM(c.TurnoverBudget),0) WHEN 0 THEN 0 ELSE (SUM(s.Turnover)*100)/SUM(c.TurnoverBudget) END AS TurnoverDiffOrder";
										sRowOrder = "TurnoverDiffOrder";
									}
									break;
								case "2":     // Wertevergleich
									sQryField += ", ((SUM(s.Turnover)-SUM(c.TurnoverBudget))*100) AS TurnoverDiff";
									if (sRowOrder == "TurnoverDiff")
									{
										sQryOrderField += ", CASE ISNULL(SUM(c.TurnoverBudget),0) WHEN 0 THEN 0 ELSE ((SUM(s.Turnover)-SUM(c.TurnoverBudget))*100)/SUM(c.TurnoverBudget) END AS TurnoverDiffOrder";
										sRowOrder = "TurnoverDiffOrder";
									}
									break;
							}
							break;
					}
				}

				// Revenue
				if (XmlFunctions.gsGetXMLText(sParams, "chkRevenue", "").bIsNotNullOrEmpty())
				{
					if (sQryField.bIsNotNullOrEmpty())
						sQryField += ", ";

					switch (sCompareValues)
					{
						case "0":   // Keine
							if (sCurrMult.bIsNullOrEmpty())
							{
								sQryField += "SUM(s.Revenue) AS Revenue";
							}
							else
							{
								sQryField = sQryField + "CONVERT(Money,SUM(s.Revenue)" + sCurrMult + ") AS Revenue";
							}
							break;

						case "1":   // Periode
							if (sCurrMult.bIsNullOrEmpty())
							{
								sQryField += "SUM(s.Revenue) AS Revenue, SUM(c.Revenue) AS RevenueComp";
							}
							else
							{
								sQryField = sQryField + "CONVERT(Money,SUM(s.Revenue)" + sCurrMult + ") AS Revenue, CONVERT(Money,SUM(c.Revenue)" + sCurrMult + ") AS RevenueComp";
							}
							switch (sCompareMode)
							{
								case "1":    // prozentualer Vergleich
									sQryField += ", (SUM(s.Revenue)*100) AS RevenueDiff";
									if (sRowOrder == "RevenueDiff")
									{
										sQryOrderField += ", CASE ISNULL(SUM(c.Revenue),0) WHEN 0 THEN 0 ELSE (SUM(s.Revenue)*100)/SUM(c.Revenue) END AS RevenueDiffOrder";
										sRowOrder = "RevenueDiffOrder";
									}
									break;
								case "2":     // Wertevergleich
									sQryField += ", ((SUM(s.Revenue)-SUM(c.Revenue))*100) AS RevenueDiff";
									if (sRowOrder == "RevenueDiff")
									{
										sQryOrderField += ", CASE ISNULL(SUM(c.Revenue),0) WHEN 0 THEN 0 ELSE ((SUM(s.Revenue)-SUM(c.Revenue))*100)/SUM(c.Revenue) END AS RevenueDiffOrder";
										sRowOrder = "RevenueDiffOrder";
									}
									break;
							}
							break;

						case "2":   // Plan
							if (sCurrMult.bIsNullOrEmpty())
							{
								sQryField += "SUM(s.Revenue) AS Revenue, SUM(c.RevenueBudget) AS RevenueComp";
							}
							else
							{
								sQryField = sQryField + "CONVERT(Money,SUM(s.Revenue)" + sCurrMult + ") AS Revenue, CONVERT(Money,SUM(c.RevenueBudget)" + sCurrMult + ") AS RevenueComp";
							}
							switch (sCompareMode)
							{
								case "1":    // prozentualer Vergleich
									sQryField += ", (SUM(s.Revenue)*100) AS RevenueDiff";
									if (sRowOrder == "RevenueDiff")
									{
										sQryOrderField += ", CASE ISNULL(SUM(c.RevenueBudget),0) WHEN 0 THEN 0 ELSE (SUM(s.Revenue)*100)/SUM(c.RevenueBudget) END AS RevenueDiffOrder";
										sRowOrder = "RevenueDiffOrder";
									}
									break;
								case "2":     // Wertevergleich
									sQryField += ", ((SUM(s.Revenue)-SUM(c.RevenueBudget))*100) AS RevenueDiff";
									if (sRowOrder == "RevenueDiff")
									{
										sQryOrderField += ", CASE ISNULL(SUM(c.RevenueBudget),0) WHEN 0 THEN 0 ELSE ((SUM(s.Revenue)-SUM(c.RevenueBudget))*100)/SUM(c.RevenueBudget) END AS RevenueDiffOrder";
										sRowOrder = "RevenueDiffOrder";
									}
									break;
							}
							break;
					}
				}
			}

			// Same description rules as mcolMatrixColumns: address joins stay only for
			// descriptions, and the entity table is joined when the label or the description comes
			// from it.
			bDescription = XmlFunctions.gsGetXMLText(sParams, "chkDescription", "").bIsNotNullOrEmpty() && sQryRowMatchcodeField.bIsNotNullOrEmpty();
			bAddressCustomers = bDescription & bAddressCustomers;
			bAddressRepresentatives = bDescription & bAddressRepresentatives;
			if (sTableEntity.bIsNotNullOrEmpty())
			{
				if ((StringFunctions.Left(sViewEntity, 2) == "e.") | bDescription)
					bEntityTable = true;
			}

			// bCompare makes mGetFilterData write each filter for both s and c.
			bool bCompare = sCompareValues != "0";
			mGetFilterData(ref oClientInfo, ref bGroupStatTable, ref sTableStat, ref sTableBudget, ref bEntityTable, ref bNeedsEntityField, ref sTableEntity, ref bAddressCustomers, ref bAddressRepresentatives, ref bOrderSource, ref sTableFilter, ref bCompare, ref sQryFilter);

			// Order helper columns follow the measures in the select list.
			sQryField += sQryOrderField;

			switch (sCompareValues)
			{
				// Keine Vergleichswerte
				case "0":
					if (bMatrix)
					{
						// Matrix rows use DISTINCT because their values are subqueries and there
						// is no GROUP BY.
						sQry = "SELECT DISTINCT 0 AS CheckboxGraph, ";
					}
					else
					{
						sQry = "SELECT 0 AS CheckboxGraph, ";
					}

					if (sQryJoinField.bIsNotNullOrEmpty())
					{
						// The key column is returned as 'Entity' plus the row view, e.g.
						// 'EntityProducts', and grouped on.
						sQry = sQry + "s." + sJoinField + " AS Entity" + sRowView + ", ";
						sQryGroupBy = "s." + sJoinField;
					}

					sQry = sQry + sViewEntity + " AS KeyView";

					if (bMatrix && sQryRowField.bIsNotNullOrEmpty())
					{
						sQry = sQry + ", " + sQryRowField + " AS HiddenKey";
					}

					// Without matrix, the label and the hidden key also go into GROUP BY, unless
					// the label is the key column itself.
					if (!bMatrix && sViewEntity != ("s." + sJoinField))
					{
						if (sQryGroupBy.bIsNotNullOrEmpty())
							sQryGroupBy += ", ";

						sQryGroupBy += sViewEntity;
						if (sQryRowField.bIsNotNullOrEmpty())
						{
							sQryGroupBy = sQryGroupBy + ", " + sQryRowField;
						}
					}

					if (bDescription)
					{
						sQry = sQry + ", " + sQryRowMatchcodeField + " AS Description";
						sQryGroupBy = sQryGroupBy + ", " + sQryRowMatchcodeField;
					}

					sQry = sQry + ", " + sQryField;

					sQry = sQry + " FROM " + sTableFilter;

					// Filter text naming the entity table is moved to alias e, then e is joined on
					// its key.
					if (bEntityTable)
					{
						sQry += sTableEntity + " AS e, ";
						sQryFilter = StringFunctions.Replace(sQryFilter, sTableEntity, "e", false);
						sQryFilter = DataTools.gsClauseAnd(sQryFilter, sQryJoinField + "=s." + sJoinField);
					}

					if (bAddressCustomers)
					{
						if (bEntityTable && (sTableEntity == "tdCustomers"))
						{
							sQry += "tdAddresses AS AdrCust, ";
							sQryFilter = DataTools.gsClauseAnd(sQryFilter, "AdrCust.AddressID=e.AddressID");
						}
						else
						{
							sQry += "tdCustomers, tdAddresses AS AdrCust, ";
							sQryFilter = DataTools.gsClauseAnd(sQryFilter, "(AdrCust.AddressID=tdCustomers.AddressID) AND (tdCustomers.CustomerID=s.CustomerID)");
						}
					}

					if (bAddressRepresentatives)
					{
						if (bEntityTable && (sTableEntity == "tdRepresentatives"))
						{
							sQry += "tdAddresses AS AdrRepr, ";
							sQryFilter = DataTools.gsClauseAnd(sQryFilter, "AdrRepr.AddressID=e.AddressID");
						}
						else
						{
							sQry += "tdRepresentatives, tdAddresses AS AdrRepr, ";
							sQryFilter = DataTools.gsClauseAnd(sQryFilter, "(AdrRepr.AddressID=tdRepresentatives.AddressID) AND (tdRepresentatives.RepresentativeID=s.RepresentativeID)");
						}
					}

					if (bOrderSource)
					{
						sQry = StringFunctions.Replace(sQry, "s.SourceName", "so.OrderSource", false);
						sQryFilter = StringFunctions.Replace(sQryFilter, "s.SourceName", "so.OrderSource", false);
						sQryGroupBy = StringFunctions.Replace(sQryGroupBy, "s.SourceName", "so.OrderSource", false);

						sQry += "tdSalesOrders AS so, ";
						sQryFilter = DataTools.gsClauseAnd(sQryFilter, "(s.OrderID=so.OrderID) AND (so.OrderSource is not null)");
					}

					if (bGroupStatTable)
					{
						sQry += "tdStatSalesDetail AS s";
						bSets = true;
					}
					else
					{
						sQry = sQry + sTableStat + " AS s";
						switch (sTableStat)
						{
							case "tdStatSalesProducts":
								bSets = true;
								break;
							case "tdStatSalesProductGroups":
								bSets = true;
								break;
						}
					}

					sQryFilter = DataTools.gsClauseAnd(sQryFilter, msGetClause(oClientInfo, sParams, false, false, bSets));
					break;

				// Vergleichsperiode oder Vergleichsplan
				case "1":
				case "2":
					// With a comparison, the entity table wraps the outer join in an INNER JOIN,
					// so the entity key is matched against whichever side is present.
					sQry = "SELECT 0 AS CheckboxGraph, ";

					if (sQryJoinField.bIsNotNullOrEmpty())
					{
						// With the entity table the key comes from e and is grouped on; without it
						// the key is taken from s or c.
						if (bEntityTable)
						{
							sQry = sQry + sQryJoinField + " AS Entity" + sRowView + ", ";
							sQryGroupBy = sQryJoinField;
						}
						else
						{
							sQry = sQry + "ISNULL(s." + sJoinField + ", c." + sJoinField + ") AS Entity" + sRowView + ", ";
						}
					}

					if (bEntityTable)
					{
						if (StringFunctions.Left(sViewEntity, 2) == "e.")
						{
							sQry = sQry + sViewEntity + " AS KeyView";
							if (sQryGroupBy.bIsNotNullOrEmpty())
								sQryGroupBy += ", ";

							sQryGroupBy += sViewEntity;
						}
						else
						{
							sQry = sQry + sQryJoinField + " AS KeyView";
						}
					}
					else
					{
						// Without the entity table the label uses the ISNULL form, so rows present
						// only in c still get a label.
						sQry = sQry + sQryViewField + " AS KeyView";
						sQryGroupBy += sQryViewField;
						if (sQryRowCompField.bIsNotNullOrEmpty())
						{
							sQryGroupBy = sQryGroupBy + ", " + sQryRowCompField;
						}
					}

					if (bDescription)
					{
						sQry = sQry + ", " + sQryRowMatchcodeField + " AS Description";
						sQryGroupBy = sQryGroupBy + ", " + sQryRowMatchcodeField;
					}

					sQry = sQry + ", " + sQryField;

					sQry = sQry + " FROM " + sTableFilter;

					if (bAddressCustomers)
					{
						if (bEntityTable && (sTableEntity == "tdCustomers"))
						{
							sQry += "tdAddresses AS AdrCust, ";
							sQryFilter = DataTools.gsClauseAnd(sQryFilter, "AdrCust.AddressID=e.AddressID");
						}
						else
						{
							sQry += "tdCustomers, tdAddresses AS AdrCust, ";
							sQryFilter = DataTools.gsClauseAnd(sQryFilter, " AdrCust.AddressID=tdCustomers.AddressID AND tdCustomers.CustomerID = ISNULL(s.CustomerID, c.CustomerID)");
						}
					}

					if (bAddressRepresentatives)
					{
						if (bEntityTable && (sTableEntity == "tdRepresentatives"))
						{
							sQry += "tdAddresses AS AdrRepr, ";
							sQryFilter = DataTools.gsClauseAnd(sQryFilter, "AdrRepr.AddressID=e.AddressID");
						}
						else
						{
							sQry += "tdRepresentatives, tdAddresses AS AdrRepr, ";
							sQryFilter = DataTools.gsClauseAnd(sQryFilter, "(AdrRepr.AddressID=tdRepresentatives.AddressID) AND (s.RepresentativeID=tdRepresentatives.RepresentativeID OR s.SalesPeriod IS NULL) AND (c.RepresentativeID=tdRepresentatives.RepresentativeID OR c.SalesPeriod IS NULL)");
						}
					}

					if (bEntityTable)
					{
						// Opens 'e INNER JOIN ('; the matching ') ON e.key=ISNULL(s.key, c.key)'
						// is appended once the outer join is written below.
						sQry = sQry + sTableEntity + " AS e INNER JOIN (";
						sQryFilter = StringFunctions.Replace(sQryFilter, sTableEntity, "e", false);
					}

					if (bOrderSource)
					{
						sQry = StringFunctions.Replace(sQry, "s.SourceName", "so.OrderSource", false);
						sQryFilter = StringFunctions.Replace(sQryFilter, "s.SourceName", "so.OrderSource", false);
						sQryGroupBy = StringFunctions.Replace(sQryGroupBy, "s.SourceName", "so.OrderSource", false);

						if (!bEntityTable)
						{
							sQry += "(SELECT OrderID,OrderSource FROM tdSalesOrders) AS so, ";
							sQryFilter = DataTools.gsClauseAnd(sQryFilter, "(so.OrderID=ISNULL(s.OrderID,c.OrderID)) AND (so.OrderSource is not null)");
						}
						else
						{
							// With the entity table the chain reads 'tdSalesOrderSources AS e
							// INNER JOIN (SELECT ...) AS so ON e.SourceName = so.OrderSource INNER
							// JOIN (' and is closed by ') ON
							// so.OrderID=ISNULL(s.OrderID,c.OrderID)' after the outer join.
							sQry += "SELECT OrderID,OrderSource FROM tdSalesOrders) AS so ON e.SourceName = so.OrderSource INNER JOIN (";
							sQryFilter = DataTools.gsClauseAnd(sQryFilter, "(so.OrderID=ISNULL(s.OrderID,c.OrderID)) AND (so.OrderSource is not null)");
						}
					}

					sFilterPeriodMultiselect = "cboPeriodFrom:s.SalesPeriod>=$1;cboPeriodTo:s.SalesPeriod<=$1;cboComparePeriodFrom:c.SalesPeriod>=$1;cboComparePeriodTo:c.SalesPeriod<=$1";
					break;
			}

			switch (sCompareValues)
			{
				// Vergleichsperiode
				case "1":
					if (bGroupStatTable)
					{
						// Detail rows are paired by order position, with both period ranges in the
						// ON clause.
						sQry += "tdStatSalesDetail AS s FULL OUTER JOIN tdStatSalesDetail AS c ON (s.OrderPosID=c.OrderPosID AND s.OrderPosCombID=c.OrderPosCombID";
						sQry = DataTools.gsClauseAnd(sQry, XmlFunctions.gsBuildClauseFromXML(sFilterPeriodMultiselect, sParams)) + ")";
						if (bEntityTable)
						{
							if (bOrderSource)
							{
								sQry += ") ON so.OrderID=ISNULL(s.OrderID,c.OrderID)";
							}
							else
							{
								sQry = sQry + ") ON " + sQryJoinField + "=ISNULL(s." + sJoinField + ", c." + sJoinField + ")";
							}
						}
						bSets = true;
					}
					else
					{
						sQry = sQry + sTableStat + " AS s FULL OUTER JOIN " + sTableStat + " AS c ON (s.SalesPeriod=c.SalesPeriod AND s.DivisionNr=c.DivisionNr";
						if (msJoinField(ref sTableStat).bIsNotNullOrEmpty())
							sQry = sQry + " AND s." + msJoinField(ref sTableStat) + "=c." + msJoinField(ref sTableStat);

						switch (sTableStat)
						{
							case "tdStatSalesProducts":
								bSets = true;
								sQry += " AND s.CombinationsMark=c.CombinationsMark";
								break;
							case "tdStatSalesProductGroups":
								bSets = true;
								sQry += " AND s.CombinationsMark=c.CombinationsMark";
								break;
						}

						// The period ranges complete the ON clause, then the entity INNER JOIN
						// opened above is closed on the key from either side.
						sQry = DataTools.gsClauseAnd(sQry, XmlFunctions.gsBuildClauseFromXML(sFilterPeriodMultiselect, sParams)) + ")";
						if (bEntityTable)
							sQry = sQry + ") ON " + sQryJoinField + "=ISNULL(s." + msJoinField(ref sTableStat) + ", c." + msJoinField(ref sTableStat) + ")";
					}

					// Compare-mode period, division and set conditions for both sides.
					sQryFilter = DataTools.gsClauseAnd(sQryFilter, msGetClause(oClientInfo, sParams, true, false, bSets));
					break;

				// Vergleichsplan
				case "2":
					if (bGroupStatTable)
					{
						// No plan comparison for dimensions that need the detail table; the page
						// count reports this case with an info text.
						return null;
					}

					sQry = sQry + sTableStat + " AS s FULL OUTER JOIN " + sTableBudget + " AS c ON (s.SalesPeriod=c.SalesPeriod AND s.DivisionNr=c.DivisionNr";
					if (sTableBudget != "tdBudgetSalesDivisions")
					{
						if (msJoinField(ref sTableStat).bIsNotNullOrEmpty())
							sQry = sQry + " AND s." + msJoinField(ref sTableStat) + "=c." + msJoinField(ref sTableBudget);
					}
					switch (sTableBudget)
					{
						case "tdBudgetSalesProducts":
							bSets = true;
							sQry += " AND s.CombinationsMark=c.CombinationsMark";
							break;
						case "tdBudgetSalesProductGroups":
							bSets = true;
							sQry += " AND s.CombinationsMark=c.CombinationsMark";
							break;
					}

					sQry = DataTools.gsClauseAnd(sQry, XmlFunctions.gsBuildClauseFromXML(sFilterPeriodMultiselect, sParams)) + ")";
					if (bEntityTable)
						sQry = sQry + ") ON " + sQryJoinField + "=ISNULL(s." + msJoinField(ref sTableStat) + ", c." + msJoinField(ref sTableBudget) + ")";

					sQryFilter = DataTools.gsClauseAnd(sQryFilter, msGetClause(oClientInfo, sParams, true, false, bSets));
					break;
			}

			if (sQryFilter.bIsNotNullOrEmpty())
			{
				sQry = sQry + " WHERE " + sQryFilter;
			}

			if (!bMatrix)
			{
				// BaseUnit is selected without aggregation, so it must be grouped.
				if (bBaseUnit) sQryGroupBy += ", BaseUnit";
				sQry = sQry + " GROUP BY " + sQryGroupBy;
			}

			sQry += " ORDER BY ";
			// Dimensions with a hidden key sort by it, so month and weekday names keep calendar
			// order. 'Key' sorts ascending by the key, 'Description' by description then key, and
			// any other cboOrder value names a result column sorted descending with the key as
			// tie-breaker.
			if (sQryRowField.bIsNotNullOrEmpty())
			{
				switch (sCompareValues)
				{
					case "0":
						switch (sRowOrder)
						{
							case "Key":
								sQry += sQryRowField;
								break;
							case "Description":
								sQry = sQry + "Description, " + sQryRowField;
								break;
							default:
								sQry = sQry + sRowOrder + " DESC, " + sQryRowField;
								break;
						}
						break;
					case "1":
					case "2":
						switch (sRowOrder)
						{
							case "Key":
								sQry += sQryRowCompField;
								break;
							case "Description":
								sQry = sQry + "Description, " + sQryRowCompField;
								break;
							default:
								sQry = sQry + sRowOrder + " DESC, " + sQryRowCompField;
								break;
						}
						break;
				}
			}
			else
			{
				// Without a hidden key, 'Key' sorts by KeyView, 'Desc' by Description then
				// KeyView, and any other value descending then KeyView.
				switch (sRowOrder)
				{
					case "Key":
						sQry += "KeyView";
						break;
					case "Desc":
						sQry += "Description, KeyView";
						break;
					default:
						sQry = sQry + sRowOrder + " DESC, KeyView";
						break;
				}
			}

			lPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
			// Only the requested page of the ordered result is fetched.
			rs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sQry);

			lRow = 0;
			// Values are written into the copy from grsCopyRecordset; rs is dropped after copying.
			rsTmp = DataTools.grsCopyRecordset(rs);
			rs = null;
			while (!rsTmp.EOF)
			{
				// The first five rows of each page are marked (-1) for the graph.
				if (lRow < 5) rsTmp.get_Fields("CheckboxGraph").Value = -1;

				// Finishes the percent columns as Diff / Comp, or NULL when Comp is 0. Example:
				// QuantityDiff 15000 and QuantityComp 120 give 125.
				if ((sCompareValues == "1" || sCompareValues == "2") && (sCompareMode == "1" || sCompareMode == "2"))
				{
					if (XmlFunctions.gsGetXMLText(sParams, "chkQuantity", "").bIsNotNullOrEmpty())
					{
						if (rsTmp.get_Item("QuantityComp").cValue == decimal.Zero)
							rsTmp.get_Item("QuantityDiff").Value = null;
						else
							rsTmp.get_Item("QuantityDiff").Value = rsTmp.get_Item("QuantityDiff").cValue / rsTmp.get_Item("QuantityComp").cValue;
					}

					if (XmlFunctions.gsGetXMLText(sParams, "chkTurnover", "").bIsNotNullOrEmpty())
					{
						if (rsTmp.get_Item("TurnoverComp").cValue == decimal.Zero)
							rsTmp.get_Item("TurnoverDiff").Value = null;
						else
							rsTmp.get_Item("TurnoverDiff").Value = rsTmp.get_Item("TurnoverDiff").cValue / rsTmp.get_Item("TurnoverComp").cValue;
					}

					if (XmlFunctions.gsGetXMLText(sParams, "chkRevenue", "").bIsNotNullOrEmpty())
					{
						if (rsTmp.get_Item("RevenueComp").cValue == decimal.Zero)
							rsTmp.get_Item("RevenueDiff").Value = null;
						else
							rsTmp.get_Item("RevenueDiff").Value = rsTmp.get_Item("RevenueDiff").cValue / rsTmp.get_Item("RevenueComp").cValue;
					}
				}

				rsTmp.MoveNext();
				lRow++;
			}

			return rsTmp;
		}

		/// <summary>
		/// Builds the totals line. Without matrix it runs one aggregate query over the stat table
		/// and, when comparing, a second one over the compare period or the budget table, then adds
		/// each measure, comparison and percentage. In matrix mode it runs msMatrixSubQry without a
		/// row key and adds one item per column plus the sum. Item order and IDs follow
		/// goGetRptHeader.
		/// </summary>
		clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			clsRptFooter oRptFooter;
			Recordset rs, rsComp = null;
			string sQry, sQryComp, sWhereComp;
			string sQryFilter = "";
			string sWhere = "";
			string sQryAttributes = "";
			string sTableStat = "";
			string sTableBudget;
			string sTableFilter = "";
			string sRowView;
			string sCompareValues;
			string sCompareMode;
			bool bMatrix;

			bool bQuantity = false;
			bool bTurnover = false;
			bool bRevenue = false;
			bool bDescColumn = false;
			bool bAddressCustomers = false;
			bool bAddressRepresentatives = false;
			bool bOrderSource = false;
			bool bGroupStatTable = false;
			bool bSets = false;
			bool bBaseUnit = false;
			int lCol = 0;

			bMatrix = XmlFunctions.gsGetXMLText(sParams, "chkMatrix", "").bIsNotNullOrEmpty();
			sRowView = XmlFunctions.gsGetXMLText(sParams, "cboRowView", "");
			sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "");
			sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "");
			string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

			// Entity rows total over the group-level stat table of their kind, order sources over
			// the detail table with no budget table, and all other views, calendar ones included,
			// over tdStatSalesCustomerGroups with the division budget.
			switch (StringFunctions.LCase(sRowView))
			{
				case "products":
					bDescColumn = true;
					sTableStat = "tdStatSalesProductGroups";
					sTableBudget = "tdBudgetSalesProducts";
					bBaseUnit = true;
					break;
				case "productgroups":
					bDescColumn = true;
					sTableStat = "tdStatSalesProductGroups";
					sTableBudget = "tdBudgetSalesProductGroups";
					break;
				case "customers":
					bDescColumn = true;
					sTableStat = "tdStatSalesCustomerGroups";
					sTableBudget = "tdBudgetSalesCustomers";
					break;
				case "customergroups":
					bDescColumn = true;
					sTableStat = "tdStatSalesCustomerGroups";
					sTableBudget = "tdBudgetSalesCustomerGroups";
					break;
				case "representatives":
					bDescColumn = true;
					sTableStat = "tdStatSalesRepresentativeGroups";
					sTableBudget = "tdBudgetSalesRepresentatives";
					break;
				case "representativegroups":
					bDescColumn = true;
					sTableStat = "tdStatSalesRepresentativeGroups";
					sTableBudget = "tdBudgetSalesRepresentativeGroups";
					break;
				case "salesordersources":
					bDescColumn = true;
					bOrderSource = true;
					bGroupStatTable = true;
					sTableBudget = "";
					break;

				default:
					sTableStat = "tdStatSalesCustomerGroups";
					sTableBudget = "tdBudgetSalesDivisions";
					break;
			}

			if (bMatrix)
			{
				string sMatrixRowID = "";
				// No row key, so each column subquery sums over all rows, giving a single row of
				// column totals and the overall sum.
				sQry = "SELECT " + msMatrixSubQry(ref oClientInfo, ref sParams, ref sCurrencyMultiplier, ref sRowView, ref sMatrixRowID);
			}
			else
			{
				// Quantity
				if (XmlFunctions.gsGetXMLText(sParams, "chkQuantity", "").bIsNotNullOrEmpty())
				{
					bQuantity = true;
					sQryAttributes = "SUM(s.Quantity) AS Quantity";
				}

				// Turnover
				if (XmlFunctions.gsGetXMLText(sParams, "chkTurnover", "").bIsNotNullOrEmpty())
				{
					bTurnover = true;
					if (sQryAttributes.bIsNotNullOrEmpty())
						sQryAttributes += ", ";

					if (sCurrencyMultiplier.bIsNullOrEmpty())
					{
						sQryAttributes += "SUM(s.Turnover) AS Turnover";
					}
					else
					{
						sQryAttributes = sQryAttributes + "CONVERT(Money,SUM(s.Turnover)" + sCurrencyMultiplier + ") AS Turnover";
					}
				}

				// Revenue
				if (XmlFunctions.gsGetXMLText(sParams, "chkRevenue", "").bIsNotNullOrEmpty())
				{
					bRevenue = true;
					if (sQryAttributes.bIsNotNullOrEmpty())
						sQryAttributes += ", ";

					if (sCurrencyMultiplier.bIsNullOrEmpty())
					{
						sQryAttributes += "SUM(s.Revenue) AS Revenue";
					}
					else
					{
						sQryAttributes = sQryAttributes + "CONVERT(Money,SUM(s.Revenue)" + sCurrencyMultiplier + ") AS Revenue";
					}
				}

				string sTableEntity = "";
				bool bEntityTable = false;
				bool bNeedsEntityField = false;
				bool bCompare = false;
				// No comparison flag: the filter is written for s only, since the comparison total
				// runs as a separate query with the same text.
				mGetFilterData(ref oClientInfo, ref bGroupStatTable, ref sTableStat, ref sTableBudget, ref bEntityTable, ref bNeedsEntityField, ref sTableEntity, ref bAddressCustomers, ref bAddressRepresentatives, ref bOrderSource, ref sTableFilter, ref bCompare, ref sQryFilter);

				sQry = "SELECT " + sQryAttributes;
				sQry = sQry + " FROM " + sTableFilter;

				if (bAddressCustomers)
				{
					sQry += "tdCustomers, tdAddresses AS AdrCust, ";
					sQryFilter = DataTools.gsClauseAnd(sQryFilter, "(AdrCust.AddressID=tdCustomers.AddressID) AND (s.CustomerID=tdCustomers.CustomerID)");
				}

				if (bAddressRepresentatives)
				{
					sQry += "tdRepresentatives, tdAddresses AS AdrRepr, ";
					sQryFilter = DataTools.gsClauseAnd(sQryFilter, "(AdrRepr.AddressID=tdRepresentatives.AddressID) AND (s.RepresentativeID=tdRepresentatives.RepresentativeID)");
				}

				if (bOrderSource)
				{
					sQry += "tdSalesOrders as so, ";
					sQryFilter = DataTools.gsClauseAnd(sQryFilter, "(so.OrderID = s.OrderID) and (so.OrderSource is not null)");
				}

				sQry += "$1" + " AS s"; // Platzhalter für Statistik- bzw. Budgettabelle
				// sQryComp keeps the '$1' placeholder so a plan comparison can later fill in the
				// budget table.
				sQryComp = sQry;

				// Representative totals use tdStatSalesRepresentativeGroups or else the detail
				// table, where representative 0 is excluded below.
				if (!bGroupStatTable && (StringFunctions.LCase(sRowView) == "representatives" || StringFunctions.LCase(sRowView) == "representativegroups"))
				{
					if (sTableStat != "tdStatSalesRepresentativeGroups") bGroupStatTable = true;
				}

				if (bGroupStatTable)
				{
					sQry = StringFunctions.Replace(sQry, "$1", "tdStatSalesDetail", true);
					bSets = true;
				}
				else
				{
					sQry = StringFunctions.Replace(sQry, "$1", sTableStat, true);
					switch (sTableStat)
					{
						case "tdStatSalesProducts":
							bSets = true;
							break;
						case "tdStatSalesProductGroups":
							bSets = true;
							break;
					}
				}

				// bFooter gives the single-table clause on s for the main period.
				sWhere = DataTools.gsClauseAnd(sQryFilter, msGetClause(oClientInfo, sParams, false, true, bSets));

				// Vertreter mit ID 0 auf der Detailtabelle herausfiltern
				if (bGroupStatTable && (StringFunctions.LCase(sRowView) == "representatives" || StringFunctions.LCase(sRowView) == "representativegroups")) sWhere = DataTools.gsClauseAnd(sWhere, "s.RepresentativeID<>0");

				if (sWhere.bIsNotNullOrEmpty())
					sWhere = " WHERE " + sWhere;

				if (sCompareValues != "0")
				{
					switch (sCompareValues)
					{
						// Vergleichsperiode
						case "1":
							// Compare period: same table and query text; only the WHERE, built
							// with the compare period range, differs.
							sQryComp = sQry;
							break;

						// Vergleichsplan
						case "2":
							// Plan: the measures are renamed to their budget columns before '$1'
							// becomes the budget table. A total that needs the detail table
							// returns null.
							sQryComp = StringFunctions.Replace(sQryComp, "s.Quantity", "s.QuantityBudget", false);
							sQryComp = StringFunctions.Replace(sQryComp, "s.Turnover", "s.TurnoverBudget", false);
							sQryComp = StringFunctions.Replace(sQryComp, "s.Revenue", "s.RevenueBudget", false);
							if (bGroupStatTable) return null;
							sQryComp = StringFunctions.Replace(sQryComp, "$1", sTableBudget, true);
							break;
					}

					// bComparePeriods with bFooter gives the compare period range on s.
					sWhereComp = DataTools.gsClauseAnd(sQryFilter, msGetClause(oClientInfo, sParams, true, true, bSets));
					if (sWhereComp.bIsNotNullOrEmpty()) sWhereComp = " WHERE " + sWhereComp;
					rsComp = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQryComp + sWhereComp);
				}
			}

			rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQry + sWhere);

			// Footer
			oRptFooter = new clsRptFooter();

			// The leading items mirror the header: the checkbox column, the total caption under
			// Key and an empty description cell.
			oRptFooter.gAddItem("CheckBox", wfEnumAligns.wfAlgRight, "");
			oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), 0, "Key");
			if (bDescColumn)
			{
				if (XmlFunctions.gsGetXMLText(sParams, "chkDescription", "").bIsNotNullOrEmpty())
					oRptFooter.gAddItem("", 0, "Desc");
			}

			if (bMatrix)
			{
				// Each field becomes Col1, Col2 and so on by position; the last is the RowSum, and
				// a '...' field is shown as is.
				foreach (Field rsField in rs.Fields)
				{
					lCol++;
					if (lCol == rs.Fields.Count())
						oRptFooter.gAddItem(StringFunctions.Format(rsField.cValue, "#,##0.00"), wfEnumAligns.wfAlgRight, "Sum");
					else if (rsField.sValue == "...")
						oRptFooter.gAddItem("...", wfEnumAligns.wfAlgRight, "Col" + lCol.ToString());
					else
						oRptFooter.gAddItem(StringFunctions.Format(rsField.cValue, "#,##0.00"), wfEnumAligns.wfAlgRight, "Col" + lCol.ToString());
				}
			}
			else
			{
				if (bQuantity)
				{
					oRptFooter.gAddItem(StringFunctions.Format(rs.get_Fields("Quantity").cValue, "#,##0.00"), wfEnumAligns.wfAlgRight, "Quantity");
					// rsComp exists only when sCompareValues is not '0'.
					if (sCompareValues != "0") oRptFooter.gAddItem(StringFunctions.Format(rsComp.get_Fields("Quantity").cValue, "#,##0.00"), wfEnumAligns.wfAlgRight, "QuantityComp");
					// An empty cell keeps the footer aligned with the header's base unit column.
					if (bBaseUnit) oRptFooter.gAddItem("", wfEnumAligns.wfAlgRight, "");
					// Percentages are computed from the two totals via mcCompare.
					if (sCompareValues != "0" && sCompareMode != "0") oRptFooter.gAddItem(StringFunctions.Format(mcCompare(rs.get_Fields("Quantity").cValue, rsComp.get_Fields("Quantity").cValue, sCompareMode), "#,##0.00"), wfEnumAligns.wfAlgRight, "QuantityProz");
				}
				if (bTurnover)
				{
					oRptFooter.gAddItem(StringFunctions.Format(rs.get_Fields("Turnover").cValue, "#,##0.00"), wfEnumAligns.wfAlgRight, "Turnover");
					if (sCompareValues != "0")
					{
						oRptFooter.gAddItem(StringFunctions.Format(rsComp.get_Fields("Turnover").cValue, "#,##0.00"), wfEnumAligns.wfAlgRight, "TurnoverComp");
						if (sCompareMode != "0") oRptFooter.gAddItem(StringFunctions.Format(mcCompare(rs.get_Fields("Turnover").cValue, rsComp.get_Fields("Turnover").cValue, sCompareMode), "#,##0.00"), wfEnumAligns.wfAlgRight, "TurnoverProz");
					}
				}
				if (bRevenue)
				{
					oRptFooter.gAddItem(StringFunctions.Format(rs.get_Fields("Revenue").cValue, "#,##0.00"), wfEnumAligns.wfAlgRight, "Revenue");
					if (sCompareValues != "0")
					{
						oRptFooter.gAddItem(StringFunctions.Format(rsComp.get_Fields("Revenue").cValue, "#,##0.00"), wfEnumAligns.wfAlgRight, "RevenueComp");
						if (sCompareMode != "0") oRptFooter.gAddItem(StringFunctions.Format(mcCompare(rs.get_Fields("Revenue").cValue, rsComp.get_Fields("Revenue").cValue, sCompareMode), "#,##0.00"), wfEnumAligns.wfAlgRight, "RevenueProz");
					}
				}
			}

			return oRptFooter;
		}

		string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
		{
			// This report supplies no info strings.
			return "";
		}

		clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			// This report has no group footers.
			return null;
		}
	}
}
