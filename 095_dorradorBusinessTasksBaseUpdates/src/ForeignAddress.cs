/*
 * Saves the address behind an edit dialog into tdAddresses. It either updates the address linked
 * to the edited record or inserts a new one. gbBaseUpdate first maps the dialog's record ID to an
 * AddressID, using the role table chosen by sEditName. It then picks an XML template, checks the
 * e-mail and the address number, and builds an UPDATE or INSERT from the dialog's original and new
 * XML values. After writing, it adjusts the InActive flag, clears map coordinates when the
 * location fields change, stores the current user's favourite flag and, for BaseAddresses only,
 * raises a workflow event. The private helpers find the inactive checkbox through tsBaseEdit and
 * tsEntities and count the address's active role rows.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.Workflow;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Base.Updates.Addresses
{
    /// <summary>
    /// Implements IBaseUpdate, so the update framework can pass in the client context and the
    /// dialog's values. The class has no fields, so nothing carries over between calls.
    /// </summary>
    public class ForeignAddress : IBaseUpdate
    {
        /// <summary>
        /// On any rejected input it adds one error to oClientInfo.oErrors and returns false.
        /// lRecordID starts as the numeric sRecordID and, from the switch on, holds the AddressID.
        /// A value of zero sends the code to the insert branch, which creates a new address row.
        /// </summary>
        public bool gbBaseUpdate(ClientInfo oClientInfo,
                                 BaseUpdateInfo oUpdate)
        {
            // Zugeordnete Tabelle identifizieren
            int lRecordID = 0;
            string sSqlCmd = "";
            string sResult = "";
            string sTemplate = "";
            string sCheck;
            string sValue = "";
            string sValue2 = "";
            // Set only after a row is inserted. mbMyUpdate uses it to store a checked favourite
            // flag even when the old and new checkbox values are equal.
            bool bNew = false;

            // Eigene ID besimmen
            if (oUpdate.sRecordID.bIsNotNullOrEmpty())
                lRecordID = DataTypeFunctions.glCInt(oUpdate.sRecordID);

            // Fremd-ID ermitteln
            if (lRecordID != 0)
            {
                // Each role dialog keeps its address in the AddressID column of its own table, so
                // the role's ID is swapped for that AddressID. BaseAddresses already edits
                // tdAddresses and keeps its ID. For example, BaseCustomers with sRecordID "42"
                // reads tdCustomers.AddressID where CustomerID=42. BaseEmployees and
                // BaseHRMEmployees share tdEmployees.
                switch (oUpdate.sEditName)
                {
                    case "BaseAddresses":
                        break;
                    case "BaseCustomers":
                        lRecordID = DataMethods.glGetDBValue(oClientInfo,
                            "AddressID", "tdCustomers", "CustomerID=" + lRecordID,
                            0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        break;
                    case "BaseProspects":
                        lRecordID = DataMethods.glGetDBValue(oClientInfo,
                            "AddressID", "tdProspects", "ProspectID=" + lRecordID,
                            0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        break;
                    case "BaseSuppliers":
                        lRecordID = DataMethods.glGetDBValue(oClientInfo,
                            "AddressID", "tdSuppliers", "SupplierID=" + lRecordID,
                            0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        break;
                    case "BaseRepresentatives":
                        lRecordID = DataMethods.glGetDBValue(oClientInfo,
                            "AddressID", "tdRepresentatives", "RepresentativeID=" + lRecordID,
                            0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        break;
                    case "BaseEmployees":
                    case "BaseHRMEmployees":
                        lRecordID = DataMethods.glGetDBValue(oClientInfo,
                            "AddressID", "tdEmployees", "EmployeeID=" + lRecordID,
                            0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        break;
                    case "BaseCompetitors":
                        lRecordID = DataMethods.glGetDBValue(oClientInfo,
                            "AddressID", "tdCompetitors", "CompetitorID=" + lRecordID,
                            0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        break;
                    case "BasePartners":
                        lRecordID = DataMethods.glGetDBValue(oClientInfo,
                            "AddressID", "tdPartners", "PartnerID=" + lRecordID,
                            0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        break;
                    // An edit name not listed above is rejected here, before any template lookup
                    // or database write.
                    default:
                        sResult = Dictionary.gsTranslate(oClientInfo,
                                "Fehler in UpdateForeignAddress: BaseEditName unbekannt!");
                        oClientInfo.oErrors.bAdd(0, sResult, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                        return false;
                }

                // Writes the resolved AddressID back into the update info, so the caller sees
                // which address row was edited.
                oUpdate.sParentID = DataTypeFunctions.gsCStr(lRecordID);
            }

            // Template besimmen; Enthält unterschiedliche Dialoge für private/geschäftliche Anschriften
            sTemplate = DataMethods.gsGetDBValue(oClientInfo,
                "GeneralTemplate", "tsBaseEditUpdates",
                "BaseEditName=" + DataTools.gsStr2Sql(oUpdate.sEditName) +
                " AND BusinessComponent='wfBaseUpdateAddresses' AND BusinessTask='ForeignAddress'",
                "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            // tsBaseEditUpdates can name a GeneralTemplate for this edit name, component and task.
            // Its path is taken relative to /ie50/. Without an entry, the table-address template
            // is used. Both the update and insert builders later prefix the template with
            // sAppPath.
            if (sTemplate.bIsNullOrEmpty())
                sTemplate = "/ie50/base/addresses/tableaddresses.xml";
            else
                sTemplate = "/ie50/" + sTemplate;

            // Prüfung auf gültige Mailadressen
            string mailadress = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtEMail");
            // The check runs only when txtEMail is filled and the general property
            // BaseAddresses_DontCheckEMail is false, which is also the default passed here. An
            // empty e-mail field always passes.
            if (mailadress.bIsNotNullOrEmpty() && !GeneralProperties.gbGetGeneralProperty(oClientInfo, "BaseAddresses_DontCheckEMail", false))
            {
                if (!BasicFunctions.gbCheckEmailAdress(mailadress))
                {
                    const string success_mail = "Bitte geben Sie eine gültige E-Mail-Adresse ein!";
                    // The message is translated before it is recorded. Returning here stops the
                    // save before any database write.
                    oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, success_mail), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }
            }

            // Die etwaige Adressnummer
            string sAddressNumber = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtAddressNumber");

            // Die eingegebene Adressnummer retten
            string sAddressNumberOrg = sAddressNumber;

            // Falls keine angebene, die Patternsuchen.
            if (sAddressNumber.bIsNullOrEmpty())
                sAddressNumber = GeneralProperties.gsGetGeneralProperty(oClientInfo, "Template_WebshopAddressNumber");

            // Falls kein Pattern ermittelt werden konnte, als default Wert "*" nehmen
            if (sAddressNumber.bIsNullOrEmpty())
                sAddressNumber = "*";

            // gemäß Regeln formatieren
            sAddressNumber = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, sAddressNumber, "Addresses");

            // Wenn es nicht geklappt hat
            if (sAddressNumber.bIsNullOrEmpty())
            {
                // Reached when gsFormatBaseNumberNew returns nothing. Its input was the typed
                // number, or else the Template_WebshopAddressNumber pattern, or else "*".
                // sAddressNumberOrg keeps the raw entry. When the formatted number differs from
                // it, for example an empty entry that produced a generated number, the number is
                // written in a separate UPDATE after the insert or update.
                oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Die Adressnummer konnte nicht formatiert werden !"), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }


            // A non-zero lRecordID means an existing address, which is updated; zero leads to the
            // insert branch below.
            if (lRecordID != 0)
            {
                // Inaktiv-Checkbox auf den ursprünglichen Wert zurücksetzen
                string sXmlAdrNew;

                // msChangeInActive copies the original value of the role's inactive checkbox into
                // the new XML, so the generic builder sees no change in that checkbox. The
                // InActive column is instead handled by the explicit checks after the update.
                sXmlAdrNew = msChangeInActive(oClientInfo, oUpdate);
                // Adressnummer ist unbedingt eindeutig
                // Falls geändert, muss gecheckt werden, ob sie schon existiert.
                sCheck = "AddressNumber =" + DataTools.gsStr2Sql(sAddressNumber);
                // This test is always true inside this branch. Excluding the address's own ID
                // means an unchanged number on the same row is not a duplicate. For AddressID 7,
                // the filter ends with AND AddressID<>7.
                if (lRecordID != 0)
                    sCheck += " AND AddressID<>" + lRecordID;

                // Wird die AdressNumber konkurrierend vergeben kann es passieren, dass der Record
                // bei DBExists nicht gefunden wird, aber trozdem der SQL-Server den Insert mit
                // Primarykey-Violation (der AdressNumber) ablehnt.
                if (DataMethods.gbDBExists(oClientInfo, "AddressNumber", "tdAddresses", sCheck, PublicEnums.wfEnumDataSources.wfDataSourceData))
                {
                    // An empty or "*" entry means the number came from a pattern, so the user is
                    // asked to retry or enter a number. A typed number gets the already-taken
                    // message instead.
                    if (sAddressNumberOrg.bIsNullOrEmpty() || sAddressNumberOrg == "*")
                        oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Beim Speichern trat ein Konflikt beim Ermitteln der Adressnummer auf. Bitte versuchen Sie es erneut oder geben Sie eine Adressnummer an."), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    else
                        oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Die Addressnummer ist bereits vergeben, bitte wählen Sie eine andere."), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);

                    return false;
                }

                // Compares sXmlOrigValues with the adjusted new XML through the template and
                // returns an assignment list in sSqlCmd. On failure, sResult holds the builder's
                // reason, which gsGetUpdateErrorMessage turns into the message that is recorded.
                if (!TableDefFunctions.gbBuildUpdateExpression(oClientInfo,
                                                        oUpdate.sXmlOrigValues,
                                                        sXmlAdrNew,
                                                        oUpdate.sAppPath + sTemplate,
                                                        ref sSqlCmd,
                                                        ref sResult, true, -1))
                {
                    sResult = BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, "tdAddresses", sResult);
                    oClientInfo.oErrors.bAdd(0, sResult, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }

                // ChangeDate and ChangeUser are appended only when the builder produced
                // assignments. An unchanged dialog therefore leaves the main row untouched and
                // does not set bReload here.
                if (sSqlCmd.bIsNotNullOrEmpty())
                {
                    sSqlCmd += ", ChangeDate=" + DataTools.gsDateTime2Sql(DateTime.Now);
                    sSqlCmd += ", ChangeUser=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
                    oUpdate.bReload = true;
                }

                // After this write come three conditional updates. InActive=-1 is set only when
                // the checkbox went from "0" to "-1" and mlCountActive finds exactly one active
                // role row. InActive=0 is set when the checkbox went from "-1" to "0". MapLat and
                // MapLng are cleared when street, country, postal code or city differ between the
                // original and new XML, with a missing field read as "".
                if (sSqlCmd.bIsNotNullOrEmpty())
                    DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", sSqlCmd,
                                           "AddressID=" + lRecordID);

                // Prüfen, ob es bereits inaktive Datensaetze gibt
                if (mbChangedToInActive(oClientInfo, oUpdate) &&
                    mlCountActive(oClientInfo, oUpdate) == 1)
                    DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", "InActive=-1",
                                           "AddressID=" + lRecordID);

                // Prüfen, ob Datensatz wieder aktiv gesetzt wurde
                if (mbChangedToActive(oClientInfo, oUpdate))
                    DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", "InActive=0",
                                           "AddressID=" + lRecordID);

                // Check, ob Adresse oder Land verändert wurde
                // Falls ja, wird die Position wieder zurückgesetzt
                if (XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "txtStreet", "") != XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtStreet", "") ||
                     XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "cboCountry", "") != XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "cboCountry", "") ||
                     XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "txtPostalCode", "") != XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtPostalCode", "") ||
                     XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "txtCity", "") != XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtCity", ""))
                    DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", "MapLat=NULL,MapLng=NULL", "AddressID=" + lRecordID);
            }
            else
            {
                // The insert builder turns the new XML into a column list in sValue and a value
                // list in sValue2, in matching order. Every later addition must append to both
                // lists in step.
                if (!TableDefFunctions.gbBuildInsertExpression(oClientInfo,
                                                        oUpdate.sXmlNewValues,
                                                        oUpdate.sAppPath + sTemplate,
                                                        ref sValue, ref sValue2, ref sResult, true, -1))
                {
                    sResult = BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, "tdAddresses", sResult);
                    oClientInfo.oErrors.bAdd(0, sResult, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }

                if (sValue.bIsNotNullOrEmpty())
                {
                    // No defaults "CreationDate,CreationUser"
                    // Deshalb: CreationDate/CreationUser ergänzen, falls nicht ausgefüllt
                    if (StringFunctions.InStr(1, sValue, "CreationDate", true) == 0)
                    {
                        // InStr returns 0 when the column is absent, and the search ignores case.
                        // Appending the column name and its value together keeps the n-th column
                        // aligned with the n-th value.
                        sValue += ",CreationDate";
                        sValue2 += "," + DataTools.gsDateTime2Sql(DateTime.Now);
                    }
                    if (StringFunctions.InStr(1, sValue, "CreationUser", true) == 0)
                    {
                        sValue += ",CreationUser";
                        sValue2 += "," + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
                    }

                    oUpdate.bReload = true;
                }

                if (sValue.bIsNotNullOrEmpty())
                {
                    // The new AddressID is fetched before the duplicate check so the check can
                    // exclude it. If the number is taken, the ID is not used for an insert.
                    lRecordID = RecordID.glGetNextRecordID(oClientInfo, "tdAddresses");

                    // Addressnummer unbedingt eindeutig
                    // Prüfen, ob sie schon existiert.

                    sCheck = "AddressNumber =" + DataTools.gsStr2Sql(sAddressNumber);
                    if (lRecordID != 0)
                        sCheck += " AND AddressID<>" + lRecordID;

                    // Wird die AdressNumber konkurrierend vergeben kann es passieren, dass der Record
                    // bei DBExists nicht gefunden wird, aber trozdem der SQL-Server den Insert mit
                    // Primarykey-Violation (der AdressNumber) ablehnt.
                    if (DataMethods.gbDBExists(oClientInfo, "AddressNumber", "tdAddresses", sCheck, PublicEnums.wfEnumDataSources.wfDataSourceData))
                    {
                        // Same rule as in the update branch: a pattern-generated number asks for a
                        // retry, while a typed number is reported as already taken.
                        if (sAddressNumberOrg.bIsNullOrEmpty() || sAddressNumberOrg == "*")
                            oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Beim Speichern trat ein Konflikt beim Ermitteln der Adressnummer auf. Bitte versuchen Sie es erneut oder geben Sie eine Adressnummer an."), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                        else
                            oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Die Addressnummer ist bereits vergeben, bitte wählen Sie eine andere."), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);

                        return false;
                    }

                    // With lRecordID 8, sValue "ColA,ColB" and sValue2 "v1,v2", the command reads
                    // INSERT INTO tdAddresses(AddressID,ColA,ColB)VALUES (8,v1,v2).
                    sSqlCmd = "INSERT INTO tdAddresses(AddressID," + sValue +
                              ")VALUES (" + lRecordID + "," + sValue2 + ")";

                    DataMethods2.glDBExecute(oClientInfo, sSqlCmd);

                    // A record created from a copy source has its new row's map coordinates reset
                    // to NULL right after the insert.
                    if (oUpdate.sCopySourceID.bIsNotNullOrEmpty())
                        DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", "MapLat=NULL,MapLng=NULL", "AddressID=" + lRecordID);
                    // sNewParentID returns the new AddressID for every edit name. sNewRecordID is
                    // set only for BaseAddresses, because for role dialogs the AddressID is not
                    // the role's own ID.
                    oUpdate.sNewParentID = DataTypeFunctions.gsCStr(lRecordID);
                    // Eigene ID mitübergeben
                    if (oUpdate.sEditName == "BaseAddresses")
                        oUpdate.sNewRecordID = DataTypeFunctions.gsCStr(lRecordID);
                    oUpdate.bReload = true;
                    // Passed to mbMyUpdate so that a favourite box checked on a new address is
                    // stored.
                    bNew = true;
                }
            }

            // Weitere Felder, die nicht von TableDefinition erfasst werden

            // Ggf. Addressnummer schreiben, wenn sie nicht erfasst wurde...
            if (sAddressNumberOrg != sAddressNumber)
                DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", "AddressNumber=" + DataTools.gsStr2Sql(sAddressNumber), "AddressID=" + lRecordID);

            // Update of "my" fields
            if (!mbMyUpdate(oClientInfo, oUpdate, lRecordID, bNew))
            {
                // Reached only when mbMyUpdate returns false; the rows written above stay in
                // place.
                sResult = Dictionary.gsTranslate(oClientInfo, "Fehler beim Update 'meiner Felder'");
                oClientInfo.oErrors.bAdd(0, sResult, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }

            // NewAddress. workflow event abfeuern
            if (oUpdate.sEditName == "BaseAddresses")
            {
                // The event data is built only for BaseAddresses. RecordID starts as the incoming
                // sRecordID, which is empty for a new address.
                DynamicObject oDynamicAddress = new DynamicObject();

                oDynamicAddress.set_Prop("EntityName", "Addresses");
                oDynamicAddress.set_Prop("RecordID", oUpdate.sRecordID);
                oDynamicAddress.set_Prop("AddressGroup", XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "cboAddressGroup"));
                oDynamicAddress.set_Prop("Country", XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "cboCountry"));
                oDynamicAddress.set_Prop("PostalCode", XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtPostalCode"));

                // An empty sRecordID marks an insert. RecordID is replaced with sNewRecordID, set
                // in the insert branch, and event 500 is raised. Otherwise the original values are
                // added and event 550 is raised.
                if (oUpdate.sRecordID.bIsNullOrEmpty())
                {
                    // RecordID setzen
                    oDynamicAddress.set_Prop("RecordID", oUpdate.sNewRecordID);

                    // New Address Workflow Event
                    WorkflowEvents.gbRaiseWorkflowEvent(oClientInfo, 500, oDynamicAddress);
                }
                else
                {
                    // These come from sXmlOrigValues, so the event carries both the original and
                    // the new group, country and postal code.
                    oDynamicAddress.set_Prop("AddressGroupOld", XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "cboAddressGroup"));
                    oDynamicAddress.set_Prop("CountryOld", XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "cboCountry"));
                    oDynamicAddress.set_Prop("PostalCodeOld", XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "txtPostalCode"));

                    // Address changed Workflow Event
                    WorkflowEvents.gbRaiseWorkflowEvent(oClientInfo, 550, oDynamicAddress);
                }

            }

            // Also returned when nothing changed on update, or when the insert builder produced no
            // columns and no row was inserted.
            return true;
        }

        // Update 'my' fields here
        private bool mbMyUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate, int lAddressID, bool bNew)
        {
            // Stores the current user's chkIsMyFavorit choice in tdAddressUserSettings, one row
            // per AddressID and UserInitials.
            string sValueOld = XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "chkIsMyFavorit");
            string sValueNew = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "chkIsMyFavorit");
            string sSql = "";
            string sWhere;

            // Nothing is written when old and new values match, unless the address was just
            // inserted and the new value converts to true. For example, "-1" and "-1" on a new
            // address still writes the row.
            if (sValueOld == sValueNew && !(bNew && DataTypeFunctions.gbCBool(sValueNew)))
                return true;

            sWhere = "AddressID=" + lAddressID +
                     " AND UserInitials=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);

            // Check whether record exists...
            if (!DataMethods.gbDBExists(oClientInfo, "*", "tdAddressUserSettings", sWhere, PublicEnums.wfEnumDataSources.wfDataSourceData))
            {
                // No row yet for this user and address, so one is inserted. The placeholders are
                // replaced by the AddressID, the quoted user and the checkbox value as an integer.
                // Otherwise only IsMyFavorit is updated.
                sSql = "INSERT tdAddressUserSettings(AddressID,UserInitials,IsMyFavorit) VALUES($1$,$2$,$3$)";
                sSql = StringFunctions.Replace(sSql, "$1$", lAddressID);
                sSql = StringFunctions.Replace(sSql, "$2$", DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser));
                sSql = StringFunctions.Replace(sSql, "$3$", DataTypeFunctions.glCInt(sValueNew));
                DataMethods2.glDBExecute(oClientInfo, sSql);
            }
            // ... if yes, update
            else
            {
                sSql = "IsMyFavorit=" + DataTypeFunctions.glCInt(sValueNew);
                DataMethods2.glDBUpdate(oClientInfo, "tdAddressUserSettings", sSql, sWhere);
            }

            return true;
        }

        /// <summary>
        /// Returns the new-values XML to use for the address update. For BaseAddresses,
        /// sXmlNewValues is returned unchanged. For role dialogs, the inactive field name is found
        /// through tsBaseEdit.EntityName and tsEntities.DBInActiveField. The
        /// DlgParams/chk&lt;field&gt; node in the new XML is then set to the original value,
        /// defaulting to "0". If that node is missing, the XML is returned unchanged.
        /// </summary>
        private string msChangeInActive(ClientInfo oClientInfo,
                                        BaseUpdateInfo oUpdate)
        {
            XmlDocument oXMLDoc = new XmlDocument();
            XmlNode oNode;
            string sValue = "";
            string sValue2 = "";

            // Hat es die Änderung gegeben ...
            switch (oUpdate.sEditName)
            {
                case "BaseAddresses":
                    sValue2 = oUpdate.sXmlNewValues;
                    break;
                default:

                    sValue2 = oUpdate.sXmlNewValues;

                    string sEntityName = DataMethods.gsGetDBValue(oClientInfo, "EntityName", "tsBaseEdit",
                          "BaseEditName=" + DataTools.gsStr2Sql(oUpdate.sEditName), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    string sInActiveField = DataMethods.gsGetDBValue(oClientInfo, "DBInActiveField", "tsEntities",
                          "EntityName=" + DataTools.gsStr2Sql(sEntityName), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    // For a field named X, this reads chkX from the original XML; a missing
                    // element gives "0".
                    sValue = XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "chk" + sInActiveField, "0");

                    oXMLDoc.loadXML(oUpdate.sXmlNewValues);
                    oNode = oXMLDoc.selectSingleNode("//DlgParams/chk" + sInActiveField);
                    if (oNode != null)
                    {
                        oNode.text = sValue;
                        // Replaces the whole new-values string with the re-serialised document,
                        // which includes the reset checkbox.
                        sValue2 = oXMLDoc.xml;
                    }
                    break;
            }

            return sValue2;
        }

        // Ist der Datensatz geändert wurden?
        private bool mbChangedToInActive(ClientInfo oClientInfo,
                                         BaseUpdateInfo oUpdate)
        {
            XmlDocument oXMLDoc = new XmlDocument();
            string sValue = "";
            string sValue2 = "";
            string sEName;
            string sInActiveField;
            bool bIsInactive = false;

            // Wurde es geändert?
            sEName = DataMethods.gsGetDBValue(oClientInfo, "EntityName", "tsBaseEdit",
              "BaseEditName=" + DataTools.gsStr2Sql(oUpdate.sEditName), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Resolves the inactive field the same way as msChangeInActive, but also for
            // BaseAddresses, through its own tsBaseEdit entry.
            sInActiveField = DataMethods.gsGetDBValue(oClientInfo, "DBInActiveField", "tsEntities",
              "EntityName=" + DataTools.gsStr2Sql(sEName), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            sValue = XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "chk" + sInActiveField, "0");
            sValue2 = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "chk" + sInActiveField, "0");

            // True only for a change from "0" to "-1". A checkbox missing from the original XML
            // counts as "0", so "-1" in the new XML alone also gives true.
            if ((sValue == "0") && (sValue2 == "-1"))
                bIsInactive = true;

            return bIsInactive;
        }

        // Ist der Datensatz geändert wurden?
        private bool mbChangedToActive(ClientInfo oClientInfo,
                                         BaseUpdateInfo oUpdate)
        {
            XmlDocument oXMLDoc = new XmlDocument();
            string sValue = "";
            string sValue2 = "";
            string sEName;
            string sInActiveField;
            bool bIsInactive = false;

            // Wurde es geändert?
            sEName = DataMethods.gsGetDBValue(oClientInfo, "EntityName", "tsBaseEdit",
              "BaseEditName=" + DataTools.gsStr2Sql(oUpdate.sEditName), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            sInActiveField = DataMethods.gsGetDBValue(oClientInfo, "DBInActiveField", "tsEntities",
              "EntityName=" + DataTools.gsStr2Sql(sEName), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            sValue = XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "chk" + sInActiveField, "0");
            sValue2 = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "chk" + sInActiveField, "0");

            // Mirror of mbChangedToInActive: true only for "-1" to "0". Any other pair, including
            // values other than these two, gives false.
            if ((sValue == "-1") && (sValue2 == "0"))
                bIsInactive = true;

            return bIsInactive;
        }

        // Ermittle Anzahl der noch aktiven Rollen des Datensatzes
        private int mlCountActive(ClientInfo oClientInfo,
                                     BaseUpdateInfo oUpdate)
        {
            string sEName; string sInActiveField; string sFrom; string sWhere;
            // Maps the role ID to its AddressID the same way as gbBaseUpdate. An unknown edit name
            // gives 0, and every count then filters on AddressID=0.
            int lAddressID = DataTypeFunctions.glCInt(oUpdate.sRecordID);
            int lCount = 0;

            switch (oUpdate.sEditName)
            {
                case "BaseAddresses":
                    break;
                case "BaseCustomers":
                    lAddressID = DataMethods.glGetDBValue(oClientInfo,
                        "AddressID", "tdCustomers", "CustomerID=" + lAddressID,
                        0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    break;
                case "BaseProspects":
                    lAddressID = DataMethods.glGetDBValue(oClientInfo,
                        "AddressID", "tdProspects", "ProspectID=" + lAddressID,
                        0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    break;
                case "BaseSuppliers":
                    lAddressID = DataMethods.glGetDBValue(oClientInfo,
                        "AddressID", "tdSuppliers", "SupplierID=" + lAddressID,
                        0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    break;
                case "BaseRepresentatives":
                    lAddressID = DataMethods.glGetDBValue(oClientInfo,
                        "AddressID", "tdRepresentatives", "RepresentativeID=" + lAddressID,
                        0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    break;
                case "BaseEmployees":
                case "BaseHRMEmployees":
                    lAddressID = DataMethods.glGetDBValue(oClientInfo,
                        "AddressID", "tdEmployees", "EmployeeID=" + lAddressID,
                        0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    break;
                case "BaseCompetitors":
                    lAddressID = DataMethods.glGetDBValue(oClientInfo,
                        "AddressID", "tdCompetitors", "CompetitorID=" + lAddressID,
                        0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    break;
                case "BasePartners":
                    lAddressID = DataMethods.glGetDBValue(oClientInfo,
                        "AddressID", "tdPartners", "PartnerID=" + lAddressID,
                        0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    break;
                default:
                    lAddressID = 0;
                    break;
            }

            // For each role entity, the DBInActiveField name is read from tsEntities. Rows for
            // this AddressID whose field is 0 are counted, and the counts are summed.
            sEName = "Customers";
            sInActiveField = DataMethods.gsGetDBValue(oClientInfo, "DBInActiveField", "tsEntities",
                "EntityName=" + DataTools.gsStr2Sql(sEName), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            sFrom = "tdCustomers";
            sWhere = "AddressID=" + lAddressID + " AND " + sInActiveField + "=0";
            // Example: one active customer row and one active supplier row sum to 2, which fails
            // the == 1 test in gbBaseUpdate, so the address is not set inactive.
            lCount += DataMethods.glGetDBCount(oClientInfo, sFrom, sWhere, "*", PublicEnums.wfEnumDataSources.wfDataSourceData);

            sEName = "Employees";
            sInActiveField = DataMethods.gsGetDBValue(oClientInfo, "DBInActiveField", "tsEntities",
                "EntityName=" + DataTools.gsStr2Sql(sEName), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            sFrom = "tdEmployees";
            sWhere = "AddressID=" + lAddressID + " AND " + sInActiveField + "=0";
            lCount += DataMethods.glGetDBCount(oClientInfo, sFrom, sWhere, "*", PublicEnums.wfEnumDataSources.wfDataSourceData);

            sEName = "Partners";
            sInActiveField = DataMethods.gsGetDBValue(oClientInfo, "DBInActiveField", "tsEntities",
                "EntityName=" + DataTools.gsStr2Sql(sEName), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            sFrom = "tdPartners";
            sWhere = "AddressID=" + lAddressID + " AND " + sInActiveField + "=0";
            lCount += DataMethods.glGetDBCount(oClientInfo, sFrom, sWhere, "*", PublicEnums.wfEnumDataSources.wfDataSourceData);

            sEName = "Suppliers";
            sInActiveField = DataMethods.gsGetDBValue(oClientInfo, "DBInActiveField", "tsEntities",
                "EntityName=" + DataTools.gsStr2Sql(sEName), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            sFrom = "tdSuppliers";
            sWhere = "AddressID=" + lAddressID + " AND " + sInActiveField + "=0";
            lCount += DataMethods.glGetDBCount(oClientInfo, sFrom, sWhere, "*", PublicEnums.wfEnumDataSources.wfDataSourceData);

            sEName = "Prospects";
            sInActiveField = DataMethods.gsGetDBValue(oClientInfo, "DBInActiveField", "tsEntities",
                "EntityName=" + DataTools.gsStr2Sql(sEName), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            sFrom = "tdProspects";
            sWhere = "AddressID=" + lAddressID + " AND " + sInActiveField + "=0";
            lCount += DataMethods.glGetDBCount(oClientInfo, sFrom, sWhere, "*", PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Sum of active rows across tdCustomers, tdEmployees, tdPartners, tdSuppliers and
            // tdProspects; 0 when none match.
            return lCount;
        }
    }
}
