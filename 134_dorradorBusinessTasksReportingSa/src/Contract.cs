/*
 * Holds one sales contract's figures as plain get/set properties over private fields. Nothing here
 * validates, converts or derives any value; each property only stores and returns what it is
 * given.
 */
namespace dorrador.BusinessTasks.Reporting.SalesContracts
{
	public class Contract
	{

		// lokale Variablen für die Property-Werte
		private string mvarContractTypeName;
		private int mvarContractID;
		private string mvarContractNumber;
		private int mvarCustomerID;
		private string mvarCustomerNumber;
		private string mvarMatchcode;
		/// <summary>
		/// OrderSumGross, Revenue and RevenuePercent are stored independently as set, so
		/// RevenuePercent is not recomputed when Revenue or OrderSumGross changes.
		/// </summary>
		private decimal mvarOrderSumGross;
		private decimal mvarRevenue;
		private decimal mvarRevenuePercent;

		public decimal OrderSumGross
		{
			get { return this.mvarOrderSumGross; }
			set { this.mvarOrderSumGross = value; }
		}

		public decimal Revenue
		{
			get { return this.mvarRevenue; }
			set { this.mvarRevenue = value; }
		}

		public decimal RevenuePercent
		{
			get { return this.mvarRevenuePercent; }
			set { this.mvarRevenuePercent = value; }
		}

		public string Matchcode
		{
			get { return this.mvarMatchcode; }
			set { this.mvarMatchcode = value; }
		}

		public string CustomerNumber
		{
			get { return this.mvarCustomerNumber; }
			set { this.mvarCustomerNumber = value; }
		}

		public int CustomerID
		{
			get { return this.mvarCustomerID; }
			set { this.mvarCustomerID = value; }
		}

		public string ContractNumber
		{
			get { return this.mvarContractNumber; }
			set { this.mvarContractNumber = value; }
		}

		public int ContractID
		{
			get { return this.mvarContractID; }
			set { this.mvarContractID = value; }
		}

		public string ContractTypeName
		{
			get { return mvarContractTypeName; }
			set { this.mvarContractTypeName = value; }
		}

	} // class Contract

} // namespace dorrador.BusinessTasks.Reporting.SalesContracts
