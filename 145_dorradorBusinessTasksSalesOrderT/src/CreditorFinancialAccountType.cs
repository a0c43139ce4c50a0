using System;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1
{
	#region Using directives

	#endregion

	/// <summary>
	/// Information about the financial account of the creditor.
	/// </summary>
	[XmlTypeAttribute(Namespace="urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[Serializable()]
	public partial class CreditorFinancialAccountType 
	{
		private IDType _iBANID;

		private TextType _accountName;

		private IDType _proprietaryID;

		/// <summary>
		/// Class constructor
		/// </summary>
		public CreditorFinancialAccountType()
		{
			this._proprietaryID = new IDType();
			this._accountName = new TextType();
			this._iBANID = new IDType();
		}

		/// <summary>
		/// International Bank Account Number, internationally standardised system of identifying bank accounts across national borders to facilitate the communication and processing of cross border transactions in a way which is understood by all participating banks.
		/// </summary>
		public IDType IBANID
		{
			set { this._iBANID = value; }
			get { return this._iBANID; }
		}

		/// <summary>
		/// Account name used by the bank.
		/// </summary>
		public TextType AccountName
		{
			set { this._accountName = value; }
			get { return this._accountName; }
		}

		/// <summary>
		/// Another form of account number, proprietary to specific institution.
		/// </summary>
		public IDType ProprietaryID
		{
			set { this._proprietaryID = value; }
			get { return this._proprietaryID; }
		}
	}
}
