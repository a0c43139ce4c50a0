/*
 * Holds the monetary totals of an invoice settlement, with each total kept as a list of amounts so
 * that it may appear more than once in the XML. Every list is created empty in the constructor,
 * and XmlElement writes each entry as a repeated element named after its property, with no
 * wrapper. Two helpers add up the Value of every entry in one list to give a single decimal. They
 * read through the properties, so a list replaced through a setter is the one that gets summed.
 */
using System.Xml.Serialization;
using System.Collections.Generic;
using System;

namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1 {


	[System.SerializableAttribute()]
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Xml.Serialization.XmlTypeAttribute(Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12")]
	public class TradeSettlementMonetarySummationType
	{
		private List<AmountType> _lineTotalAmount;
		private List<AmountType> _chargeTotalAmount;
		private List<AmountType> _allowanceTotalAmount;
		private List<AmountType> _taxBasisTotalAmount;
		private List<AmountType> _taxTotalAmount;
		private List<AmountType> _grandTotalAmount;
		private List<AmountType> _totalPrepaidAmount;
		private List<AmountType> _totalAllowanceChargeAmount;
		private List<AmountType> _duePayableAmount;

		/// <summary>
		/// Empty lists mean a new object writes none of these total elements, and both sum helpers
		/// return 0 instead of failing.
		/// </summary>
		public TradeSettlementMonetarySummationType()
		{
			_duePayableAmount = new List<AmountType>();
			_totalAllowanceChargeAmount = new List<AmountType>();
			_totalPrepaidAmount = new List<AmountType>();
			_grandTotalAmount = new List<AmountType>();
			_taxTotalAmount = new List<AmountType>();
			_taxBasisTotalAmount = new List<AmountType>();
			_allowanceTotalAmount = new List<AmountType>();
			_chargeTotalAmount = new List<AmountType>();
			_lineTotalAmount = new List<AmountType>();
		}

		/// <summary>
		/// Several LineTotalAmount entries may be present; GetLineTotalAmount folds them into one
		/// number.
		/// </summary>
		[System.Xml.Serialization.XmlElement("LineTotalAmount")]
		public List<AmountType> LineTotalAmount
		{
			get
			{
				return _lineTotalAmount;
			}
			set
			{
				_lineTotalAmount = value;
			}
		}

		[System.Xml.Serialization.XmlElement("ChargeTotalAmount")]
		public List<AmountType> ChargeTotalAmount
		{
			get
			{
				return _chargeTotalAmount;
			}
			set
			{
				_chargeTotalAmount = value;
			}
		}

		[System.Xml.Serialization.XmlElement("AllowanceTotalAmount")]
		public List<AmountType> AllowanceTotalAmount
		{
			get
			{
				return _allowanceTotalAmount;
			}
			set
			{
				_allowanceTotalAmount = value;
			}
		}

		[System.Xml.Serialization.XmlElement("TaxBasisTotalAmount")]
		public List<AmountType> TaxBasisTotalAmount
		{
			get
			{
				return _taxBasisTotalAmount;
			}
			set
			{
				_taxBasisTotalAmount = value;
			}
		}

		[System.Xml.Serialization.XmlElement("TaxTotalAmount")]
		public List<AmountType> TaxTotalAmount
		{
			get
			{
				return _taxTotalAmount;
			}
			set
			{
				_taxTotalAmount = value;
			}
		}

		[System.Xml.Serialization.XmlElement("GrandTotalAmount")]
		public List<AmountType> GrandTotalAmount
		{
			get
			{
				return _grandTotalAmount;
			}
			set
			{
				_grandTotalAmount = value;
			}
		}

		[System.Xml.Serialization.XmlElement("TotalPrepaidAmount")]
		public List<AmountType> TotalPrepaidAmount
		{
			get
			{
				return _totalPrepaidAmount;
			}
			set
			{
				_totalPrepaidAmount = value;
			}
		}

		/// <summary>
		/// Summed by GetTotalAllowanceChargeAmount in the same way as LineTotalAmount.
		/// </summary>
		[System.Xml.Serialization.XmlElement("TotalAllowanceChargeAmount")]
		public List<AmountType> TotalAllowanceChargeAmount
		{
			get
			{
				return _totalAllowanceChargeAmount;
			}
			set
			{
				_totalAllowanceChargeAmount = value;
			}
		}

		[System.Xml.Serialization.XmlElement("DuePayableAmount")]
		public List<AmountType> DuePayableAmount
		{
			get
			{
				return _duePayableAmount;
			}
			set
			{
				_duePayableAmount = value;
			}
		}

		/// <summary>
		/// from all LineTotalAmount entrys get the value and summarize it
		/// </summary>
		/// <returns>decimal</returns>
		public decimal GetLineTotalAmount()
		{
			// Starting at 0 means an empty list returns 0. Entries of 100.00 and 19.50 give
			// 119.50; only each entry's Value is read, no other part of the entry.
			decimal dReturn = default(decimal);
			foreach (AmountType item in LineTotalAmount)
			{
				// Decimal addition is always checked, so a sum beyond decimal's range throws
				// OverflowException instead of wrapping.
				dReturn += item.Value;
			}
			return dReturn;
		}

		/// <summary>
		/// from all TotalAllowanceChargeAmount entrys get the value and summarize it
		/// </summary>
		/// <returns>decimal</returns>
		public decimal GetTotalAllowanceChargeAmount()
		{
			// Works the same way as GetLineTotalAmount but over TotalAllowanceChargeAmount.
			// Entries of -5.00 and 2.00 give -3.00, and an empty list gives 0.
			decimal dReturn = default(decimal);
			foreach (AmountType item in TotalAllowanceChargeAmount)
			{
				dReturn += item.Value;
			}
			return dReturn;
		}
	}
}
