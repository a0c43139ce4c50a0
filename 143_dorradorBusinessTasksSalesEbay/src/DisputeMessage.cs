/*
 * Holds one dispute message with its time, ID, text and sender. It is filled from the API's
 * DisputeMessageType or from the XML that gsXml writes, and it offers an HTML view of the text for
 * display.
 */
using System;
using dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace  dorrador.BusinessTasks.Sales.Ebay
{
	public class DisputeMessage
	{
		
		
		private DateTime mdtCreationTime;
		public DateTime dtCreationTime {
			get {return mdtCreationTime;}
		}
		private int mlMessageID;
		public int lMessageID {
			get {return mlMessageID;}
		}
		private string msMessageText;
		public string sMessageText {
			get {return msMessageText;}
		}
		/// <summary>
		/// HTML-encodes the text, then turns line breaks into &lt;br&gt;. CRLF is replaced before
		/// LF, so a Windows line end becomes one &lt;br&gt; and leaves no stray CR; "a\r\nb" yields
		/// "a&lt;br&gt;b".
		/// </summary>
		public string sMessageTextHtml {
			get {
				string sTmp = System.Net.WebUtility.HtmlEncode(msMessageText);
				sTmp = StringFunctions.Replace(sTmp, StringFunctions.vbCrLf(), "<br>", true);
				sTmp = StringFunctions.Replace(sTmp, StringFunctions.vbLf(), "<br>", true);
				return sTmp;
			}
		}
		/// <summary>
		/// The API value is cast to this enum, so the member order Buyer, Seller, eBay sets numbers
		/// that must match the API type.
		/// </summary>
		public enum wfMessageSource
		{
			Buyer,
			Seller,
			eBay
		}
		private wfMessageSource moMessageSource;
		public wfMessageSource oMessageSource {
			get {return moMessageSource;}
		}
		
		/// <summary>
		/// Copies only the fields flagged as specified, except MessageText, which is always taken
		/// and may be null. Always returns true.
		/// </summary>
		public bool gbInitializeDisputeMessageType(ClientInfo oClientInfo, DisputeMessageType oDisputeMessageType)
		{
			if (oDisputeMessageType.MessageCreationTimeSpecified == true) {mdtCreationTime = oDisputeMessageType.MessageCreationTime;}
			if (oDisputeMessageType.MessageIDSpecified == true) {mlMessageID = oDisputeMessageType.MessageID;}
			msMessageText = oDisputeMessageType.MessageText;
			if (oDisputeMessageType.MessageSourceSpecified == true) {moMessageSource = (wfMessageSource) oDisputeMessageType.MessageSource;}
			return true;
		}
		
		public string gsXml()
		{
			FastString oSb = new FastString();
			oSb.bAppend("<Message>");
			oSb.bAppend(ToolFunctions.msGetXmlElement("CreationTime", DataTypeFunctions.gsCStr(dtCreationTime)));
			oSb.bAppend(ToolFunctions.msGetXmlElement("MessageID", DataTypeFunctions.gsCStr(lMessageID)));
			// The text goes into a CDATA section so its markup and line breaks survive the round
			// trip.
			oSb.bAppend(ToolFunctions.msGetCDataXmlElement("MessageText", sMessageText));
			oSb.bAppend(ToolFunctions.msGetXmlElement("MessageSource", DataTypeFunctions.gsCStr(oMessageSource)));
			oSb.bAppend("</Message>");
			
			return oSb.sString;
		}
		
		public bool gbInit(XmlNode oNode)
		{
			mdtCreationTime = DataTypeFunctions.gdtCDate(ToolFunctions.msGetXmlText(oNode, "CreationTime"));
			mlMessageID = ToolFunctions.mlGetXmlText(oNode, "MessageID");
			msMessageText = ToolFunctions.msGetXmlText(oNode, "MessageText");
			// The source is read as an integer and cast, matching how the enum value is expected
			// in the XML.
			moMessageSource = (wfMessageSource) DataTypeFunctions.glCInt(ToolFunctions.msGetXmlText(oNode, "MessageSource"));
			return true;
		}
		
	}
}
