using dorrador.Sys.Xml;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Sales.Ebay
{
	//s. Sys.Pos.Fee    
	public class Fee
	{
        private string msName;
        public string sName
        {
            get { return msName;  }
            set { msName = value; }
        }

        private int mlCurrencyID; //fixed CurrencyID s. Sys.Enums.Currency (= ISO code)
        public int lCurrencyID
        {
            get { return mlCurrencyID;  }
            set { mlCurrencyID = value; }
        }

        private decimal mcAmount;
        public decimal cAmount
        {
            get { return mcAmount; }
            set { mcAmount = value; }
        }

        /// <summary>
        /// Only these three values are serialized; gbInit must read the same element names.
        /// </summary>
        public string gsXml()
        {
            FastString sbXml = new FastString();
            sbXml.bAppend(ToolFunctions.msGetXmlElement("Amount", DataTypeFunctions.gsCStr(cAmount)));
            sbXml.bAppend(ToolFunctions.msGetXmlElement("CurrencyID", lCurrencyID.ToString()));
            sbXml.bAppend(ToolFunctions.msGetCDataXmlElement("Name", sName));
            return sbXml.sString;
        }

        public bool gbInit(XmlNode oNode)
        {
            cAmount = ToolFunctions.mcGetXmlText(oNode, "Amount");
            // The element name here matches the "CurrencyID" that gsXml writes; a change to
            // either name affects what is read back.
            lCurrencyID = ToolFunctions.mlGetXmlText(oNode, "CurrencyID");
            sName = ToolFunctions.msGetXmlText(oNode, "Name");
            return true;
        }
	}
}
