/*
 * Holds one communication endpoint for XML serialization: a URI ID, a complete number text, or
 * both.
 */
using System;
using System.Diagnostics.CodeAnalysis;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1
{
    ///<summary>
    /// TYPE: UniversalCommunicationType
    ///</summary>
    [SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling")]
    [Serializable()]
    [System.Diagnostics.DebuggerStepThrough()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlType(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
    public class UniversalCommunicationType
    {
        private IDType _uRIID;

        private TextType _completeNumber;
    
        /// <summary>
        /// Both members start as empty instances, so either can be filled after construction.
        /// </summary>
        public UniversalCommunicationType()
        {
            _completeNumber = new TextType();
            _uRIID = new IDType();
        }

        /// <summary>
        /// Does not chain to the parameterless constructor, so URIID stays null and XmlSerializer
        /// omits it. Only CompleteNumber is created and given the text.
        /// </summary>
        public UniversalCommunicationType(string sCompleteNumber)
        {
            _completeNumber = new TextType();
            _completeNumber.Value = sCompleteNumber;
        }

        public IDType URIID
        {
            get {
                return this._uRIID;
            }
            set {
                this._uRIID = value;
            }
        }

        public TextType CompleteNumber
        {
            get {
                return this._completeNumber;
            }
            set {
                this._completeNumber = value;
            }
        }
    } // UniversalCommunicationType
} // namespace ZUGFeRD1
