using System;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1
{
	#region Using directives

	#endregion

	/// <summary>
	/// A date in a particular representation.
	/// </summary>
	[XmlTypeAttribute(Namespace="urn:un:unece:uncefact:data:standard:UnqualifiedDataType:15")]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[Serializable()]
	public partial class DateTimeType 
	{
		private DateTimeTypeDateTimeString _item;

		/// <summary>
		/// Class constructor
		/// </summary>
		public DateTimeType() 
		{
			this._item = new DateTimeTypeDateTimeString();
		}

		/// <summary>
		/// Class constructor
		/// </summary>
		public DateTimeType( DateTime dtValue ) : this()
		{
			this.Item.SetDate( dtValue );
		}

		/// <summary>
		/// Serialized as a DateTimeString child element carrying the format attribute and the text
		/// value.
		/// </summary>
		[XmlElementAttribute("DateTimeString")]
		public DateTimeTypeDateTimeString Item
		{
			set { this._item = value; }
			get { return this._item; }
		}
	}

	/// <summary>
	/// DateTimeString
	/// </summary>
	[XmlTypeAttribute(AnonymousType=true, Namespace="urn:un:unece:uncefact:data:standard:UnqualifiedDataType:15")]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[Serializable()]
	public partial class DateTimeTypeDateTimeString 
	{

		private String _format;

		private String _value;

		/// <summary>
		/// Class constructor
		/// </summary>
		public DateTimeTypeDateTimeString()
		{
		}

		/// <summary>
		/// Class constructor
		/// </summary>
		public DateTimeTypeDateTimeString( DateTime dtValue ): this()
		{
			this.SetDate( dtValue );
		}

		/// <summary>
		/// Class constructor
		/// </summary>
		public DateTimeTypeDateTimeString( string sValue ) 
		{
			this._format = "102"; // default to YYYYMMDD
			this._value = sValue;
		}

		/// <summary>
		/// Class constructor
		/// </summary>
		public DateTimeTypeDateTimeString( string sFormat, string sValue ) 
		{
			this._format = sFormat;
			this._value = sValue;
		}

		/// <summary>
		/// Code for the DateTime format.
		/// </summary>
		[XmlAttributeAttribute()]
		public String format
		{
			set { this._format = value; }
			get { return this._format; }
		}

		[XmlTextAttribute()]
		public String Value
		{
			set { this._value = value; }
			get { return this._value; }
		}

		/// <summary>
		/// Get Date
		/// </summary>
		public DateTime dtGetDate()
		{	
			DateTime dtResult;

			DateTime.TryParseExact( this.Value, ZUGFeRDHelper.DateTimeType.sGetFormat(this.format), ZUGFeRDHelper.oCulture, System.Globalization.DateTimeStyles.None, out dtResult  );

			return dtResult;
		}

		/// <summary>
		/// Set Datetime - Uses the default date format (YYYYMMDD)
		/// </summary>
		/// <param name="dtValue"></param>
		public void SetDate( DateTime dtValue )
		{
			this.SetDate( dtValue, "102" );	
		}

		/// <summary>
		/// Set Datetime
		/// </summary>
		/// <param name="dtValue"></param>
		/// <param name="sFormatCode"></param>
		public void SetDate( DateTime dtValue, string sFormatCode )
		{
			this.format = sFormatCode;
			this.Value = dtValue.ToString( ZUGFeRDHelper.DateTimeType.sGetFormat(sFormatCode), ZUGFeRDHelper.oCulture  );	
		}
	}
}
