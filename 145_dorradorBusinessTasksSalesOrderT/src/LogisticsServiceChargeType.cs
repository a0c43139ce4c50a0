using System;
using System.Collections.Generic;
using System.Text;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1
{
	#region Using directives

	#endregion

	/// <summary>
	/// Costs for charges rendered in connection with the provision of logistic services.
	/// </summary>
	[XmlTypeAttribute(Namespace="urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[Serializable()]
	public partial class LogisticsServiceChargeType 
	{
		private List<TextType> _description;

		private List<AmountType> _appliedAmount;

		private List<TradeTaxType> _appliedTradeTax;

		/// <summary>
		/// Class constructor
		/// </summary>
		public LogisticsServiceChargeType()
		{
			this._appliedTradeTax = new List<TradeTaxType>();
			this._appliedAmount = new List<AmountType>();
			this._description = new List<TextType>();
		}

		/// <summary>
		/// Get Description, adds CarriageReturn to multi-item descriptions
		/// </summary>
		internal string GetDescription()
		{
			if (this.Description != null && this.Description.Count > 0 )
			{
				StringBuilder result = new StringBuilder();
				foreach ( TextType oText in this.Description )
					result.AppendLine( oText.Value );
	
				return result.ToString();
			}
			else
				return string.Empty;
		}

		/// <summary>
		/// A code or text describing the type of charge/fee on cost-level (billing-related cost) or position-level.
		/// </summary>
		[XmlElementAttribute("Description")]
		public List<TextType> Description
		{
			set { this._description = value; }
			get { return this._description; }
		}

		/// <summary>
		/// The total charge/fee amount without invoice tax.
		/// </summary>
		[XmlElementAttribute("AppliedAmount")]
		public List<AmountType> AppliedAmount
		{
			set { this._appliedAmount = value; }
			get { return this._appliedAmount; }
		}

		/// <summary>
		/// The duty/tax which is applicable to the charge/fee.
		/// </summary>
		[XmlElementAttribute("AppliedTradeTax")]
		public List<TradeTaxType> AppliedTradeTax
		{
			set { this._appliedTradeTax = value; }
			get { return this._appliedTradeTax; }
		}
	}
}
