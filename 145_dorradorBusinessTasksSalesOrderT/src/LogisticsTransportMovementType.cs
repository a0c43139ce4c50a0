using System;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1
{
	#region Using directives

	#endregion

	/// <summary>
	/// Transportation by road, rail, air or sea.
	/// </summary>
	[XmlTypeAttribute(Namespace="urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[Serializable()]
	public partial class LogisticsTransportMovementType 
	{
		private CodeType _modeCode;

		private IDType _id;

		/// <summary>
		/// Class constructor
		/// </summary>
		public LogisticsTransportMovementType()
		{
			this._id = new IDType();
			this._modeCode = new CodeType();
		}

		/// <summary>
		/// Coded type of transport in use.
		/// </summary>
		public CodeType ModeCode
		{
			set { this._modeCode = value; }
			get { return this._modeCode; }
		}

		/// <summary>
		/// The identification of the means of transport to transport the item(s).
		/// </summary>
		public IDType ID
		{
			set { this._id = value; }
			get { return this._id; }
		}
	}
}
