using System;

using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.Updates.Sales
{
    /// <summary>
    /// Save hook for delivery export formats; it only acts when a record is copied and then
    /// duplicates the source format's column rows.
    /// </summary>
    public class DeliveryExports : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
    {
        public bool gbBaseUpdate(ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            //PCI 13835
            if (!String.IsNullOrEmpty(oUpdate.sCopySourceID) && !String.IsNullOrEmpty(oUpdate.sNewRecordID))
            {
                //Die Spaltennamen muessen uebergeben und in das Insert uebernommen werden, 
                //wenn in der Formatdatei ein Spaltename fehlt, dann stimmt die Reihenfolge nicht
                //und die Daten werden falsch zugeordnet
                string sCopySourceID = oUpdate.sCopySourceID;
                string sNewRecordID = oUpdate.sNewRecordID;

                //Da die NewRecordID auf die Sql-Abfrage gesetzt werden muss und PosIndex 
                //und ColName nicht geaendert werden sollen, muessen zweimal die gleichen Formatnamen abgefragt werden
                string saStatements;
                // Only the format name is swapped for the new record ID; PosIndex and ColName are
                // copied unchanged, so the column order of the source format is kept.
                saStatements = "INSERT INTO " +
                "tdDeliveryExportColumns" +
                "(" +    "FormatName" + "," + "PosIndex" + "," + "ColName" + ")" +
                " SELECT " + sNewRecordID.gs2Sql() + "," + "Posindex" + "," + "ColName" +
                " FROM " + "tdDeliveryExportColumns" + " WHERE FormatName=" + sCopySourceID.gs2Sql();

                // The result of the execute is not checked; a copy with no source columns inserts
                // nothing and still returns true.
                DataMethods2.glDBExecute(oClientInfo, saStatements);
            }

            return true;
        }
    }
}
