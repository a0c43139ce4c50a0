/*
 * Describes a project for the SOAP data layer and keeps every value in the inherited oDyn store
 * under a string key. Each scalar property is paired with an XmlIgnore'd Specified flag, following
 * the XmlSerializer xxxSpecified convention that decides whether the element is written. A flag
 * reads true either when it was set explicitly or once the value's key exists in the store. The
 * state and group names use a store key that differs from the property name, and their flag
 * setters write two flag keys. Attributes is a lazily created list and has no flag.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class Project : TypedObject
    {

        public int ProjectID
        {
            get { return oDyn.get_lProp("ProjectID", 0); }
            set { oDyn.set_Prop("ProjectID", value); }
        }
        /// <summary>
        /// The getter ORs the stored flag with a key-existence check. Assigning ProjectID therefore
        /// marks it specified even at value 0. Setting this flag to false afterwards still reads
        /// true, because the ProjectID key stays present. Every other Specified property in this
        /// class follows the same rule.
        /// </summary>
        [XmlIgnore]
        public bool ProjectIDSpecified
        {
            get { return oDyn.get_bProp("ProjectIDSpecified", false) || oDyn.bPropExists("ProjectID"); }
            set { oDyn.set_Prop("ProjectIDSpecified", value); }
        }


        public string ProjectNumber
        {
            get { return oDyn.get_sProp("ProjectNumber", ""); }
            set { oDyn.set_Prop("ProjectNumber", value); }
        }
        [XmlIgnore]
        public bool ProjectNumberSpecified
        {
            get { return oDyn.get_bProp("ProjectNumberSpecified", false) || oDyn.bPropExists("ProjectNumber"); }
            set { oDyn.set_Prop("ProjectNumberSpecified", value); }
        }


        /// <summary>
        /// The getter passes false as the fallback, so an unset InActive and an explicit false read
        /// the same. Only InActiveSpecified tells them apart, through its key check.
        /// </summary>
        public bool InActive
        {
            get { return oDyn.get_bProp("InActive", false); }
            set { oDyn.set_Prop("InActive", value); }
        }
        [XmlIgnore]
        public bool InActiveSpecified
        {
            get { return oDyn.get_bProp("InActiveSpecified", false) || oDyn.bPropExists("InActive"); }
            set { oDyn.set_Prop("InActiveSpecified", value); }
        }


        /// <summary>
        /// The fallback new DateTime(1, 1, 1) equals DateTime.MinValue, which is what an unset
        /// start date reads as. EndDate uses the same fallback.
        /// </summary>
        public DateTime StartDate
        {
            get { return oDyn.get_dtProp("StartDate", new DateTime(1, 1, 1)); }
            set { oDyn.set_Prop("StartDate", value); }
        }
        [XmlIgnore]
        public bool StartDateSpecified
        {
            get { return oDyn.get_bProp("StartDateSpecified", false) || oDyn.bPropExists("StartDate"); }
            set { oDyn.set_Prop("StartDateSpecified", value); }
        }


        public DateTime EndDate
        {
            get { return oDyn.get_dtProp("EndDate", new DateTime(1, 1, 1)); }
            set { oDyn.set_Prop("EndDate", value); }
        }
        [XmlIgnore]
        public bool EndDateSpecified
        {
            get { return oDyn.get_bProp("EndDateSpecified", false) || oDyn.bPropExists("EndDate"); }
            set { oDyn.set_Prop("EndDateSpecified", value); }
        }


        public int CustomerID
        {
            get { return oDyn.get_lProp("CustomerID", 0); }
            set { oDyn.set_Prop("CustomerID", value); }
        }
        [XmlIgnore]
        public bool CustomerIDSpecified
        {
            get { return oDyn.get_bProp("CustomerIDSpecified", false) || oDyn.bPropExists("CustomerID"); }
            set { oDyn.set_Prop("CustomerIDSpecified", value); }
        }


        public int DivisionNr
        {
            get { return oDyn.get_lProp("DivisionNr", 0); }
            set { oDyn.set_Prop("DivisionNr", value); }
        }
        [XmlIgnore]
        public bool DivisionNrSpecified
        {
            get { return oDyn.get_bProp("DivisionNrSpecified", false) || oDyn.bPropExists("DivisionNr"); }
            set { oDyn.set_Prop("DivisionNrSpecified", value); }
        }


        public bool IsCompleted
        {
            get { return oDyn.get_bProp("IsCompleted", false); }
            set { oDyn.set_Prop("IsCompleted", value); }
        }
        [XmlIgnore]
        public bool IsCompletedSpecified
        {
            get { return oDyn.get_bProp("IsCompletedSpecified", false) || oDyn.bPropExists("IsCompleted"); }
            set { oDyn.set_Prop("IsCompletedSpecified", value); }
        }


        public int InvoiceTo
        {
            get { return oDyn.get_lProp("InvoiceTo", 0); }
            set { oDyn.set_Prop("InvoiceTo", value); }
        }
        [XmlIgnore]
        public bool InvoiceToSpecified
        {
            get { return oDyn.get_bProp("InvoiceToSpecified", false) || oDyn.bPropExists("InvoiceTo"); }
            set { oDyn.set_Prop("InvoiceToSpecified", value); }
        }


        /// <summary>
        /// The property name and the store key differ. The value lives under the key ProjectState,
        /// and the ProjectStateNameSpecified getter checks that same key for existence.
        /// </summary>
        public string ProjectStateName
        {
            get { return oDyn.get_sProp("ProjectState", ""); }
            set { oDyn.set_Prop("ProjectState", value); }
        }
        [XmlIgnore]
        public bool ProjectStateNameSpecified
        {
            get { return oDyn.get_bProp("ProjectStateNameSpecified", false) || oDyn.bPropExists("ProjectState"); }
            // The setter writes the flag under both ProjectStateNameSpecified and
            // ProjectStateSpecified, while the getter reads only ProjectStateNameSpecified. Keep
            // the two keys in step when changing either side.
            set
            {
                oDyn.set_Prop("ProjectStateNameSpecified", value);
                oDyn.set_Prop("ProjectStateSpecified", value);
            }
        }


        /// <summary>
        /// The value is read with get_dProp using a 0d fallback and then cast to decimal, while the
        /// setter stores the decimal as given.
        /// </summary>
        public decimal BudgetHours
        {
            get { return (decimal)oDyn.get_dProp("BudgetHours", 0d); }
            set { oDyn.set_Prop("BudgetHours", value); }
        }
        [XmlIgnore]
        public bool BudgetHoursSpecified
        {
            get { return oDyn.get_bProp("BudgetHoursSpecified", false) || oDyn.bPropExists("BudgetHours"); }
            set { oDyn.set_Prop("BudgetHoursSpecified", value); }
        }


        public string Matchcode
        {
            get { return oDyn.get_sProp("Matchcode", ""); }
            set { oDyn.set_Prop("Matchcode", value); }
        }
        [XmlIgnore]
        public bool MatchcodeSpecified
        {
            get { return oDyn.get_bProp("MatchcodeSpecified", false) || oDyn.bPropExists("Matchcode"); }
            set { oDyn.set_Prop("MatchcodeSpecified", value); }
        }


        public string Memo
        {
            get { return oDyn.get_sProp("Memo", ""); }
            set { oDyn.set_Prop("Memo", value); }
        }
        [XmlIgnore]
        public bool MemoSpecified
        {
            get { return oDyn.get_bProp("MemoSpecified", false) || oDyn.bPropExists("Memo"); }
            set { oDyn.set_Prop("MemoSpecified", value); }
        }


        public string ProjectManager
        {
            get { return oDyn.get_sProp("ProjectManager", ""); }
            set { oDyn.set_Prop("ProjectManager", value); }
        }
        [XmlIgnore]
        public bool ProjectManagerSpecified
        {
            get { return oDyn.get_bProp("ProjectManagerSpecified", false) || oDyn.bPropExists("ProjectManager"); }
            set { oDyn.set_Prop("ProjectManagerSpecified", value); }
        }


        /// <summary>
        /// Like the state name, this value is stored under a shorter key, ProjectGroup. Its flag
        /// setter below writes both ProjectGroupNameSpecified and ProjectGroupSpecified, but its
        /// getter reads only the first.
        /// </summary>
        public string ProjectGroupName
        {
            get { return oDyn.get_sProp("ProjectGroup", ""); }
            set { oDyn.set_Prop("ProjectGroup", value); }
        }
        [XmlIgnore]
        public bool ProjectGroupNameSpecified
        {
            get { return oDyn.get_bProp("ProjectGroupNameSpecified", false) || oDyn.bPropExists("ProjectGroup"); }
            set
            {
                oDyn.set_Prop("ProjectGroupNameSpecified", value);
                oDyn.set_Prop("ProjectGroupSpecified", value);
            }
        }


        public int PriceList
        {
            get { return oDyn.get_lProp("PriceList", 0); }
            set { oDyn.set_Prop("PriceList", value); }
        }
        [XmlIgnore]
        public bool PriceListSpecified
        {
            get { return oDyn.get_bProp("PriceListSpecified", false) || oDyn.bPropExists("PriceList"); }
            set { oDyn.set_Prop("PriceListSpecified", value); }
        }


        public List<Attribute> Attributes
        {
            get
            {
                // An empty list is stored on first read when the key holds nothing, so a fresh
                // project yields a list. Assigning null just makes the next read create a new
                // empty one.
                if (oDyn.get_oProp("Attributes", null) == null) { oDyn.set_Prop("Attributes", new List<Attribute>()); }
                return (List<Attribute>)oDyn.get_oProp("Attributes", null);
            }
            set { oDyn.set_Prop("Attributes", value); }
        }


    }
}
