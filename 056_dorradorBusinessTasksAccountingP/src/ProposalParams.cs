/*
 * Holds the supplier filter, bank, currency and booking settings of a payment proposal run. The
 * values are loaded either from a batch's stored ProposalParams column or from an XML string given
 * by the caller. InitValues reads them element by element by control name (txt..., cbo...,
 * chk...), and the properties can then change them. bSave serializes them under plain names such
 * as SupplierFromExt and stores the XML as the client value PaymentProposalParams, not in the
 * batch table. bValid turns true once any value is set or loaded, and turns false if loading
 * throws.
 */
using System;
using System.Windows.Forms;

using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Accounting.PaymentProposal
{
    public class ProposalParams
    {
        /// <summary>
        /// Starts false only for the parameterless constructor. Every setter sets it to true, and
        /// InitValues sets it to true on entry and back to false when it throws.
        /// </summary>
        private bool mbValid = false;

        private string msSupplierFrom = "";
        private string msSupplierTo = "";
        private string msSupplierGroup = "";
        private bool mbSubGroups = false;
        private int mlBankAccountID = 0;
        private string msCollectionType = "";
        private string msCurrUnit = "";
        private decimal mcMaxAmount = 0;
        /// <summary>
        /// The date fields stay at default(DateTime) unless a setter or a non-empty XML element
        /// fills them.
        /// </summary>
        private DateTime mdtBookingDate;
        private DateTime mdtDueDate;
        private DateTime mdtDueToDate;
        private DateTime mdtNextPayment;
        private string msBookingText = "";
        private string msAdviceDesc = "";
        private bool mbAllDivisions = false;
        private bool mbIncludeWaitState = false;
        private int mlSEPAAdviceType = 0;
        /// <summary>
        /// Starts at -1, unlike the other numeric fields, which start at 0. InitValues assigns it
        /// without any emptiness check.
        /// </summary>
        private int mlSEPASequenceType = -1;

        /// <summary>
        /// Read-only. It can only change through the setters, the constructors or InitValues.
        /// </summary>
        public bool bValid
        {
            get
            {
                return mbValid;
            }
        }

        /// <summary>
        /// As with every setter in this class, assigning any value, even an empty string, marks the
        /// object valid.
        /// </summary>
        public string sSupplierFrom
        {
            get
            {
                return msSupplierFrom;
            }
            set
            {
                mbValid = true;
                msSupplierFrom = value;
            }
        }

        public string sSupplierTo
        {
            get
            {
                return msSupplierTo;
            }
            set
            {
                mbValid = true;
                msSupplierTo = value;
            }
        }

        public string sSupplierGroup
        {
            get
            {
                return msSupplierGroup;
            }
            set
            {
                mbValid = true;
                msSupplierGroup = value;
            }
        }

        public bool bSubGroups
        {
            get
            {
                return mbSubGroups;
            }
            set
            {
                mbValid = true;
                mbSubGroups = value;
            }
        }

        public int lBankAccountID
        {
            get
            {
                return mlBankAccountID;
            }
            set
            {
                mbValid = true;
                mlBankAccountID = value;
            }
        }

        public string sCollectionType
        {
            get
            {
                return msCollectionType;
            }
            set
            {
                mbValid = true;
                msCollectionType = value;
            }
        }

        public string sCurrUnit
        {
            get
            {
                return msCurrUnit;
            }
            set
            {
                mbValid = true;
                msCurrUnit = value;
            }
        }

        public decimal cMaxAmount
        {
            get
            {
                return mcMaxAmount;
            }
            set
            {
                mbValid = true;
                mcMaxAmount = value;
            }
        }

        public DateTime dtBookingDate
        {
            get
            {
                return mdtBookingDate;
            }
            set
            {
                mbValid = true;
                mdtBookingDate = value;
            }
        }

        public DateTime dtDueDate
        {
            get
            {
                return mdtDueDate;
            }
            set
            {
                mbValid = true;
                mdtDueDate = value;
            }
        }

        public DateTime dtDueToDate
        {
            get
            {
                return mdtDueToDate;
            }
            set
            {
                mbValid = true;
                mdtDueToDate = value;
            }
        }

        public DateTime dtNextPayment
        {
            get
            {
                return mdtNextPayment;
            }
            set
            {
                mbValid = true;
                mdtNextPayment = value;
            }
        }

        public string sBookingText
        {
            get
            {
                return msBookingText;
            }
            set
            {
                mbValid = true;
                msBookingText = value;
            }
        }

        public string sAdviceDesc
        {
            get
            {
                return msAdviceDesc;
            }
            set
            {
                mbValid = true;
                msAdviceDesc = value;
            }
        }
        public bool bAllDivisions
        {
            get
            {
                return mbAllDivisions;
            }
            set
            {
                mbValid = true;
                mbAllDivisions = value;
            }
        }

        public bool bIncludeWaitState
        {
            get
            {
                return mbIncludeWaitState;
            }
            set
            {
                mbValid = true;
                mbIncludeWaitState = value;
            }
        }
        public int lSEPAAdviceType
        {
            get
            {
                return mlSEPAAdviceType;
            }
            set
            {
                mbValid = true;
                mlSEPAAdviceType = value;
            }
        }

        public int lSEPASequenceType
        {
            get
            {
                return mlSEPASequenceType;
            }
            set
            {
                mbValid = true;
                mlSEPASequenceType = value;
            }
        }
        public ProposalParams() { }

        /// <summary>
        /// Reads the ProposalParams column of the batch row, with an empty string as the default.
        /// The object counts as valid even when nothing is stored, and in that case all fields keep
        /// their initial values.
        /// </summary>
        public ProposalParams(ClientInfo oClientInfo, int lBatchID)
        {
            string sParams = DataMethods.gsGetDBValue(oClientInfo, "ProposalParams", "tdPaymentBatches", "BatchID=" + lBatchID.ToString(), "",
                                                        wfEnumDataSources.wfDataSourceData);
            mbValid = true;
            if (sParams.Length > 0)
                InitValues(oClientInfo, sParams);
        }

        /// <summary>
        /// Unlike the batch constructor, this one does not check the length. InitValues runs on any
        /// string, and an exception leaves bValid false.
        /// </summary>
        public ProposalParams(ClientInfo oClientInfo, string sParams)
        {
            InitValues(oClientInfo, sParams);
        }

        /// <summary>
        /// Each element is read with an empty default. The supplier range, the maximum amount and
        /// the dates keep their current values when the element is empty. The group, currency,
        /// collection type and texts are overwritten even by an empty string.
        /// </summary>
        private void InitValues(ClientInfo oClientInfo, string sParams)
        {
            try
            {
                mbValid = true;
                string sVal;
                sVal = XmlFunctions.gsGetXMLText(sParams, "//txtSupplierFromExt", "");
                if (sVal.bIsNotNullOrEmpty())
                    msSupplierFrom = sVal;
                sVal = XmlFunctions.gsGetXMLText(sParams, "//txtSupplierToExt", "");
                if (sVal.bIsNotNullOrEmpty())
                    msSupplierTo = sVal;
                sVal = XmlFunctions.gsGetXMLText(sParams, "//cboSupplierGroup", "");
                msSupplierGroup = sVal;
                sVal = XmlFunctions.gsGetXMLText(sParams, "//chkSubGroups", "");
                // Only the text -1 counts as checked. Any other text, including 1 or an empty
                // value, sets the flag to false.
                if (sVal == "-1")
                    mbSubGroups = true;
                else
                    mbSubGroups = false;
                sVal = XmlFunctions.gsGetXMLText(sParams, "//txtBankAccountID", "");
                // A value that is not numeric leaves the bank account id unchanged, at 0 for a new
                // object.
                if (DataTypeFunctions.IsNumeric(sVal))
                    mlBankAccountID = DataTypeFunctions.glCInt(sVal);
                sVal = XmlFunctions.gsGetXMLText(sParams, "//cboCurrUnit", "");
                msCurrUnit = sVal;
                sVal = XmlFunctions.gsGetXMLText(sParams, "//txtMaxAmount", "");
                if (sVal.bIsNotNullOrEmpty())
                    mcMaxAmount = DataTypeFunctions.gcCCur(sVal);
                sVal = XmlFunctions.gsGetXMLText(sParams, "//cboCollectionType", "");
                msCollectionType = sVal;
                sVal = XmlFunctions.gsGetXMLText(sParams, "//txtBookingDate", "");
                if (sVal.bIsNotNullOrEmpty())
                    mdtBookingDate = DataTypeFunctions.gdtCDate(sVal);
                sVal = XmlFunctions.gsGetXMLText(sParams, "//txtDueDate", "");
                if (sVal.bIsNotNullOrEmpty())
                    mdtDueDate = DataTypeFunctions.gdtCDate(sVal);
                sVal = XmlFunctions.gsGetXMLText(sParams, "//txtDueToDate", "");
                if (sVal.bIsNotNullOrEmpty())
                    mdtDueToDate = DataTypeFunctions.gdtCDate(sVal);
                sVal = XmlFunctions.gsGetXMLText(sParams, "//txtBookingText", "");
                msBookingText = sVal;
                sVal = XmlFunctions.gsGetXMLText(sParams, "//txtAdviceDesc", "");
                msAdviceDesc = sVal;
                sVal = XmlFunctions.gsGetXMLText(sParams, "//txtNextPayment", "");
                if (sVal.bIsNotNullOrEmpty())
                    mdtNextPayment = DataTypeFunctions.gdtCDate(sVal);
                sVal = XmlFunctions.gsGetXMLText(sParams, "//chkAllDivisions", "");
                if (sVal == "-1")
                    mbAllDivisions = true;
                else
                    mbAllDivisions = false;
                sVal = XmlFunctions.gsGetXMLText(sParams, "//chkIncludeWaitState", "");
                if (sVal == "-1")
                    mbIncludeWaitState = true;
                else
                    mbIncludeWaitState = false;
                // Both SEPA values are parsed without an emptiness check, so they are always
                // replaced by whatever glCInt returns.
                mlSEPAAdviceType = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "//cboSEPAAdviceType", ""));
                mlSEPASequenceType = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "//cboSEPASequenceType", ""));
            }
            catch
            {
                // Any conversion error, for example a malformed txtBookingDate, lands here. Fields
                // read before the failure keep their new values.
                mbValid = false;
            }
        }

        /// <summary>
        /// Always returns true, whatever bValid says. The values are read through the properties,
        /// so they match what callers see.
        /// </summary>
        public bool bSave(ClientInfo oClientInfo)
        {
            var oDynObject = new DynamicObject();
            oDynObject.set_Prop("SupplierFromExt", sSupplierFrom);
            oDynObject.set_Prop("SupplierToExt", sSupplierTo);
            oDynObject.set_Prop("SupplierGroup", sSupplierGroup);
            oDynObject.set_Prop("SubGroups", bSubGroups);
            oDynObject.set_Prop("BankAccountID", lBankAccountID);
            oDynObject.set_Prop("CurrUnit", sCurrUnit);
            oDynObject.set_Prop("MaxAmount", cMaxAmount);
            oDynObject.set_Prop("BookingDate", dtBookingDate);
            oDynObject.set_Prop("DueDate", dtDueDate);
            oDynObject.set_Prop("NextPayment", dtNextPayment);
            oDynObject.set_Prop("BookingText", sBookingText);
            oDynObject.set_Prop("AdviceDesc", sAdviceDesc);
            oDynObject.set_Prop("CollectionType", sCollectionType);
            oDynObject.set_Prop("AllDivisions", bAllDivisions);
            oDynObject.set_Prop("IncludeWaitState", bIncludeWaitState);
            oDynObject.set_Prop("SEPAAdviceType", lSEPAAdviceType);
            oDynObject.set_Prop("SEPASequenceType", lSEPASequenceType);

            // The XML is stored per client under the fixed key PaymentProposalParams. A later save
            // replaces the earlier value.
            string sXml = DynamicObjectTools.gsXml(oDynObject);
            ClientValues.gbSetClientValue(oClientInfo, "PaymentProposalParams", sXml);
            return true;
        }
    }
}
