/*
 * Before serial numbers are created, each non-empty serial number is looked up against existing
 * devices for its product and position. When a match is found and the session setting does not
 * disable the check, a translated warning is added to the message and the creation is cancelled.
 * OnAfter and OnInfo do nothing.
 */
using System;

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

using dorrador.BusinessTasks.Stock.StockSerialNumbers;

namespace dorrador.BusinessTasks.CRM.Devices
{
    public class SerialNumbersCreate : ISysEvents2
    {
        #region ISysEvents Members

        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
        }

        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
            /// &lt;remarks&gt;
            /// prüft vor dem Anlegen der Seriennummern ob das Gerät bereits existiert.
            /// (zur Vermeidung von doppelten Geräten)
            /// Gerät wird nicht angelegt und es bekommt eine Warnung
            /// gesetzt werden kann ob die prüfung ein/aus ist durch den Parameter
            /// IgnoreExistingDevices mit einem Wert über 0 wird die Prüfung deaktiviert
            /// 
            /// </remarks>


            SerialNumbers oData = (SerialNumbers)oParam;


            // This flag holds the ignore setting: it is true when the check is switched off, and a
            // cached value of 0 (the default) yields false, so duplicates are checked.
            bool deviceExists = dorrador.Sys.Tools.DataTypeFunctions.gbCBool(oClientInfo.oSessionCache.glGetValue("SerialNumbers", "Create", "IgnoreExistingDevices", 0));

            foreach (SerialNumber sn in oData.colNumbers)
            {
                var productID = sn.lProductID;

                foreach (string info in sn.colNumberInfo)
                {
                    // Each entry is read as "position;serial", so "3;ABC123" gives position 3 and
                    // serial ABC123.
                    string[] numInfo = info.Split(';');

                    int positionID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(numInfo[0]);

                    string serialNumber = numInfo[1];

                    if (serialNumber.Length == 0)
                        continue;

                    // Only a result above zero counts as an existing device.
                    int devicesCounter = DeviceTools.glGetDeviceIDBySerialNumber(oClientInfo, productID, positionID, serialNumber);

                    if (!deviceExists && devicesCounter > 0)
                    {
                        // Each duplicate adds its own line, separated by a line break, and any
                        // message passed in is kept.
                        if (sMsg.Length > 0)
                        {
                            sMsg += dorrador.Sys.Tools.StringFunctions.vbCrLf();
                        }

                        sMsg += dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Ein Gerät ist für diese Seriennummer und Artikel bereits vorhanden.");

                        bCancel = true;

                        continue;
                    }
                }
            }
        }

        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {

        }

        #endregion
    }
}
