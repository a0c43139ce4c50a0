/*
 * Models payment discount terms for XmlSerializer in the reusable-aggregate namespace, combining a
 * basis date and period with basis amounts, a percentage and actual discount amounts. Every member
 * starts as an empty instance, so none is null on a new object. The amount lists carry XmlElement,
 * so each AmountType is written as its own repeated element rather than inside a wrapper.
 */
using System.Xml.Serialization;
using System.Collections.Generic;
using System;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1 {


	/// <summary>
	/// TradePaymentDiscountTermsType
	/// </summary>
	[System.SerializableAttribute()]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Xml.Serialization.XmlTypeAttribute(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
	public class TradePaymentDiscountTermsType
	{
		private DateTimeType _basisDateTime;
		private MeasureType _basisPeriodMeasure;
		private List<AmountType> _basisAmount;
		private PercentType _calculationPercent;
		private List<AmountType> _actualDiscountAmount;
		/// <summary>
		/// XmlSerializer uses this public parameterless constructor when reading. The defaults also
		/// let a caller append to BasisAmount or ActualDiscountAmount without creating the lists
		/// first.
		/// </summary>
		public TradePaymentDiscountTermsType()
		{
			_actualDiscountAmount = new List<AmountType>();
			_calculationPercent = new PercentType();
			_basisAmount = new List<AmountType>();
			_basisPeriodMeasure = new MeasureType();
			_basisDateTime = new DateTimeType();
		}

		public DateTimeType BasisDateTime
		{
			get
			{
				return _basisDateTime;
			}
			set
			{
				_basisDateTime = value;
			}
		}

		public MeasureType BasisPeriodMeasure
		{
			get
			{
				return _basisPeriodMeasure;
			}
			set
			{
				_basisPeriodMeasure = value;
			}
		}

		[System.Xml.Serialization.XmlElement("BasisAmount")]
		public List<AmountType> BasisAmount
		{
			get
			{
				return _basisAmount;
			}
			set
			{
				_basisAmount = value;
			}
		}

		public PercentType CalculationPercent
		{
			get
			{
				return _calculationPercent;
			}
			set
			{
				_calculationPercent = value;
			}
		}

		[System.Xml.Serialization.XmlElement("ActualDiscountAmount")]
		public List<AmountType> ActualDiscountAmount
		{
			get
			{
				return _actualDiscountAmount;
			}
			set
			{
				_actualDiscountAmount = value;
			}
		}
	}
}
