/*
 * Runs the liquidity calculation as a server process over the positions of one liquidity schema.
 * bGetItemList supplies the position IDs. bOpenBatch builds one Calculation from the request
 * parameters and stores it, with the calculation ID, in the shared batch object. bProcessItem
 * takes one position ID at a time, picks the liquidity method that fits the position type and
 * writes one value per calculation interval. bProcessItem depends on what bOpenBatch put into
 * oParams, and it sets fields on that same Calculation before each method call, so those fields
 * carry over between items.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Accounting.Main;

namespace dorrador.BusinessTasks.Accounting.AccountingLiquidity
{
    public class CalculationProcess : IServerProcess
    {
        #region IServerProcess Members

        /// <summary>
        /// Parses sParams into a DynamicObject and lets a new Calculation check it through
        /// gbInitProcess. Returns false with a translated error when parsing fails, and false when
        /// gbInitProcess rejects the parameters.
        /// </summary>
        public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {
            DynamicObject oParameters = new DynamicObject();
            if (DynamicObjectTools.gbInit(oParameters, sParams))
            {
                Calculation oCalculation = new Calculation(oClientInfo);
                if (oCalculation.gbInitProcess(oParameters))
                {
                    return true;
                }
            }
            else
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler bei der Datenermittlung"));
            return false;
        }

        /// <summary>
        /// Lists the PosIDs of positions with type 2, 3 or 8 in the schema named by
        /// txtLiquiditySchema, in PosIndex order, joined by semicolons. For example, IDs 5 and 9
        /// give "5;9", and no rows give an empty string. A missing schema value falls back to 0.
        /// </summary>
        public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
        {
            int lSchemaID = XmlFunctions.glGetXMLTextValue(sParams, "//txtLiquiditySchema", 0);
            string sCond = "PosTypeID IN (2,3,8) AND SchemaID=" + lSchemaID.ToString();
            string sTable = "tdLiquiditySchemaPos";
            string sKeyfield = "PosID";
            string sOrderbySQL = "PosIndex";
            FastRecordset frs = DataMethods.gfrsGetFastRecordset(oClientInfo, sKeyfield, sTable, sCond, "", sOrderbySQL, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            System.Text.StringBuilder sbList = new System.Text.StringBuilder();
            while (!frs.EOF)
            {
                sbList.Append(frs[0].sValue);
                sbList.Append(";");
                frs.MoveNext();
            }
            sItemList = sbList.Length > 0 ? sbList.Remove((sbList.Length - 1), 1).ToString() : string.Empty;
            return true;
        }

        /// <summary>
        /// Passes the parsed parameters into the Calculation constructor. CalcID comes from the
        /// client value AccountingLiquidity_CalcID with default 0, and a value of 0 makes
        /// bProcessItem return false for every item.
        /// </summary>
        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            DynamicObject oParameters = new DynamicObject();
            if (DynamicObjectTools.gbInit(oParameters, sParams))
            {
                oParams.set_Prop("Calculation", new Calculation(oClientInfo, oParameters));
                oParams.set_Prop("CalcID", ClientValues.glGetClientValue(oClientInfo, "AccountingLiquidity_CalcID", 0));
                return true;
            }
            return false;
        }

        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        /// <summary>
        /// Computes and stores the liquidity values of one schema position. Returns false when
        /// CalcID is not positive, the Calculation is missing, a type 3 method cannot be resolved
        /// or a value cannot be saved. Returns true without storing anything when the position row
        /// is not found.
        /// </summary>
        public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
        {
            int lCalcID = oParams.get_lProp("CalcID", 0);
            if (lCalcID > 0)
            {
                Calculation oCalculation = oParams.get_oProp("Calculation", null) as Calculation;
                if (oCalculation != null)
                {
                    // sItemID is converted to an integer, so only a number reaches the condition.
                    string sCond = "SchemaID=" + oCalculation.SchemaID.ToString() + " AND ";
                    sCond += "PosID=" + DataTypeFunctions.glCInt(sItemID).ToString();
                    string sSelList = "PosID, PosTypeID, MethodID, ";
                    sSelList += "PosDescription, PaymentCondition, PosValue";
                    string sTable = "tdLiquiditySchemaPos";
                    Recordset rec = DataMethods.grsGetDBRecordset(oClientInfo, sSelList, sTable, sCond, "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (!rec.EOF)
                    {
                        int lPosID = rec["PosID"].lValue;
                        int lPosTypeID = rec["PosTypeID"].lValue;
                        BaseLiquidityMethod oLiquidityMethod = null;
                        // Type 3 resolves its method from MethodID, type 2 uses periodic values
                        // and type 8 uses manual values. Any other type leaves oLiquidityMethod
                        // null.
                        switch (lPosTypeID)
                        {
                            case 3:
                                int lMethodID = rec["MethodID"].lValue;
                                oLiquidityMethod = BaseLiquidityMethod.goGetLiquidityMethodInstance(oClientInfo, lMethodID);
                                if (oLiquidityMethod == null)
                                {
                                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Position Bezeichnung") + ":");
                                    oClientInfo.oErrors.bAdd(rec["PosDescription"].sValue);
                                    return false;
                                }
                                oCalculation.PosValue = rec["PosValue"].sValue;
                                oCalculation.MethodID = lMethodID;
                                oCalculation.PosID = lPosID;
                                break;
                            case 2:
                                oCalculation.MethodID = rec["MethodID"].lValue;
                                oLiquidityMethod = new LiquidityPeriodicValues();
                                break;
                            case 8:
                                oLiquidityMethod = new LiquidityManualValues();
                                oCalculation.PosID = rec["PosID"].lValue;
                                break;
                        }
                        // i is the zero-based index of the interval in oCalculation.Intervals and
                        // is saved with each value, so the order of Intervals decides where each
                        // value lands.
                        int i = 0;
                        oCalculation.PaymentCondition = rec["PaymentCondition"].lValue;
                        foreach (Interval olInterval in oCalculation.Intervals)
                        {
                            // bCalculateValue decides from the index and the position type whether
                            // the method is asked for this interval's start and end dates;
                            // otherwise 0 is stored.
                            decimal cValue = (Calculation.bCalculateValue(i, lPosTypeID, oLiquidityMethod))
                                ? oLiquidityMethod.gcGetLiquidityValue(oClientInfo, olInterval.StartDate, olInterval.EndDate, oCalculation)
                                : 0;
                            // The first failed save ends this item with an error that names the
                            // save method.
                            if (!Calculation.mbAddLiquidityValue(oClientInfo, lCalcID, lPosID, i, cValue))
                            {
                                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern der Daten") + ": " + nameof(Calculation.mbAddLiquidityValue));
                                return false;
                            }
                            i++;
                        }
                    }
                    return true;
                }
            }
            return false;
        }

        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {
            return true;
        }
        #endregion
    }
}
