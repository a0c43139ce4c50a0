using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1
{
	#region Using directives

	#endregion

	/// <summary>
	/// The amount of the penalty.
	/// </summary>
	[XmlTypeAttribute(Namespace="urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[Serializable()]
	public partial class TradePaymentPenaltyTermsType 
	{
		private DateTimeType _basisDateTime;

		private MeasureType _basisPeriodMeasure;

		private List<AmountType> _basisAmount;

		private PercentType _calculationPercent;

		private List<AmountType> _actualPenaltyAmount;

		/// <summary>
		/// Class constructor
		/// </summary>
		public TradePaymentPenaltyTermsType()
		{
			this._actualPenaltyAmount = new List<AmountType>();
			this._calculationPercent = new PercentType();
			this._basisAmount = new List<AmountType>();
			this._basisPeriodMeasure = new MeasureType();
			this._basisDateTime = new DateTimeType();
		}

		/// <summary>
		/// The penalty's date and time.
		/// </summary>
		public DateTimeType BasisDateTime
		{
			set { this._basisDateTime = value; }
			get { return this._basisDateTime; }
		}

		/// <summary>
		/// The reporting period of the penalty in units of time.
		/// </summary>
		public MeasureType BasisPeriodMeasure
		{
			set { this._basisPeriodMeasure = value; }
			get { return this._basisPeriodMeasure; }
		}

		/// <summary>
		/// The penalty amount from which the actual penalty amount is calculated.
		/// </summary>
		[XmlElementAttribute("BasisAmount")]
		public List<AmountType> BasisAmount
		{
			set { this._basisAmount = value; }
			get { return this._basisAmount; }
		}

		/// <summary>
		/// The rate used to calculate the penalty.
		/// </summary>
		public PercentType CalculationPercent
		{
			set { this._calculationPercent = value; }
			get { return this._calculationPercent; }
		}

		/// <summary>
		/// The amount of the penalty.
		/// </summary>
		[XmlElementAttribute("ActualPenaltyAmount")]
		public List<AmountType> ActualPenaltyAmount
		{
			set { this._actualPenaltyAmount = value; }
			get { return this._actualPenaltyAmount; }
		}
	}
}
