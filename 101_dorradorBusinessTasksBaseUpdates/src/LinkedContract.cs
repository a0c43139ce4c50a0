/*
 * Runs after a contract is saved. It parses the submitted values and refuses a link from a
 * contract to itself. When the record was created as a copy, it duplicates the source contract's
 * rows in tdSalesOrderContractOrders under the new contract ID, giving each copied row its own new
 * ContractOrderID.
 */
using System;
using System.Collections.Generic;

using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.Updates.Sales
{
    public class LinkedContract : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
    {
        public bool gbBaseUpdate(ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            // PCI 16743
            string sStatement;
            XmlDocument xmlData;
            XmlNode xmlLinkedContractID;
            int lNextID;
            Recordset rsRecords;
            int lNewRecordID;
            int lCopySourceRecordID;
            string saFields;

            xmlData = new XmlDocument();
            // If the XML cannot be parsed, the parser's reason is reported as the error and
            // nothing is written.
            if (xmlData.loadXML(oUpdate.sXmlNewValues) == false)
            {
                oClientInfo.oErrors.bAdd(0, xmlData.parseError.reason, "", wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }

            // PCI 21268 Ein Vertrag darf sich nicht mit sich selbst verknoeofen duerfen, 
            //           denn das fuehrt zu einem Fehler bei der Ermittlung von Planzeilen, bzw. in eine Endlosschleife.
            xmlLinkedContractID = xmlData.documentElement.selectSingleNode("txtLinkedContractID");
            // When txtLinkedContractID is absent, the self-link check is skipped.
            if (xmlLinkedContractID != null)
            {
                string sLinkedContractID;
                sLinkedContractID = xmlLinkedContractID.text;
                // The link and the record ID are compared as strings. For a new record sRecordID
                // is empty, so any non-empty link passes.
                if (sLinkedContractID == oUpdate.sRecordID)
                {
                    string sMessage;
                    sMessage = Dictionary.gsTranslate(oClientInfo, "Sie können einen Vertrag nicht mit sich selbst verknüpfen.");
                    oClientInfo.oErrors.bAdd(0, sMessage, "", wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }
            }


            // PCI 21268 Bei Auswahl "Kopieren" die Eintraege in tdSalesOrderContractOrders verdoppeln
            if (oUpdate.sRecordID.bIsNullOrEmpty() && oUpdate.sCopySourceID.bIsNotNullOrEmpty())
            {
                // This branch runs only for a copy, meaning there is no existing record ID but
                // there is a copy source.
                lNewRecordID = DataTypeFunctions.glCInt(oUpdate.sNewRecordID);
                lCopySourceRecordID = DataTypeFunctions.glCInt(oUpdate.sCopySourceID);
                
                // The column order here fixes placeholders $01 to $07 and the recordset indexes.
                // Indexes 0 and 1 (ContractOrderID, ContractID) are replaced by the new row ID and
                // the new contract ID, while indexes 2 to 6 are carried over.
                saFields = "ContractOrderID" +", "+"ContractID" +", "+"OrderType" +", "+ "PrintQuantity" + ", " + "ContractTermID" + ", " + "BatchPrint" + ", " + "DueDateFirst";
                rsRecords = DataMethods.grsGetDBRecordset(oClientInfo, saFields, "tdSalesOrderContractOrders", "ContractID=" + lCopySourceRecordID, "", "", wfEnumDataSources.wfDataSourceData);
                while (rsRecords.EOF == false)
                {
                    // A fresh ContractOrderID is fetched for each copied row, so the copy never
                    // reuses the source row's key.
                    lNextID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrderContractOrders");
                    
                    // Hinweis: jahresplanung.mssql.lib eignet sich nicht als Vorlage, weil die Spalte order eine Fehlermeldung liefert wegen der Reservierung von order, 
                    //          deshalb eine Neuformulierung zusamengesetzt mit Argumenten auch fuer PostgreSQL und Oracle
                    sStatement = "INSERT INTO tdSalesOrderContractOrders(" + saFields + ") VALUES ($01,$02,$03,$04,$05,$06,$07)";
                    // Each placeholder is replaced in turn. Columns 3 to 7 are taken from the
                    // source row through lValue.
                    sStatement = StringFunctions.Replace(sStatement, "$01", lNextID, true);
                    sStatement = StringFunctions.Replace(sStatement, "$02", lNewRecordID, true);
                    sStatement = StringFunctions.Replace(sStatement, "$03", rsRecords[2].lValue, true);
                    sStatement = StringFunctions.Replace(sStatement, "$04", rsRecords[3].lValue, true);
                    sStatement = StringFunctions.Replace(sStatement, "$05", rsRecords[4].lValue, true);
                    sStatement = StringFunctions.Replace(sStatement, "$06", rsRecords[5].lValue, true);
                    sStatement = StringFunctions.Replace(sStatement, "$07", rsRecords[6].lValue, true);


                    DataMethods2.glDBExecute(oClientInfo, sStatement);

                    // Moving to the next row is what lets the loop reach EOF.
                    rsRecords.MoveNext();
                }
                
            }
               
            return true;

        }

    }
}
