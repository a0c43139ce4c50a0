/*
 * Builds a liquidity forecast for one schema and one calculation, per column: revenue, expenditure
 * and a running estimated balance. The constructor first loads the calculation's columns and
 * creates a zero entry per column index in all three dictionaries. It then reads the visible
 * schema positions, joined with stored values pivoted so each column index becomes a result
 * column, and sorts each amount into revenue or expenditure by sign. Finally it carries the
 * starting liquidity through the columns.
 */
using System;
using System.Collections.Generic;
using System.Text;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Accounting.AccountingLiquidity
{
    public class LiquidityInfo
    {
        /// <summary>
        /// All four dictionaries share the same keys, the ColumnIndex values of the calculation;
        /// expenditure entries hold negative amounts.
        /// </summary>
        public Dictionary<int, string> Columns;
        public Dictionary<int, decimal> Revenue;
        public Dictionary<int, decimal> Expenditure;
        public Dictionary<int, decimal> EstimatedLiquidity;
        private int mlCalcID;
        public int lSchemaID
        {
            get
            {
                return mlSchemaID;
            }
        }

        public int lCalcID
        {
            get
            {
                return mlCalcID;
            }
        }

        private int mlSchemaID;

        public LiquidityInfo(Sys.Data.ClientInfo oClientInfo, int lSchemaID, int lCalcID, decimal cActualLiquidity)
        {
            mlSchemaID = lSchemaID;
            mlCalcID = lCalcID;

            Revenue = new Dictionary<int, decimal>();
            Expenditure = new Dictionary<int, decimal>();
            EstimatedLiquidity = new Dictionary<int, decimal>();

            string sClause = "CalcID=" + lCalcID.ToString();

             #region  get calculation Columns

            // Each ColumnIndex is added to four dictionaries, so a repeated index makes Add throw.
            Recordset oColumns = DataMethods.grsGetDBRecordset(oClientInfo, "ColumnIndex,ColumnDescription", "tdLiquidityCalcColumns",
                                                      sClause, "ColumnIndex,ColumnDescription","ColumnIndex");

            Columns = new Dictionary<int, string>();
            while (!oColumns.EOF)
            {
                int lColumnIndex = oColumns["ColumnIndex"].lValue;
                Revenue.Add(lColumnIndex, 0);
                Expenditure.Add(lColumnIndex, 0);
                EstimatedLiquidity.Add(lColumnIndex, 0);
                Columns.Add(lColumnIndex, oColumns["ColumnDescription"].sValue);
                oColumns.MoveNext();
            }
            #endregion

            #region get schema pos
            StringBuilder sbSql = new StringBuilder();
            sbSql.Append("SELECT * FROM tdLiquiditySchemaPos p ");

            // Without columns the pivot join would have an empty IN list, so it is left out and
            // positions are read without values.
            if (Columns.Count > 0)
            {
                // PIVOT turns each ColumnIndex into a column named by the number, which mcGetValue
                // later reads by name; for keys 1 and 2 the list becomes [1],[2].
                sbSql.Append("LEFT JOIN (SELECT * FROM tdLiquidityCalcValues PIVOT (SUM(Value) FOR [ColumnIndex] IN ([");
                sbSql.Append(string.Join<int>("],[", Columns.Keys));
                sbSql.Append("])) AS pvt WHERE CalcID=");
                sbSql.Append(lCalcID);
                sbSql.Append(") v ON v.PosID=p.PosID");
            }
            // Only shown positions of types 1, 2, 3 and 8 take part; other types are ignored.
            sbSql.Append(" WHERE p.ShowPos<>0 AND p.PosTypeID in (1,2,3,8) AND p.SchemaID=");
            sbSql.Append(lSchemaID);

            Recordset rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sbSql.ToString());

            while (!rs.EOF)
            {
                int lPosType = rs["PosTypeID"].lValue;

                switch (lPosType)
                {
                    case 2:
                    case 8:
                        //Einzelposition+Analyse
                        foreach (int lColumnIndex in Columns.Keys)
                        {
                            // A positive value goes to revenue; zero or a negative value goes to
                            // expenditure, where zero adds nothing.
                            decimal cValue = mcGetValue(rs, lColumnIndex);
                            if (cValue > 0)
                                Revenue[lColumnIndex] += cValue;
                            else
                                Expenditure[lColumnIndex] += cValue;
                        }
         
                        break;

                    case 3:
                        //Soll/Haben

                        foreach (int lColumnIndex in Columns.Keys)
                        {
                            decimal cValue = mcGetValue(rs, lColumnIndex);
                            if (cValue != 0)
                            {
                                // Debit/credit positions may flip their sign before the revenue or
                                // expenditure split.
                                if (rs["ChangeSign"].lValue != 0)
                                    cValue *= -1;

                                if (cValue > 0)
                                    Revenue[lColumnIndex] += cValue;
                                else
                                    Expenditure[lColumnIndex] += cValue;
                            }
                        }

                        break;

                    case 1:
                        //Berechnung

                        string sFormula = rs["CalcFormula"].sValue;
                        if (!string.IsNullOrEmpty(sFormula))
                        {
                            foreach (int lColumnIndex in Columns.Keys)
                            {
                                try
                                {
                                    // Formula positions are evaluated per column with the
                                    // calculation ID and rounded before the sign split.
                                    decimal cValue = Calculation.gcExecuteFormula(oClientInfo, sFormula, lColumnIndex,lCalcID);
                                    cValue = DataTypeFunctions.gcRound(cValue, 0);
                                    if (cValue > 0)
                                        Revenue[lColumnIndex] += cValue;
                                    else
                                        Expenditure[lColumnIndex] += cValue;
                                }
                                catch (Exception ex)
                                {
                                    oClientInfo.LogSysEvent(ex.ToString());
                                    // After a formula error the remaining columns of this position
                                    // are skipped, and processing goes on with the next position.
                                    break;
                                }
                            }
                        }
  

                        break;
                }

                rs.MoveNext();
            }
            #endregion

            #region calculate estimated liquidity

            // Running balance: each column adds its revenue plus its negative expenditure to the
            // previous total; for example 1000 start, column A +500/-200 gives 1300, then column B
            // +0/-400 gives 900.
            decimal cLiquidity = cActualLiquidity;

            foreach (int lColumnIndex in Columns.Keys)
            {
                cLiquidity += Revenue[lColumnIndex] + Expenditure[lColumnIndex];
                EstimatedLiquidity[lColumnIndex] = cLiquidity;
            }
            #endregion
        }


        /// <summary>
        /// Reads the pivoted column named after the index and converts it with gcCCur; the value is
        /// rounded with zero decimals to match the formula results.
        /// </summary>
        private decimal mcGetValue(Recordset rs, int lColumnIndex)
        {
            return DataTypeFunctions.gcRound(DataTypeFunctions.gcCCur(rs[lColumnIndex.ToString()].sValue), 0);
        }
    }
}
