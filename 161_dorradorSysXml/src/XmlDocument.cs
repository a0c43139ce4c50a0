/*
 * Wraps a System.Xml document behind lower-case methods. The load overloads fill it from a file,
 * an HTTP request body, a stream or a string. The create methods make wrapped nodes, the select
 * methods run XPath, and the save methods write to disk in a chosen encoding. A load failure is
 * caught and recorded in parseError, and the bool result tells the caller whether to look there.
 * Once AddNamespace has built a namespace manager, the document's queries use it, and XmlNode's
 * Namespace-suffixed queries read it as well.
 */
using System;
using System.IO;
using System.Text;
using System.Xml;
using System.Web;
using System.Resources;

namespace dorrador.Sys.Xml
{
    /// <summary>
    /// Holds the text of a failed load: either the exception's full ToString output or a fixed
    /// message for empty input.
    /// </summary>
    public class XmlParseError
    {
        public string reason;
        public XmlParseError()
        { }
    }

    public class XmlDocument
    {
        /// <summary>
        /// Set only on failure and never cleared by a later successful load, so check the load
        /// result before reading it.
        /// </summary>
        public XmlParseError parseError;
        internal System.Xml.XmlDocument moXml;
        /// <summary>
        /// Null until AddNamespace is first called; it is built on moXml's name table.
        /// </summary>
        internal System.Xml.XmlNamespaceManager moNamespace;

        #region "Constructors"
        public XmlDocument()
        {
            moXml = new System.Xml.XmlDocument();
        }
        #endregion

        #region "Methods"
        /// <summary>
        /// Replaces the document with a new empty one, which also discards a resolver that an
        /// earlier load set to null. moNamespace is left untouched.
        /// </summary>
        public void clear()
        {
            moXml = new System.Xml.XmlDocument();
        }

        public bool load(string sFileName)
        {
            return this.load(sFileName, false);
        }

        /// <summary>
        /// The flag works the opposite way to the other overloads: true removes the resolver. So
        /// load(file) keeps the current resolver, while load(stream), load(request) and loadXML
        /// called without a flag remove it. The resolver is only ever set to null and never
        /// restored, so a null stays for later loads on this instance.
        /// </summary>
        public bool load(string sFileName, bool bNoResolve)
        {
            // Whitespace-only text between elements is not kept as nodes when parsing.
            this.moXml.PreserveWhitespace = false;

            if (bNoResolve)
                this.moXml.XmlResolver = null;

            try
            {
                this.moXml.Load(sFileName);
            }
            catch (Exception e)
            {
                this.mAddError(e);
                return false;
            }
            return true;
        }

        public bool load(HttpRequest oRequest)
        {
            return this.load(oRequest, false);
        }

        /// <summary>
        /// Reads the request body from its input stream. A parse error is caught just as in the
        /// other overloads.
        /// </summary>
        public bool load(HttpRequest oRequest, bool bUseResolver)
        {
            this.moXml.PreserveWhitespace = false;

            if (!bUseResolver)
                this.moXml.XmlResolver = null;

            try
            {
                this.moXml.Load(oRequest.InputStream);
            }
            catch (Exception e)
            {
                this.mAddError(e);
                return false;
            }

            return true;
        }

        public bool load(Stream oStream)
        {
            return this.load(oStream, false);
        }

        public bool load(Stream oStream, bool bUseResolver)
        {
            this.moXml.PreserveWhitespace = false;

            if (!bUseResolver)
                this.moXml.XmlResolver = null;

            try
            {
                this.moXml.Load(oStream);
            }
            catch (Exception e)
            {
                this.mAddError(e);
                return false;
            }
            return true;
        }

        public bool loadXML(string sXML)
        {
            return this.loadXML(sXML, false);
        }

        public bool loadXML(string sXML, bool bUseResolver)
        {
            // A null or empty string fails before moXml is touched, so previously loaded content
            // stays in place.
            if (string.IsNullOrEmpty(sXML))
            {
                this.parseError = new XmlParseError();
                this.parseError.reason = "Empty XML String";
                return false;
            }

            if (!string.IsNullOrEmpty(sXML))
            {
                // Removes control characters that XML 1.0 forbids: codes 0-8, 11-12 and 14-31. Tab
                // (9), line feed (10) and carriage return (13) are kept. Without this, a stray
                // code 1 would make LoadXml throw.
                for (int q = 0; q <= 8; q++)
                    sXML = sXML.Replace(Convert.ToChar(q).ToString(), "");
                for (int q = 11; q <= 12; q++)
                    sXML = sXML.Replace(Convert.ToChar(q).ToString(), "");
                for (int q = 14; q <= 31; q++)
                    sXML = sXML.Replace(Convert.ToChar(q).ToString(), "");
            }

            this.moXml.PreserveWhitespace = false;

            if (!bUseResolver)
                this.moXml.XmlResolver = null;

            try
            {
                this.moXml.LoadXml(sXML);
            }
            catch (Exception e)
            {
                this.mAddError(e);
                return false;
            }
            return true;
        }

        /// <summary>
        /// The element belongs to this document but is not inserted anywhere; attach it with
        /// appendChild or InsertAfter.
        /// </summary>
        public XmlNode createElement(string sTagName)
        {
            System.Xml.XmlNode oRetNode = null;
            oRetNode = this.moXml.CreateElement(sTagName);

            if (oRetNode == null)
                return null;
            else
                return new XmlNode(oRetNode);
        }

        public XmlNode createCDataSection(string sData)
        {
            System.Xml.XmlNode oRetNode = null;
            oRetNode = this.moXml.CreateCDataSection(sData);
            if (oRetNode == null)
                return null;
            else
                return new XmlNode(oRetNode);
        }

        public XmlNode createAttribute(string sTagName)
        {
            System.Xml.XmlNode oRetNode = null;
            oRetNode = this.moXml.CreateAttribute(sTagName);
            if (oRetNode == null)
                return null;
            else
                return new XmlNode(oRetNode);
        }

        public XmlNode createDocumentType(string sName, string sPublicID, string sSystemID, string sInternalSubset)
        {
            System.Xml.XmlNode oRetNode = null;
            oRetNode = this.moXml.CreateDocumentType(sName, sPublicID, sSystemID, sInternalSubset);
            if (oRetNode == null)
                return null;
            else
                return new XmlNode(oRetNode);
        }
        #endregion

        #region "Properties"
        /// <summary>
        /// Wraps DocumentElement without a null check, so a document with no root yields a wrapper
        /// around null rather than null.
        /// </summary>
        public XmlNode documentElement
        {
            get
            {
                return new XmlNode(this.moXml.DocumentElement);
            }
        }

        /// <summary>
        /// Prefixed names in the query resolve only after AddNamespace has created moNamespace;
        /// before that the query runs without a manager. No match gives null.
        /// </summary>
        public XmlNode selectSingleNode(string sQuery)
        {
            System.Xml.XmlNode oRetNode = null;
            if (this.moNamespace != null)
                oRetNode = this.moXml.SelectSingleNode(sQuery, this.moNamespace);
            else
                oRetNode = this.moXml.SelectSingleNode(sQuery);

            if (oRetNode == null)
                return null;
            else
                return new XmlNode(oRetNode);
        }

        public XmlNodeList selectNodes(string sQuery)
        {
            System.Xml.XmlNodeList oRetNodeList = null;
            if (this.moNamespace != null)
                oRetNodeList = this.moXml.SelectNodes(sQuery, this.moNamespace);
            else
                oRetNodeList = this.moXml.SelectNodes(sQuery);

            if (oRetNodeList == null)
                return null;
            else
                return new XmlNodeList(oRetNodeList);
        }

        /// <summary>
        /// Returns only the root element's outer markup, so an XML declaration or comments before
        /// the root are left out; innerXml_Original includes them.
        /// </summary>
        public string xml
        {
            get
            {
                XmlNode oXml = this.documentElement;
                if (oXml == null)
                    return "";
                else
                    return oXml.xml;
            }
        }

        /// <summary>
        /// Writes the whole document's content, declaration included, with indentation into UTF-8
        /// without a byte order mark, then decodes the bytes back to a string. The writer is
        /// flushed before ToArray so that no buffered output is lost.
        /// </summary>
        public string formatedXml
        {
            get
            {
                XmlNode oXml = this.documentElement;
                if (oXml == null)
                    return string.Empty;

                using (var ms = new MemoryStream())
                {
                    using (var writer = new XmlTextWriter(ms, new System.Text.UTF8Encoding(false)))
                    {
                        writer.Formatting = Formatting.Indented;
                        this.moXml.WriteContentTo(writer);
                        writer.Flush();
                        ms.Flush();

                        return Encoding.UTF8.GetString(((System.IO.MemoryStream)writer.BaseStream).ToArray());
                    }
                }
            }
        }

        /// <summary>
        /// Markup of the root's children only, without the root tag itself.
        /// </summary>
        public string innerXml
        {
            get
            {
                XmlNode oXml = this.documentElement;
                if (oXml == null)
                    return "";
                else
                    return oXml.innerXml;
            }
        }

        /// <summary>
        /// Markup of the whole document, including any declaration.
        /// </summary>
        public string innerXml_Original
        {
            get
            {
                if (this.moXml == null)
                    return "";
                else
                    return this.moXml.InnerXml;
            }
        }

        public string text
        {
            get
            {
                return this.moXml.InnerText;
            }
        }

        public XmlNode appendChild(XmlNode oNode)
        {
            return new XmlNode(this.moXml.AppendChild(oNode.moNode));
        }

        public XmlNode InsertAfter(XmlNode oNodeNew, XmlNode oNodeReference)
        {
            return new XmlNode(this.moXml.InsertAfter(oNodeNew.moNode, oNodeReference.moNode));
        }

        /// <summary>
        /// Copies a node from another document into this one, without a parent, so it can be
        /// appended here. bCreateDeepClone also copies its descendants.
        /// </summary>
        public XmlNode ImportNode(XmlNode oNode, bool bCreateDeepClone)
        {
            return new XmlNode(this.moXml.ImportNode(oNode.moNode, bCreateDeepClone));
        }

        /// <summary>
        /// Indexes the document's direct children, which can include the declaration and comments
        /// as well as the root element.
        /// </summary>
        public XmlNode ChildNodes(int lIndex)
        {
            return new XmlNode(this.moXml.ChildNodes[lIndex]);
        }

        /// <summary>
        /// Writes with ISO-8859-15 encoding and closes the writer afterwards to release the file.
        /// </summary>
        public void save(string sFileName, bool bAddHeader = false)
        {
            var oXmltw = new XmlTextWriter(sFileName, System.Text.Encoding.GetEncoding("iso-8859-15"));
            this.moXml.Save(oXmltw);
            oXmltw.Close();
        }

        public void saveUTF(string sFileName)
        {
            // Code page 65001 is UTF-8.
            var oXmltw = new XmlTextWriter(sFileName, System.Text.Encoding.GetEncoding(65001));
            this.moXml.Save(oXmltw);
            oXmltw.Close();
        }

        // Xml mit Einrückungen speichern  
        public void saveFormated(string sFileName)
        {
            var oXmltw = new XmlTextWriter(sFileName, System.Text.Encoding.GetEncoding("iso-8859-15"));
            oXmltw.Formatting = Formatting.Indented;
            this.moXml.Save(oXmltw);
            oXmltw.Close();
        }

        /// <summary>
        /// Every prefix is added to one shared manager, which is built lazily on the first call.
        /// </summary>
        public void AddNamespace(string sPrefix, string sURL)
        {
            if (this.moNamespace == null)
                this.moNamespace = new XmlNamespaceManager(this.moXml.NameTable);
            this.moNamespace.AddNamespace(sPrefix, sURL);
        }
        #endregion

        /// <summary>
        /// Stores ex.ToString(), which includes the exception type and stack trace, not only the
        /// message.
        /// </summary>
        private void mAddError(Exception ex)
        {
            this.parseError = new XmlParseError();
            this.parseError.reason = ex.ToString();
            return;
        }
    }
}
