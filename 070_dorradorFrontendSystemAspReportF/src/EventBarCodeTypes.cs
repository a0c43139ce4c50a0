/*
 * Answers a "BarCodeTypes" before-event with a recordset listing every Spire.Barcode BarCodeType
 * value. Each row holds the integer value as TypeIndex and the enum name as TypeName. The
 * recordset is returned through the event's DynamicObject in its "Recordset" property.
 */
using System;
using dorrador.FrontendSystem;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using static dorrador.FrontendSystem.AspReports.SmartReportTools;

namespace dorrador.FrontendSystem.AspReportFieldTypes
{
    public class EventBarCodeTypes : ISysEvents2
    {
        #region ISysEvents2 Members

        /// <summary>
        /// Does nothing; only before-events are handled here.
        /// </summary>
        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
        }

        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
            // The cast runs before the sParams check, so every OnBefore call expects a
            // DynamicObject.
            var oDynParams = (DynamicObject)oParam;

            // Any other sParams value leaves oDynParams unchanged.
            switch (sParams)
            {
                case "BarCodeTypes":
                    {
                        // Create Data
                        Recordset oRs = new Recordset();
                        Field oField;

                        oField = new Field(oRs, 0, "TypeIndex", 4, DataTypeFunctions.wfEnumDataTypes.wfDataTypeInt);
                        oRs.AddField(oField);

                        oField = new Field(oRs, 1, "TypeName", 30, DataTypeFunctions.wfEnumDataTypes.wfText);
                        oRs.AddField(oField);

                        foreach (Spire.Barcode.BarCodeType enumVal in Enum.GetValues(typeof(Spire.Barcode.BarCodeType)))
                        {
                            int iEnumVal = (int)enumVal;
                            string sEnumValDesc = enumVal.ToString();

                            oRs.AddNew();
                            oRs[0].Value = iEnumVal;
                            oRs[1].Value = sEnumValDesc;
                            oRs.MoveFirst();
                        }
                        // The cursor ends on the first row, so consumers read the list from its
                        // start.
                        oRs.MoveFirst();

                        oDynParams.set_Prop("Recordset", oRs);

                        break;
                    }
            }
        }

        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {
        }

        #endregion
    }
}
