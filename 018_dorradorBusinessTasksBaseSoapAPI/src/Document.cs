/*
 * Describes a document attached to a business object: id, description, type description, content
 * string, direct URL, image dimensions and a list of attributes. Everything is stored in oDyn;
 * numbers pass 0 and strings pass an empty string as fallback on read.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

using dorrador.Sys.Tools;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class Document:TypedObject
	{
		public System.Int32 DocumentID
		{
			get {return this.oDyn.get_lProp("DocumentID",0);}
			set {this.oDyn.set_Prop("DocumentID",value);} 
		}
		public string DocumentDesc
		{
			get {return this.oDyn.get_sProp("DocumentDesc","");}
			set {this.oDyn.set_Prop("DocumentDesc",value);} 
		}
		public string DocumentTypeDesc
		{
			get {return this.oDyn.get_sProp("DocumentTypeDesc","");}
			set {this.oDyn.set_Prop("DocumentTypeDesc",value);} 
		}
		public string BinaryData
		{
			// The content is carried as a plain string; this class does no encoding or decoding of
			// it.
			get {return this.oDyn.get_sProp("BinaryData","");}
			set {this.oDyn.set_Prop("BinaryData",value);} 
		}
		public string DirectDocumentURL
		{
			get {return this.oDyn.get_sProp("DirectDocumentURL","");}
			set {this.oDyn.set_Prop("DirectDocumentURL",value);} 
		}
		public System.Int32 ImageWidth
		{
			get {return this.oDyn.get_lProp("ImageWidth",0);}
			set {this.oDyn.set_Prop("ImageWidth",value);} 
		}
		public System.Int32 ImageHeight
		{
			get {return this.oDyn.get_lProp("ImageHeight",0);}
			set {this.oDyn.set_Prop("ImageHeight",value);} 
		}
		public List<Attribute> Attributes
		{
			// Creates and stores an empty attribute list on first read.
			get {if (oDyn.get_oProp("Attributes")==null) {oDyn.set_Prop("Attributes",new System.Collections.Generic.List<Attribute>());} return (List<Attribute>)oDyn.get_oProp("Attributes");}
			set {this.oDyn.set_Prop("Attributes",value);} 
		}
    }
}
