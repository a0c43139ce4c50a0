/*
 * Tells whether an asset already has an accrual booking in tdAssetBookings.
 */
using dorrador.BusinessTasks.Base.Updates.Assets;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Accounting.Assets
{
	public class AssetFunctions
	{
		/// <summary>True when an accrual was posted for the asset (tdAssetBookings).</summary>
		public static bool gbAssetAlreadyAccrualed(ClientInfo oClientInfo, int lAssetID)
		{
			// A row with this AssetID and the accrual booking type makes the result true.
			return DataMethods.gbDBExists(oClientInfo, "AssetBookingID", "tdAssetBookings",
				"AssetID=" + lAssetID + " AND BookingType=" + AssetUpdateConstants.lBookingTypeAccrual, PublicEnums.wfEnumDataSources.wfDataSourceData);
		}
	}
}
