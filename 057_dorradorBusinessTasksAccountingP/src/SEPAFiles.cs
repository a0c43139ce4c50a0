/*
 * Builds SEPA XML files for credit transfers (SEPAPayments, pain.001) and direct debits
 * (SEPAAdvices, pain.008) on a shared SEPAFile base. A caller creates a builder with a version and
 * sets the sender, and for debits also the creditor ID and advice type. The schema and send date
 * can be set as well. Each payment or advice is then added, after which isValid and getErrorText
 * report problems and getSEPAContent returns the XML. Each add checks name, IBAN, BIC and amount
 * and appends German error lines to one shared buffer. Only items that pass are stored and counted
 * in mlCount and mcSum, which feed the group and payment information headers. SEPATools supplies
 * the checks and reduces texts to the SEPA character set.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using dorrador.Sys.Data;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Accounting.PaymentSEPA
{
    /// <summary>
    /// IBAN/BIC checks, the sender name and the remittance length for the SEPA files.
    /// </summary>
    public static class SEPATools
    {
        /// <summary>ISO 13616 check digits (mod 97 = 1).</summary>
        public static bool gbCheckIBAN(string sIBAN)
        {
            // Spaces are removed and the text is upper-cased; null becomes "" and then fails the
            // pattern.
            string s = (sIBAN ?? "").Replace(" ", "").ToUpperInvariant();
            // The pattern is two letters, two digits and 11 to 30 letters or digits, so 15 to 34
            // characters in all.
            if (!Regex.IsMatch(s, "^[A-Z]{2}[0-9]{2}[A-Z0-9]{11,30}$"))
                return false;
            int lRest = 0;
            // The country code and check digits move to the end before the remainder is taken.
            foreach (char c in s.Substring(4) + s.Substring(0, 4))
            {
                // Letters become two-digit numbers, A as 10 up to Z as 35.
                string sDigits = char.IsDigit(c) ? c.ToString() : (c - 'A' + 10).ToString();
                foreach (char d in sDigits)
                    lRest = (lRest * 10 + (d - '0')) % 97;
            }
            return lRest == 1;
        }

        /// <summary>ISO 9362: bank, country, location (8 characters), optional branch (3).</summary>
        public static bool gbCheckBIC(string sBIC)
        {
            // Accepts 8 or 11 characters after trimming and upper-casing: six letters, two letters
            // or digits, and an optional three-character branch.
            return Regex.IsMatch((sBIC ?? "").Trim().ToUpperInvariant(), "^[A-Z]{6}[A-Z0-9]{2}([A-Z0-9]{3})?$");
        }

        /// <summary>Sender of the file: SEPA.SenderName of the division, else the bank account's name.</summary>
        public static string getSenderName(ClientInfo oClientInfo, int lBankAccountID)
        {
            // Read per division, with an empty default so that the bank account name is the
            // fallback.
            string sName = GeneralProperties.gsGetGeneralProperty(oClientInfo, "SEPA.SenderName", "", oClientInfo.oClientProperties.lDivisionNr);
            if (string.IsNullOrEmpty(sName))
                sName = DataMethods.gsGetDBValue(oClientInfo, "BankAccountName", "tdBankAccounts", "BankAccountID=" + lBankAccountID);
            return sName;
        }

        /// <summary>Unstructured remittance information holds at most 140 characters.</summary>
        public static int getPaymentDescLength(ClientInfo oClientInfo)
        {
            return 140;
        }

        /// <summary>Reduces a text to the SEPA character set (umlauts written out) and cuts it.</summary>
        internal static string gsSEPAText(string sText, int lMaxLen)
        {
            // Umlauts and ß are spelled out before the filter below, so they are not turned into
            // spaces, and & becomes +.
            string s = (sText ?? "").Replace("ä", "ae").Replace("ö", "oe").Replace("ü", "ue").Replace("Ä", "Ae")
                .Replace("Ö", "Oe").Replace("Ü", "Ue").Replace("ß", "ss").Replace("&", "+");
            // Every other character becomes a space and the ends are trimmed, e.g. "Müller & Co.!"
            // gives "Mueller + Co.".
            s = Regex.Replace(s, @"[^A-Za-z0-9/\-?:().,'+ ]", " ").Trim();
            // The cut comes after the cleaning, so the result never exceeds lMaxLen.
            return s.Length > lMaxLen ? s.Substring(0, lMaxLen) : s;
        }
    }

    /// <summary>
    /// Common part of the SEPA builders: sender, versions and header, checks, group header.
    /// Versions: 1 and 2 the German pain.xxx.002/003 schemas, 3 (default) pain.001.001.03 and
    /// pain.008.001.02, 5 (Konfipay) pain.001.001.09 and pain.008.001.08.
    /// </summary>
    public abstract class SEPAFile
    {
        protected readonly ClientInfo moClientInfo;
        /// <summary>
        /// These fields stay empty until setPaymentSender or setAdviceSender fills them.
        /// </summary>
        protected string msSenderName = "", msSenderIBAN = "", msSenderBIC = "";
        protected string msNamespace;
        protected DateTime mdtSendDate = DateTime.Today;
        protected readonly string msMessageID;
        protected readonly StringBuilder msbErrors = new StringBuilder();
        protected int mlCount;
        protected decimal mcSum;

        public int SEPAVersion { get; private set; }

        protected SEPAFile(ClientInfo oClientInfo, int lVersion, string[] asSchemas)
        {
            moClientInfo = oClientInfo;
            // Version 0 means the default 3.
            SEPAVersion = lVersion == 0 ? 3 : lVersion;
            // Maps the version to a schema index: 1 to 0, 2 to 1, 3 or 4 to 2, and 5 or more to 3,
            // while any other value below 1 falls to 0. E.g. version 4 gives Min(4,3) = 3, so
            // index 2.
            int lIndex = SEPAVersion >= 5 ? 3 : Math.Max(1, Math.Min(SEPAVersion, 3)) - 1;
            // asSchemas must hold four entries in the order of these indices.
            msNamespace = "urn:iso:std:iso:20022:tech:xsd:" + asSchemas[lIndex];
            // "MSG", 17 timestamp digits and 12 hex characters make a 32-character ID, used for
            // the group and the payment blocks.
            msMessageID = "MSG" + DateTime.Now.ToString("yyyyMMddHHmmssfff") + Guid.NewGuid().ToString("N").Substring(0, 12);
        }

        /// <summary>The bank's schema, e.g. "pain.001.001.03" or a full urn.</summary>
        public void setSEPAHeader(string sXSD)
        {
            // Directory and extension are stripped, e.g. "C:\x\pain.008.001.02.xsd" gives
            // "pain.008.001.02", which is then prefixed unless it already starts with "urn:".
            string s = Path.GetFileNameWithoutExtension(sXSD.Trim());
            msNamespace = s.StartsWith("urn:") ? s : "urn:iso:std:iso:20022:tech:xsd:" + s;
        }

        public void setSendDate(DateTime dtDate)
        {
            mdtSendDate = dtDate;
        }

        /// <summary>
        /// Sender errors count as well, though they do not stop getSEPAContent from producing a
        /// document.
        /// </summary>
        public bool isValid() { return msbErrors.Length == 0; }
        public string getErrorText() { return msbErrors.ToString(); }
        public int getExchangeCount() { return mlCount; }
        /// <summary>The sum in cents, as the cover slips read it (e.g. "123456" for 1234.56 EUR).</summary>
        public string getSumAmounts() { return Math.Round(mcSum * 100).ToString("0", CultureInfo.InvariantCulture); }
        /// <summary>
        /// The control sum uses two decimals in invariant culture, e.g. 1234.5 gives "1234.50".
        /// </summary>
        protected string msCtrlSum() { return mcSum.ToString("0.00", CultureInfo.InvariantCulture); }
        public string getMessageID() { return msMessageID; }

        protected bool mbCheckAccount(string sWhat, string sName, string sIBAN, string sBIC)
        {
            bool bOK = true;
            // The name is judged after SEPA reduction, so one made only of disallowed characters
            // counts as missing.
            if (SEPATools.gsSEPAText(sName, 70).Length == 0)
            {
                msbErrors.AppendLine(sWhat + ": Name fehlt.");
                bOK = false;
            }
            if (!SEPATools.gbCheckIBAN(sIBAN))
            {
                msbErrors.AppendLine(sWhat + ": IBAN ungültig (" + sIBAN + ").");
                bOK = false;
            }
            // The BIC is optional; only a given one is checked.
            if (!string.IsNullOrEmpty(sBIC) && !SEPATools.gbCheckBIC(sBIC))
            {
                msbErrors.AppendLine(sWhat + ": BIC ungültig (" + sBIC + ").");
                bOK = false;
            }
            return bOK;
        }

        protected bool mbCheckAmount(string sWhat, decimal cAmount)
        {
            // Allowed amounts are above 0 and at most 999999999.99.
            if (cAmount > 0 && cAmount <= 999999999.99M)
                return true;
            msbErrors.AppendLine(sWhat + ": Betrag ungültig (" + cAmount.ToString(CultureInfo.InvariantCulture) + ").");
            return false;
        }

        protected static string msRemittance(string[] asDescs)
        {
            var sb = new StringBuilder();
            foreach (string s in asDescs ?? new string[0])
                if (!string.IsNullOrEmpty(s))
                    sb.Append(sb.Length > 0 ? " " : "").Append(s);
            // Non-empty parts are joined with single spaces, then reduced and cut to 140
            // characters.
            return SEPATools.gsSEPAText(sb.ToString(), 140);
        }

        protected static string msEndToEnd(string sID)
        {
            string s = SEPATools.gsSEPAText(sID, 35);
            // An ID that is empty after reduction is written as NOTPROVIDED.
            return s.Length == 0 ? "NOTPROVIDED" : s;
        }

        /// <summary>
        /// Versions 5 and up use the newer element forms: BICFI instead of BIC, and ReqdExctnDt
        /// with a Dt child.
        /// </summary>
        protected bool mbNewSchema { get { return SEPAVersion >= 5; } }

        protected void mWriteAgent(XmlWriter w, string sElement, string sBIC)
        {
            w.WriteStartElement(sElement);
            w.WriteStartElement("FinInstnId");
            // Without a BIC the agent is written as Othr/Id NOTPROVIDED.
            if (string.IsNullOrEmpty(sBIC))
            {
                w.WriteStartElement("Othr");
                w.WriteElementString("Id", "NOTPROVIDED");
                w.WriteEndElement();
            }
            else
                w.WriteElementString(mbNewSchema ? "BICFI" : "BIC", sBIC.Trim().ToUpperInvariant());
            w.WriteEndElement();
            w.WriteEndElement();
        }

        protected static void mWriteAccount(XmlWriter w, string sElement, string sIBAN)
        {
            w.WriteStartElement(sElement);
            w.WriteStartElement("Id");
            // The IBAN is written without spaces and in upper case.
            w.WriteElementString("IBAN", sIBAN.Replace(" ", "").ToUpperInvariant());
            w.WriteEndElement();
            w.WriteEndElement();
        }

        protected static void mWriteName(XmlWriter w, string sElement, string sName)
        {
            w.WriteStartElement(sElement);
            w.WriteElementString("Nm", SEPATools.gsSEPAText(sName, 70));
            w.WriteEndElement();
        }

        protected static void mWriteAmount(XmlWriter w, string sElement, decimal cAmount)
        {
            w.WriteStartElement(sElement);
            // The currency is always EUR.
            w.WriteAttributeString("Ccy", "EUR");
            w.WriteString(cAmount.ToString("0.00", CultureInfo.InvariantCulture));
            w.WriteEndElement();
        }

        protected void mWriteGroupHeader(XmlWriter w)
        {
            w.WriteStartElement("GrpHdr");
            w.WriteElementString("MsgId", msMessageID);
            // The creation time is the current local time, apart from the execution or collection
            // date set by setSendDate.
            w.WriteElementString("CreDtTm", DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture));
            // Count and sum cover the whole file, that is, every block together.
            w.WriteElementString("NbOfTxs", mlCount.ToString());
            w.WriteElementString("CtrlSum", msCtrlSum());
            mWriteName(w, "InitgPty", msSenderName);
            w.WriteEndElement();
        }

        protected void mWriteDate(XmlWriter w, string sElement)
        {
            string sDate = mdtSendDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
            // Only the execution date of the newer schema gets a Dt child; the collection date
            // stays a plain element.
            if (mbNewSchema && sElement == "ReqdExctnDt")
            {
                w.WriteStartElement(sElement);
                w.WriteElementString("Dt", sDate);
                w.WriteEndElement();
            }
            else
                w.WriteElementString(sElement, sDate);
        }

        /// <summary>The document, UTF-8 without byte order mark; empty while nothing is to pay.</summary>
        public string getSEPAContent()
        {
            // With no accepted item the result is an empty string, not an empty document.
            if (mlCount == 0)
                return "";
            // The encoding in the settings governs the bytes, since the writer goes to a stream;
            // UTF8Encoding(false) leaves out the byte order mark.
            var oSettings = new XmlWriterSettings { Encoding = new UTF8Encoding(false), Indent = true };
            using (var oStream = new MemoryStream())
            {
                // Disposing the writer flushes it, which must happen before the stream's bytes are
                // read below.
                using (XmlWriter w = XmlWriter.Create(oStream, oSettings))
                {
                    w.WriteStartDocument();
                    w.WriteStartElement("Document", msNamespace);
                    mWriteBody(w);
                    w.WriteEndElement();
                    w.WriteEndDocument();
                }
                return new UTF8Encoding(false).GetString(oStream.ToArray());
            }
        }

        protected abstract void mWriteBody(XmlWriter w);
    }

    /// <summary>SEPA credit transfer (pain.001): one payment information block for all payments.</summary>
    public class SEPAPayments : SEPAFile
    {
        private class Payment
        {
            public string sName, sIBAN, sBIC, sDesc, sEndToEnd;
            public decimal cAmount;
        }

        private readonly List<Payment> moPayments = new List<Payment>();

        public SEPAPayments(ClientInfo oClientInfo, int lVersion)
            : base(oClientInfo, lVersion, new[] { "pain.001.002.02", "pain.001.002.03", "pain.001.001.03", "pain.001.001.09" })
        {
        }

        public void setPaymentSender(string sName, string sIBAN, string sBIC)
        {
            msSenderName = sName ?? "";
            msSenderIBAN = sIBAN ?? "";
            msSenderBIC = sBIC ?? "";
            // Sender errors are recorded, but the values are kept all the same.
            mbCheckAccount("Absender", msSenderName, msSenderIBAN, msSenderBIC);
        }

        public void addPayment(string sName, string sIBAN, string sBIC, string[] asDescs, decimal cAmount, string sOpenItemNr)
        {
            bool bOK = mbCheckAccount("Empfänger", sName, sIBAN, sBIC);
            // The amount is checked even when the account failed, so all errors of one payment are
            // reported together.
            bOK = mbCheckAmount("Empfänger " + sName, cAmount) && bOK;
            if (!bOK)
                return;
            // Rejected payments are neither stored nor counted in mlCount or mcSum.
            moPayments.Add(new Payment { sName = sName, sIBAN = sIBAN, sBIC = sBIC, sDesc = msRemittance(asDescs), sEndToEnd = msEndToEnd(sOpenItemNr), cAmount = cAmount });
            mlCount++;
            mcSum += cAmount;
        }

        protected override void mWriteBody(XmlWriter w)
        {
            w.WriteStartElement("CstmrCdtTrfInitn");
            mWriteGroupHeader(w);
            // One block holds every payment, so its NbOfTxs and CtrlSum equal those of the group
            // header.
            w.WriteStartElement("PmtInf");
            w.WriteElementString("PmtInfId", msMessageID);
            w.WriteElementString("PmtMtd", "TRF");
            w.WriteElementString("BtchBookg", "true");
            w.WriteElementString("NbOfTxs", mlCount.ToString());
            w.WriteElementString("CtrlSum", msCtrlSum());
            w.WriteStartElement("PmtTpInf");
            w.WriteStartElement("SvcLvl");
            w.WriteElementString("Cd", "SEPA");
            w.WriteEndElement();
            w.WriteEndElement();
            mWriteDate(w, "ReqdExctnDt");
            mWriteName(w, "Dbtr", msSenderName);
            mWriteAccount(w, "DbtrAcct", msSenderIBAN);
            mWriteAgent(w, "DbtrAgt", msSenderBIC);
            w.WriteElementString("ChrgBr", "SLEV");
            foreach (Payment p in moPayments)
            {
                w.WriteStartElement("CdtTrfTxInf");
                w.WriteStartElement("PmtId");
                w.WriteElementString("EndToEndId", p.sEndToEnd);
                w.WriteEndElement();
                w.WriteStartElement("Amt");
                mWriteAmount(w, "InstdAmt", p.cAmount);
                w.WriteEndElement();
                // The creditor agent is written only when a BIC was given.
                if (!string.IsNullOrEmpty(p.sBIC))
                    mWriteAgent(w, "CdtrAgt", p.sBIC);
                mWriteName(w, "Cdtr", p.sName);
                mWriteAccount(w, "CdtrAcct", p.sIBAN);
                if (p.sDesc.Length > 0)
                {
                    w.WriteStartElement("RmtInf");
                    w.WriteElementString("Ustrd", p.sDesc);
                    w.WriteEndElement();
                }
                w.WriteEndElement();
            }
            w.WriteEndElement();
            w.WriteEndElement();
        }
    }

    /// <summary>
    /// SEPA direct debit (pain.008): one payment information block per sequence type
    /// (1 FRST, 2 RCUR, 3 FNAL, 4 OOFF); the advice type (CORE, B2B, COR1) holds for the file.
    /// </summary>
    public class SEPAAdvices : SEPAFile
    {
        private class Advice
        {
            public string sName, sIBAN, sBIC, sDesc, sEndToEnd, sMandate;
            public decimal cAmount;
            public DateTime dtMandate;
            public int lSequenceType;
        }

        /// <summary>
        /// Index 0 is empty so the sequence type number 1 to 4 indexes the code directly.
        /// </summary>
        private static readonly string[] masSequenceTypes = { "", "FRST", "RCUR", "FNAL", "OOFF" };
        private readonly List<Advice> moAdvices = new List<Advice>();
        private string msCreditorID = "";
        private PublicEnums.wfEnumSEPAAdviceTypes meAdviceType = PublicEnums.wfEnumSEPAAdviceTypes.CORE;

        public SEPAAdvices(ClientInfo oClientInfo, int lVersion)
            : base(oClientInfo, lVersion, new[] { "pain.008.002.02", "pain.008.003.02", "pain.008.001.02", "pain.008.001.08" })
        {
        }

        public void setAdviceSender(string sName, string sIBAN, string sBIC, string sCreditorID)
        {
            msSenderName = sName ?? "";
            msSenderIBAN = sIBAN ?? "";
            msSenderBIC = sBIC ?? "";
            // The creditor ID is stored without spaces and in upper case before it is checked.
            msCreditorID = (sCreditorID ?? "").Replace(" ", "").ToUpperInvariant();
            mbCheckAccount("Absender", msSenderName, msSenderIBAN, msSenderBIC);
            // Two letters, two digits, three letters or digits, then 1 to 28 letters or digits.
            if (!Regex.IsMatch(msCreditorID, "^[A-Z]{2}[0-9]{2}[A-Z0-9]{3}[A-Z0-9]{1,28}$"))
                msbErrors.AppendLine("Gläubiger-ID ungültig (" + sCreditorID + ").");
        }

        public void setAdviceType(int lAdviceType)
        {
            // The number is cast to the enum, whose name is written as the local instrument code
            // of each block.
            meAdviceType = (PublicEnums.wfEnumSEPAAdviceTypes)lAdviceType;
        }

        public void addAdvice(string sName, string sIBAN, string sBIC, string[] asDescs, decimal cAmount,
            string sMandate, DateTime dtMandate, int lSequenceType, string sOpenItemNr)
        {
            bool bOK = mbCheckAccount("Zahler", sName, sIBAN, sBIC);
            bOK = mbCheckAmount("Zahler " + sName, cAmount) && bOK;
            // A mandate needs an ID and a signature date in 1900 or later.
            if (string.IsNullOrEmpty(sMandate) || dtMandate == DateTime.MinValue || dtMandate.Year < 1900)
            {
                msbErrors.AppendLine("Zahler " + sName + ": Mandat fehlt.");
                bOK = false;
            }
            // Sequence types outside 1 to 4 are rejected.
            if (lSequenceType < 1 || lSequenceType > 4)
            {
                msbErrors.AppendLine("Zahler " + sName + ": Sequenztyp ungültig (" + lSequenceType + ").");
                bOK = false;
            }
            if (!bOK)
                return;
            moAdvices.Add(new Advice { sName = sName, sIBAN = sIBAN, sBIC = sBIC, sDesc = msRemittance(asDescs), sEndToEnd = msEndToEnd(sOpenItemNr),
                cAmount = cAmount, sMandate = SEPATools.gsSEPAText(sMandate, 35), dtMandate = dtMandate, lSequenceType = lSequenceType });
            mlCount++;
            mcSum += cAmount;
        }

        protected override void mWriteBody(XmlWriter w)
        {
            w.WriteStartElement("CstmrDrctDbtInitn");
            mWriteGroupHeader(w);
            // Blocks go out in the order FRST, RCUR, FNAL, OOFF, and a type without advices is
            // skipped.
            for (int lSeq = 1; lSeq <= 4; lSeq++)
            {
                List<Advice> oBlock = moAdvices.FindAll(a => a.lSequenceType == lSeq);
                if (oBlock.Count == 0)
                    continue;
                decimal cSum = 0;
                // Each block has its own sum, e.g. two RCUR advices of 10.00 and 15.50 give
                // CtrlSum 25.50.
                oBlock.ForEach(a => cSum += a.cAmount);
                w.WriteStartElement("PmtInf");
                // The block ID is the message ID with the sequence code, e.g. a suffix "-RCUR".
                w.WriteElementString("PmtInfId", msMessageID + "-" + masSequenceTypes[lSeq]);
                w.WriteElementString("PmtMtd", "DD");
                w.WriteElementString("BtchBookg", "true");
                w.WriteElementString("NbOfTxs", oBlock.Count.ToString());
                w.WriteElementString("CtrlSum", cSum.ToString("0.00", CultureInfo.InvariantCulture));
                w.WriteStartElement("PmtTpInf");
                w.WriteStartElement("SvcLvl");
                w.WriteElementString("Cd", "SEPA");
                w.WriteEndElement();
                w.WriteStartElement("LclInstrm");
                w.WriteElementString("Cd", meAdviceType.ToString());
                w.WriteEndElement();
                w.WriteElementString("SeqTp", masSequenceTypes[lSeq]);
                w.WriteEndElement();
                // Every block takes the same collection date, the send date.
                mWriteDate(w, "ReqdColltnDt");
                mWriteName(w, "Cdtr", msSenderName);
                mWriteAccount(w, "CdtrAcct", msSenderIBAN);
                mWriteAgent(w, "CdtrAgt", msSenderBIC);
                w.WriteElementString("ChrgBr", "SLEV");
                // The creditor ID goes out as a private identification with the proprietary scheme
                // name SEPA.
                w.WriteStartElement("CdtrSchmeId");
                w.WriteStartElement("Id");
                w.WriteStartElement("PrvtId");
                w.WriteStartElement("Othr");
                w.WriteElementString("Id", msCreditorID);
                w.WriteStartElement("SchmeNm");
                w.WriteElementString("Prtry", "SEPA");
                w.WriteEndElement();
                w.WriteEndElement();
                w.WriteEndElement();
                w.WriteEndElement();
                w.WriteEndElement();
                foreach (Advice a in oBlock)
                {
                    w.WriteStartElement("DrctDbtTxInf");
                    w.WriteStartElement("PmtId");
                    w.WriteElementString("EndToEndId", a.sEndToEnd);
                    w.WriteEndElement();
                    mWriteAmount(w, "InstdAmt", a.cAmount);
                    w.WriteStartElement("DrctDbtTx");
                    w.WriteStartElement("MndtRltdInf");
                    w.WriteElementString("MndtId", a.sMandate);
                    w.WriteElementString("DtOfSgntr", a.dtMandate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture));
                    w.WriteEndElement();
                    w.WriteEndElement();
                    // Unlike the credit transfer, the debtor agent is always written, as
                    // NOTPROVIDED when there is no BIC.
                    mWriteAgent(w, "DbtrAgt", a.sBIC);
                    mWriteName(w, "Dbtr", a.sName);
                    mWriteAccount(w, "DbtrAcct", a.sIBAN);
                    if (a.sDesc.Length > 0)
                    {
                        w.WriteStartElement("RmtInf");
                        w.WriteElementString("Ustrd", a.sDesc);
                        w.WriteEndElement();
                    }
                    w.WriteEndElement();
                }
                w.WriteEndElement();
            }
            w.WriteEndElement();
        }
    }
}
