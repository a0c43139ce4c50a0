/*
 * Builds the XML credential bodies sent to the web API and encrypts or decrypts stored keys.
 * Credentials carries two login styles: id, username and password for version 0, or API key plus
 * client name and version for newer versions. ToString(int) chooses the body by API version. A
 * base class also offers generic XmlSerializer output.
 */
using System;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

using XmlFunctions = dorrador.Sys.Xml.XmlFunctions;

namespace dorrador.BusinessTasks.Accounting.Konfipay {
    public abstract class BaseXml {
        /// <summary>
        /// Serializes the runtime type, so a derived class's public fields are included. The output
        /// is indented and written as UTF-8 into memory, then decoded back to a string.
        /// </summary>
        public string ToXmlString() {
            using (var stream = new System.IO.MemoryStream())
                using (var streamWriter = new System.Xml.XmlTextWriter(stream, Encoding.UTF8)) {
                    XmlSerializer oSerial = new XmlSerializer(GetType());
                    streamWriter.Formatting = System.Xml.Formatting.Indented;
                    oSerial.Serialize(streamWriter, this);
                    return System.Text.Encoding.UTF8.GetString(stream.ToArray());
                }
        }
    }
    public class Credentials : BaseXml {
        public string UUID;
        public string Username;
        public string Password;
        
        public string ApiKey;
        public string ClientName;
        public string ClientVersion;
        
        /// <summary>
        /// The parameterless constructor is needed by XmlSerializer, and callers use it to fill
        /// UUID, Username and Password directly.
        /// </summary>
        public Credentials() { }
        /// <summary>
        /// ClientVersion is read from the Version/Desc node of an XML file in the application path.
        /// A missing file or node is logged, not thrown, and leaves ClientVersion null.
        /// </summary>
        public Credentials(Sys.Data.ClientInfo oClientInfo, string sApiKey) {
            ApiKey = sApiKey;
            ClientName = oClientInfo.sAppName;
            XmlDocument oDoc = new XmlDocument();
            try {
                oDoc.Load(oClientInfo.sAppPath + @"\dorrador.xml");
                XmlNode? oNode = oDoc.SelectSingleNode("//Version/Desc");
                if (oNode != null) { ClientVersion = oNode.InnerText; }
            } catch(Exception oEx) {
                oClientInfo.LogSysEvent(oEx.ToString());
            }
        }
        
        /// <summary>
        /// The version 0 body contains UUID, Username and Password. Each value is XML-encoded so
        /// characters such as '&lt;' or '&amp;' in a password cannot break the markup.
        /// </summary>
        public override string ToString() {
            StringBuilder sb = new StringBuilder();
            sb.Append("<Credentials>");
            sb.Append("<UUID>");
                sb.Append(XmlFunctions.gsXMLEncode(UUID));
            sb.Append("</UUID>");

            sb.Append("<Username>");
                sb.Append(XmlFunctions.gsXMLEncode(Username));
            sb.Append("</Username>");

            sb.Append("<Password>");
                sb.Append(XmlFunctions.gsXMLEncode(Password));
            sb.Append("</Password>");

            sb.Append("</Credentials>");
            return sb.ToString();
        }
        /// <summary>
        /// Version 0 falls back to the parameterless form. Any other version sends the ApiKey and a
        /// Client element holding name and version, with the same encoding of values.
        /// </summary>
        public string ToString(int lVersion) {
            if (lVersion == 0) { return ToString(); }
            StringBuilder sb = new StringBuilder();
            sb.Append("<Credentials>");
            sb.Append("<ApiKey>");
                sb.Append(XmlFunctions.gsXMLEncode(ApiKey));
            sb.Append("</ApiKey>");

            sb.Append("<Client>");
                sb.Append("<Name>");
                    sb.Append(XmlFunctions.gsXMLEncode(ClientName));
                sb.Append("</Name>");

                sb.Append("<Version>");
                    sb.Append(XmlFunctions.gsXMLEncode(ClientVersion));
                sb.Append("</Version>");
            sb.Append("</Client>");

            sb.Append("</Credentials>");
            return sb.ToString();
        }


        /// <summary>
        /// Turns the key into UTF-8 bytes, encrypts them with the password, and returns Base64 so
        /// the result can be stored as text.
        /// </summary>
        public static string gsEncryptKey(string sKey, string sPwd) {
            string sEKey = Convert.ToBase64String(Sys.Tools.BasicFunctions.gabEncrypt(Encoding.UTF8.GetBytes(sKey), sPwd));
            return sEKey;
        }
        /// <summary>
        /// Reverses gsEncryptKey. The same password must be used, and the input must be valid
        /// Base64, or Convert.FromBase64String throws.
        /// </summary>
        public static string gsDecryptKey(string sEncryptedKey, string sPwd) {
            string sKey = System.Text.Encoding.UTF8.GetString(Sys.Tools.BasicFunctions.gabDecrypt(Convert.FromBase64String(sEncryptedKey), sPwd));
            return sKey;
        }
    }
}
