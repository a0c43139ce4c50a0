/*
 * Holds the settings for a purchase proposal run and keeps them per client as one XML text under
 * the client value key "ProposalParams". bSave copies the fields into a DynamicObject by property
 * name, serializes it with DynamicObjectTools and stores the text. bLoad reads that text back and
 * fills the fields from the same property names. The enums give the values for the aggregation
 * mode and weekday fields.
 */
using System;

using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using SysData = dorrador.Sys.Data;

using dorrador.BusinessTasks.Purchase.Orders;

namespace dorrador.BusinessTasks.Purchase.Proposals
{
    public class ProposalParams
    {
        #region Member

        public DateTime dtProposalTo;
        public int lSecureDays;
        public PublicEnums.wfEnumPurchaseProposalAggregates lAggregate;
        public PublicEnums.wfEnumPurchaseProposalWeekdays lAggregateWeekday;
        public int lProjectID;
        public int lPPSOrderID;
        public string sPPSOrderIDs;
        public bool bAllDivisions;
        public bool bFastMode;
        public int lFastMode;
        public int lProducts;
        public int lComponents;
        public int lProposalBatch;

        #endregion

        #region Methoden

        #region Speichern in ClientValues

        /// <summary>
        /// Each field is written under a fixed property name, and bLoad must read the same names.
        /// The shown code returns true in every case and reports no storage failure.
        /// </summary>
        public bool bSave(ClientInfo oClientInfo)
        {
            DynamicObject oObject = new DynamicObject();

            oObject.set_Prop("ProposalTo", dtProposalTo);
            oObject.set_Prop("SecureDays", lSecureDays);
            oObject.set_Prop("Aggregate", lAggregate);
            oObject.set_Prop("AggregateWeekday", lAggregateWeekday);
            oObject.set_Prop("ProjectID", lProjectID);
            oObject.set_Prop("PPSOrderID", lPPSOrderID);
            oObject.set_Prop("PPSOrderIDs", sPPSOrderIDs);
            oObject.set_Prop("AllDivisions", bAllDivisions);
            oObject.set_Prop("Products", lProducts);
            oObject.set_Prop("Components", lComponents);
            oObject.set_Prop("ProposalBatch", lProposalBatch);

            string sXml = DynamicObjectTools.gsXml(oObject);
            ClientValues.gbSetClientValue(oClientInfo, "ProposalParams", sXml);

            return true;
        }

        #endregion
        #region laden von ClientValues

        /// <summary>
        /// Returns false when no XML is stored and leaves every field unchanged. Otherwise it
        /// overwrites the fields it reads, and any property missing from the XML falls back to its
        /// default: 0, "", false or new DateTime().
        /// </summary>
        public bool bLoad(ClientInfo oClientInfo)
        {
            DynamicObject oObject = new DynamicObject();
            string sXml = ClientValues.gsGetClientValue(oClientInfo, "ProposalParams", "");

            if (sXml.bIsNullOrEmpty()) return false;

            DynamicObjectTools.gbInit(oObject, sXml);

            dtProposalTo = oObject.get_dtProp("ProposalTo", new DateTime());
            lSecureDays = oObject.get_lProp("SecureDays", 0);
            // The cast does no range check, so any stored integer becomes an enum value, even one
            // with no name. A missing value gives 0, which is the daily mode.
            lAggregate = (PublicEnums.wfEnumPurchaseProposalAggregates)oObject.get_lProp("Aggregate", 0);
            // The default 0 matches no named weekday, because the weekday values start at 1.
            lAggregateWeekday = (PublicEnums.wfEnumPurchaseProposalWeekdays)oObject.get_lProp("AggregateWeekday", 0);
            lProjectID = oObject.get_lProp("ProjectID", 0);
            lPPSOrderID = oObject.get_lProp("PPSOrderID", 0);
            sPPSOrderIDs = oObject.get_sProp("PPSOrderIDs", "");
            bAllDivisions = oObject.get_bProp("AllDivisions", false);
            lProducts = oObject.get_lProp("Products", 0);
            lComponents = oObject.get_lProp("Components", 0);
            lProposalBatch = oObject.get_lProp("ProposalBatch", 0);

            // A date that gbDate does not accept is replaced by the client's booking date, so this
            // field holds that date after a successful load.
            if (!DataTypeFunctions.gbDate(dtProposalTo))
                dtProposalTo = oClientInfo.oClientProperties.dtBookingDate;

            return true;
        }

        #endregion

        #endregion
    }

    #region Public Enumerations

    public class PublicEnums
    {
        /// <summary>
        /// The values 101 to 104 are kept apart from the fixed modes 0 to 3.
        /// </summary>
        public enum wfEnumPurchaseProposalAggregates
        {
            wfPurchaseProposalAggregateDaily = 0,
            wfPurchaseProposalAggregateWeekly = 1,
            wfPurchaseProposalAggregateCompletely = 2,
            wfPurchaseProposalAggregateNone = 3,
            wfPurchaseProposalAggregateUser1 = 101,
            wfPurchaseProposalAggregateUser2 = 102,
            wfPurchaseProposalAggregateUser3 = 103,
            wfPurchaseProposalAggregateUser4 = 104
        }

        /// <summary>
        /// Monday is 1 and Sunday is 7, unlike System.DayOfWeek, where Sunday is 0, so the two
        /// can't be cast directly into each other.
        /// </summary>
        public enum wfEnumPurchaseProposalWeekdays
        {
            wfPurchaseProposalWeekdayMonday = 1,
            wfPurchaseProposalWeekdayTuesday = 2,
            wfPurchaseProposalWeekdayWednesday = 3,
            wfPurchaseProposalWeekdayThursday = 4,
            wfPurchaseProposalWeekdayFriday = 5,
            wfPurchaseProposalWeekdaySaturday = 6,
            wfPurchaseProposalWeekdaySunday = 7
        }
    }
    #endregion
}
