using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1
{
	#region Using directives

	#endregion

	/// <summary>
	/// A specifiation of the applicable payments means code for this trade settlement.
	/// </summary>
	[XmlTypeAttribute(Namespace="urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[Serializable()]
	public partial class TradeSettlementPaymentMeansType 
	{
		private PaymentMeansCodeType _typeCode;

		private List<TextType> _information;

		private List<IDType> _id;

		private DebtorFinancialAccountType _payerPartyDebtorFinancialAccount;

		private CreditorFinancialAccountType _payeePartyCreditorFinancialAccount;

		private DebtorFinancialInstitutionType _payerSpecifiedDebtorFinancialInstitution;

		private CreditorFinancialInstitutionType _payeeSpecifiedCreditorFinancialInstitution;

		/// <summary>
		/// Class constructor
		/// </summary>
		public TradeSettlementPaymentMeansType()
		{
			this._payeeSpecifiedCreditorFinancialInstitution = new CreditorFinancialInstitutionType();
			this._payerSpecifiedDebtorFinancialInstitution = new DebtorFinancialInstitutionType();
			this._payeePartyCreditorFinancialAccount = new CreditorFinancialAccountType();
			this._payerPartyDebtorFinancialAccount = new DebtorFinancialAccountType();
			this._id = new List<IDType>();
			this._information = new List<TextType>();
			this._typeCode = new PaymentMeansCodeType();
		}

		/// <summary>
		/// An indication of the method of payment by assigning the appropriate coding.
		/// </summary>
		public PaymentMeansCodeType TypeCode
		{
			set { this._typeCode = value; }
			get { return this._typeCode; }
		}

		/// <summary>
		/// A textual definition of a specified payment mean.
		/// </summary>
		[XmlElementAttribute("Information")]
		public List<TextType> Information
		{
			set { this._information = value; }
			get { return this._information; }
		}

		/// <summary>
		/// A unique identifier for the settlement blocking document for the specific payment method.
		/// </summary>
		[XmlElementAttribute("ID")]
		public List<IDType> ID
		{
			set { this._id = value; }
			get { return this._id; }
		}

		/// <summary>
		/// An identification of a bank account to which the payment was addressed.
		/// </summary>
		public DebtorFinancialAccountType PayerPartyDebtorFinancialAccount
		{
			set { this._payerPartyDebtorFinancialAccount = value; }
			get { return this._payerPartyDebtorFinancialAccount; }
		}

		/// <summary>
		/// An identification of a bank account the payee used to receive the payment.
		/// </summary>
		public CreditorFinancialAccountType PayeePartyCreditorFinancialAccount
		{
			set { this._payeePartyCreditorFinancialAccount = value; }
			get { return this._payeePartyCreditorFinancialAccount; }
		}

		/// <summary>
		/// An identification of a bank typically used to settle a payment.
		/// </summary>
		public DebtorFinancialInstitutionType PayerSpecifiedDebtorFinancialInstitution
		{
			set { this._payerSpecifiedDebtorFinancialInstitution = value; }
			get { return this._payerSpecifiedDebtorFinancialInstitution; }
		}

		/// <summary>
		/// An identification of a bank typically used to receive a payment.
		/// </summary>
		public CreditorFinancialInstitutionType PayeeSpecifiedCreditorFinancialInstitution
		{
			set { this._payeeSpecifiedCreditorFinancialInstitution = value; }
			get { return this._payeeSpecifiedCreditorFinancialInstitution; }
		}
	}
}
