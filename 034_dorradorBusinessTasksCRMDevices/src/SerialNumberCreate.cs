/*
 * Creates a device whenever a serial number is saved. OnAfter reads the identity group, product,
 * variant, dimension and serial number from the event payload and passes them to
 * DeviceTools.glCreateDevice. The before and info hooks do nothing.
 */
using System.Data.SqlClient;

using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.CRM.Devices
{
	public  class SerialNumberCreate : Sys.Main.ISysEvents2
	{
		#region  ISysEvents2 Members
		
		public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
		{
	        //Seriennummer gespeichert => Gerät anlegen

            DynamicObject oPayLoad = (DynamicObject) oParam;
            // Missing payload values fall back to 0 or an empty string and are passed on
            // unchanged.
            int lIdentGroup = oPayLoad.get_lProp("IdentGroup", 0);
            int lProductID = oPayLoad.get_lProp("ProductID", 0);
            int lVariantID = oPayLoad.get_lProp("VariantID", 0);
            int lDimensionID = oPayLoad.get_lProp("DimensionID", 0);
            string sSerialnumber = oPayLoad.get_sProp("SerialNumber", "");

            DeviceTools.glCreateDevice(oClientInfo, lIdentGroup, lProductID, lVariantID, lDimensionID, sSerialnumber);
        }

		public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
		{
			//nothing todo
		}

		public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
		{
			//nothing todo
		}
		#endregion
    }
}
