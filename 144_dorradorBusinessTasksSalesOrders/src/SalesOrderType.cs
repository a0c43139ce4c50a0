using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Sales.Orders
{
    /// <summary>
    /// Auftragsart
    /// </summary>
    public class SalesOrderType
    {
        /// <summary>
        /// Auftragsart
        /// </summary>
        public int lOrderType;
        /// <summary>
        /// Datenbankfeld: TypeInitials
        /// Auftragsartkuerzel
        /// </summary>
        public string sTypeInitials;
        /// <summary>
        /// Datenbankfeld: TypeDesc
        /// Auftragsartbeschreibung
        /// </summary>
        public string sTypeDesc;
        /// <summary>
        /// Datenbankfeld: TypePrintDesc
        /// Auftragsartbeschreibung
        /// </summary>
        public string sTypePrintDesc;
        /// <summary>
        /// Datenbankfeld: NumberRange
        /// Nummernkreis
        /// </summary>
        public string sNumberRange;
        /// <summary>
        /// Datenbankfeld: StateInput
        /// Eingabestatus
        /// </summary>
        public int lStateInput;
        /// <summary>
        /// Datenbankfeld: StateOutput
        /// Ausgabestatus
        /// </summary>
        public int lStateOutput;
        /// <summary>
        /// Datenbankfeld: WarehouseStock
        /// Lagerbestand verändern
        /// </summary>
        public int lWarehouseStock;
        /// <summary>
        /// Datenbankfeld: Fincancials
        /// Finanzrelevant
        /// </summary>
        public int lFincancials;
        /// <summary>
        /// Datenbankfeld: RevenueStat
        /// Umsatzstatistik
        /// </summary>
        public int lRevenueStat;
        /// <summary>
        /// Datenbankfeld: InitialOrder
        /// Erteilen des Auftrags
        /// </summary>
        public bool bInitialOrder;
        /// <summary>
        /// Datenbankfeld: CreateInDialog
        /// Im Dialog anlegen
        /// </summary>
        public bool bCreateInDialog;
        /// <summary>
        /// Datenbankfeld: MenuPosition
        /// Menüposition
        /// </summary>
        public int lMenuPosition;
        /// <summary>
        /// Datenbankfeld: Validity
        /// Gültigkeit überwachen
        /// </summary>
        public bool bValidity;
        /// <summary>
        /// Datenbankfeld: ShowPrices
        /// Preise anzeigen
        /// </summary>
        public bool bShowPrices;
        /// <summary>
        /// Datenbankfeld: PlanningOperation
        /// Disposition PlanningOperation
        /// </summary>
        public int lPlanningOperation;
        /// <summary>
        /// Datenbankfeld: IsOffer
        /// Angebot
        /// </summary>
        public bool bIsOffer;
        /// <summary>
        /// Datenbankfeld: QuantityStat
        /// Mengenstatistik
        /// </summary>
        public int lQuantityStat;
        /// <summary>
        /// Datenbankfeld: IsBlanketOrder
        /// Rahmenauftrag
        /// </summary>
        public bool bIsBlanketOrder;
        /// <summary>
        /// Datenbankfeld: DirectPayment
        /// Sofortzahlung
        /// </summary>
        public bool bDirectPayment;
        /// <summary>
        /// Datenbankfeld: DirectPayment
        /// Sofortzahlung Zahlart
        /// </summary>
        public int lDirectPayment;
        /// <summary>
        /// Datenbankfeld: SetCompleted
        /// Position auf Komplett setzen
        /// </summary>
        public bool bSetCompleted;
        /// <summary>
        /// Datenbankfeld: ValuationPriceType
        /// Preise ueberschreiben
        /// </summary>
        public int lValuationPriceType;
        /// <summary>
        /// Datenbankfeld: ValuationPriceRefresh
        /// Bewertungspreise aktualisieren
        /// </summary>
        public bool bValuationPriceRefresh;
        /// <summary>
        /// Datenbankfeld: CurrRateRefresh
        /// Waehrungskurse aktualisieren
        /// </summary>
        public bool bCurrRateRefresh;
        /// <summary>
        /// Datenbankfeld: DefaultState
        /// Vorgabe ueber Projektzustand
        /// </summary>
        public int lDefaultState;
        /// <summary>
        /// Datenbankfeld: CloseProjectPerProjectState
        /// Projekt Schliessen per Projektzustand
        /// </summary>
        public bool bCloseProjectPerProjectState;

        /// <summary>
        /// Initialisiert ein Objekt vom Typ SalesOrderType anhand der Auftragsart aus der Datenbank
        /// </summary>
        /// <param name="oClientInfo"><see cref="ClientInfo"/></param>
        /// <param name="lOrderTypeIn">Auftragsart</param>
        /// <returns>true=ok false=Fehler</returns>
        public bool gbInit(ClientInfo oClientInfo, int lOrderTypeIn)
        {
            Recordset rs;
            // Reads through the record cache, so a type loaded once may not reflect later edits to
            // tdSalesOrderTypes until the cache is refreshed.
            rs = DataMethods.grsGetDBRecordsetCache(oClientInfo, "*", "tdSalesOrderTypes",
                                        "OrderType=" + lOrderTypeIn, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            // No row for this order type leaves every field at its previous value and returns
            // false; callers must check the result before using the object.
            if (rs.EOF)
                return false;
            this.lOrderType = rs.get_Fields("OrderType").lValue;
            this.sTypeInitials = rs.get_Fields("TypeInitials").sValue;
            this.sTypeDesc = rs.get_Fields("TypeDesc").sValue;
            // A NULL print description falls back to the plain description, so sTypePrintDesc is
            // never left unset for printing.
            if (!DataTypeFunctions.IsDBNull(rs.get_Fields("TypePrintDesc").Value))
                this.sTypePrintDesc = rs.get_Fields("TypePrintDesc").sValue;
            else
                this.sTypePrintDesc = this.sTypeDesc;
            this.sNumberRange = rs.get_Fields("NumberRange").sValue;
            this.lStateInput = rs.get_Fields("StateInput").lValue;
            this.lStateOutput = rs.get_Fields("StateOutput").lValue;
            this.lWarehouseStock = rs.get_Fields("WarehouseStock").lValue;
            this.lFincancials = rs.get_Fields("Fincancials").lValue;
            this.lRevenueStat = rs.get_Fields("RevenueStat").lValue;
            this.bInitialOrder = rs.get_Fields("InitialOrder").bValue;
            this.bCreateInDialog = rs.get_Fields("CreateInDialog").bValue;
            this.lMenuPosition = rs.get_Fields("MenuPosition").lValue;
            this.bValidity = rs.get_Fields("Validity").bValue;
            this.bShowPrices = rs.get_Fields("ShowPrices").bValue;
            this.lPlanningOperation = rs.get_Fields("PlanningOperation").lValue;
            this.bIsOffer = rs.get_Fields("IsOffer").bValue;
            this.lQuantityStat = rs.get_Fields("QuantityStat").lValue;
            this.bIsBlanketOrder = rs.get_Fields("IsBlanketOrder").bValue;
            this.bDirectPayment = rs.get_Fields("DirectPayment").bValue;
            // The same DirectPayment column is read twice: as a flag in bDirectPayment and as a
            // number in lDirectPayment, so both follow one stored value.
            this.lDirectPayment = rs.get_Fields("DirectPayment").lValue;
            this.bSetCompleted = rs.get_Fields("SetCompleted").bValue;
            this.lValuationPriceType = rs.get_Fields("ValuationPriceType").lValue;
            this.bValuationPriceRefresh = rs.get_Fields("ValuationPriceRefresh").bValue;
            this.bCurrRateRefresh = rs.get_Fields("CurrRateRefresh").bValue;
            this.lDefaultState = rs.get_Fields("DefaultState").lValue;
            // This field is read through the indexer rather than Fields(), which is expected to
            // yield the same field value.
            this.bCloseProjectPerProjectState = rs["CloseProjectPerProjectState"].bValue;
            // The recordset is closed only on the success path; the early return above leaves it
            // as the cache call handed it over.
            rs.Close();
            return true;
        }

        /// <summary>
        /// Ermittelt den Auftragszustand eines Kunden zu einer Auftragsart
        /// berücksichtigt auch indirekte Kundenbeziehungen
        /// </summary>
        /// <param name="oClientInfo"><see cref="ClientInfo"/></param>
        /// <param name="lCustomerID">Kundennummer</param>
        /// <param name="lOrderType">Auftragsart</param>
        /// <returns>lOrderState</returns>
        public static int glCustomerOrderState( ClientInfo oClientInfo,
                                                int lCustomerID,
                                                int lOrderType)
        {
            int lOrderState;

            // The join picks the customer's state row by how that row is keyed. A row with neither
            // InvoiceTo nor CentralTransactor set must belong to the customer itself. A row
            // flagged InvoiceTo must belong to the customer's invoice recipient, or to the
            // customer when none is set. A row flagged CentralTransactor must belong to the
            // central partner's customer, or to the customer when no partner is linked. A row with
            // both flags must match both, so it is found only when the invoice recipient and the
            // partner's customer are the same ID.
            lOrderState = DataMethods.glGetDBValue(oClientInfo, "csos.OrderState",
                                                    "tdCustomerSalesOrderStates csos " + StringFunctions.vbCrLf() +
                                                    "INNER JOIN tdCustomers c " + StringFunctions.vbCrLf() +
                                                    "   LEFT JOIN tdCentralTransactors ct ON c.CentralTransactor=ct.TransactorID " + StringFunctions.vbCrLf() +
                                                    "   ON " + StringFunctions.vbCrLf() +
	                                                "	( ISNULL(csos.InvoiceTo,0)=0  AND ISNULL(csos.CentralTransactor,0)=0  AND csos.CustomerID=c.CustomerID ) OR " + StringFunctions.vbCrLf() +
	                                                "	( ISNULL(csos.InvoiceTo,0)<>0 AND ISNULL(csos.CentralTransactor,0)=0  AND csos.CustomerID=ISNULL(c.InvoiceTo,c.CustomerID) ) OR " + StringFunctions.vbCrLf() +
	                                                "	( ISNULL(csos.InvoiceTo,0)=0  AND ISNULL(csos.CentralTransactor,0)<>0 AND csos.CustomerID=ISNULL(ct.TransactorCustomerID,c.CustomerID) ) OR " + StringFunctions.vbCrLf() +
	                                                "	( ISNULL(csos.InvoiceTo,0)<>0 AND ISNULL(csos.CentralTransactor,0)<>0 AND csos.CustomerID=ISNULL(c.InvoiceTo,c.CustomerID) AND csos.CustomerID=ISNULL(ct.TransactorCustomerID,c.CustomerID) ) " + StringFunctions.vbCrLf(),
                                                    "c.CustomerID=" + lCustomerID + " AND csos.OrderType=" + lOrderType,
                                                    0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            return lOrderState;
        }

        /// <summary>
        /// Bits of StateOutput (sign aside): 1 order, 2 delivery note, 4 invoice
        /// </summary>
        public enum enumOrderStateOutput
        {
            FreeOrder = 1,
            Delivery = 2,
            Deliverynotes = 2,
            Invoice = 4
        }

        /// <summary>
        /// Fincancials: 0 none, above 0 open items; -3 old orders settled by a -4 change order
        /// </summary>
        public enum enFinancials
        {
            noFinancials = 0,
            InvoicePayment = 1,
            Credit = 2,
            AltauftragAbrechnung = -4
        }

        /// <summary>
        /// tdTransferAccounting.ItemType of an item handed to accounting
        /// </summary>
        public enum enLogSource
        {
            SalesOrder = 1
        }
    } // public class SalesOrderType
} // namespace dorrador.BusinessTasks.Sales.Orders
