/*
 * A read-only record of one offer or bid, copied from a generated OfferType object. Its properties
 * have no setters, so gbInitializeOfferType is the only way to fill them. That method copies a
 * field only when its Specified flag is set or its object is non-null. Every other field keeps its
 * default: Unknown, 0, false, null or DateTime.MinValue.
 */
using System;
using dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Sales.Ebay
{
	public class Offer
	{
        /// <summary>
        /// The values are matched by number, not by name, because gbInitializeOfferType casts the
        /// incoming Action directly. Any number not listed here is kept as an unnamed enum value.
        /// </summary>
        public enum wfAction
        {
            Unknown = 0,
            Bid = 1,
            NotUsed = 2,
            Retraction = 3,
            AutoRetraction = 4, //Bot Cancelled a Bid (e.g. with Buy It Now - you won it anyway ?!), no email
            Cancelled = 5, //Buyer Cancelled his Bid, email
            AutoCancel = 6, //Bot Cancelled a Bid (Exipired - not paid), email
            Absentee = 7,
            BuyItNow = 8,
            Purchase = 9
        }

        private string msUser;
		public string sUser
		{
			get
			{
				return msUser;
			}
		}

        private wfAction moBidAction;
        public wfAction oBidAction
        {
            get
            {
                return moBidAction;
            }
        }
		
		private decimal mcConvertedPrice;
		public decimal cConvertedPrice
		{
			get
			{
				return mcConvertedPrice;
			}
		}

		private string msConvertedPriceCurrency;
		public string sConvertedPriceCurrency
		{
			get
			{
				return msConvertedPriceCurrency;
			}
		}

        private bool mbSecondChanceEnabled;
        public bool bSecondChanceEnabled
        {
            get
            {
                return mbSecondChanceEnabled;
            }
        }

        private int mlQuantity;
        public int lQuantity
        {
            get
            {
                return mlQuantity;
            }
        }

        private DateTime mdtTimeBid;
        public DateTime dtTimeBid
        {
            get
            {
                return mdtTimeBid;
            }
        }
        //Properties End
		
		public bool gbInitializeOfferType(OfferType oOfferType)
		{
            // Without ActionSpecified the action stays Unknown (0), even if Action holds some
            // value.
            if (oOfferType.ActionSpecified) moBidAction = (wfAction)oOfferType.Action;
			if (oOfferType.ConvertedPrice != null)
			{
				mcConvertedPrice = DataTypeFunctions.gcCCur(oOfferType.ConvertedPrice.Value);
				// The currency is stored as the enum member's name; for example, a currencyID
				// whose member is EUR gives "EUR". Enum.GetName returns null for a value with no
				// member.
				msConvertedPriceCurrency = Enum.GetName(typeof(CurrencyCodeType),oOfferType.ConvertedPrice.currencyID);
			}
			// With no User object the user name stays null.
			if (oOfferType.User != null) msUser = oOfferType.User.UserID;
			if (oOfferType.SecondChanceEnabledSpecified) mbSecondChanceEnabled = oOfferType.SecondChanceEnabled;
			if (oOfferType.QuantitySpecified) mlQuantity = oOfferType.Quantity;
			if (oOfferType.TimeBidSpecified) mdtTimeBid = oOfferType.TimeBid;

			// Always true; a sparse OfferType just leaves more defaults in place.
			return true;
		}
	}
}
