/*
 * Holds one parsed form attribute: its sCsId, its attribute id, its comma-split values and a kind
 * telling how those values are read. All fields are readonly and are set once by the constructor.
 */
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Sales.Ebay
{
	public class AttributeInfo
	{
		public enum wfAttributeType
			{
			ATTR_ID,
			ATTR_IDS,
			ATTR_DATE_D,
			ATTR_DATE_M,
			ATTR_DATE_Y,
			ATTR_TEXT,
			ATTR_TEXT_DATE
			}
		public readonly wfAttributeType oType;
		public readonly string sCsId;
		public readonly string sAttributeId;
		public readonly string [] asValues;

		public AttributeInfo(string sCsId, string sAttributeId, string [] asValues, wfAttributeType oType)
		{
			this.sCsId = sCsId;
			this.sAttributeId = sAttributeId;
			this.asValues = asValues;
			this.oType = oType;
		}
	}
}
