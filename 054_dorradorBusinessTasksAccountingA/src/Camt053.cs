/*
 * Reads one bank statement from a camt.053 XML stream and offers it through IDocument. A
 * CamtStatement deserializes the stream with the XmlSerializer it is given into the Camt05300102
 * classes and keeps only the first Stmt, or an empty one when there is none. Its header properties
 * (account, names, numbers, date, balances) read straight from that Stmt and the group header.
 * ParameterList walks each entry and its transaction details lazily and yields one DynamicObject
 * per transaction with the booking columns. The per-version classes only pass the stream and
 * serializer on, and the 04 and 08 Document subclasses give the serializer a distinct root type
 * for each version.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Serialization;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Accounting.AccountingImport
{
    /// <summary>
    /// One bank statement (camt.053 Stmt) as the import reads it: the house bank account, the
    /// statement's names, date, sequence number and balances, one DynamicObject per booking with the
    /// columns of tdBankAccountImportRecords.
    /// </summary>
    public interface IDocument
    {
        Account BankAccount { get; }
        string Identification { get; }
        string StatementName { get; }
        decimal? DocumentNumber { get; }
        string MsgId { get; }
        DateTime StatementDate { get; }
        decimal? ElectronicSequenceNumber { get; }
        decimal? ClosingBooked { get; }
        decimal? PreviouslyClosedBooked { get; }
        IEnumerable<DynamicObject> ParameterList(ClientInfo oClientInfo);
    }

    /// <summary>A bank account by IBAN, or by account number and bank number.</summary>
    public class Account
    {
        public string sIBAN, sAccountNumber, sBankNumber;
        /// <summary>
        /// The IBAN wins when present; otherwise the text is the bank number, a space, then the
        /// account number, e.g. bank "100" and account "42" give "100 42".
        /// </summary>
        public override string ToString() => string.IsNullOrEmpty(sIBAN) ? sBankNumber + " " + sAccountNumber : sIBAN;
    }

    /// <summary>
    /// The statement of a camt.053 document; versions .02, .04 and .08 share the elements read here
    /// (.08 names a party under Pty).
    /// </summary>
    public abstract class CamtStatement : IDocument
    {
        /// <summary>
        /// The whole document is kept because MsgId sits in the group header, outside the Stmt.
        /// </summary>
        readonly Camt05300102.Document moDocument;
        readonly Camt05300102.Stmt moStmt;

        protected CamtStatement(Stream oStream, XmlSerializer oSerializer)
        {
            moDocument = (Camt05300102.Document)oSerializer.Deserialize(oStream);
            // A file with several Stmt elements is read only for its first. A missing one is
            // replaced by an empty Stmt, so the properties return null instead of throwing.
            moStmt = moDocument.BkToCstmrStmt?.Stmt?.FirstOrDefault() ?? new Camt05300102.Stmt();
        }

        /// <summary>
        /// A new Account is built on every access, from the IBAN, the other account id and the
        /// clearing system member id of the servicing bank.
        /// </summary>
        public Account BankAccount => new Account
        {
            sIBAN = moStmt.Acct?.Id?.IBAN, sAccountNumber = moStmt.Acct?.Id?.Othr?.Id,
            sBankNumber = moStmt.Acct?.Svcr?.FinInstnId?.ClrSysMmbId?.MmbId
        };
        public string Identification => moStmt.Id;
        public string StatementName => moStmt.AddtlStmtInf;
        public decimal? DocumentNumber => moStmt.LglSeqNb;
        public string MsgId => moDocument.BkToCstmrStmt?.GrpHdr?.MsgId;
        public DateTime StatementDate => BankRecords.mdtGetDate(moStmt.CreDtTm);
        public decimal? ElectronicSequenceNumber => moStmt.ElctrncSeqNb;
        /// <summary>
        /// CLBD selects the closing booked balance and PRCD the previously closed booked one;
        /// either is null when the statement has no balance of that code.
        /// </summary>
        public decimal? ClosingBooked => mcBalance("CLBD");
        public decimal? PreviouslyClosedBooked => mcBalance("PRCD");

        decimal? mcBalance(string sType)
        {
            // Takes the first balance whose type code matches.
            var oBal = moStmt.Bal?.FirstOrDefault(o => o.Tp?.CdOrPrtry?.Cd == sType);
            if (oBal == null) return null;
            // A debit balance is made negative, e.g. Amt 250.00 with DBIT gives -250.00.
            return oBal.CdtDbtInd == "DBIT" ? -oBal.Amt.Value : oBal.Amt.Value;
        }

        /// <summary>
        /// One record a transaction (an entry without details counts as one): a credit (CRDT) is an
        /// incoming payment with a positive ValuePayed, a debit a negative one with the flag "-".
        /// The other party is the debtor of an incoming and the creditor of an outgoing payment.
        /// </summary>
        public IEnumerable<DynamicObject> ParameterList(ClientInfo oClientInfo)
        {
            // A statement without entries yields no records.
            foreach (var oNtry in moStmt.Ntry ?? new Camt05300102.Ntry[0])
            {
                bool bDebit = oNtry.CdtDbtInd == "DBIT";
                // Transaction details of all NtryDtls blocks of the entry are flattened into one
                // array.
                var aoTx = oNtry.NtryDtls?.SelectMany(o => o.TxDtls ?? new Camt05300102.TxDtls[0]).ToArray();
                // An entry without details gets one empty TxDtls, so it still yields one line,
                // with the party, account, reference and text fields left empty.
                if (aoTx == null || aoTx.Length == 0) aoTx = new[] { new Camt05300102.TxDtls() };
                foreach (var oTx in aoTx)
                {
                    // With a single transaction, or one without its own amount, the entry amount
                    // is used; otherwise the transaction's. E.g. an entry of 300 with transactions
                    // of 100 and 200 yields 100 and 200, but if the second has no Amt it yields
                    // 300.
                    decimal cAmount = (aoTx.Length == 1 || oTx.Amt == null ? oNtry.Amt : oTx.Amt).Value;
                    // For a debit the other party is the creditor, for a credit the debtor; the
                    // account and agent at the next lines follow the same choice.
                    var oParty = bDebit ? oTx.RltdPties?.Cdtr : oTx.RltdPties?.Dbtr;
                    var oAcct = bDebit ? oTx.RltdPties?.CdtrAcct : oTx.RltdPties?.DbtrAcct;
                    var oAgt = bDebit ? oTx.RltdAgts?.CdtrAgt : oTx.RltdAgts?.DbtrAgt;
                    var oLine = new DynamicObject();
                    // The plain date is preferred and the date-time is the fallback, for the
                    // booking date as for the value date.
                    oLine.set_Prop("BookingDate", BankRecords.mdtGetDate(oNtry.BookgDt?.Dt ?? oNtry.BookgDt?.DtTm));
                    oLine.set_Prop("ValutaDate", BankRecords.mdtGetDate(oNtry.ValDt?.Dt ?? oNtry.ValDt?.DtTm));
                    // The amount is stored signed, and the flag beside it repeats the sign as "-"
                    // or "+".
                    oLine.set_Prop("ValuePayed", bDebit ? -cAmount : cAmount);
                    oLine.set_Prop("CreditDebitFlag", bDebit ? "-" : "+");
                    oLine.set_Prop("CurrUnit", oNtry.Amt?.Ccy);
                    // Version .08 nests the name under Pty, so that is the fallback when Nm is
                    // empty directly on the party.
                    oLine.set_Prop("FromName1", oParty?.Nm ?? oParty?.Pty?.Nm);
                    oLine.set_Prop("FromBankIBAN", oAcct?.Id?.IBAN);
                    oLine.set_Prop("FromBankAccountNumber", oAcct?.Id?.Othr?.Id);
                    // BIC is the element of the older versions and BICFI that of the newer ones,
                    // whichever the file holds.
                    oLine.set_Prop("FromBankNumber", oAgt?.FinInstnId?.BIC ?? oAgt?.FinInstnId?.BICFI);
                    oLine.set_Prop("PaymentRefInfo", oTx.Refs?.EndToEndId);
                    // All unstructured remittance lines are joined with single spaces; without
                    // any, RefText is an empty string.
                    oLine.set_Prop("RefText", string.Join(" ", oTx.RmtInf?.Ustrd ?? new string[0]));
                    // yield makes the list lazy, so every enumeration walks the statement again
                    // and builds new objects.
                    yield return oLine;
                }
            }
        }
    }

    public class Camt053_001_02 : CamtStatement { public Camt053_001_02(Stream oStream, XmlSerializer oSerializer) : base(oStream, oSerializer) { } }
    public class Camt053_001_04 : CamtStatement { public Camt053_001_04(Stream oStream, XmlSerializer oSerializer) : base(oStream, oSerializer) { } }
    public class Camt053_001_08 : CamtStatement { public Camt053_001_08(Stream oStream, XmlSerializer oSerializer) : base(oStream, oSerializer) { } }
}

/// <summary>
/// The elements of ISO 20022 camt.053 (BankToCustomerStatement) that the import reads; the XML
/// namespace of the version is given to the XmlSerializer.
/// </summary>
namespace dorrador.BusinessTasks.Accounting.AccountingImport.Camt05300102
{
    public class Document { public BkToCstmrStmt BkToCstmrStmt; }
    /// <summary>
    /// XmlElement on the arrays reads repeated elements in place, with no wrapping list element.
    /// </summary>
    public class BkToCstmrStmt { public GrpHdr GrpHdr; [XmlElement("Stmt")] public Stmt[] Stmt; }
    public class GrpHdr { public string MsgId; }
    public class Stmt
    {
        public string Id;
        public decimal? ElctrncSeqNb;
        public decimal? LglSeqNb;
        public string CreDtTm;
        public Acct Acct;
        [XmlElement("Bal")] public Bal[] Bal;
        [XmlElement("Ntry")] public Ntry[] Ntry;
        public string AddtlStmtInf;
    }
    public class Acct { public AcctId Id; public Agt Svcr; }
    public class AcctId { public string IBAN; public Othr Othr; }
    public class Othr { public string Id; }
    public class Agt { public FinInstnId FinInstnId; }
    public class FinInstnId { public string BIC, BICFI; public ClrSysMmbId ClrSysMmbId; }
    public class ClrSysMmbId { public string MmbId; }
    public class Bal { public BalTp Tp; public Amt Amt; public string CdtDbtInd; }
    public class BalTp { public CdOrPrtry CdOrPrtry; }
    public class CdOrPrtry { public string Cd; }
    /// <summary>
    /// The currency comes from the attribute and the amount from the element's text.
    /// </summary>
    public class Amt { [XmlAttribute] public string Ccy; [XmlText] public decimal Value; }
    /// <summary>
    /// Dt and DtTm are alternatives; the reader takes whichever is filled.
    /// </summary>
    public class DtNode { public string Dt, DtTm; }
    public class Ntry
    {
        public Amt Amt;
        public string CdtDbtInd;
        public DtNode BookgDt, ValDt;
        [XmlElement("NtryDtls")] public NtryDtls[] NtryDtls;
    }
    public class NtryDtls { [XmlElement("TxDtls")] public TxDtls[] TxDtls; }
    public class TxDtls
    {
        public Refs Refs;
        public Amt Amt;
        public RltdPties RltdPties;
        public RltdAgts RltdAgts;
        public RmtInf RmtInf;
    }
    public class Refs { public string EndToEndId; }
    public class RltdPties { public Party Dbtr, Cdtr; public Acct DbtrAcct, CdtrAcct; }
    public class Party { public string Nm; public Party Pty; }
    public class RltdAgts { public Agt DbtrAgt, CdtrAgt; }
    public class RmtInf { [XmlElement("Ustrd")] public string[] Ustrd; }
}

namespace dorrador.BusinessTasks.Accounting.AccountingImport.Camt05300104
{
    /// <summary>
    /// XmlRoot keeps the root element named Document, while XmlType gives this subclass a type name
    /// of its own apart from the base Document it extends.
    /// </summary>
    [XmlRoot("Document"), XmlType("Document04")] public class Document : Camt05300102.Document { }
}

namespace dorrador.BusinessTasks.Accounting.AccountingImport.Camt05300108
{
    [XmlRoot("Document"), XmlType("Document08")] public class Document : Camt05300102.Document { }
}
