/*
 * Acts as a before-event hook that fills in map coordinates for addresses in small batches, but
 * only when the TimerMapRequest general property is set. It picks a default country and deletes
 * request log rows older than one hour. It then normalises incomplete addresses, selects up to 20
 * addresses that still lack coordinates, and geocodes each one through
 * MapReportMethods.gbGetCoordinates. Each result is written back to tdAddresses. OnAfter and
 * OnInfo are empty.
 */
using System;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Reporting.MapReports {
	public class AddressCoordinatesTimerService : dorrador.Sys.Main.ISysEvents
	{

    /// <summary>
    /// Trigger method that is called before given business task
    /// </summary>
    /// <param name="oClientInfo">Client info object</param>
    /// <param name="sPublisher">Publisher of the event (e.g. Businesstasks, Forms)</param>
    /// <param name="sEventName">Name of the business task</param>
    /// <param name="sParams">Additional parameters</param>
    /// <param name="bCancel">Cancel the business task call?</param>
    /// <param name="sMsg">Message that is displayed after the method call, if not empty</param>
    public void OnBefore(dorrador.Sys.Data.ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bCancel, ref string sMsg)		
		{
			// When TimerMapRequest is off, the TimerServiceHandlerMapRequest marker is cleared and
			// nothing is geocoded; otherwise the marker is set to -1 and processing continues.
			if (dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "TimerMapRequest", false, 0))
			{
				dorrador.Sys.Main.GeneralProperties.gbSetGeneralProperty(oClientInfo, "TimerServiceHandlerMapRequest", -1, 0);
			}
			else
			{
				dorrador.Sys.Main.GeneralProperties.gbClearGeneralProperty(oClientInfo, "TimerServiceHandlerMapRequest", 0);
				return;
			}
			oClientInfo.oSessionCache.gbSetValue("GeoCode", "GetGeoData", "FromService", -1);
			dorrador.Sys.Tools.DynamicObject DynObject = new dorrador.Sys.Tools.DynamicObject();
			DynObject.gbNew(sParams);
			string strDBName = DynObject.get_sProp("DBName");
			int lDivisionNr = DynObject.get_lProp("DivisionNr", 0);
			string strCountryCode = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "Country", null, 0);
			// Addresses without a country are stamped with this code below, so an empty setting
			// falls back to DE instead of writing an empty country.
			if (strCountryCode.bIsNullOrEmpty())
			{
				strCountryCode = "DE";
			}
			DataMethods2.glDBDelete(oClientInfo, "tdMapCoordinatesRequestLog", "RequestTime<DATEADD(hour,-1,getdate())");
			// Addresses with no coordinates, postal code or city get 0,0 so they count as handled;
			// the query below needs a postal code and would skip them anyway.
			DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", "MapLat=0,MapLng=0", "MapLat is NULL AND PostalCode IS NULL AND City IS NULL");
			DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", "Country=" + strCountryCode.gs2Sql(), "Country IS NULL OR Country=''");
			// The query returns at most 20 addresses per call that have a postal code and no
			// coordinates, ordered by InActive then AddressID, both descending. The inner join
			// drops addresses whose country has no tdCountries row.
			Recordset rsr = DataMethods.grsGetDBRecordset(oClientInfo, "TOP 20 AddressID,Street,PostalCode,City,CountryDesc", "tdAddresses a INNER JOIN tdCountries c on a.Country=c.CountryID", "PostalCode IS NOT NULL AND MapLat IS NULL AND MapLng IS NULL", "", "InActive DESC, AddressID DESC", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			while (!rsr.EOF)
			{
				Decimal cAddressLat = new Decimal();
				Decimal cAddressLong = new Decimal();
				bool bSuccess = false;
				bSuccess=MapReportMethods.gbGetCoordinates(oClientInfo, rsr["AddressID"].lValue, rsr["Street"].sValue, rsr["PostalCode"].sValue, rsr["City"].sValue, rsr["CountryDesc"].sValue, ref cAddressLat, ref cAddressLong);
				try
				{
					// Coordinates are written whatever the lookup reported, so a processed address
					// leaves the NULL filter and is not picked again on the next run.
					DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", "MapLat=" + dorrador.Sys.Tools.DataTypeFunctions.Str(cAddressLat) + ",MapLng=" + dorrador.Sys.Tools.DataTypeFunctions.Str(cAddressLong), "AddressID=" + rsr["AddressID"].lValue.ToString());
				}
				catch
				{
					// If the write fails, 0,0 is stored so the address still drops out of later
					// batches.
					DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", "MapLat=0,MapLng=0", "AddressID=" + rsr["AddressID"].lValue.ToString());
				}
				rsr.MoveNext();
			}			
		}
		#region Not used functions
    /// <summary>
    /// Not used
    /// </summary>
    /// <param name="oClientInfo">Client info object</param>
public void OnAfter(dorrador.Sys.Data.ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bError, ref string sMsg)		
		{
		}
    /// <summary>
    /// Not used
    /// </summary>
    /// <param name="oClientInfo">Client info object</param>
public void OnInfo(dorrador.Sys.Data.ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref string sMsg)		
		{			
		}
		#endregion
	}

}
