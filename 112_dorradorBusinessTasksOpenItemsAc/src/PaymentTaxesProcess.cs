using System;

using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.OpenItems.Accounting
{
    /// <summary>
    /// Server-Prozess für die Steuern auf Zahlungen
    /// </summary>
    public class PaymentTaxesProcess : IServerProcess
    {
        /// <summary>
        /// Serverprozess öffenen
        /// </summary>
        public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {
            // Needs no setup; the parameters are read per list and per batch.
            return true;
        }

        /// <summary>
        /// Itemliste holen
        /// </summary>
        /// <param name="sParams">Parameterliste, Semikolon separiert: 1. Parameter = Datum Von; 2. Parameter = Datum Bis; 3. Params = Reihenfolge; 4. Params = Verarbeitung Alle Buchkreise</param>
        public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
        {
            // Returns the IDs of debit payment lines with a nonzero internal payment that have no
            // tax records yet, joined by semicolons.
            DynamicObject oParams = new DynamicObject();
            FastRecordset frs;
            FastString oFastString = new FastString();

            bool bSeparator2 = false;

            // Parameter auslesen
            this.mGetParams(oClientInfo, sParams, oParams);
            string sFilter = "os.PayedInternal<>0";

            if (DataTypeFunctions.gbDate(oParams.get_dtProp("DateFrom", new DateTime(0L))))
                sFilter = DataTools.gsClauseAnd(sFilter, "os.BookingDate>=" + DataTools.gsDate2Sql(oParams.get_dtProp("DateFrom", new DateTime(0L))));

            // The upper bound is exclusive on the following day, so bookings with a time on the
            // end date are still included.
            if (DataTypeFunctions.gbDate(oParams.get_dtProp("DateTo", new DateTime(0L))))
                sFilter = DataTools.gsClauseAnd(sFilter, "os.BookingDate<" + DataTools.gsDate2Sql(oParams.get_dtProp("DateTo", new DateTime(0L)).AddDays(1)));

            if (!DataTypeFunctions.gbCBool(oParams.get_bProp("AllDivisions", false)))
                sFilter = DataTools.gsClauseAnd(sFilter, "om.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
            
            // Filter, dass nur jene Subs angezeigt werden, welche noch nicht verarbeitet sind
            sFilter = DataTools.gsClauseAnd(sFilter, "NOT EXISTS(SELECT PaymentID FROM tdOpenItemsDebtPaymentTax op WHERE op.OpenItemSubID=os.OpenItemSubID)");

            frs = DataMethods.gfrsGetFastRecordset(
                oClientInfo,
                "os.OpenItemSubID",
                "tdOpenItemsDebtSub os INNER JOIN tdOpenItemsDebtMain om ON os.OpenItemID=om.OpenItemID",
                sFilter, "", "om.OpenItemID",
                dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            while (!frs.EOF)
            {
                if (bSeparator2)
                    oFastString.bAppend(";");
                else
                    bSeparator2 = true;

                oFastString.bAppend(frs[0].lValue);

                frs.MoveNext();
            }

            sItemList = oFastString.sString;

            return true;
        }

        /// <summary>
        /// Ausführung des Serverprozesses öffnen
        /// </summary>
        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            this.mGetParams(oClientInfo, sParams, oParams);
            return true;
        }

        /// <summary>
        /// Eintrag verarbeiten
        /// </summary>
        public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
        {
            // item id ist openitemsubid

            int lOpenItemSubID = DataTypeFunctions.glCInt(sItemID);

            // A non-numeric or empty item ID gives zero and is skipped without error.
            if (lOpenItemSubID == 0)
                return true;

            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "om.TaxKey, os.PayedInternal, om.BookingID, om.BookingSource, os.CashDiscountInternal",
                                                        "tdOpenItemsDebtSub os " +
                                                        " INNER JOIN tdOpenItemsDebtMain om ON os.OpenItemID=om.OpenItemID ",
                                                        "os.OpenItemSubID=" + lOpenItemSubID.ToString(), "", "",
                        dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (rs.EOF)
                return true;

            // Tax key: above zero is a fixed key, -1 means reverse charge, and 0 or anything else
            // writes no record. Such a line stays unprocessed and is selected again on the next
            // run.
            int lTaxKey = rs["TaxKey"].lValue;
            decimal cPaymentAmount;
            decimal cTaxAmount;

            // Payment net of the cash discount is the base; the tax is rounded to two decimals.
            if (lTaxKey > 0)
            {
                // Das einfache, Steuerschlüssel ist bereits ermittelt.
                cPaymentAmount = rs["PayedInternal"].cValue - rs["CashDiscountInternal"].cValue;
                cTaxAmount = Tax.gcGetTaxValue2(oClientInfo, lTaxKey, cPaymentAmount);
                cTaxAmount = dorrador.Sys.Tools.DataTypeFunctions.gcRound(cTaxAmount, 2);

                this.mInsertRecord(oClientInfo, lOpenItemSubID, lTaxKey, cPaymentAmount, cTaxAmount);
            }
            else if (lTaxKey == -1)
            {
                // Reverse Charge - Bei Inland muss die Steuer berechnet werden.

                // Die BookingID ist die eindeutige SessionPosID
                int lSessionPosID = rs["BookingID"].lValue;

                // Reverse charge can only be split when the booking came from an FMS session
                // position. Other sources write nothing.
                if (lSessionPosID == 0 || rs["BookingSource"].lValue != (int)wfEnumBookingSources.wfBookingSourceFMS)
                {
                    // No Session - No Reverse Charge to Calculate
                    return true;
                }

                // Only the sign of the total payment is used below; each row's amount comes from
                // the split sums per tax key.
                decimal cTotalAmount = rs["PayedInternal"].cValue - rs["CashDiscountInternal"].cValue;

                // Ist die PaymentAmount negativ, dann muss das für allew Einträge von der Session zutreffen.

                // Es muss auch das Brutto pro Steuerschlüssel geholt werden, damit die Zahlung richtig verteilt werden kann.
                // Dies geht nur wenn tdBookingSessionPos.BookingSplitNet=1.
                // In tdBookingSessionPosSplit ist die Summe der bezahlten Beträge net der Steuer.
                // Diese wird gesummert.
                // In tdOpenItemsDebtPaymentTax wird dann der Betrag und die Steuer für Personenkonto eingetragen.

                bool bIsBookingSplit = DataMethods.gbGetDBValue(oClientInfo, "BookingSplitNet", "tdBookingSessionPos",
                    "PosID=" + lSessionPosID.ToString(), false, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                // One row per tax key, with the summed internal booking amount of that session
                // position.
                rs = DataMethods.grsGetDBRecordset(oClientInfo, "SUM(BookingAmountInternal) AS PaymentAmount,TaxKey", "tdBookingSessionPosSplit",
                    "SessionPosID=" + lSessionPosID.ToString(), "TaxKey", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                // Durch alle Steuerschlüssel gesamer PZE durchlaufen
                while (!rs.EOF)
                {
                    // The variable is reused: the reverse-charge key is replaced by the key of the
                    // split row.
                    lTaxKey = rs["TaxKey"].lValue;
                    cPaymentAmount = rs["PaymentAmount"].cValue;

                    // Falls Betrag andere Richtung hat als Gesamtzahlung, dann hier umdrehen.
                    if (cTotalAmount < 0 && cPaymentAmount > 0)
                        cPaymentAmount = -cPaymentAmount;
                    else if (cTotalAmount > 0 && cPaymentAmount < 0)
                        cPaymentAmount = -cPaymentAmount;

                    cTaxAmount = Tax.gcGetTaxValue2(oClientInfo, lTaxKey, cPaymentAmount, bIsBookingSplit);
                    cTaxAmount = dorrador.Sys.Tools.DataTypeFunctions.gcRound(cTaxAmount, 2);

                    // Split amounts are net, so the tax is added to store a gross payment amount.
                    if (bIsBookingSplit)
                        cPaymentAmount += cTaxAmount;   // Brutto ermitteln.

                    this.mInsertRecord(oClientInfo, lOpenItemSubID, lTaxKey, cPaymentAmount, cTaxAmount);

                    rs.MoveNext();
                }
            }

            return true;
        }

        /// <summary>
        /// Ausführung des Serverprozesses schließen
        /// </summary>
        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        /// <summary>
        /// Serverprozess schließen
        /// </summary>
        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {
            return true;
        }

        #region private Methoden

        /// <summary>
        /// Parameter holen
        /// </summary>
        private void mGetParams(ClientInfo oClientInfo, string sParams, DynamicObject oDyn)
        {
            // Parameter aufgliedern
            string[] aParams = StringFunctions.Split(sParams, ";");

            if (BasicFunctions.UBound(aParams) >= 0)
                oDyn.set_Prop("DateFrom", DataTypeFunctions.gdtCDate(aParams[0]));

            if (BasicFunctions.UBound(aParams) > 0)
                oDyn.set_Prop("DateTo", DataTypeFunctions.gdtCDate(aParams[1]));

            if (BasicFunctions.UBound(aParams) > 1)
                oDyn.set_Prop("Order", DataTypeFunctions.gdtCDate(aParams[2]));

            if (BasicFunctions.UBound(aParams) > 2)
                oDyn.set_Prop("AllDivisions", DataTypeFunctions.gbCBool(aParams[3]));
        }

        /// <summary>
        /// Insert-Record erstellen in die tdOpenItemsDebtPaymentTax-Table
        /// </summary>
        private void mInsertRecord(ClientInfo oClientInfo, int lOpenItemSubID, int lTaxKey, decimal cPaymentAmount, decimal cTaxAmout)
        {
            // Each row gets its own new record ID; amounts are written invariantly formatted via
            // Str.
            string sSQL = "INSERT INTO tdOpenItemsDebtPaymentTax(PaymentID,OpenItemSubID,TaxKey,PaymentAmount,TaxAmount) " +
                   "VALUES(" + RecordID.glGetNextRecordID(oClientInfo, "tdOpenItemsDebtPaymentTax").ToString() + ", " +
                   lOpenItemSubID.ToString() + ", " + lTaxKey.ToString() + ", " +
                    DataTypeFunctions.Str(cPaymentAmount) + ", " +
                    DataTypeFunctions.Str(cTaxAmout) + ") ";

            DataMethods2.glDBExecute(oClientInfo, sSQL);

            return;
        }
        #endregion
    }
}
