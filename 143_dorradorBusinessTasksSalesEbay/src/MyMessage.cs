/*
 * Holds one message taken from the service's message type as a read-only snapshot and turns it
 * into an XML fragment. gbInitializeMessageType copies the service values into private fields, and
 * gsXml later reads them back through the public properties. For that reason gsXml should run
 * after initialization; before it, every element carries the field defaults. sItemID is the only
 * value that can be changed from outside after the object is built.
 */
using System;

using dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Sales.Ebay
{
	public class MyMessage
	{

        #region Felder

        private string msMessageID;
        private DateTime mdtCreationDate;
        private long mlFolderID;
        private string msItemID;
        private DateTime mdtReceiveDate;
        private string msSender;
        private string msSubject;
        private string msText;
        /// <summary>
        /// Stays false unless the service marks the read flag as specified. mbFlagged below follows
        /// the same rule.
        /// </summary>
        private Boolean mbRead;
        private string msSendToName;
        private Boolean mbFlagged;
        private string msExternalMessageID;

        #endregion Felder

        #region Eigenschaften

        public string sMessageID
        {
            get
            {
                return msMessageID;
            }
        }

        public DateTime dtCreationDate
        {
            get
            {
                return mdtCreationDate;
            }
        }

        public long lFolderID
        {
            get
            {
                return mlFolderID;
            }
        }

        /// <summary>
        /// A value set here is overwritten by a later gbInitializeMessageType call only if the
        /// service's ItemID is non-null.
        /// </summary>
        public String sItemID
        {
            get
            {
                return msItemID;
            }
            set
            {
                msItemID = value;
            }
        }

        public DateTime dtReceiveDate
        {
            get
            {
                return mdtReceiveDate;
            }
        }

        public string sSender
        {
            get
            {
                return msSender;
            }
        }

        public string sSubject
        {
            get
            {
                return msSubject;
            }
        }

        public string sText
        {
            get
            {
                return msText;
            }
        }

        public Boolean bRead
        {
            get
            {
                return mbRead;
            }
        }

        public string sSendToName
        {
            get
            {
                return msSendToName;
            }
        }

        public Boolean bFlagged
        {
            get
            {
                return mbFlagged;
            }
        }

        public string sExternalMessageID
        {
            get
            {
                return msExternalMessageID;
            }
        }

        #endregion Eigenschaften

        #region Methoden

        /// <summary>
        /// Each optional value is copied only when its Specified flag is set or its reference is
        /// non-null. A missing value therefore leaves the earlier field value in place, so a
        /// repeated call merges instead of resetting. The method always returns true, and a null
        /// argument throws at the first property access.
        /// </summary>
        public Boolean gbInitializeMessageType(MyMessagesMessageType oMyMessageType)
        {
            if (oMyMessageType.CreationDateSpecified)
                mdtCreationDate = oMyMessageType.CreationDate;

            if (oMyMessageType.ReceiveDateSpecified)
                mdtReceiveDate = oMyMessageType.ReceiveDate;

            if (oMyMessageType.Folder != null)
                mlFolderID = oMyMessageType.Folder.FolderID;

            if (oMyMessageType.ItemID != null)
                msItemID = oMyMessageType.ItemID;

            if (oMyMessageType.MessageID != null)
                msMessageID = oMyMessageType.MessageID;

            if (oMyMessageType.ReadSpecified)
                mbRead = oMyMessageType.Read;

            // Sender, subject and text are copied without a null check, so a repeated call that
            // lacks them sets these fields back to null.
            msSender = oMyMessageType.Sender;
            msSubject = oMyMessageType.Subject;
            msText = oMyMessageType.Text;

            if (oMyMessageType.SendToName != null)
                msSendToName = oMyMessageType.SendToName;

            if (oMyMessageType.FlaggedSpecified)
                mbFlagged = oMyMessageType.Flagged;

            if (oMyMessageType.ExternalMessageID != null)
                msExternalMessageID = oMyMessageType.ExternalMessageID;

            return true;
        }

        /// <summary>
        /// Gibt die Nachricht als XML-String zurück.
        /// </summary>
        public string gsXml()
        {
            FastString f = new FastString();

            f.bAppend("<MyMessage>");

            // A date equal to DataTypeFunctions.dtNull counts as absent and produces an empty
            // element, so the CreationDate and ReceiveDate tags are always present.
            if (dtCreationDate != DataTypeFunctions.dtNull)
                f.bAppend(ToolFunctions.msGetXmlElement("CreationDate", DataTypeFunctions.gsCStr(dtCreationDate)));
            else
                f.bAppend(ToolFunctions.msGetXmlElement("CreationDate", String.Empty));

            if (dtReceiveDate != DataTypeFunctions.dtNull)
               f.bAppend(ToolFunctions.msGetXmlElement("ReceiveDate", DataTypeFunctions.gsCStr(dtReceiveDate)));
            else
                f.bAppend(ToolFunctions.msGetXmlElement("ReceiveDate", String.Empty));
                
            // Flags and the folder ID are value types and always go through the shared string
            // conversion. The string fields below are passed to the element helper as they are,
            // null included.
            f.bAppend(ToolFunctions.msGetXmlElement("Flagged", DataTypeFunctions.gsCStr(bFlagged)));
            f.bAppend(ToolFunctions.msGetXmlElement("Read", DataTypeFunctions.gsCStr(bRead)));
            f.bAppend(ToolFunctions.msGetXmlElement("FolderID", DataTypeFunctions.gsCStr(lFolderID)));
            f.bAppend(ToolFunctions.msGetXmlElement("ItemID", sItemID));
            f.bAppend(ToolFunctions.msGetXmlElement("MessageID", sMessageID));
            f.bAppend(ToolFunctions.msGetXmlElement("ExternalMessageID", sExternalMessageID));
            f.bAppend(ToolFunctions.msGetXmlElement("Sender", sSender));
            f.bAppend(ToolFunctions.msGetXmlElement("SendToName", sSendToName));
            // Subject and text use the CData variant of the element helper, while every other
            // string uses the plain one.
            f.bAppend(ToolFunctions.msGetCDataXmlElement("Subject", sSubject));
            f.bAppend(ToolFunctions.msGetCDataXmlElement("Text", sText));
            f.bAppend("</MyMessage>");

            // The order of the appends fixes the order of the child elements inside MyMessage.
            return f.sString;
        }

        #endregion Methoden
	}
}
