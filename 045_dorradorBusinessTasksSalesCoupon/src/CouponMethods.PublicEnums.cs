namespace dorrador.BusinessTasks.Sales.Coupons
{
	public partial class CouponMethods
	{
		/// <summary>
		/// Coupon values stored in tdCoupons, beside the data-source enums of dorrador.Sys.Data.
		/// </summary>
		public class PublicEnums : dorrador.Sys.Data.PublicEnums
		{
			/// <summary>tdCoupons.CalcMode: a fixed amount, or a percentage of the document sum</summary>
			public enum wfCouponCalcMode
			{
				Percentage = 1
			}

			/// <summary>tdCoupons.MultiUse: 3 keeps a value balance per coupon number</summary>
			public enum wfCouponMultiUse
			{
				FloatingContent = 3
			}

			/// <summary>tdCoupons.PriceType: 0 net, -1 gross (as tdCustomers.PriceType)</summary>
			public enum wfTaxPriceTypes
			{
				NetPrice = 0
			}
		}
	}
}
