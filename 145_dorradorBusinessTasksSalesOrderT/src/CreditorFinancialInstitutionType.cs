using System;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1
{
	#region Using directives

	#endregion

	/// <summary>
	/// Information about the banking organisation, where accounts are held and/or financial services are used.
	/// </summary>
	[XmlTypeAttribute(Namespace="urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[Serializable()]
	public partial class CreditorFinancialInstitutionType 
	{
		private IDType _bICID;

		private IDType _germanBankleitzahlID;

		private TextType _name;

		/// <summary>
		/// Class constructor
		/// </summary>
		public CreditorFinancialInstitutionType()
		{
			this._name = new TextType();
			this._germanBankleitzahlID = new IDType();
			this._bICID = new IDType();
		}

		/// <summary>
		/// Business Identifier Code (SWIFT-BIC) is an 8 or 11 character code assigned by S.W.I.F.T. and used to identify a particular financial institution in financial transactions.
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
		/// Name of agent or institution.
		/// </summary>
		public TextType Name
		{
			set { this._name = value; }
			get { return this._name; }
		}
	}
}
