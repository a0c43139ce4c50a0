/*
 * Describes one shipment condition: ids, names and descriptions for the condition, its shipping
 * location and its shipping service. It also holds expedited, international and free-delivery
 * flags, plus the price and hidden price as strings. gsXml writes every property as a flat XML
 * fragment, and gbInit reads the same element names back. A round trip only works while both
 * methods use identical names, so rename an element in both places at once. Booleans are written
 * as integer text. The three description fields go into CDATA elements, while names, ids and
 * prices use plain elements.
 */
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Sales.Ebay
{
	public class ShipmentCondition
	{
        private int mlShipmentConditionID;
        public int lShipmentConditionID
        {
            get { return mlShipmentConditionID;  }
            set { mlShipmentConditionID = value; }
        }

        private string msShippingLocationName;
        public string sShippingLocationName
        {
            get { return msShippingLocationName;  }
            set { msShippingLocationName = value; }
        }

        private int mlShippingServiceID;
        public int lShippingServiceID
        {
            get { return mlShippingServiceID;  }
            set { mlShippingServiceID = value; }
        }

        private string msShipmentConditionName;
        public string sShipmentConditionName
        {
            get { return msShipmentConditionName; }
            set { msShipmentConditionName = value; }
        }

        private string msShipmentConditionDesc;
        public string sShipmentConditionDesc
        {
            get { return msShipmentConditionDesc; }
            set { msShipmentConditionDesc = value; }
        }

        private string msShippingServiceName;
        public string sShippingServiceName
        {
            get { return msShippingServiceName;  }
            set { msShippingServiceName = value; }
        }

        private string msShippingLocationDesc;
        public string sShippingLocationDesc
        {
            get { return msShippingLocationDesc; }
            set { msShippingLocationDesc = value; }
        }

        private string msShippingServiceDesc;
        public string sShippingServiceDesc
        {
            get { return msShippingServiceDesc; }
            set { msShippingServiceDesc = value; }
        }

        private bool mbShippingServiceExpedited;
        public bool bShippingServiceExpedited
        {
            get { return mbShippingServiceExpedited; }
            set { mbShippingServiceExpedited = value; }
        }

        private bool mbShippingServiceInternational;
        public bool bShippingServiceInternational
        {
            get { return mbShippingServiceInternational; }
            set { mbShippingServiceInternational = value; }
        }

        /// <summary>
        /// Price is kept as a string, so gsXml and gbInit pass it through unchanged, with no number
        /// formatting. An empty price stays empty.
        /// </summary>
        private string msPrice; //s. GetShippingCalculationOption
        public string sPrice
        {
            get { return msPrice; }
            set { msPrice = value; }
        }

        private bool mbFreeDelivery;
        public bool bFreeDelivery
        {
            get { return mbFreeDelivery; }
            set { mbFreeDelivery = value; }
        }

        private string msHiddenPrice; //Ebay Express
        public string sHiddenPrice
        {
            get { return msHiddenPrice;  }
            set { msHiddenPrice = value; }
        }

        public string gsXml()
        {
            FastString sbXml = new FastString();
            // Each bool goes through glCInt and then gsCStr, so the XML holds integer text.
            // mbGetXmlText in gbInit must be able to read it back.
            sbXml.bAppend(ToolFunctions.msGetXmlElement("ShippingServiceExpedited", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(bShippingServiceExpedited))));
            sbXml.bAppend(ToolFunctions.msGetXmlElement("ShippingServiceInternational", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(bShippingServiceInternational))));
            sbXml.bAppend(ToolFunctions.msGetXmlElement("ShipmentConditionID", lShipmentConditionID.ToString()));
            sbXml.bAppend(ToolFunctions.msGetXmlElement("ShippingServiceID", lShippingServiceID.ToString()));
            // Price and HiddenPrice are written as raw text in plain elements, not CDATA.
            sbXml.bAppend(ToolFunctions.msGetXmlElement("Price", sPrice));
            sbXml.bAppend(ToolFunctions.msGetXmlElement("HiddenPrice", sHiddenPrice));
            // Descriptions use the CDATA helper, while the matching names just below use the plain
            // element helper.
            sbXml.bAppend(ToolFunctions.msGetCDataXmlElement("ShipmentConditionDesc", sShipmentConditionDesc));
            sbXml.bAppend(ToolFunctions.msGetXmlElement("ShipmentConditionName", sShipmentConditionName));
            sbXml.bAppend(ToolFunctions.msGetCDataXmlElement("ShippingLocationDesc", sShippingLocationDesc));
            sbXml.bAppend(ToolFunctions.msGetXmlElement("ShippingLocationName", sShippingLocationName));
            sbXml.bAppend(ToolFunctions.msGetCDataXmlElement("ShippingServiceDesc", sShippingServiceDesc));
            sbXml.bAppend(ToolFunctions.msGetXmlElement("ShippingServiceName", sShippingServiceName));
            // FreeDelivery is written the same way as the other two flags and read back with
            // mbGetXmlText.
            sbXml.bAppend(ToolFunctions.msGetXmlElement("FreeDelivery", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(bFreeDelivery))));
            return sbXml.sString;
        }

        /// <summary>
        /// Every property is overwritten with whatever the helpers return, including for elements
        /// that are missing. Values set before the call are not kept.
        /// </summary>
        public bool gbInit(XmlNode oNode)
        {
            bShippingServiceExpedited = ToolFunctions.mbGetXmlText(oNode, "ShippingServiceExpedited");
            bShippingServiceInternational = ToolFunctions.mbGetXmlText(oNode, "ShippingServiceInternational");
            lShipmentConditionID = ToolFunctions.mlGetXmlText(oNode, "ShipmentConditionID");
            lShippingServiceID = ToolFunctions.mlGetXmlText(oNode, "ShippingServiceID");
            // Price is read back as plain text, matching how gsXml writes it.
            sPrice = ToolFunctions.msGetXmlText(oNode, "Price");
            sHiddenPrice = ToolFunctions.msGetXmlText(oNode, "HiddenPrice");
            sShipmentConditionDesc = ToolFunctions.msGetXmlText(oNode, "ShipmentConditionDesc");
            sShipmentConditionName = ToolFunctions.msGetXmlText(oNode, "ShipmentConditionName");
            sShippingLocationDesc = ToolFunctions.msGetXmlText(oNode, "ShippingLocationDesc");
            sShippingLocationName = ToolFunctions.msGetXmlText(oNode, "ShippingLocationName");
            sShippingServiceDesc = ToolFunctions.msGetXmlText(oNode, "ShippingServiceDesc");
            sShippingServiceName = ToolFunctions.msGetXmlText(oNode, "ShippingServiceName");
            bFreeDelivery = ToolFunctions.mbGetXmlText(oNode, "FreeDelivery");
            // Always true, so a caller cannot tell a full node from an empty one by the result.
            return true;
        }
	}
}
