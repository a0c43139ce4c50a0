namespace dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1
{
	/// <summary>
	/// Codes of the ZUGFeRD documents and the order values they are matched with.
	/// </summary>
	public class ZUGFeRDEnums
	{
		public enum wfOrderType
		{
			Sales = 1,
			Purchase = 2
		}

		/// <summary>Scheme of a tax registration (VA: VAT number, FC: tax number).</summary>
		public enum wfTaxCodes
		{
			VA,
			FC
		}

		/// <summary>Reference type codes (UNTDID 1153); the name is written as the code.</summary>
		public enum wfReferencedDocumentTypeCode
		{
			empty = 0,
			AAA,
			AAJ,
			AAG
		}

		/// <summary>Payment means codes (UNTDID 4461).</summary>
		public enum wfPaymentMeansCode
		{
			Instrumentnichtdefiniert = 1,
			BezahlungAnunbekannteEmpfängerInZahlungsverbindung = 42,
			Kartenzahlung = 48,
			Kreditkarte = 54,
			SepaÜberweisung = 58,
			SepaLastschrift = 59
		}

		/// <summary>Position types of an order (PosType).</summary>
		public enum wfPosType
		{
			Position = 1,
			Sum = 5,
			Discount = 8
		}

		/// <summary>DiscountType of a discount position.</summary>
		public enum wfPosDiscountType
		{
			Discount = 0,
			ExtraCharge = 1
		}

		/// <summary>DiscountCalcType of a discount position.</summary>
		public enum wfPosDiscountCalcType
		{
			Sum = 0,
			All = 1,
			Pos = 2
		}
	}
}
