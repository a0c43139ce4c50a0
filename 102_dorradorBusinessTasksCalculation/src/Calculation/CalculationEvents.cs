/*
 * Supplies a calculated price to a before-event on production-order lines; the after and info
 * handlers do nothing. OnBefore reads the order ID, quantity and calculation scheme ID from the
 * event's dynamic object. It loads that scheme, prepares it for the order and calculates it for
 * the quantity. It then writes the resulting price back onto the same object as CalcPrice.
 */
using System;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;


namespace dorrador.BusinessTasks.Calculation.Calculation
{
    public class CalculationEvents : ISysEvents2
    {
        
        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
            

        }
        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
            #region wfPPSOrderLines
            DynamicObject oParameter = null;
            int nID = 0;
            int nCalculationSchemeID = 0;
            try
            {
                // Die Festlegung der Kostenplanungslinie  kann zu einem Zeitpunkt erfolgen, 
                // zu dem es noch keinen Preis gibt. 
                // Bis dahin ist der Preis NULL
                // Im Event BeforeUpdate fragen wir die Kalkulation nach einem Preis.
                oParameter = (DynamicObject)oParam;
                nID = oParameter.get_lProp("ProductionOrderID", 0);
                decimal cQuantity = oParameter.get_cProp("Quantity", 0);
                nCalculationSchemeID = oParameter.get_lProp("CalculationSchemeID", 0);
                // A missing or zero scheme ID skips the whole calculation, so CalcPrice is left as
                // it was.
                if (nCalculationSchemeID > 0)
                {
                    CalculationDefinition oCalculationDefinition = new CalculationDefinition();
                    // A failed load or calculation returns silently, with no price and no message.
                    if (!oCalculationDefinition.gbLoad(oClientInfo, nCalculationSchemeID))
                        return;
                    
                    CalculationMethods.gbInitProductionOrder(oClientInfo, oCalculationDefinition, nID);
                    if (!oCalculationDefinition.gbCalculate(oClientInfo, cQuantity))
                        return;
                    decimal cCalcPrice = 0;
                    // Each position overwrites cCalcPrice, so the last position's value is the one
                    // stored, or 0 if there are none.
                    foreach(CalculationPos oPos in oCalculationDefinition.oPositions)
                        cCalcPrice = oPos.oMembers.get_cProp("Quantity" + cQuantity.ToString(), 0);
                    
                    oParameter.set_Prop("CalcPrice", cCalcPrice);
                }
            }
            catch (Exception Exp)
            {
                // Only the message is set here, and bCancel stays false.
                sMsg = "Error in wfCalculation.CalculationEvents.OnBefore:ProductionOrderID=" + nID.ToString() + ":" + Exp.Message;
            }
            #endregion

        }
        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {
        }
    }
}
