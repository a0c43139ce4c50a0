/*
 * Holds one eBay dispute as read-only properties, together with its message list and a ListedItem.
 * gbInitializeDisputeType fills it from the API's DisputeType, copying only the fields flagged as
 * specified and placing each message by creation time. gsXml writes the state as a DisputeItem
 * element, and gbInit reads that same layout back, so the two must change together.
 */
using System;
using dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace  dorrador.BusinessTasks.Sales.Ebay
{
	/// <summary>
	/// Fields stay at their defaults until one of the two init methods runs; gsXml calls
	/// oItem.gsXml, so moItem must be set by an init first.
	/// </summary>
	public class DisputeItem
	{
		
		private ListedItem moItem;
		public ListedItem oItem {
			get {return moItem;}
		}
		private string msBuyerUserID;
		public string sBuyerUserID {
			get {return msBuyerUserID;}
		}
		private DateTime mdtCreatedTime;
		public DateTime dtCreatedTime {
			get {return mdtCreatedTime;}
		}
		private Items.wfDisputeExplanation moDisputeExplanation;
		public Items.wfDisputeExplanation oDisputeExplanation {
			get {return moDisputeExplanation;}
		}
		private string msDisputeID;
		public string sDisputeID {
			get {return msDisputeID;}
		}
		private DateTime mdtModifiedTime;
		public DateTime dtModifiedTime {
			get {return mdtModifiedTime;}
		}
		private Items.wfDisputeReason moDisputeReason;
		public Items.wfDisputeReason oDisputeReason {
			get {return moDisputeReason;}
		}
		private string msTransactionID;
		public string sTransactionID {
			get {return msTransactionID;}
		}
		private bool mbEscalation;
		public bool bEscalation {
			get {return mbEscalation;}
		}
		/// <summary>
		/// Created with the instance, so message loops never meet null; both init methods add to it
		/// without clearing it.
		/// </summary>
		private Collection moMessages = new Collection();
		public Collection oMessages {
			get {return moMessages;}
		}
		private Items.wfDisputeRecordType moDisputeRecordType;
		public Items.wfDisputeRecordType oDisputeRecordType {
			get {return moDisputeRecordType;}
		}
		private Items.wfDisputeState moDisputeState;
		public Items.wfDisputeState oDisputeState {
			get {return moDisputeState;}
		}
		private Items.wfDisputeStatus moDisputeStatus;
		public Items.wfDisputeStatus oDisputeStatus {
			get {return moDisputeStatus;}
		}
		private string msOtherPartyName;
		public string sOtherPartyName {
			get {return msOtherPartyName;}
		}
		
		/// <summary>
		/// Returns false only when the item cannot be initialized, and by then every dispute field
		/// and message has already been filled.
		/// </summary>
		public bool gbInitializeDisputeType(ClientInfo oClientInfo, DisputeType oDisputeType)
		{
			if (!string.IsNullOrEmpty(oDisputeType.BuyerUserID)) {msBuyerUserID = oDisputeType.BuyerUserID;}
			if (oDisputeType.DisputeCreatedTimeSpecified == true) {mdtCreatedTime = oDisputeType.DisputeCreatedTime;}
			if (oDisputeType.DisputeModifiedTimeSpecified == true) {mdtModifiedTime = oDisputeType.DisputeModifiedTime;}
			if (!(oDisputeType.OtherPartyName == null)) {msOtherPartyName = oDisputeType.OtherPartyName;}
			// These enum casts map by numeric value, so the wf enums must keep the same underlying
			// values as the API types.
			if (oDisputeType.DisputeExplanationSpecified == true) {moDisputeExplanation = (Items.wfDisputeExplanation) oDisputeType.DisputeExplanation;}
			// DisputeID is copied without a check, so a null from the API replaces any earlier
			// value.
			msDisputeID = oDisputeType.DisputeID;
			if (oDisputeType.DisputeReasonSpecified == true) {moDisputeReason = (Items.wfDisputeReason) oDisputeType.DisputeReason;}
			if (!string.IsNullOrEmpty(oDisputeType.TransactionID)) {msTransactionID = oDisputeType.TransactionID;}
			if (oDisputeType.EscalationSpecified == true) {mbEscalation = oDisputeType.Escalation;}
			if (oDisputeType.DisputeRecordTypeSpecified == true) {moDisputeRecordType = (Items.wfDisputeRecordType) oDisputeType.DisputeRecordType;}
			if (oDisputeType.DisputeStateSpecified == true) {moDisputeState = (Items.wfDisputeState) oDisputeType.DisputeState;}
			if (oDisputeType.DisputeStatusSpecified == true) {moDisputeStatus = (Items.wfDisputeStatus) oDisputeType.DisputeStatus;}
			
			// -1 is the value Add receives when no stored message is older than the new one.
			int lIndex = -1;
			if (!(oDisputeType.DisputeMessage == null))
			{
				foreach (DisputeMessageType oDisputeMessageType in oDisputeType.DisputeMessage)
				{
					DisputeMessage oMessage = new DisputeMessage();
					oMessage.gbInitializeDisputeMessageType(oClientInfo, oDisputeMessageType);
					
					// The scan finds the first stored message created earlier than the new one and
					// passes its position to Add. Example: with stored times 10:00 and 09:00, a
					// new 09:30 message gives lIndex 1.
					int lLast = moMessages.Count() - 1;
					for (int i = 0; i <= lLast; i++)
					{
						if ((oMessage.dtCreationTime > ((DisputeMessage) moMessages[i]).dtCreationTime))
						{
							lIndex = i;
							break;
						}
					}
					
					moMessages.Add(oMessage, "", lIndex);
					// Reset for the next message, since the scan sets lIndex only on a hit.
					lIndex = -1;
				}
			}
			
			// Each call replaces any previous ListedItem with a new one.
			moItem = new ListedItem();
			if (!(moItem.gbInitializeItemItemType(oClientInfo, oDisputeType.Item))) {return false;}
			
			return true;
		}
		
		/// <summary>
		/// The element names must match the ones gbInit reads. Messages are written in collection
		/// order, and gbInit keeps that order when reading them back.
		/// </summary>
		public string gsXml()
		{
			FastString oSb = new FastString();
			oSb.bAppend("<DisputeItem>");
			
			oSb.bAppend(ToolFunctions.msGetXmlElement("Escalation", DataTypeFunctions.gsCStr(bEscalation)));
			oSb.bAppend(ToolFunctions.msGetXmlElement("CreatedTime", DataTypeFunctions.gsCStr(dtCreatedTime)));
			oSb.bAppend(ToolFunctions.msGetXmlElement("ModifiedTime", DataTypeFunctions.gsCStr(dtModifiedTime)));
			oSb.bAppend(ToolFunctions.msGetXmlElement("DisputeExplanation", DataTypeFunctions.gsCStr(oDisputeExplanation)));
			oSb.bAppend(ToolFunctions.msGetXmlElement("DisputeReason", DataTypeFunctions.gsCStr(oDisputeReason)));
			oSb.bAppend(ToolFunctions.msGetXmlElement("DisputeRecordType", DataTypeFunctions.gsCStr(oDisputeRecordType)));
			oSb.bAppend(ToolFunctions.msGetXmlElement("DisputeState", DataTypeFunctions.gsCStr(oDisputeState)));
			oSb.bAppend(ToolFunctions.msGetXmlElement("DisputeStatus", DataTypeFunctions.gsCStr(oDisputeStatus)));
			
			// The nested Item element comes from ListedItem; gbInit finds it again with
			// selectSingleNode("Item").
			oSb.bAppend(oItem.gsXml(true));
			
			oSb.bAppend("<Messages>");				
			foreach (DisputeMessage oDisputeMessage in oMessages)
			{
			oSb.bAppend(oDisputeMessage.gsXml());
			}
			oSb.bAppend("</Messages>");				
			
			
			oSb.bAppend(ToolFunctions.msGetXmlElement("BuyerUserID", sBuyerUserID));
			oSb.bAppend(ToolFunctions.msGetXmlElement("DisputeID", sDisputeID));
			oSb.bAppend(ToolFunctions.msGetXmlElement("OtherPartyName", sOtherPartyName));
			
			oSb.bAppend(ToolFunctions.msGetXmlElement("TransactionID", sTransactionID));
			
			oSb.bAppend("</DisputeItem>");
			
			return oSb.sString;
		}
		
		/// <summary>
		/// Restores the state written by gsXml and always returns true, whatever the item or
		/// message parsing reports.
		/// </summary>
		public bool gbInit(ClientInfo oClientInfo, XmlNode oNode)
		{
			mbEscalation = ToolFunctions.mbGetXmlText(oNode, "Escalation");
			mdtCreatedTime = DataTypeFunctions.gdtCDate(ToolFunctions.msGetXmlText(oNode, "CreatedTime"));
			mdtModifiedTime = DataTypeFunctions.gdtCDate(ToolFunctions.msGetXmlText(oNode, "ModifiedTime"));
			// Enum values are read back as integers and cast.
			moDisputeExplanation = (Items.wfDisputeExplanation) ToolFunctions.mlGetXmlText(oNode, "DisputeExplanation");
			moDisputeReason = (Items.wfDisputeReason) ToolFunctions.mlGetXmlText(oNode, "DisputeReason");
			moDisputeRecordType = (Items.wfDisputeRecordType) ToolFunctions.mlGetXmlText(oNode, "DisputeRecordType");
			moDisputeState = (Items.wfDisputeState) ToolFunctions.mlGetXmlText(oNode, "DisputeState");
			moDisputeStatus = (Items.wfDisputeStatus) ToolFunctions.mlGetXmlText(oNode, "DisputeStatus");
			
			moItem = new ListedItem();
			moItem.gbInitializeXmlItem(oClientInfo, oNode.selectSingleNode("Item").xml);
			
			XmlNode oMessages = oNode.selectSingleNode("Messages");
			// Messages are added in document order without re-sorting, which keeps the order gsXml
			// wrote.
			if ((!(oMessages == null)) && (!(oMessages.childNodes() == null)))
			{
				foreach (XmlNode oChildnode in oMessages.childNodes())
				{
					DisputeMessage oMessage = new DisputeMessage();
					oMessage.gbInit(oChildnode);
					moMessages.Add(oMessage, "");
				}
			}
			
			msBuyerUserID = ToolFunctions.msGetXmlText(oNode, "BuyerUserID");
			msDisputeID = ToolFunctions.msGetXmlText(oNode, "DisputeID");
			msOtherPartyName = ToolFunctions.msGetXmlText(oNode, "OtherPartyName");
			msTransactionID = ToolFunctions.msGetXmlText(oNode, "TransactionID");
			
			return true;
		}
		
	}
}
