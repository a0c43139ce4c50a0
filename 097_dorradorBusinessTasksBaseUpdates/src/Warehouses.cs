/*
 * Saves warehouse data held outside the warehouse record itself. On insert, it links the new
 * warehouse to the current client's division and records that in the change log. On every save, it
 * rebuilds the warehouse's stock lock from the movement exclusions of the chosen warehouse type.
 * If the general property SetSubWarehousesInActive is on, it copies a changed inactive flag onto
 * warehouses whose MainParentID is this warehouse. Any exception ends the method with false.
 */
#region

using System;

using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.BusinessTasks.Base.Updates.General;
using dorrador.BusinessTasks.Stock.StockLock;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

#endregion

namespace dorrador.BusinessTasks.Base.Updates.BaseData
{
    public class Warehouses : IBaseUpdate
    {
        #region gbBaseUpdate
        public Boolean gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
        {
            String sRecordID;
            String sExpr;
            String sExclusions;
            Int32 lngWarehouseType;
            XmlDocument objXMLNewVal;

            try
            {
                // An empty record ID means an insert. The warehouse ID then comes from
                // sNewRecordID, both for the division link and, further down, for the lock.
                sRecordID = oUpdate.sRecordID;

                //Wurde etwas eingegeben?
                if (sRecordID.bIsNullOrEmpty())
                {
                    //Insert in tdWarehouseDivisions
                    sExpr = "Insert tdWarehouseDivisions(WarehouseID,DivisionID)";
                    sExpr = sExpr + " VALUES($1$,$2$)";

                    sExpr = Sys.Tools.StringFunctions.Replace(sExpr, "$1$", DataTypeFunctions.glCInt(oUpdate.sNewRecordID), true);
                    sExpr = Sys.Tools.StringFunctions.Replace(sExpr, "$2$", DataTypeFunctions.gsCStr(oClientInfo.oClientProperties.lDivisionNr), true);
                    DataMethods2.glDBExecute(oClientInfo, sExpr);

                    // Zusätzlich noch einen Eintrag im Changelog vornehmen.
                    ChangeLogMethods.gbWriteChangeLogChange(oClientInfo, "MainWarehouses", oUpdate.sNewRecordID, "", "Divisions", "", DataTypeFunctions.gsCStr(oClientInfo.oClientProperties.lDivisionNr));

                    // bReload is set only on insert, after the division link and its change log
                    // entry are written.
                    oUpdate.bReload = true;
                }

                // From here on, sRecordID holds the warehouse ID for both insert and edit.
                if (sRecordID.bIsNullOrEmpty())
                    sRecordID = oUpdate.sNewRecordID;

                #region Stocklock prüfen
                // The old lock is always removed before a new one may be set. Switching to a type
                // with empty MovementExclusion therefore leaves the warehouse with no lock rather
                // than keeping the old one.
                objXMLNewVal = new XmlDocument();
                objXMLNewVal.loadXML(oUpdate.sXmlNewValues);

                // A new-values document without cboWarehouseType gives no node to read text from,
                // and the resulting exception is caught by the outer catch, which returns false.
                lngWarehouseType =
                    DataTypeFunctions.glCInt(objXMLNewVal.selectSingleNode("//*/cboWarehouseType").text);
                sExclusions = DataMethods.gsGetDBValue(oClientInfo, "MovementExclusion", "tdWarehouseTypes",
                                                       "WarehouseTypeID=" + lngWarehouseType, "",
                                                       PublicEnums.wfEnumDataSources.wfDataSourceData);

                // alten Lock löschen
                StockLock.gbResetLock(oClientInfo, DataTypeFunctions.glCInt(sRecordID), "Warehouse");

                // Neuer Lock 
                if (sExclusions.bIsNotNullOrEmpty()) 
                    StockLock.glSetLock(oClientInfo, DataTypeFunctions.glCInt(sRecordID), "Warehouse", sExclusions, DataTypeFunctions.glCInt(sRecordID), "", "",
                                                  "");

                #endregion

                //wenn das Lager inaktiv gesetzt wurde, werden auch alle untergeordneten Lager auf inaktiv gesetzt.
                if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "SetSubWarehousesInActive", false, 0, 0))
                {
                    XmlDocument objXMLOldVal = new XmlDocument();
                    Boolean blnInActive = false;
                    Boolean blnOldInActive = false;

                    objXMLOldVal.loadXML(oUpdate.sXmlOrigValues);

                    // Each flag read has its own try, so a missing chkInActive node leaves that
                    // flag false instead of aborting the save.
                    try
                    {
                        blnInActive = DataTypeFunctions.gbCBool(objXMLNewVal.selectSingleNode("//*/chkInActive").text);
                    }
                    catch { }

                    try
                    {
                        blnOldInActive = DataTypeFunctions.gbCBool(objXMLOldVal.selectSingleNode("//*/chkInActive").text);
                    }
                    catch { }

                    // Only a change triggers the update. For example, unchecked before and checked
                    // now writes the new flag to every tdWarehouses row whose MainParentID is this
                    // warehouse ID.
                    if(blnInActive != blnOldInActive)
                        DataMethods2.glDBUpdate(oClientInfo, "tdWarehouses", "InActive="+DataTypeFunctions.glCInt(blnInActive).ToString(), "MainParentID="+DataTypeFunctions.glCInt(sRecordID).ToString());
                 }

                return true;
            }
            catch
            {
                // Any exception above, including one from a database call, returns false. Steps
                // that already ran are not reversed here.
                return false;
            }
        }
        #endregion
    }
}
