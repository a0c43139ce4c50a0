/*
 * Saves one employee row for an address from the dialog's XML values, using the table definition
 * XML under the application path to turn those values into SQL. It first checks uniqueness, then
 * picks UPDATE when a record ID is present and INSERT when it is empty. The update branch also
 * checks that the user account is not used by another employee. After a write that affects exactly
 * one row, it updates or creates the employee's linked resource. Validation failures add a
 * translated error to oClientInfo.oErrors and return false.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Base.Updates.Addresses
{
    /// <summary>
    /// The class has one public entry point, gbBaseUpdate, plus the private account check it calls
    /// during updates.
    /// </summary>
    public class Employees: IBaseUpdate
    {
        /// <summary>
        /// Returns true on success and also when there is nothing to write. Returns false after
        /// logging an error, or without logging one when the database call does not report exactly
        /// one affected row.
        /// </summary>
        public bool gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
        {
            string sRecordID; // ID des gespeicherten Datensatzes
            string sMsg = "";
            string sSQL = "";
            string sSetClause = "";
            string sFieldList = "";

            // A null or empty record ID sends control to the INSERT branch. Otherwise the ID is
            // converted to an int for the WHERE clause and the resource call.
            sRecordID = oUpdate.sRecordID;

            // Prüfen ob der Datensatz schon vorhanden ist
            if (!Entities.gbCheckUnique(oClientInfo, "Employees", sRecordID, oUpdate.sXmlNewValues, ref sMsg))
            {
                oClientInfo.oErrors.bAdd(0, sMsg, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return false;
            }

            if (sRecordID.bIsNotNullOrEmpty())
            {
                // UPDATE
                if (!TableDefFunctions.gbBuildUpdateExpression(oClientInfo, oUpdate.sXmlOrigValues, oUpdate.sXmlNewValues,
                                     oUpdate.sAppPath + "/ie50/base/addresses/tableEmployees.xml", ref sSetClause, ref sMsg, true))
                {
                    // Adds table-specific context to the builder's message before it is reported.
                    sMsg = BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, "tdEmployees", sMsg);
                    oClientInfo.oErrors.bAdd(0, sMsg, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                    return false;
                }

                // Prüfung, ob in den geänderten Daten ein Benutzername ist, der schon vergeben ist.
                if (!mbCheckUserAccount(oClientInfo, oUpdate, ref sMsg))
                {
                    // The account check runs only here, so an insert does not check the account
                    // against other employees.
                    oClientInfo.oErrors.bAdd(0, sMsg, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                    return false;
                }

                // Ausführen des UPDATE
                if (sSetClause.bIsNotNullOrEmpty())
                {
                    // The change stamp is added only when the set clause already has content. An
                    // unchanged record therefore causes no write, and the method still returns
                    // true.
                    sSetClause = sSetClause + ", ChangeDate=" + DataTools.gsDateTime2Sql(DateTime.Now);
                    sSetClause = sSetClause + ", ChangeUser=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);

                    // Datensatz neu laden
                    oUpdate.bReload = true;

                    // Wenn Datensatz gefunden wurde, dann Daten wegschreiben
                    if (DataMethods2.glDBUpdate(oClientInfo, "tdEmployees", sSetClause,
                           "EmployeeID=" + DataTypeFunctions.glCInt(sRecordID)) == 1)
                    {
                        // The resource label is the name followed by the number in parentheses,
                        // for example txtName1 "Meyer" and txtEmployeeNumber "17" give
                        // "Meyer(17)". A missing txtEmployeeTimeModelID gives 0.
                        string sEmployeeNumber = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtEmployeeNumber", "");
                        string sEmployeeName = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtName1", "");
                        int lEmployeeModelID = XmlFunctions.glGetXMLTextValue(oUpdate.sXmlNewValues, "txtEmployeeTimeModelID", 0);
                        dorrador.BusinessTasks.Resources.Resource.glGetEmployeeResource(oClientInfo, DataTypeFunctions.glCInt(sRecordID),
                                sEmployeeName + "(" + sEmployeeNumber + ")", lEmployeeModelID);
                    }
                    else
                        return false;
                }
            }
            else
            {
                // INSERT
                if (!TableDefFunctions.gbBuildInsertExpression(oClientInfo, oUpdate.sXmlNewValues,
                            oUpdate.sAppPath + "/ie50/base/addresses/tableEmployees.xml", ref sFieldList, ref sSetClause,
                            ref sMsg, true))
                {
                    sMsg = BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, "tdEmployees", sMsg);
                    oClientInfo.oErrors.bAdd(0, sMsg, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                    return false;
                }

                // The new row is tied to its parent address, and a parent ID that converts to 0 is
                // rejected before any SQL is run.
                int lAddressID = DataTypeFunctions.glCInt(oUpdate.sNewParentID);
                if (lAddressID == 0)
                {
                    // Beim INSERT muss die ID der Adresse mit übergeben werden.
                    sMsg = Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Speichern, AdressenID fehlt !");
                    oClientInfo.oErrors.bAdd(0, sMsg, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                    return false;
                }


                // Each column name added to sFieldList gets its value added to sSetClause in the
                // same order, so columns and values stay aligned. InStr returns 0 when the name is
                // absent, so a column already supplied by the table definition is not added twice.
                if (sFieldList.bIsNotNullOrEmpty())
                {
                    // Datum und User muss immer eingetragen werden
                    if (StringFunctions.InStr(1, sFieldList, "CreationDate", true) == 0)
                    {
                        sFieldList += ",CreationDate";
                        sSetClause = sSetClause + "," + DataTools.gsDateTime2Sql(DateTime.Now);
                    }

                    if (StringFunctions.InStr(1, sFieldList, "CreationUser", true) == 0)
                    {
                        sFieldList += ",CreationUser";
                        sSetClause = sSetClause + "," + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
                    }

                    // Datensatz neu laden
                    oUpdate.bReload = true;
                }

                // Ausführen INSERT 
                if (sFieldList.bIsNotNullOrEmpty())
                {
                    // The ID is taken only when there are fields to insert, and it is used both in
                    // the INSERT and for creating the resource.
                    int lNewID = RecordID.glGetNextRecordID(oClientInfo, "tdEmployees");

                    // Example: lNewID 5, lAddressID 12 and sFieldList "Name1,CreationDate" give
                    // "INSERT INTO tdEmployees(EmployeeID,AddressID,Name1,CreationDate)VALUES
                    // (5,12," followed by the values.
                    sSQL = "INSERT INTO tdEmployees(EmployeeID,AddressID," + sFieldList + ")VALUES (" +
                            lNewID + "," + lAddressID + "," + sSetClause + ")";
                    if (DataMethods2.glDBExecute(oClientInfo, sSQL) == 1)
                    {
                        // Passes the generated ID back to the caller through the update info.
                        oUpdate.sNewRecordID = lNewID.ToString();

                        // Mitarbeiterressource gleich mitanlegen, benötigt die ID
                        string sEmployeeNumber = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtEmployeeNumber", "");
                        string sEmployeeName = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtName1", "");
                        int lEmployeeModelID = XmlFunctions.glGetXMLTextValue(oUpdate.sXmlNewValues, "txtEmployeeTimeModelID", 0);
                        dorrador.BusinessTasks.Resources.Resource.glCreateEmployeeResource(oClientInfo, lNewID,
                                sEmployeeName + "(" + sEmployeeNumber + ")",
                                lEmployeeModelID);
                    }
                    else
                        return false;
                }
            }
            // Also reached when the insert field list or the update set clause was empty.
            return true;
        }

        /// <summary>
        /// Returns false with a translated message when another employee already uses the same
        /// non-empty account name; otherwise returns true.
        /// </summary>
        private bool mbCheckUserAccount(ClientInfo oClientInfo, BaseUpdateInfo oUpdate, ref string sMsg)
        {
            string sUserAccount;

            XmlDocument oXmlDoc = new XmlDocument();
            oXmlDoc.loadXML(oUpdate.sXmlNewValues);

            try
            {
                // When the txtUserAccount node is missing, reading .text from the null result
                // throws, and the catch treats that as no account entered.
                sUserAccount = oXmlDoc.selectSingleNode("//DlgParams/txtUserAccount").text;
            }
            catch (Exception)
            {
                // Wenn noch keine Tab-Taste im Benutzernamen-Feld gedrückt wurde, dann ist auch nix im Xml Datenbestand
                return true;
            }

            int lCount = 0;
            string sWhere = "";
            if (sUserAccount.bIsNotNullOrEmpty())
            {
                // Excluding the employee's own ID means that saving an unchanged account does not
                // count as a conflict.
                sWhere = "EmployeeID<>" + DataTypeFunctions.glCInt(oUpdate.sRecordID);
                sWhere = DataTools.gsClauseAnd(sWhere, "UserAccount=" + DataTools.gsStr2Sql(sUserAccount));
                lCount = DataMethods.glGetDBCount(oClientInfo, "tdEmployees", sWhere);
            }

            // An empty account leaves lCount at 0, so it always passes.
            if (lCount > 0)
            {
                sMsg =Dictionary.gsTranslate(oClientInfo, "Der Benutzer wird schon bei einem anderen Mitarbeiter verwendet.");
                return false;
            }

            return true;
        }
    }
}
