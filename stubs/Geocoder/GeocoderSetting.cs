// The setting that points 036's geocoding at the stand-in: a before-handler of the event that
// MapReportMethods raises with the request URL (MapReportMethods / GetCoordinatesNominatim), which
// puts the general property GeocoderURL in place of the outside service's address when it is set.
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace Geocoder
{
    public class GeocoderSetting : ISysEvents2
    {
        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
            string sURL = GeneralProperties.gsGetGeneralProperty(oClientInfo, "GeocoderURL", "");
            var oParameters = (DynamicObject)oParam;
            if (sURL != "")
                oParameters.set_Prop("URL", oParameters.get_sProp("URL", "").Replace("https://nominatim.openstreetmap.org", sURL));
        }

        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg) { }

        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg) { }
    }
}
