/*
 * Holds the data shapes for talking to the DATEV online API and the helpers that turn them into
 * and out of wire formats. JSON answers are read into objects: clients, document types and the
 * validation details of a failed import. ErrorMessage reduces an error answer to one "HTTP
 * <status>: <text>" line. FormUpload writes a multipart/form-data body, with FileParameter values
 * as file parts and every other value as a text field. The archive, header, document and File
 * classes form a tree that XmlSerializer writes out as the document.xml of an upload.
 */
using dorrador.Sys.Data;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Accounting.DatevOnline
{
    // The data types DatevService reads from and sends to the DATEV online API.

    public enum wfImportType { unknown, accountsPayableLedgerImport, accountsReceivableLedgerImport, cashLedgerImport }

    /// <summary>
    /// The members keep the API's underscore spelling so that DocumentType's Enum.TryParse can
    /// match category strings by name; unknown is 0, the value left behind when parsing fails.
    /// </summary>
    public enum wfDocumentCategory { unknown, outgoing_invoices, incoming_invoices, other_documents }

    /// <summary>
    /// The values are set explicitly starting at 1, so a default (0) wfOrderType is not a named
    /// member.
    /// </summary>
    public enum wfOrderType { Sales = 1, Purchase = 2, SessionPos = 3 }

    public enum wfJobStatus { unknown, succeeded, failed }

    public enum SQLStatus { GeneralError = -1 }

    /// <summary>A DATEV client (Mandant) of the clients API.</summary>
    public class Client
    {
        public string Id;
        public int ConsultantNumber;
        public int ClientNumber;

        public Client(ClientInfo oClientInfo, JObject oJson)
        {
            Id = (string)oJson["id"];
            // Casting a missing or null token to int? yields null, so an absent number becomes 0
            // instead of throwing.
            ConsultantNumber = (int?)oJson["consultant_number"] ?? 0;
            ClientNumber = (int?)oJson["client_number"] ?? 0;
        }
    }

    /// <summary>The OpenID userinfo of the signed-in DATEV user.</summary>
    public class UserInfo
    {
        public UserInfo(JObject oJson) { }
    }

    /// <summary>A document type of a client (documents API).</summary>
    public class DocumentType
    {
        public string Name;
        public wfDocumentCategory Category;

        public DocumentType(ClientInfo oClientInfo, JToken oJson)
        {
            Name = (string)oJson["name"];
            // The match is case-sensitive; "incoming_invoices" gives incoming_invoices, while a
            // missing, null or unknown category leaves Category at 0 (unknown).
            Enum.TryParse((string)oJson["category"], out Category);
        }
    }

    /// <summary>An entry of a data transfer job's protocol.</summary>
    public class ProtocolEntry
    {
        public ProtocolEntry(ClientInfo oClientInfo, JObject oJson) { }
    }

    /// <summary>The validation details of a failed EXTF import job.</summary>
    public class ValidationDetails
    {
        public string Title;
        public string Detail;
        public List<KeyValuePair<string, string>> AffectedElements;

        public ValidationDetails(JToken oJson)
        {
            // A null or non-object token leaves Title, Detail and AffectedElements all null.
            if (oJson == null || oJson.Type != JTokenType.Object) return;
            Title = (string)oJson["title"];
            Detail = (string)oJson["detail"];
            JArray aoElements = oJson["affected_elements"] as JArray;
            // Without an "affected_elements" array, AffectedElements stays null rather than empty,
            // so readers must check it for null.
            if (aoElements == null) return;
            AffectedElements = new List<KeyValuePair<string, string>>();
            foreach (JToken oItem in aoElements)
                AffectedElements.Add(new KeyValuePair<string, string>((string)oItem["name"], (string)oItem["reason"]));
        }
    }

    /// <summary>The error answer of the API (JSON with error/error_description or title/detail).</summary>
    public class ErrorMessage
    {
        readonly int mlStatusCode;
        readonly string msBody;

        public ErrorMessage(int lStatusCode, string sBody)
        {
            mlStatusCode = lStatusCode;
            msBody = sBody;
        }

        public string GetErrorMessage()
        {
            string sText = msBody;
            try
            {
                JObject oJson = JObject.Parse(msBody);
                // The first key present wins, in this order; for
                // {"error":"invalid_grant","error_description":"expired"} the text is "expired".
                // When none is present, the raw body is kept, and a body that is not JSON makes
                // Parse throw, which the catch also turns into the raw body.
                sText = (string)(oJson["error_description"] ?? oJson["detail"] ?? oJson["message"] ?? oJson["error"] ?? oJson["title"]) ?? msBody;
            }
            catch (Exception) { }
            // An empty or null text drops the colon, so status 401 with an empty body gives "HTTP
            // 401".
            return "HTTP " + mlStatusCode.ToString() + (string.IsNullOrEmpty(sText) ? "" : ": " + sText);
        }
    }

    /// <summary>A file part of a multipart upload.</summary>
    public class FileParameter
    {
        public byte[] File;
        public string FileName;
        public string ContentType;

        public FileParameter(byte[] abFile, string sFileName, string sContentType)
        {
            File = abFile;
            FileName = sFileName;
            ContentType = sContentType;
        }
    }

    /// <summary>Builds a multipart/form-data body.</summary>
    public static class FormUpload
    {
        /// <summary>
        /// Each entry becomes one part, opened by "--boundary" and its headers. File parts get a
        /// filename, which falls back to the key, and a Content-Type, which falls back to
        /// application/octet-stream. Other values are written with ToString after the blank line.
        /// The caller must choose a boundary that occurs in no value or file.
        /// </summary>
        public static byte[] mGetMultipartFormData(Dictionary<string, object> postParameters, string boundary)
        {
            Encoding oEncoding = Encoding.UTF8;
            using (MemoryStream oStream = new MemoryStream())
            {
                bool bFirst = true;
                foreach (KeyValuePair<string, object> oParam in postParameters)
                {
                    // The CRLF goes before every part except the first, so it ends the previous
                    // part's content and precedes the next delimiter, as multipart requires.
                    if (!bFirst) oStream.Write(oEncoding.GetBytes("\r\n"), 0, 2);
                    bFirst = false;

                    string sHeader;
                    FileParameter oFile = oParam.Value as FileParameter;
                    if (oFile != null)
                        sHeader = string.Format("--{0}\r\nContent-Disposition: form-data; name=\"{1}\"; filename=\"{2}\"\r\nContent-Type: {3}\r\n\r\n",
                            boundary, oParam.Key, oFile.FileName ?? oParam.Key, oFile.ContentType ?? "application/octet-stream");
                    else
                        sHeader = string.Format("--{0}\r\nContent-Disposition: form-data; name=\"{1}\"\r\n\r\n{2}", boundary, oParam.Key, oParam.Value);
                    byte[] abHeader = oEncoding.GetBytes(sHeader);
                    oStream.Write(abHeader, 0, abHeader.Length);
                    // File bytes are copied as they are, with no encoding; only the header text
                    // goes through UTF-8.
                    if (oFile != null) oStream.Write(oFile.File, 0, oFile.File.Length);
                }
                // The closing delimiter "--boundary--" marks the end of the last part.
                byte[] abFooter = oEncoding.GetBytes("\r\n--" + boundary + "--\r\n");
                oStream.Write(abFooter, 0, abFooter.Length);
                return oStream.ToArray();
            }
        }
    }

    // The archive description (document.xml) of a document upload.

    public class archive
    {
        public header header;
        public document[] content;

        public string ToXmlString()
        {
            using (StringWriter oWriter = new StringWriter())
            {
                new XmlSerializer(typeof(archive)).Serialize(oWriter, this);
                return oWriter.ToString();
            }
        }
    }

    public class header
    {
        public DateTime date;
        public string description;
    }

    public class document
    {
        /// <summary>
        /// Written as
        /// &lt;extension&gt;&lt;File&gt;&lt;name&gt;…&lt;/name&gt;&lt;/File&gt;&lt;/extension&gt;,
        /// one File element per item.
        /// </summary>
        public File[] extension;
        public string guid;
    }

    public class File
    {
        public string name;
    }
}
