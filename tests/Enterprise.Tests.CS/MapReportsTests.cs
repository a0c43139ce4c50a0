using static TestSession;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// 036 MapReports: the timer service, reached through the TimerService / Timer event as the timer
// raises it, geocodes the addresses without coordinates through the geocoding stand-in on 127.0.0.1
// (stubs/Geocoder, where the setting GeocoderURL points the requests).
public class MapReportsTests
{
    [Fact]
    public void TimerServiceWritesTheGeocodedCoordinatesOfAnAddress()
    {
        var oClientInfo = goSession();
        using (var oGeocoder = new Geocoder.GeocoderServer())
        {
            // Only address 3601 is left without coordinates, so only it is asked for.
            DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", "MapLat=0,MapLng=0", "AddressID<>3601");
            DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", "MapLat=NULL,MapLng=NULL", "AddressID=3601");
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "GeocoderURL", oGeocoder.sURL);
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "TimerMapRequest", -1);
            string sMsg = "";
            try
            {
                Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "TimerService", "Timer", "", ref sMsg));
            }
            finally
            {
                GeneralProperties.gbClearGeneralProperty(oClientInfo, "TimerMapRequest");
            }
            Assert.Equal(52.5321m, DataMethods.gcGetDBValue(oClientInfo, "MapLat", "tdAddresses", "AddressID=3601", 0m));
            Assert.Equal(13.3849m, DataMethods.gcGetDBValue(oClientInfo, "MapLng", "tdAddresses", "AddressID=3601", 0m));
            Assert.Equal("OK", DataMethods.gsGetDBValue(oClientInfo, "LogMessage", "tdMapCoordinatesRequestLog", "AddressID=3601"));
        }
    }
}
