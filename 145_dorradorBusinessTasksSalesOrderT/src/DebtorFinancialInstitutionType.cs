using System;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1
{
	#region Using directives

	#endregion

	/// <summary>
	/// Bank plus country data for the debtor.
	/// </summary>
	[XmlTypeAttribute(Namespace="urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[Serializable()]
	public partial class DebtorFinancialInstitutionType 
	{
		private IDType _bICID;

		private IDType _germanBankleitzahlID;

		private TextType _name;

		/// <summary>
		/// Class constructor
		/// </summary>
		public DebtorFinancialInstitutionType()
		{
			this._name = new TextType();
			this._germanBankleitzahlID = new IDType();
			this._bICID = new IDType();
		}

		/// <summary>
		/// The Business Identifier Code (BIC) is the SWIFT code that is unique for each bank.
		/// </summary>
		public IDType BICID
		{
			set { this._bICID = value; }
			get { return this._bICID; }
		}

		/// <summary>
		/// A identification of an agent or an institution using the GermanBankleitzahl.
		/// </summary>
		public IDType GermanBankleitzahlID
		{
			set { this._germanBankleitzahlID = value; }
			get { return this._germanBankleitzahlID; }
		}

		/// <summary>
		/// Name of the debtor's bank.
		/// </summary>
		public TextType Name
		{
			set { this._name = value; }
			get { return this._name; }
		}
	}
}
