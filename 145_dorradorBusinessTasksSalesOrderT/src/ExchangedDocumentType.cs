/*
 * Models the exchanged-document header of an invoice for XmlSerializer in the reusable-aggregate
 * namespace. The constructor fills every member with an empty instance, so a fresh object already
 * has each part in place and callers can add to its lists at once. Properties typed as List carry
 * XmlElement, so each entry is written as its own repeated sibling element with no wrapper element
 * around the list. sGetIncludedNote reads the notes and flattens them into one block of text, one
 * note per line.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1 {


	/// <summary>
	/// ExchangedDocumentType ist eine Auflistung der Kommunikationsdaten
	/// </summary>
	[System.SerializableAttribute()]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Xml.Serialization.XmlTypeAttribute(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
	public class ExchangedDocumentType
	{
		private IDType _id;
		private List<TextType> _name;
		private DocumentCodeType _typeCode;
		private DateTimeType _issueDateTime;
		private IndicatorType _copyIndicator;
		private List<IDType> _languageID;
		private List<NoteType> _includedNote;
		private SpecifiedPeriodType _effectiveSpecifiedPeriod;

		/// <summary>
		/// Getters return non-null objects until a setter assigns null; XmlSerializer also needs
		/// this public parameterless constructor to create instances when reading.
		/// </summary>
		public ExchangedDocumentType()
		{
			_effectiveSpecifiedPeriod = new SpecifiedPeriodType();
			_includedNote = new List<NoteType>();
			_languageID = new List<IDType>();
			_copyIndicator = new IndicatorType();
			_issueDateTime = new DateTimeType();
			_typeCode = new DocumentCodeType();
			_name = new List<TextType>();
			_id = new IDType();
		}

		public IDType ID
		{
			get
			{
				return _id;
			}
			set
			{
				_id = value;
			}
		}

		[System.Xml.Serialization.XmlElement("Name")]
		public List<TextType> Name
		{
			get
			{
				return _name;
			}
			set
			{
				_name = value;
			}
		}

		public DocumentCodeType TypeCode
		{
			get
			{
				return _typeCode;
			}
			set
			{
				_typeCode = value;
			}
		}

		public DateTimeType IssueDateTime
		{
			get
			{
				return _issueDateTime;
			}
			set
			{
				_issueDateTime = value;
			}
		}

		public IndicatorType CopyIndicator
		{
			get
			{
				return _copyIndicator;
			}
			set
			{
				_copyIndicator = value;
			}
		}

		[System.Xml.Serialization.XmlElement("LanguageID")]
		public List<IDType> LanguageID
		{
			get
			{
				return _languageID;
			}
			set
			{
				_languageID = value;
			}
		}

		[System.Xml.Serialization.XmlElement("IncludedNote")]
		public List<NoteType> IncludedNote
		{
			get
			{
				return _includedNote;
			}
			set
			{
				_includedNote = value;
			}
		}

		public SpecifiedPeriodType EffectiveSpecifiedPeriod
		{
			get
			{
				return _effectiveSpecifiedPeriod;
			}
			set
			{
				_effectiveSpecifiedPeriod = value;
			}
		}

		/// <summary>
		/// Joins each note's total content with AppendLine and skips notes whose content is null or
		/// empty. For notes with 'A', '' and 'B' the result is 'A', newline, 'B', newline, so it
		/// ends with a line break. A null or empty list returns string.Empty.
		/// </summary>
		internal string sGetIncludedNote()
		{
			if (_includedNote != null && _includedNote.Count > 0)
			{
				System.Text.StringBuilder builder = new System.Text.StringBuilder();
				foreach (var note in _includedNote)
				{
					if (!string.IsNullOrEmpty(note.sGetTotalContent()))
						builder.AppendLine(note.sGetTotalContent());
				}
				return builder.ToString();
			}
			else
				return string.Empty;
		}
	}
}
