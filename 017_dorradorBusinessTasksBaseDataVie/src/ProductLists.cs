using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.General
{
	/// <summary>
	/// A product list (tdProductLists) with its positions (tdProductListPositions), as the product
	/// list view reads it: the list by its ID, or without one the list of the address and its portal
	/// contact (sub ID and type); each position a member "Position_&lt;PosID&gt;" holding its columns,
	/// in position order.
	/// </summary>
	public class ProductLists
	{
		public DynamicObject oMember = new DynamicObject();

		public bool gbLoad(ClientInfo oClientInfo, int lProductListID, int lAddressID, int lPortalSubID, int lPortalSubType)
		{
			oMember.gbClear();
			if (lProductListID == 0)
			{
				var oParams = new QueryParams("AddressID", lAddressID);
				oParams.AddParam("PortalSubID", lPortalSubID);
				oParams.AddParam("PortalSubType", lPortalSubType);
				lProductListID = DataMethods.glGetDBValuePQ(oClientInfo, "ProductListID", "tdProductLists",
					"AddressID=@AddressID AND PortalSubID=@PortalSubID AND PortalSubType=@PortalSubType", oParams, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			}
			Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", "tdProductListPositions", "ProductListID=@ProductListID",
				new QueryParams("ProductListID", lProductListID), "", "PosIndex,PosID", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			oMember.set_Prop("ProductListID", lProductListID);
			for (; !rs.EOF; rs.MoveNext())
			{
				var oPosition = new DynamicObject();
				DynamicObjectTools.gbInit(oPosition, rs);
				oMember.set_Prop("Position_" + rs["PosID"].lValue, oPosition);
			}
			return true;
		}
	}
}
