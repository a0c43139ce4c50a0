using System;

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.OpenItems.Accounting
{
    /// <summary>
    /// Darstellung eines Offenen Posten-Dokuments
    /// </summary>
    public class OpenItem
    {
        /// <summary>
        /// Eindeutige Beleg-Nummer des Offenen Posten-Dokuments
        /// </summary>
        public string sOpenItemNr;

        /// <summary>
        /// EIndeutige ID des Buchungssatzes in der Haupt-Buchungstabelle
        /// </summary>
        public int lBookingID;

        /// <summary>
        /// Tatsächliches Buchungsdatum des Offenen Posten Dokuments
        /// </summary>
        public DateTime dtBookingDate;

        /// <summary>
        /// Buchungsstelle des Offenen Posten-Dokuments
        /// </summary>
        public int lDivisionNr;

        /// <summary>
        /// Berichtszeitraum zu dem das Dokument verbucht wurde.
        /// Format: YYYYMM
        /// </summary>
        public int lPeriod;

        /// <summary>
        /// ID des Personenkontos, welches mit diesem Dokument bebucht wurde.
        /// (ID aus der Tabelle der Personenkonten)
        /// </summary>
        public int lAccountID;

        /// <summary>
        /// Datum für den Beginn der Zahlungsfrist
        /// </summary>
        public DateTime dtInitialDate;

        /// <summary>
        /// ID der Anschrift des Personenkontos
        /// </summary>
        public int lAddressID;

        /// <summary>
        /// Dokumentennummer aus dem ingestellten Erstbeleg
        /// </summary>
        public string sDocumentNr;

        /// <summary>
        /// Datum des offenen Postens bzw. Dokuments
        /// </summary>
        public DateTime dtDocumentDate;

        /// <summary>
        /// Datum des Fälligkeit
        /// </summary>
        public DateTime dtDueDate;

        /// <summary>
        /// Frist 1 für den Abzug eines Skontobetrags bis zu einem bestimmten Datum
        /// </summary>
        public DateTime dtDueDateCashDiscount1;

        /// <summary>
        /// Frist 2 für den Abzug eines Skontobetrags bis zu einem bestimmten Datum
        /// </summary>
        public DateTime dtDueDateCashDiscount2;

        /// <summary>
        /// ID des Zahlungsbedingung aus der Tabelle der Zahlungsbedingungen
        /// </summary>
        public int lPaymentCondition;

        /// <summary>
        /// ID der Zahlungsart aus der Tabelle der Zahlungsarten
        /// </summary>
        public string sCollectionType;

        /// <summary>
        /// Regelzahlungsziel in Tagen
        /// </summary>
        public int lPaymentTarget;

        /// <summary>
        /// Zahlungsfrist 1 für den Skontoabzug
        /// </summary>
        public int lCashDiscountDuration1;

        /// <summary>
        /// Zahlungsfrist 2 für den Skontoabzug
        /// </summary>
        public int lCashDiscountDuration2;

        /// <summary>
        /// Prozentsatz für den Skontoabzug mit Frist 1
        /// </summary>
        public decimal cCashDiscountPercentage1;

        /// <summary>
        /// Prozentsatz für den Skontoabzug mit Frist 2
        /// </summary>
        public decimal cCashDiscountPercentage2;

        /// <summary>
        /// ID des Außendienstmitarbeiters/Sachbearbeiters bzw. Beziehers/Lieferanten / Provisionsempfängers
        /// (ID des Personenkontos vom Typ Außendienstmitarbeiter/Sachbearbeiter in der Tabelle Bezieher/Lieferanten)
        /// </summary>
        public int lRepresentativeID;

        /// <summary>
        /// Währungseinheit
        /// </summary>
        public string sCurrUnit;

        /// <summary>
        /// Währungskurs
        /// </summary>
        public double dCurrRate;

        /// <summary>
        /// Bruttorechnungsbetrag in Belegwährung
        /// </summary>
        public decimal cInvoice;

        /// <summary>
        /// Bruttorechnungsbetrag in interner Währung
        /// </summary>
        public decimal cInvoiceInternal;

        /// <summary>
        /// Zu zahlender Betrag in Belegwährung
        /// </summary>
        public decimal cDebt;

        /// <summary>
        /// Zu zahlender Betrag in interner Währung
        /// </summary>
        public decimal cDebtInternal;

        /// <summary>
        /// Guthaben in Belegwährung
        /// </summary>
        public decimal cCred;

        /// <summary>
        /// Guthaben in interner Währung
        /// </summary>
        public decimal cCredInternal;

        /// <summary>
        /// Skontierfähiger Betrag
        /// </summary>
        public decimal cSumInvoicedCashDiscountable;

        /// <summary>
        /// Merker, ob der verbuchte Erstbeleg zumindest eine Position enthält mit Skontierfähigkeitskennzeichen
        /// für den Skontoabzug aktiv
        /// </summary>
        public int lHasSumCashDiscountable;

        /// <summary>
        /// Kommentar zum Offenen Posten-Dokument
        /// </summary>
        public string sMemo;

        /// <summary>
        /// Kreditkartenbezeichnung
        /// </summary>
        public string sCreditCard;

        /// <summary>
        /// Kreditkartennummer
        /// </summary>
        public string sCreditCardNumber;

        /// <summary>
        /// Gültigkeit der Kreditkarte
        /// </summary>
        public int lCreditCardValidTo;

        /// <summary>
        /// Kreditkartenprüfschlüssel
        /// </summary>
        public string sCreditCardPermission;

        /// <summary>
        /// Inhabernamen
        /// </summary>
        public string sCreditCardHolder;

        /// <summary>
        /// Kreditkartensicherheitsnummer
        /// </summary>
        public string sCreditCardCheckNumber;

        /// <summary>
        /// Steuerschlüssel für die Steuern, welche auf 
        /// diese Zahlung anfallen und
        /// für das Personenkonto als Konterbuch erfasst werden sollen.
        /// -1 = Reverse Charge
        /// 0 = Keine Steuern
        /// >0 = Gültiger Steuerschlüssel
        /// </summary>
        public int lTaxKey;

        /// <summary>
        /// Hinweis, wo eine Buchung herkommt. Damit es sich einfach aus der Buchung wiederfinden kann.
        /// </summary>
        public int lBookingSource;

        /// <summary>
        /// Key of the bank data attached to this open item; zero or unset means no bank data is
        /// linked.
        /// </summary>
        public int lOPBankDataID;

        /// <summary>
        /// Referenz für zB Überweisungen
        /// </summary>
        public string sReferenceText;

        /// <summary>
        /// OpenItem ID
        /// </summary>
        public int lOpenItemID;
    }
}
