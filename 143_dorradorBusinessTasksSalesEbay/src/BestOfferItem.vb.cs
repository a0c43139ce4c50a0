/*
 * Wraps an eBay best offer as an object whose values are copied in by the constructor and then
 * frozen. The setters write only while mbReadOnly is false, and the constructor sets it to true as
 * its last step, so later assignments are silently ignored.
 */
using dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Sales.Ebay
{
	public class BestOfferItem
	{
		public bool bReadOnly
		{
			get { return mbReadOnly; }
		}

		private string msBestOfferID;
		public string sBestOfferID
		{
			get { return msBestOfferID; }
			set
			{
				if (!bReadOnly)
					msBestOfferID = value;
			}
		}
		private string msBuyerEMail;
		public string sBuyerEMail
		{
			get { return msBuyerEMail; }
			set
			{
				if (!bReadOnly)
					msBuyerEMail = value;
			}
		}
		private string msBuyerMessage;
		public string sBuyerMessage
		{
			get { return msBuyerMessage; }
			set
			{
				if (!bReadOnly)
					msBuyerMessage = value;
			}
		}
		private string msCallStatus;
		public string sCallStatus
		{
			get { return msCallStatus; }
			set
			{
				if (!bReadOnly)
					msCallStatus = value;
			}
		}
		private decimal mcPrice;
		public decimal cPrice
		{
			get { return mcPrice; }
			set
			{
				if (!bReadOnly)
					mcPrice = value;
			}
		}
		private decimal mcQuantity;
		public decimal cQuantity
		{
			get { return mcQuantity; }
			set
			{
				if (!bReadOnly)
					mcQuantity = value;
			}
		}
		private string msStatus;
		public string sStatus
		{
			get { return msStatus; }
			set
			{
				if (!bReadOnly)
					msStatus = value;
			}
		}
		private bool mbReadOnly = false;

		/// <summary>
		/// Copies the offer fields through the setters, which still accept values because
		/// mbReadOnly starts false. Quantity and status are copied only when their Specified flags
		/// are set; otherwise they keep 0 and null.
		/// </summary>
		public BestOfferItem(BestOfferType oOffer)
		{
			sBestOfferID = oOffer.BestOfferID;
			sBuyerEMail = oOffer.Buyer.Email;
			sBuyerMessage = oOffer.BuyerMessage;
			sCallStatus = oOffer.CallStatus;
			// The price amount is converted to decimal through gcCCur.
			cPrice = DataTypeFunctions.gcCCur(oOffer.Price.Value);
			if (oOffer.QuantitySpecified)
				cQuantity = DataTypeFunctions.gcCCur(oOffer.Quantity);
			if (oOffer.StatusSpecified)
				sStatus = DataTypeFunctions.gsCStr(oOffer.Status);

			mbReadOnly = true;
		}
	}
}
