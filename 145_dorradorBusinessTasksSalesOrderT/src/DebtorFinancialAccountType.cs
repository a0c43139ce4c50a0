using System;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1
{
	#region Using directives

	#endregion

	/// <summary>
	/// Information about a financial account of the debtor  for direct debit.
	/// </summary>
	[XmlTypeAttribute(Namespace="urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[Serializable()]
	public partial class DebtorFinancialAccountType 
	{
		private IDType _iBANID;

		private IDType _proprietaryID;

		/// <summary>
		/// Class constructor
		/// </summary>
		public DebtorFinancialAccountType()
		{
			this._proprietaryID = new IDType();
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
		/// Another form of account number, proprietary to specific institution.
		/// </summary>
		public IDType ProprietaryID
		{
			set { this._proprietaryID = value; }
			get { return this._proprietaryID; }
		}
	}
}
