using System;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1
{
	#region Using directives

	#endregion

	/// <summary>
	/// Charge or allowance period expressed in either dates or in case of relative term (e.g. 30 days), in a start and end dates.
	/// </summary>
	[XmlTypeAttribute(Namespace="urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[Serializable()]
	public partial class SpecifiedPeriodType 
	{
		private DateTimeType _startDateTime;

		private DateTimeType _endDateTime;

		private DateTimeType _completeDateTime;

		/// <summary>
		/// Class constructor
		/// </summary>
		public SpecifiedPeriodType()
		{
			this._completeDateTime = new DateTimeType();
			this._endDateTime = new DateTimeType();
			this._startDateTime = new DateTimeType();
		}

		/// <summary>
		/// The charge or allowance start date
		/// </summary>
		public DateTimeType StartDateTime
		{
			set { this._startDateTime = value; }
			get { return this._startDateTime; }
		}

		/// <summary>
		/// The charge or allowance end date
		/// </summary>
		public DateTimeType EndDateTime
		{
			set { this._endDateTime = value; }
			get { return this._endDateTime; }
		}

		/// <summary>
		/// The charge or allowance period
		/// </summary>
		public DateTimeType CompleteDateTime
		{
			set { this._completeDateTime = value; }
			get { return this._completeDateTime; }
		}
	}
}
