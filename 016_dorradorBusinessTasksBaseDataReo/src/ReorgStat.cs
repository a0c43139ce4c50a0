/*
 * Rewrites the group columns of sales and purchase statistics detail rows from the current master
 * data, for every row whose period is at or after a start period. Each method opens a transaction
 * on the client's data connection. It then runs one UPDATE for each flag that is set, and calls a
 * reorganisation stored procedure once if any flag was set. Finally it commits. Any exception is
 * recorded in the client's error collection and followed by a rollback. Only the sales variant
 * raises an after-event, and handlers of that event can change the returned result.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Base.DataReorg
{
    public class ReorgStat
    {
        public ReorgStat()
        {
        }

        // --------------------------------------------------------------------------------
        // Sales-Stat reorganisation
        // --------------------------------------------------------------------------------
        public static bool gbReorgSalesStat(ClientInfo oClientInfo, int lStartPeriod, bool bCustomers,
                                            bool bProducts,
                                            bool bRepresentatives)
        {
            // rIsThere stays false on every failure path, so it is what the method returns when
            // the transaction cannot be opened and after a caught exception.
            bool rIsThere = default;
            bool bResult = default;
            string sSQL;

            try
            {
                // If the transaction cannot be opened, a translated error is recorded and false is
                // returned before any UPDATE runs; no rollback is attempted here.
                if (!(oClientInfo.oDataConn.gbBeginTrans(oClientInfo)))
                {
                    oClientInfo.oErrors.bAdd(0,
                                             Dictionary.gsTranslate(oClientInfo,
                                                                    "Fehler beim Öffnen der Transaktion"), "", wfEnumErrorTypes.wfErrorTypeError, 0);
                    return rIsThere;
                }

                // Copies each customer's current CustomerGroup into the detail rows; with
                // lStartPeriod 5, rows of period 5 and later are rewritten while period 4 keeps
                // its old group. The INNER JOIN leaves untouched any detail row whose CustomerID
                // has no match in tdCustomers.
                if (bCustomers)
                {
                    sSQL = "UPDATE tdStatSalesDetail SET CustomerGroup=tdCustomers.CustomerGroup " + " FROM tdStatSalesDetail INNER JOIN tdCustomers ON tdStatSalesDetail.CustomerID=tdCustomers.CustomerID " + " WHERE tdStatSalesDetail.SalesPeriod>= " + lStartPeriod;

                    DataMethods2.glDBExecute(oClientInfo, sSQL);
                }

                if (bProducts)
                {
                    sSQL = "UPDATE tdStatSalesDetail SET ProductGroup=tdProducts.ProductGroup " + " FROM tdStatSalesDetail INNER JOIN tdProducts ON tdStatSalesDetail.ProductID=tdProducts.ProductID " + " WHERE tdStatSalesDetail.SalesPeriod>= " + lStartPeriod;

                    DataMethods2.glDBExecute(oClientInfo, sSQL);
                }

                if (bRepresentatives)
                {
                    sSQL = "UPDATE tdStatSalesDetail SET RepresentativeGroup=tdRepresentatives.RepresentativeGroup " + " FROM tdStatSalesDetail INNER JOIN tdRepresentatives ON tdStatSalesDetail.RepresentativeID=tdRepresentatives.RepresentativeID " + " WHERE tdStatSalesDetail.SalesPeriod>= " + lStartPeriod;

                    DataMethods2.glDBExecute(oClientInfo, sSQL);
                }

                // The non-short-circuit | gives the same result as || here. The stored procedure
                // runs only when at least one UPDATE ran, inside the same transaction and before
                // the commit. With all three flags false, only the begin and the commit happen.
                if (bCustomers | bProducts | bRepresentatives)
                {
                    // Stored ProceduRE
                    var oSP = StoredProc.goCreateSP(oClientInfo, "spwfStatSalesReorg");
                    StoredProc.gbAppendParameterLong(oSP, "lStartPeriod", lStartPeriod);
                    StoredProc.gbExecuteSP(oSP);
                    StoredProc.gbCloseSP(oSP);
                }

                // bResult holds the commit outcome, which becomes the initial Result passed to the
                // event.
                bResult = oClientInfo.oDataConn.gbCommitTrans(oClientInfo);

                {
                    // The event is raised even when the commit returned false. The arguments carry
                    // the commit result together with the requested options.
                    var oEventArgs = new DynamicObject();
                    oEventArgs.set_Prop("Result", bResult);
                    oEventArgs.set_Prop("StartPeriod", lStartPeriod);
                    oEventArgs.set_Prop("Customers", bCustomers);
                    oEventArgs.set_Prop("Products", bProducts);
                    oEventArgs.set_Prop("Representatives", bRepresentatives);

                    SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesStat", "Reorg", "", oEventArgs);
                    // Result is read back after the handlers run, with false as the fallback, so a
                    // handler can change what the caller receives.
                    bResult = oEventArgs.get_bProp("Result", false);
                }

                return bResult;
            }
            catch (System.Exception e)
            {
                // This catches an exception from any UPDATE, from the stored procedure, from the
                // commit or from an event handler. After the error is recorded and the rollback is
                // requested, the method returns false.
                oClientInfo.oErrors.bAddErrObj(e);
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
            }

            return rIsThere;
        }

        // --------------------------------------------------------------------------------
        // Purchase-Stat reorganisation
        // --------------------------------------------------------------------------------
        public static bool gbReorgPurchaseStat(ClientInfo oClientInfo, int lStartPeriod, bool bSuppliers,
                                               bool bProducts,
                                               bool bRepresentatives)
        {
            // The flow matches the sales reorganisation, except that no after-event is raised and
            // the commit result is returned directly.
            bool rIsThere = default;
            string sSQL;

            try
            {
                if (!(oClientInfo.oDataConn.gbBeginTrans(oClientInfo)))
                {
                    oClientInfo.oErrors.bAdd(0,
                                             Dictionary.gsTranslate(oClientInfo,
                                                                    "Fehler beim Öffnen der Transaktion"), "", wfEnumErrorTypes.wfErrorTypeError, 0);
                    return rIsThere;
                }

                // SupplierGroup is refreshed from tdSuppliers for rows with PurchasePeriod >=
                // lStartPeriod; detail rows without a matching supplier keep their value.
                if (bSuppliers)
                {
                    sSQL = "UPDATE tdStatPurchaseDetail SET SupplierGroup=tdSuppliers.SupplierGroup " + " FROM tdStatPurchaseDetail INNER JOIN tdSuppliers ON tdStatPurchaseDetail.SupplierID=tdSuppliers.SupplierID " + " WHERE tdStatPurchaseDetail.PurchasePeriod>= " + lStartPeriod;

                    DataMethods2.glDBExecute(oClientInfo, sSQL);
                }

                if (bProducts)
                {
                    sSQL = "UPDATE tdStatPurchaseDetail SET ProductGroup=tdProducts.ProductGroup " + " FROM tdStatPurchaseDetail INNER JOIN tdProducts ON tdStatPurchaseDetail.ProductID=tdProducts.ProductID " + " WHERE tdStatPurchaseDetail.PurchasePeriod>= " + lStartPeriod;

                    DataMethods2.glDBExecute(oClientInfo, sSQL);
                }

                if (bRepresentatives)
                {
                    sSQL = "UPDATE tdStatPurchaseDetail SET RepresentativeGroup=tdRepresentatives.RepresentativeGroup " + " FROM tdStatPurchaseDetail INNER JOIN tdRepresentatives ON tdStatPurchaseDetail.RepresentativeID=tdRepresentatives.RepresentativeID " + " WHERE tdStatPurchaseDetail.PurchasePeriod>= " + lStartPeriod;

                    DataMethods2.glDBExecute(oClientInfo, sSQL);
                }

                // The purchase reorganisation procedure runs only if at least one of the UPDATEs
                // above was requested.
                if (bSuppliers | bProducts | bRepresentatives)
                {
                    // Stored ProceduRE
                    var oSP = StoredProc.goCreateSP(oClientInfo, "spwfStatPurchaseReorg");
                    StoredProc.gbAppendParameterLong(oSP, "lStartPeriod", lStartPeriod);
                    StoredProc.gbExecuteSP(oSP);
                    StoredProc.gbCloseSP(oSP);
                }

                // The method returns the commit result, so a failed commit yields false even
                // though every step before it succeeded.
                rIsThere = oClientInfo.oDataConn.gbCommitTrans(oClientInfo);

                return rIsThere;
            }
            catch (System.Exception e)
            {
                oClientInfo.oErrors.bAddErrObj(e);
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
            }

            return rIsThere;
        }
    }
}
