/*
 * Plain field holder for one calculated item, whose entity, subtype, record ID and reference key
 * CalculationPos and CalculationPosDetails use to build keys and descriptions.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Manufacturing.ProductionOrders;


namespace dorrador.BusinessTasks.Calculation.Calculation
{
	public class CalculationObject
	{
		public string			sRecordID;
		public string			sEntityID ;
		public string			sEntitySubType ;
		public decimal			cBaseQuantity;
		public decimal			cParentQuantity;
		public string			sEntityReferenceKey;
		public int	lVariantID;
	}
}
