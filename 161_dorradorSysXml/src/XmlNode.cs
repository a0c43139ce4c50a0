/*
 * Wraps a single System.Xml node and offers navigation, XPath queries, text and markup access,
 * attribute access and child editing in lower-case style. Each navigation or query result is a
 * newly created wrapper, or null when the underlying call returns null. Two wrappers for the same
 * node are therefore separate objects and must not be compared by reference. Edits pass the
 * wrapped nodes on to System.Xml and change the underlying tree directly.
 */
using System;

namespace dorrador.Sys.Xml
{
	public class XmlNode
	{
		/// <summary>
		/// May hold null, as XmlDocument.documentElement produces for a document without a root;
		/// every member below then throws.
		/// </summary>
		internal System.Xml.XmlNode moNode;

        public XmlNode(System.Xml.XmlNode oSysNode)
		{
			this.moNode = oSysNode;
		}

		public XmlNode selectSingleNode(string sQuery)
		{
			System.Xml.XmlNode oRetNode = null;
			oRetNode = this.moNode.SelectSingleNode(sQuery);

			if(oRetNode == null)
				return null;
			else
				return new XmlNode(oRetNode);
		}
		/// <summary>
		/// Prefixes in sQuery resolve through the namespace manager that AddNamespace built on
		/// oXml.
		/// </summary>
		public XmlNode selectSingleNodeNamespace(string sQuery, XmlDocument oXml)
		{
			System.Xml.XmlNode oRetNode = null;
			oRetNode = this.moNode.SelectSingleNode(sQuery, oXml.moNamespace); 

			if(oRetNode == null)
				return null;
			else
				return new XmlNode(oRetNode);
		}

		public XmlNodeList selectNodes(string sQuery)
		{
			System.Xml.XmlNodeList oRetNodeList = null; 
			oRetNodeList = this.moNode.SelectNodes(sQuery);

			if(oRetNodeList == null)
				return null;
			else
				return new XmlNodeList(oRetNodeList);
		}
		public XmlNodeList selectNodesNamespace(string sQuery, XmlDocument oXml)
		{
			System.Xml.XmlNodeList oRetNodeList = null; 
			oRetNodeList = this.moNode.SelectNodes(sQuery, oXml.moNamespace);

			if(oRetNodeList == null)
				return null;
			else
				return new XmlNodeList(oRetNodeList);
		}

		public XmlNodeList childNodes()
		{
			System.Xml.XmlNodeList oRetNodeList = null; 
			oRetNodeList = this.moNode.ChildNodes;

			if(oRetNodeList == null)
				return null;
			else
				return new XmlNodeList(oRetNodeList);
		}


		public XmlNode firstChild()
		{
			System.Xml.XmlNode oRetNode = null;
			oRetNode = this.moNode.FirstChild;

			if(oRetNode == null)
				return null;
			else
				return new XmlNode(oRetNode);
		}

		public XmlNode lastChild()
		{
			System.Xml.XmlNode oRetNode = null;
			oRetNode = this.moNode.LastChild;

			if(oRetNode == null)
				return null;
			else
				return new XmlNode(oRetNode);
		}

		public XmlNode nextSibling()
		{
			System.Xml.XmlNode oRetNode = null;
			oRetNode = this.moNode.NextSibling;

			if(oRetNode == null)
				return null;
			else
				return new XmlNode(oRetNode);
		}

		public XmlNode previousSibling()
		{
			System.Xml.XmlNode oRetNode = null;
			oRetNode = this.moNode.PreviousSibling;

			if(oRetNode == null)
				return null;
			else
				return new XmlNode(oRetNode);
		}


		/// <summary>
		/// Setting replaces all children with one text node holding the value as plain text, so any
		/// markup in it is escaped rather than parsed.
		/// </summary>
		public string text
		{
			get
			{
				return this.moNode.InnerText;
			}
			set
			{
				this.moNode.InnerText = value;
			}
		}

		/// <summary>
		/// Value is null for elements and documents, and holds the text for attributes, text, CDATA
		/// and comments.
		/// </summary>
		public string nodeValue
		{
			get
			{
				return this.moNode.Value;
			}
		}

		public string data
		{
			get
			{
				return this.moNode.Value;
			}
		}

		public string xml
		{
			get
			{
				return this.moNode.OuterXml;
			}
		}

		/// <summary>
		/// Setting parses the string as markup and replaces the children; invalid markup throws.
		/// </summary>
		public string innerXml
		{
			get
			{
				return this.moNode.InnerXml;
			}
            set
            {
                this.moNode.InnerXml = value;
            }
		}

		public string nodeName
		{
			get
			{
				return this.moNode.Name;
			}
		}

		/// <summary>
		/// The XmlNodeType value as an int, which callers compare with values such as
		/// (int)XmlNodeType.CDATA.
		/// </summary>
		public System.Int32 nodeType
		{
			get
			{
				return (Int32) this.moNode.NodeType;
			}
		}


		/// <summary>
		/// Non-element nodes have no attribute collection, so null comes back for them.
		/// </summary>
		public XmlAttributesList attributes()
		{
			System.Xml.XmlAttributeCollection oRetNodeList = null; 
			oRetNodeList = this.moNode.Attributes;

			if(oRetNodeList == null)
				return null;
			else
                return new XmlAttributesList(oRetNodeList);
		}

		/// <summary>
		/// Returns null when the attribute is missing, otherwise its text.
		/// </summary>
		public string getAttribute(string sName)
		{
			System.Xml.XmlNode oRetNode = null;
			oRetNode = this.moNode.Attributes[sName];

			if(oRetNode == null)
				return null;
			else
				return oRetNode.InnerText;
		}

		public XmlNode parentNode() 
		{
			System.Xml.XmlNode oRetNode = null;
			oRetNode = this.moNode.ParentNode;

			if(oRetNode == null)
				return null;
			else
				return new XmlNode(oRetNode);
		}

		/// <summary>
		/// The node must belong to this node's document, which XmlDocument.ImportNode arranges. A
		/// node that already has a parent is moved, not copied.
		/// </summary>
		public XmlNode appendChild(XmlNode oNode)
		{
			System.Xml.XmlNode oRetNode = null;
            oRetNode = this.moNode.AppendChild(oNode.moNode);
            if (oRetNode == null)
                return null;
            else
                return new XmlNode(oRetNode);
		}
        public XmlNode prependChild(XmlNode oNode)
		{
			System.Xml.XmlNode oRetNode = null;
            oRetNode = this.moNode.PrependChild(oNode.moNode);
			if(oRetNode == null)
				return null;
			else
				return new XmlNode(oRetNode);
		}

		public XmlNode removeChild(XmlNode oNode)
		{
			System.Xml.XmlNode oRetNode = null;
			oRetNode = this.moNode.RemoveChild(oNode.moNode);
			if(oRetNode == null)
				return null;
			else
				return new XmlNode(oRetNode);
		}

		/// <summary>
		/// oNodeRef must already be a child of this node.
		/// </summary>
		public XmlNode InsertAfter(XmlNode oNodeNew, XmlNode oNodeRef)
		{
			System.Xml.XmlNode oRetNode = null;
			oRetNode = this.moNode.InsertAfter(oNodeNew.moNode, oNodeRef.moNode);
			if(oRetNode == null)
				return null;
			else
				return new XmlNode(oRetNode);
		}

		public XmlNode InsertBefore(XmlNode oNodeNew, XmlNode oNodeRef)
		{
			System.Xml.XmlNode oRetNode = null;
			oRetNode = this.moNode.InsertBefore(oNodeNew.moNode, oNodeRef.moNode);
			if(oRetNode == null)
				return null;
			else
				return new XmlNode(oRetNode);
		}
    }
}
