/*
 * Holds the new and old quantities of one product variant and the ident groups (serial numbers)
 * attached to it. bSetIdentGroups, called from StockInfo.bSetVariantInfo, turns a
 * semicolon-separated ID list into entries of oStockInfoIdentGroups. It marks each entry as
 * belonging to the new or old side and rejects IDs assigned to a different reservation position.
 */
using wfSysTools = dorrador.Sys.Tools;
using wfSysData = dorrador.Sys.Data;
using wfSysMain = dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Stock.StockMovement
{
    public class StockInfoVariant
    {
        public int lVariantID;
        public decimal cNewQuantity;
        public decimal cOldQuantity;
        public StockInfoIdentGroups oStockInfoIdentGroups;
        void Class_Initialize_Renamed()
        {
            oStockInfoIdentGroups = new StockInfoIdentGroups();
        }

        public StockInfoVariant()
        {
            Class_Initialize_Renamed();
        }

        /// <summary>
        /// Returns true for null or empty input. It stops with false at the first reserved ID,
        /// leaving the IDs before it already registered and flagged.
        /// </summary>
        public bool bSetIdentGroups(StockInfo ostockinfo, string sIdents, bool bNew)
        {
            if (wfSysData.Extensions.bIsNullOrEmpty(sIdents))
            {
                return true;
            }

            // The reservation lookup uses the new product when one is set, and the current product
            // when lNewProductID is 0.
            int lProductIDLoad = ostockinfo.lNewProductID;
            if (lProductIDLoad == 0)
                lProductIDLoad = ostockinfo.lCurrentProductID;

            string[] lIdentsArr = wfSysTools.StringFunctions.Split(sIdents, ";");
            int lUpperBound = wfSysTools.BasicFunctions.UBound(lIdentsArr);
            // UBound gives the last index, so the loop runs from 0 up to and including it.
            for (int nID = 0; nID <= lUpperBound; nID++)
            {
                if (ostockinfo.bUseReservation)
                {
                    int lReservation = wfSysData.DataMethods.glGetDBValue(ostockinfo.oClientInfo, "rpa.ReservationPosID", "tdStockReservationPosAssignIdents rpi " +
                    " inner join tdStockReservationPosAssignments rpa on rpi.ReservationPosAssignID = rpa.ReservationPosAssignID" +
                    " inner join tdStockReservationPositions rp on rpa.ReservationPosID = rp.ReservationPosID",
                    "rpi.IdentGroupID=" + wfSysTools.DataTypeFunctions.glCInt(lIdentsArr[nID]).ToString() + " AND rp.ProductID=" + lProductIDLoad.ToString(), 0, wfSysData.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // An ID is refused only when its lookup result is nonzero and differs from
                    // lNewReservationPosID. Example: found 12 with lNewReservationPosID 12 passes;
                    // found 12 with lNewReservationPosID 0 fails with error 7000; a result of 0
                    // always passes.
                    if (ostockinfo.lNewReservationPosID != lReservation && lReservation != 0)
                    {
                        string sMessage = wfSysMain.Dictionary.gsTranslate(ostockinfo.oClientInfo, "Die Seriennummer (ID:$2$) kann nicht entnommen werden, da sie reserviert ($1$) wurde.");
                        sMessage = sMessage.Replace("$1$", wfSysData.DataMethods.gsGetDBValue(ostockinfo.oClientInfo, "ReservationPosNumber", "tdStockReservationPositions", "ReservationPosID=" + lReservation.ToString(), "", wfSysData.PublicEnums.wfEnumDataSources.wfDataSourceData));
                        sMessage = sMessage.Replace("$2$", lIdentsArr[nID]);
                        ostockinfo.oClientInfo.oErrors.bAdd(7000, sMessage, wfSysMain.Dictionary.gsTranslate(ostockinfo.oClientInfo, "Lagerautomat"), wfSysData.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                        return false;
                    }
                }

                StockInfoIdentGroup oStockInfoIdentGroup = oStockInfoIdentGroups.oItem(wfSysTools.DataTypeFunctions.glCInt(lIdentsArr[nID]));
                // oItem returns a new object with lIdentGroup 0 for an unknown ID, so this branch
                // sets the ID and registers it; a known ID reuses its existing entry.
                if (oStockInfoIdentGroup.lIdentGroup == 0)
                {
                    oStockInfoIdentGroup.lIdentGroup = wfSysTools.DataTypeFunctions.glCInt(lIdentsArr[nID]);
                    if (!oStockInfoIdentGroups.bAdd(oStockInfoIdentGroup))
                    {
                        return false;
                    }
                }

                // Flags only accumulate: an ID listed in both the new and the old list ends up
                // with bNew and bOld both true.
                if (bNew)
                    oStockInfoIdentGroup.bNew = true;
                else
                    oStockInfoIdentGroup.bOld = true;
            }
            return true;
        }
    }
}
