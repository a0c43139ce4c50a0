/*
 * Builds a commission payment batch from sales-order commissions. glCreatePaymentBatch first runs
 * grsGetSalesOrderCommissions as a count to stop early when nothing is payable, then inserts a
 * batch row and reruns the query for full rows. For each row it writes one payment and updates the
 * commission's paid sum and completion flag. msGetClause builds the WHERE clause for both queries
 * from the select state, the XML filter fields, the division and an event hook. Representative
 * factors are kept in the session cache under "R_" plus the ID and are recalculated only when no
 * entry exists.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Sales.OrderComm
{
    public class PaymentBatch
    {
        /// <summary>
        /// Erstellt einen Provisionsbuchungsstapel
        /// </summary>
        /// <returns>ID des erstellten Buchungsstapels, 0 bei Fail</returns>
        public static int glCreatePaymentBatch(ClientInfo oClientInfo, string sXmlValues)
        {
            // Count-only query: field 0 holds COUNT(*) of the payable commissions matching the
            // filter.
            Recordset rs = grsGetSalesOrderCommissions(oClientInfo, sXmlValues, true, PublicEnums.wfEnumSalesOrderCommSelectState.wfSOCSelectStatePayable);
            if (rs.get_Fields(0).lValue <= 0)
            {
                oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Es sind keine Provisionen zur Buchung vorhanden."), "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning);
                return 0;
            }
            rs = null;

            //neuen Buchungsstapel eintragen
            int iBatchID;
            int iPaymentID;
            int iCommCompleted;
            // The batch ID is reserved before the insert; if the insert fails, the method returns
            // 0 and no payments are written.
            iBatchID = RecordID.glGetNextRecordID(oClientInfo, "tdCommissionPaymentBatches");
            string sSql = "INSERT INTO tdCommissionPaymentBatches" +
                         " (BatchID, BatchDesc, BatchDate, BatchUser, DivisionNr)" +
                         " VALUES (" + iBatchID + ", " + DataTools.gsStr2Sql(XmlFunctions.gsGetXMLText(sXmlValues, "txtDescription", "")) +
                         ", GetDate(), " + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) + ", " + oClientInfo.oClientProperties.lDivisionNr + ");";
            int lRet1 = DataMethods2.glDBExecute(oClientInfo, sSql);
            // glDBExecute's result is treated as affected rows, so zero or less means the batch
            // row was not written.
            if (lRet1 <= 0)
            {
                oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Der Stapel konnte nicht erzeugt werden."),
                                         "wfSalesOrderComm11.PaymentBatch:gbCreatePaymentBatch", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeDebug);
                return 0;
            }

            // The detail rows arrive with Commission already reduced by earlier payments and
            // Payment set to factor times that open amount.
            rs = grsGetSalesOrderCommissions(oClientInfo, sXmlValues, false, PublicEnums.wfEnumSalesOrderCommSelectState.wfSOCSelectStatePayable);
            while (!rs.EOF)
            {
                iPaymentID = RecordID.glGetNextRecordID(oClientInfo, "tdCommissionPayments");

                // -1 means completed and 0 means open, the same PaymentCompleted convention
                // msGetClause filters on.
                iCommCompleted = 0;
                // For CommissionType -1 the commission was negated, so completion compares against
                // -HiddenCommission; e.g. HiddenCommission 50, nothing paid gives Commission -50,
                // and 0 + -50 == -50 marks it completed.
                if (rs["CommissionType"].lValue == -1)
                {
                    if (rs["HiddenPaymentSum"].cValue + rs["Commission"].cValue ==
                        -rs["HiddenCommission"].cValue)
                        iCommCompleted = -1;
                }
                else
                {
                    // Example for due type 2: HiddenCommission 100 at rate 40 gives Commission 40,
                    // and 0+40 != 100 stays open; later at rate 100 Commission is 60, and 40+60 ==
                    // 100 completes it.
                    if (rs["HiddenPaymentSum"].cValue + rs["Commission"].cValue ==
                        rs["HiddenCommission"].cValue)
                        iCommCompleted = -1;
                }

                // Stores the open amount, factor and Payment, dated with the client's booking date
                // rather than the current date.
                sSql = "INSERT INTO tdCommissionPayments" +
                       " (PaymentID, CommissionID, CommissionValue, CommissionFactor,PaymentValue, PaymentDate, BatchID)" +
                       " VALUES (" + iPaymentID +
                       ", " + rs.get_Fields("CommID").lValue +
                       ", " + DataTypeFunctions.Str(rs.get_Fields("Commission").cValue) +
                       ", " + DataTypeFunctions.Str(rs.get_Fields("CommissionFactor").cValue) +
                       ", " + DataTypeFunctions.Str(rs.get_Fields("Payment").cValue) +
                       ", " + DataTools.gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate) +
                       ", " + iBatchID + ");";
                lRet1 = DataMethods2.glDBExecute(oClientInfo, sSql);

                // The commission is updated only when exactly one payment row was inserted.
                if (lRet1 == 1)
                {
                    // The new PaymentSum is the old sum plus this batch's open amount, so the next
                    // selection sees only the remaining difference.
                    sSql = "UPDATE tdSalesOrderPosCommissions" +
                           " SET PaymentSum = " + DataTypeFunctions.Str(rs.get_Fields("HiddenPaymentSum").cValue + rs.get_Fields("Commission").cValue) +
                           ", PaymentCompleted = " + iCommCompleted +
                           " WHERE CommissionID = " + rs.get_Fields("CommID").lValue;
                    lRet1 = DataMethods2.glDBExecute(oClientInfo, sSql);
                    // If the commission update fails, the payment row is removed again so payments
                    // and PaymentSum stay in step; the batch row remains.
                    if (lRet1 < 1)
                        DataMethods2.glDBDelete(oClientInfo, "tdCommissionPayments", "PaymentID=" + iPaymentID);
                }
                rs.MoveNext();
            }
            // Handlers of this after-event receive the new batch ID in the BatchID property.
            DynamicObject dObj = new DynamicObject();
            dObj.set_Prop("BatchID", iBatchID);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrderCommissions", "PaymentBatch", "", dObj);

            // The batch ID is returned even when the loop wrote no payment rows.
            return iBatchID;
        }

        /// <summary>
        /// Liefert die Provisionen gemaess Filter bzw. deren Anzahl
        /// </summary>
		public static Recordset grsGetSalesOrderCommissions(ClientInfo oClientInfo, string sXmlValues, bool bOnlyCount = false, PublicEnums.wfEnumSalesOrderCommSelectState nSelectState = PublicEnums.wfEnumSalesOrderCommSelectState.wfSOCSelectStatePayable)
        {
            Recordset rs;
            Recordset rsResult;
            string sCommClause;
            string sSql;


            decimal cCompletedRate;
            // The completion threshold is a percentage from a general property; a value of 0 falls
            // back to 100.
            cCompletedRate = DataTypeFunctions.gcCCur(GeneralProperties.gvntGetGeneralProperty(oClientInfo, "SalesOrderCommCompletedRate", null));
            if (cCompletedRate == 0) cCompletedRate = 100;

            string sFields;
            // In detail mode, Commission, DueState, Payment and CommissionFactor are zero
            // placeholders filled by the loop below, while the Hidden* columns carry the stored
            // raw values.
            if (bOnlyCount) sFields = "COUNT(*)"; else
                sFields = "sopc.CommissionID AS CommID, r.RepresentativeNumber AS RepName, r.RepresentativeID, so.OrderNumber AS OrderNumber, so.OrderID AS EntitySalesOrders, so.BookingDate AS Date, CAST(0 AS MONEY) AS Commission, CAST(0 AS INT) AS DueState, CAST(0 AS MONEY) AS Payment, CAST(0 AS MONEY) AS CommissionFactor, sopc.CommissionDueType AS HiddenDueType, sopc.Commission AS HiddenCommission, sopc.CustomerPaymentRate AS HiddenCustPaymentRate, sopc.PaymentSum AS HiddenPaymentSum, sopc.PaymentCompleted AS HiddenCompleted, sot.CommissionType";

            sSql = "SELECT " + sFields + " FROM tdSalesOrders so INNER JOIN " +
                "tdSalesOrderPosCommissions sopc ON so.OrderID = sopc.OrderID INNER JOIN tdRepresentatives" +
                " r ON sopc.Representative = r.RepresentativeID INNER JOIN tdSalesOrderTypes sot ON sot.OrderType=so.OrderType ";

            //WHERE anpassen
            sCommClause = msGetClause(oClientInfo, sXmlValues, nSelectState, cCompletedRate);
            // An empty clause leaves the query without a WHERE.
            sSql += BasicFunctions.IIf(sCommClause.bIsNotNullOrEmpty(), " WHERE " + sCommClause, "");

            //Recordset holen
            rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);

            // The loop below writes its computed values into this copy, not into the query result.
            rsResult = DataTools.grsCopyRecordset(rs);
            rs = null;

            if (!bOnlyCount)
            {
                while (!rsResult.EOF)
                {
                    // CommissionType -1 rows are marked due with the negated commission, whatever
                    // their due type.
                    if (rsResult["CommissionType"].lValue == -1)
                    {
                        rsResult.get_Fields("DueState").Value = -1;
                        rsResult["Commission"].Value = -rsResult["HiddenCommission"].cValue;
                    }
                    else
                        switch (rsResult.get_Fields("HiddenDueType").lValue)
                        {
                            // Due type 0: due while not completed, for the full commission.
                            case 0:
                                rsResult.get_Fields("DueState").Value = BasicFunctions.IIf(rsResult.get_Fields("HiddenCompleted").lValue == 0, -1, 0);
                                rsResult.get_Fields("Commission").Value = rsResult.get_Fields("HiddenCommission").Value;
                                break;
                            // Due type 1: due when not completed and the customer payment rate
                            // reaches the threshold; e.g. rate 100 with threshold 100 is due, rate
                            // 90 is not.
                            case 1:
                                rsResult.get_Fields("DueState").Value = BasicFunctions.IIf((rsResult.get_Fields("HiddenCompleted").lValue == 0) &&
                                     (rsResult.get_Fields("HiddenCustPaymentRate").cValue >= cCompletedRate), -1, 0);
                                rsResult.get_Fields("Commission").Value = rsResult.get_Fields("HiddenCommission").Value;
                                break;
                            // Due type 2: proportional to the customer payment rate capped at 100;
                            // e.g. HiddenCommission 200 at rate 150 gives cRate 100 and commission
                            // 200, and with 120 paid it is due because 200-120 != 0.
                            case 2:
                                decimal cRate = rsResult.get_Fields("HiddenCustPaymentRate").cValue;
                                if (cRate > 100) cRate = 100;
                                rsResult.get_Fields("DueState").Value = BasicFunctions.IIf((rsResult.get_Fields("HiddenCompleted").lValue == 0) &&
                                     (rsResult.get_Fields("HiddenCommission").cValue * cRate / 100 - rsResult.get_Fields("HiddenPaymentSum").cValue != 0), -1, 0);
                                rsResult.get_Fields("Commission").Value = rsResult.get_Fields("HiddenCommission").cValue * cRate / 100;
                                break;
                        }
                    // Turns the computed commission into the open amount, e.g. 200 - 120 = 80;
                    // other due types keep the zero placeholder and end at minus the paid sum.
                    rsResult.get_Fields("Commission").Value = rsResult.get_Fields("Commission").cValue - rsResult.get_Fields("HiddenPaymentSum").cValue;

                    int iRepID;
                    iRepID = rsResult["RepresentativeID"].lValue;
                    decimal cFactor;
                    // On a cache miss the factor is recalculated, read from tdRepresentatives with
                    // 0 as default, and cached for later rows of the same representative.
                    if (!oClientInfo.oSessionCache.gbExistsValue("SalesOrderComm", "PaymentBatch", "R_" + iRepID))
                    {
                        CommissionFactors.gbRecalcCommissionFactor(oClientInfo, iRepID, "");
                        cFactor = DataMethods.gcGetDBValue(oClientInfo, "CommissionFactor", "tdRepresentatives",
                                                                     "RepresentativeID=" + iRepID, 0m, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                        oClientInfo.oSessionCache.gbSetValue("SalesOrderComm", "PaymentBatch", "R_" + iRepID, cFactor);
                    }
                    else cFactor = Convert.ToDecimal(oClientInfo.oSessionCache.gvntGetValue("SalesOrderComm", "PaymentBatch", "R_" + iRepID, 0));

                    rsResult["CommissionFactor"].Value = cFactor;
                    // Payment is factor times open amount, e.g. 0.5 × 80 = 40.
                    rsResult["Payment"].Value = cFactor *
                           rsResult["Commission"].cValue;
                    rsResult.MoveNext();
                }
            }
            //zum Anfang des Recordset
            rsResult.MoveFirst();
            return rsResult;
        }

        /// <summary>
        /// Erzeugung der Where-Clause anhand der Filter
        /// </summary>
        private static string msGetClause(ClientInfo oClientInfo, string sXmlValues, PublicEnums.wfEnumSalesOrderCommSelectState nSelectState, decimal cCompletedRate)
        {
            string sClause = "";

            // Only Payable and Paid add a base condition; any other state, such as All, starts
            // with an empty clause.
            switch (nSelectState)
            {
                case PublicEnums.wfEnumSalesOrderCommSelectState.wfSOCSelectStatePayable:
                    // SQL form of the due rules for due types 0, 1 and 2 applied in
                    // grsGetSalesOrderCommissions, using the same threshold and the rate cap at
                    // 100.
                    sClause = "((sopc.CommissionDueType = 0" +
                                " AND sopc.PaymentCompleted = 0) OR (sopc.CommissionDueType = 1" +
                                " AND sopc.PaymentCompleted = 0 AND sopc.CustomerPaymentRate >= " + DataTypeFunctions.Str(cCompletedRate) +
                                ") OR (sopc.CommissionDueType = 2" +
                                " AND sopc.PaymentCompleted = 0 AND ((sopc.Commission * (Select Case When sopc.CustomerPaymentRate > 100 Then 1 Else sopc.CustomerPaymentRate/100 End ) - sopc.PaymentSum) <> 0)))";
                    break;
                case PublicEnums.wfEnumSalesOrderCommSelectState.wfSOCSelectStatePaid:
                    sClause = "(sopc.PaymentCompleted = -1)";
                    break;
            }

            // Anpassung des Where-Clause
            string sPattern = "txtDateFrom:so.BookingDate>=$Date$;txtDateTo:so.BookingDate<=$Date$;";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sPattern, sXmlValues));

            sPattern = "txtRepresentativeFromExt:r.RepresentativeNumber>='$1';txtRepresentativeToExt:r.RepresentativeNumber<='$1';";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sPattern, sXmlValues));

            //nur Umsatzprovisionen (WF 8198)
            sClause = DataTools.gsClauseAnd(sClause, "sot.CommissionType<>0");

            //Belegmandant (siehe WF 7553)
            bool bAllDivisions = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sXmlValues, "chkAllDivisions", ""));
            // Unless chkAllDivisions is set, only orders of the current division are selected.
            if (!bAllDivisions)
                sClause = sClause.gsClauseAnd("so.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);

            //Generic-Event, damit VEs den Where-Clause anpassen koennen
            DynamicObject dObj = new DynamicObject();
            dObj.set_Prop("Clause", sClause);
            dObj.set_Prop("XmlValues", sXmlValues);
            dObj.set_Prop("SelectState", nSelectState);
            dObj.set_Prop("CompletedRate", cCompletedRate);

            // Handlers may replace the Clause property, and whatever it holds afterwards is
            // returned; an empty value leaves the query unfiltered.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrderCommPaymentBatch", "GetClause", "", dObj);
            sClause = dObj.get_sProp("Clause", "");

            return sClause;
        }
    }
}
