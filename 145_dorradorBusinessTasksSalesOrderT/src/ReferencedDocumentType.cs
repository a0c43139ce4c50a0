/*
 * Describes a referenced document for XML serialization: one or more IDs, an issue date-time kept
 * as text, a type code, a reference type code and a line ID. The helper constructors build it from
 * a number and a date. The internal methods turn the date text back into a DateTime and list the
 * ID values. Because the date is stored as a string, SetIssueDateTime and GetIssueDateTime form
 * the pair that writes and reads that text.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1
{
    ///<summary>
    /// TYPE: ReferencedDocumentType
    ///</summary>
    [SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling")]
    [SuppressMessage("Microsoft.Naming", "CA1716:IdentifiersShouldNotMatchKeywords", MessageId = "ID")]
    [Serializable()]
    [System.Diagnostics.DebuggerStepThrough()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlType(Namespace="urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
    public class ReferencedDocumentType
    {
        private string _issueDateTime;

        private IDType _lineID;

        private DocumentCodeType _typeCode;

        private List<IDType> _id;

        private ReferenceCodeType _referenceTypeCode;
    
        /// <summary>
        /// Creates every member except the issue date as an empty instance, so callers can set
        /// nested values without null checks.
        /// </summary>
        public ReferencedDocumentType()
        {
            _referenceTypeCode = new ReferenceCodeType();
            _id = new List<IDType>();
            _typeCode = new DocumentCodeType();
            _lineID = new IDType();
        }
        ///<summary>
        /// Hilfsklasse
        ///</summary>
        public ReferencedDocumentType(string sOrderNumber, DateTime dtDate)
        {
            // This constructor does not chain to the parameterless one. Type code, reference type
            // code and line ID therefore stay null, and XmlSerializer leaves null members out of
            // its output.
            _id = new List<IDType>();
            _id.Add(new IDType(sOrderNumber));
            SetIssueDateTime(dtDate);
        }

        ///<summary>
        /// Hilfsklasse
        ///</summary>
        public ReferencedDocumentType(string sOrderNumber, DateTime dtDate, ZUGFeRDEnums.wfReferencedDocumentTypeCode wfCodeType)
            : this(sOrderNumber, dtDate)
        {
            // The enum's zero member means no type code. Any other member is stored by its name,
            // not its number, as the code value.
            if (wfCodeType != 0)
            {
                _typeCode = new DocumentCodeType();
                _typeCode.Value = wfCodeType.ToString();
            }
        }

        public string IssueDateTime
        {
            get {
                return this._issueDateTime;
            }
            set {
                this._issueDateTime = value;
            }
        }

        public IDType LineID
        {
            get {
                return this._lineID;
            }
            set {
                this._lineID = value;
            }
        }

        public DocumentCodeType TypeCode
        {
            get {
                return this._typeCode;
            }
            set {
                this._typeCode = value;
            }
        }

        [System.Xml.Serialization.XmlElement("ID")]
        public List<IDType> ID
        {
            get {
                return this._id;
            }
            set {
                this._id = value;
            }
        }

        public ReferenceCodeType ReferenceTypeCode
        {
            get {
                return this._referenceTypeCode;
            }
            set {
                this._referenceTypeCode = value;
            }
        }

        internal void SetIssueDateTime(DateTime dtDate)
        {
            // DateTime.MinValue, the default for an unset date, leaves the text unchanged. Later
            // dates are written in the sortable yyyy-MM-ddTHH:mm:ss pattern.
            if (dtDate > DateTime.MinValue)
                _issueDateTime = dtDate.ToString("s", ZUGFeRDHelper.oCulture);
        }

        internal DateTime GetIssueDateTime()
        {
            // Missing date text maps back to DateTime.MinValue, the same value that
            // SetIssueDateTime skips.
            if (string.IsNullOrEmpty(_issueDateTime))
                return DateTime.MinValue;

            DateTime dtDate;
            // Text in the sortable "s" format written by SetIssueDateTime parses, as does
            // eight-digit yyyyMMdd text.
            DateTime.TryParseExact(_issueDateTime, new string[] { "s", "yyyyMMdd" }, ZUGFeRDHelper.oCulture, System.Globalization.DateTimeStyles.None, out dtDate);
            // If neither format matches, TryParseExact leaves dtDate at DateTime.MinValue, so
            // unparsable text reads the same as no date.
            return dtDate;
        }

        internal List<string> GetReferencedDocumentNumbers()
        {
            List<string> oList = new List<string>();
            // A null ID list gives an empty result. Otherwise the result has one string per ID, in
            // list order.
            if (_id != null)
            {
                foreach (IDType oID in _id)
                    oList.Add(oID.Value);
            }
            return oList;
        }
    }
}
