using System;
using System.Collections.Generic;
using System.Text;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1
{
	#region Using directives

	#endregion

	/// <summary>
	/// Detailed information about payment terms which may comprise of descriptive text, payment amounts, due date, discounts, date for maximim discount and penalties.
	/// </summary>
	[XmlTypeAttribute(Namespace="urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[Serializable()]
	public partial class TradePaymentTermsType 
	{
		private List<TextType> _description;

		private DateTimeType _dueDateDateTime;

		private List<AmountType> _partialPaymentAmount;

		private List<TradePaymentPenaltyTermsType> _applicableTradePaymentPenaltyTerms;

		private List<TradePaymentDiscountTermsType> _applicableTradePaymentDiscountTerms;

		/// <summary>
		/// Class constructor
		/// </summary>
		public TradePaymentTermsType()
		{
			this._applicableTradePaymentDiscountTerms = new List<TradePaymentDiscountTermsType>();
			this._applicableTradePaymentPenaltyTerms = new List<TradePaymentPenaltyTermsType>();
			this._partialPaymentAmount = new List<AmountType>();
			this._dueDateDateTime = new DateTimeType();
			this._description = new List<TextType>();
		}

		/// <summary>
		/// A textual description of the payment terms that apply for an invoice.
		/// </summary>
		[XmlElementAttribute("Description")]
		public List<TextType> Description
		{
			set { this._description = value; }
			get { return this._description; }
		}

		/// <summary>
		/// A textual description of the payment terms that apply for an invoice.
		/// </summary>
		public string sGetDescription
		{
			get
			{
				if ( this.Description == null )
					return string.Empty;
				else
				{
					System.Text.StringBuilder oSb = new System.Text.StringBuilder();

					foreach ( TextType oText in this.Description )
						oSb.Append(oText.Value);

					return oSb.ToString();
				}
			}
		}

		/// <summary>
		/// The date when the net amount of a payment term becomes due.
		/// </summary>
		public DateTimeType DueDateDateTime
		{
			set { this._dueDateDateTime = value; }
			get { return this._dueDateDateTime; }
		}

		/// <summary>
		/// The partial amount of a payment term that is covered by a partial payment.
		/// </summary>
		[XmlElementAttribute("PartialPaymentAmount")]
		public List<AmountType> PartialPaymentAmount
		{
			set { this._partialPaymentAmount = value; }
			get { return this._partialPaymentAmount; }
		}

		/// <summary>
		/// The details concerning penalties applicable if the trade transactions have not been processed according to the general trade terms.
		/// </summary>
		[XmlElementAttribute("ApplicableTradePaymentPenaltyTerms")]
		public List<TradePaymentPenaltyTermsType> ApplicableTradePaymentPenaltyTerms
		{
			set { this._applicableTradePaymentPenaltyTerms = value; }
			get { return this._applicableTradePaymentPenaltyTerms; }
		}

		/// <summary>
		/// The information concerning terms of payment discount which are applicable in case of trade transactions.
		/// </summary>
		[XmlElementAttribute("ApplicableTradePaymentDiscountTerms")]
		public List<TradePaymentDiscountTermsType> ApplicableTradePaymentDiscountTerms
		{
			set { this._applicableTradePaymentDiscountTerms = value; }
			get { return this._applicableTradePaymentDiscountTerms; }
		}
	}
}
