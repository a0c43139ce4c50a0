/*
 * Holds the identifier, IBAN and timestamp of one CAMT statement entry, read from one node of the
 * XML index returned by the web API.
 */
using System;
using System.Xml;

using DynamicObject = dorrador.Sys.Tools.DynamicObject;
using XmlFunctions = dorrador.Sys.Xml.XmlFunctions;

namespace dorrador.BusinessTasks.Accounting.Konfipay {
	public class CamtFile {
        public string? Cid;
        public string? Href;

        public string? IBAN;
        public DateTime Timestamp;

        /// <summary>
        /// Reads the child elements "Cid", "IBAN" and "Timestamp". A missing element leaves its
        /// field null. A Timestamp that cannot be parsed leaves DateTime.MinValue, because TryParse
        /// writes the default on failure.
        /// </summary>
        public CamtFile(Sys.Xml.XmlNode oFile) {
            Sys.Xml.XmlNode? oNode = oFile.selectSingleNode("Cid");
            if (oNode != null) Cid = oNode.text;
            oNode = oFile.selectSingleNode("IBAN");
            if (oNode != null) IBAN = oNode.text;

            oNode = oFile.selectSingleNode("Timestamp");
            if (oNode != null) DateTime.TryParse(oNode.text, out Timestamp);
        }
        /// <summary>
        /// Version 0 reads "Cid" and "IBAN". Any other version reads "RId" and "Iban" into the same
        /// fields, so callers see one shape for both API versions.
        /// </summary>
        public CamtFile(Sys.Xml.XmlNode oFile, int lVersion) {
            Sys.Xml.XmlNode? oNode;
            if (lVersion == 0) {
                oNode = oFile.selectSingleNode("Cid");
                if (oNode != null) Cid = oNode.text;
                oNode = oFile.selectSingleNode("IBAN");
                if (oNode != null) IBAN = oNode.text;
            } else {
                oNode = oFile.selectSingleNode("RId");
                if (oNode != null) Cid = oNode.text;
                oNode = oFile.selectSingleNode("Iban");
                if (oNode != null) IBAN = oNode.text;
            }

            oNode = oFile.selectSingleNode("Timestamp");
            if (oNode != null) DateTime.TryParse(oNode.text, out Timestamp);
        }
    }
}
