/*
 * Expands dollar-delimited tokens in a text using the placeholder definitions in tsPlaceholders.
 * gsReplacePlaceholders walks every definition row and checks the text for the row's description,
 * both as stored and as translated. When a token occurs and the row's module is available, it
 * hands the row to msReplacePlaceholder. That method picks the value by PlaceholderType: a keyed
 * database read, optionally followed through one or two related tables; a built-in default from
 * msGetDefaultValue; a lookup with a fallback table; a read of the current entity's record; or a
 * custom event handler. The value is optionally XML-encoded, then replaces the token.
 * gsGetFirstPlaceholder is a separate scanner that finds the first well-formed token in a string.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using Extensions = dorrador.Sys.Data.Extensions;

namespace dorrador.Sys.Main
{
    public class PlaceHolders
    {
        /// <summary>
        /// Shortest form: no XML encoding and no entity context.
        /// </summary>
        public static string gsReplacePlaceholders(ClientInfo oClientInfo, int lAddressID, int lContactID, string sText)
        {
            return gsReplacePlaceholders(oClientInfo, lAddressID, lContactID, sText, false);
        }
        /// <summary>
        /// Passes an empty entity and record ID 0. Entity-bound (type 4) and custom (type -1)
        /// placeholders therefore see no current record.
        /// </summary>
        public static string gsReplacePlaceholders(ClientInfo oClientInfo, int lAddressID, int lContactID, string sText, bool bXmlEncode)
        {
            return gsReplacePlaceholders(oClientInfo, lAddressID, lContactID, sText, bXmlEncode, "", 0);
        }

#pragma warning disable CS0168 // Die Variable ist deklariert, wird aber nie verwendet.
        /// <summary>
        /// The text is rewritten in place row by row, so the replacements are applied in the order
        /// in which the recordset returns the definitions.
        /// </summary>
        public static string gsReplacePlaceholders(ClientInfo oClientInfo, int lAddressID, int lContactID, string sText, bool bXmlEncode, string sEntity, int lRecordID)
        {
            Recordset rs;
            string Placeholder;

            // Reads all definitions with no filter, so each call costs one full read of
            // tsPlaceholders, whatever the text contains.
            rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsPlaceholders", "", "", "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rs.EOF)
            {
                Placeholder = "$" + rs.get_Fields("PlaceholderDesc").sValue + "$";
                // A row is applied only if its token appears in the text and the add-in module
                // named by PartnerID and ModuleID is available. Otherwise the token stays in the
                // text untouched.
                if (StringFunctions.InStr(1, sText, Placeholder, true) > 0 && AddInModules.gbModuleAvailable(oClientInfo, rs["PartnerID"].sValue, rs["ModuleID"].sValue))
                    sText = msReplacePlaceholder(oClientInfo, lAddressID, lContactID, sText, rs, Placeholder, bXmlEncode, sEntity, lRecordID);
                // Second pass for the same row, using the translated description. This lets texts
                // written with localised placeholder names resolve to the same definition.
                Placeholder = "$" + Dictionary.gsTranslate(oClientInfo, rs.get_Fields("PlaceholderDesc").sValue) + "$";
                if (StringFunctions.InStr(1, sText, Placeholder, true) > 0 && AddInModules.gbModuleAvailable(oClientInfo, rs["PartnerID"].sValue, rs["ModuleID"].sValue))
                    sText = msReplacePlaceholder(oClientInfo, lAddressID, lContactID, sText, rs, Placeholder, bXmlEncode, sEntity, lRecordID);
                rs.MoveNext();
            }
            // Drops the recordset reference; the result is the text after every row has had its
            // chance.
            rs = null;
            return sText;
        }
        /// <summary>
        /// Resolves one definition row to a value and substitutes it for sPlaceholder in sText.
        /// Every branch leaves its value in sRes. A PlaceholderType not handled below leaves sRes
        /// empty, so the token is replaced by an empty string.
        /// </summary>
        private static string msReplacePlaceholder(ClientInfo oClientInfo, int lAddressID, int lContactID, string sText, Recordset rs, string sPlaceholder, bool bXmlEncode, string sEntity, int lRecordID)
        {
            string sName;
            int lType;
            string sField;
            string sTable;
            int lRelTyp;
            string sRelTable;
            string sRelField;
            string sRelFieldValue;
            int lRelFieldValueTyp;
            int lRelDestTyp;
            string sRelDestTable;
            string sRelDestField;
            string sClause = "";
            string sTableClause;
            string sRelTableClause;

            // When this general property is set, type 1 reads from tdCustomers add
            // "tdCustomers.InActive=0", so inactive customers yield no value.
            bool bNoInActive = GeneralProperties.gbGetGeneralProperty(oClientInfo, "PlaceholderCustomerDataNoInActive");
            string sRes = "";
            sName = rs.get_Fields("PlaceholderName").sValue;
            lType = rs.get_Fields("PlaceholderType").lValue;
            sField = rs.get_Fields("PlaceholderField").sValue;
            sTable = rs.get_Fields("PlaceholderTable").sValue;
            lRelTyp = rs.get_Fields("PlaceholderRelTyp").lValue;
            sRelTable = rs.get_Fields("PlaceholderRelTable").sValue;
            sRelField = rs.get_Fields("PlaceholderRelField").sValue;
            sRelFieldValue = rs.get_Fields("PlaceholderRelFieldValue").sValue;
            lRelFieldValueTyp = rs.get_Fields("PlaceholderRelFieldValueTyp").lValue;
            lRelDestTyp = rs.get_Fields("PlaceholderRelDestTyp").lValue;
            sRelDestTable = rs.get_Fields("PlaceholderRelDestTable").sValue;
            sRelDestField = rs.get_Fields("PlaceholderRelDestField").sValue;
            sTableClause = rs["PlaceHolderTableClause"].sValue;
            sRelTableClause = rs["PlaceHolderRelTableClause"].sValue;
            // Type 1, database value. The key clause depends on the source table: tdContacts is
            // keyed by the contact ID and every other table by the address ID.
            if (lType == 1)
            {
                // PlaceholderRelTyp -1 means a direct read with no relation. For example, table
                // tdAddresses with address 42 reads sField under "AddressID = 42", ANDed with the
                // row's table clause.
                if (lRelTyp == -1)
                {
                    if (sTable == "tdContacts")
                        sClause = "ContactID = " + lContactID.ToString();
                    else
                        sClause = "AddressID = " + lAddressID.ToString();

                    if ((sTableClause ?? "") != (string.Empty))
                        sClause = Extensions.gsClauseAnd(sClause, sTableClause);
                    if (bNoInActive && sTable == "tdCustomers")
                        sClause = Extensions.gsClauseAnd(sClause, "tdCustomers.InActive=0");
                    // The single value found becomes the result.
                    sRes = DataMethods.gsGetDBValue(oClientInfo, sField, sTable, sClause);
                }
                else
                {
                    // Relation case: the source row is located exactly as in the direct case. Its
                    // field value is then turned into a filter on sRelTable.
                    if (sTable == "tdContacts")
                        sClause = "ContactID = " + lContactID.ToString();
                    else
                        sClause = "AddressID = " + lAddressID.ToString();

                    if ((sTableClause ?? "") != (string.Empty))
                        sClause = Extensions.gsClauseAnd(sClause, sTableClause);
                    if (bNoInActive && sTable == "tdCustomers")
                        sClause = Extensions.gsClauseAnd(sClause, "tdCustomers.InActive=0");
                    // PlaceholderRelTyp 0 reads the source field as text and quotes it with
                    // gsStr2Sql. Any other value reads it as an integer.
                    if (lRelTyp == 0)
                    {
                        // obtain FilterClause by Restriction

                        string sRelFieldValue2 = DataMethods.gsGetDBValue(oClientInfo, sField, sTable, sClause);
                        // Builds a filter such as "RelField = 'ABC'" for use on the related table.
                        sRes = sRelField + " = " + DataTools.gsStr2Sql(sRelFieldValue2);
                    }
                    else
                    {
                        // obtain FilterClause by Reference
                        int lRelFieldValue;
                        // Integer reference: a value of 17 gives a filter such as "RelField = 17".
                        lRelFieldValue = DataMethods.glGetDBValue(oClientInfo, sField, sTable, sClause);
                        sRes = sRelField + " = " + lRelFieldValue.ToString();
                    }
                    // The related table's own extra clause is ANDed onto the relation filter.
                    if ((sRelTableClause ?? "") != (string.Empty))
                        sRes = Extensions.gsClauseAnd(sRes, sRelTableClause);
                    // PlaceholderRelDestTyp -1 stops after one hop: the result is sRelFieldValue
                    // read from sRelTable under that filter. PlaceholderRelFieldValueTyp 0 reads
                    // it as text; any other value reads it as an integer converted to text.
                    if (lRelDestTyp == -1)
                    {
                        if (lRelFieldValueTyp == 0)
                            sRes = DataMethods.gsGetDBValue(oClientInfo, sRelFieldValue, sRelTable, sRes);
                        else
                            sRes = Convert.ToString(DataMethods.glGetDBValue(oClientInfo, sRelFieldValue, sRelTable, sRes));
                    }
                    else
                    {
                        // Second hop: the value read from sRelTable becomes a filter on a column
                        // of the same name, sRelFieldValue, in sRelDestTable.
                        if (lRelFieldValueTyp == 0)
                        {
                            string sResT = DataMethods.gsGetDBValue(oClientInfo, sRelFieldValue, sRelTable, sRes);
                            sRes = sRelFieldValue + " = " + DataTools.gsStr2Sql(sResT);
                        }
                        else
                        {
                            int lResT = DataMethods.glGetDBValue(oClientInfo, sRelFieldValue, sRelTable, sRes);
                            sRes = sRelFieldValue + " = " + lResT.ToString();
                        }
                        // PlaceholderRelDestTyp 0 reads sRelDestField as text; any other value
                        // reads it as an integer.
                        if (lRelDestTyp == 0)
                            sRes = DataMethods.gsGetDBValue(oClientInfo, sRelDestField, sRelDestTable, sRes);
                        else
                            sRes = Convert.ToString(DataMethods.glGetDBValue(oClientInfo, sRelDestField, sRelDestTable, sRes));
                    }
                }
            }
            else if (lType == 2)
            {
                // Type 2 uses the row's PlaceholderName, not its description, as the key for the
                // built-in defaults.
                sRes = msGetDefaultValue(oClientInfo, sName);
            }
            else if (lType == 3)
            {
                // Type 3 tries the related table and field first, keyed by contact or address like
                // type 1. No table clause or inactive filter is applied in this branch.
                if (sRelTable == "tdContacts")
                    sClause = "ContactID = " + lContactID.ToString();
                else
                    sClause = "AddressID = " + lAddressID.ToString();

                sRes = DataMethods.gsGetDBValue(oClientInfo, sRelField, sRelTable, sClause);
                // Falls back to the main table and field only when the first read gave null or
                // empty.
                if (Extensions.bIsNullOrEmpty(sRes))
                {
                    if (sTable == "tdContacts")
                        sClause = "ContactID = " + lContactID.ToString();
                    else
                        sClause = "AddressID = " + lAddressID.ToString();

                    sRes = DataMethods.gsGetDBValue(oClientInfo, sField, sTable, sClause);
                }
            }
            else if (lType == 4)
            {
                // Type 4 reads from the record of the current entity, and only if that entity's
                // table is the placeholder's table.
                bool bValidPlaceholder = false;
                string sTableCurrentEntity;
                sTableCurrentEntity = Entities.gsGetEntityTable(oClientInfo, sEntity);
                sRes = "";
                sClause = Entities.gsGetEntityClause(oClientInfo, sEntity, lRecordID);
                // The single pattern case compares the lower-cased entity table with the
                // lower-cased sTable. It acts as a case-insensitive equality test.
                switch (StringFunctions.LCase(sTableCurrentEntity))
                {
                    case var @case when @case == StringFunctions.LCase(sTable):
                        {
                            bValidPlaceholder = true;
                            break;
                        }
                }

                // A mismatch leaves sRes empty, so the token is removed rather than read from an
                // unrelated table.
                if (bValidPlaceholder)
                    sRes = DataMethods.gsGetDBValue(oClientInfo, sField, sTable, sClause);
            }
            else if (lType == -1)
            {
                // Type -1 delegates to handlers of the PlaceHolders/SetCustomPlaceholders2 event.
                // The current recordset row, the token, the name and the record context are passed
                // as properties of the dynamic object.
                DynamicObject oDynObj = new DynamicObject();
                string sErr = "";
                oDynObj.set_Prop("rsPlaceholders", rs);
                oDynObj.set_Prop("Placeholder", sPlaceholder);
                oDynObj.set_Prop("PlaceholderName", sName);
                oDynObj.set_Prop("AddressID", lAddressID);
                oDynObj.set_Prop("ContactID", lContactID);
                oDynObj.set_Prop("Entity", sEntity);
                oDynObj.set_Prop("RecordID", lRecordID);
                // If the event reports failure, its message is added to the client errors and the
                // method returns an empty string.
                if (!SysEvents.gbRaiseAfterEventObject(oClientInfo, "PlaceHolders", "SetCustomPlaceholders2", "", oDynObj, ref sErr))
                {
                    oClientInfo.oErrors.bAdd(0, sErr, "", Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                    return "";
                }

                // The handler's result is read from the NewText property; if the handler set none,
                // it is empty.
                sRes = oDynObj.get_sProp("NewText", "");
            }
            // Only the substituted value is encoded; the surrounding text is left as it is.
            if (bXmlEncode)
                sRes = XmlFunctions.gsXMLEncode(sRes);
            sText = StringFunctions.Replace(sText, sPlaceholder, sRes, true);
            return sText;
        }
        /// <summary>
        /// Scans from start position -1, the same value the method passes when it tests a candidate
        /// for forbidden characters.
        /// </summary>
        public static string gsGetFirstPlaceholder(string sString)
        {
            return gsGetFirstPlaceholder(sString, -1);
        }

        /// <summary>
        /// Returns the text between the first pair of "$" signs, or "" if none is found. Positions
        /// are 1-based and 0 means not found. For example, "Dear $Name$," gives iStart 6 and iEnd
        /// 11, and Mid(7, 4) returns "Name". "$$" yields an empty candidate, which is returned as
        /// "", the same as not found.
        /// </summary>
        public static string gsGetFirstPlaceholder(string sString, int lStart)
        {
            string Placeholder;

            int iStart;
            iStart = StringFunctions.InStr(lStart, sString, "$");
            if (iStart == 0)
            {
                return "";
            }
            else
            {
                int iEnd;
                iEnd = StringFunctions.InStr(iStart + 1, sString, "$");
                if (iEnd == 0)
                {
                    return "";
                }
                else
                {
                    Placeholder = StringFunctions.Mid(sString, iStart + 1, iEnd - iStart - 1);
                    // A candidate containing a space, a line break, "<" or ">" is rejected. The
                    // scan restarts at iEnd - 1 so that the closing "$" can open the next
                    // candidate. For "$5 and $X$", the candidate "5 and " is rejected, the restart
                    // finds "$" at 8, and the result is "X".
                    if (StringFunctions.InStr(-1, Placeholder, " ") > 0 ||
                        StringFunctions.InStr(-1, Placeholder, StringFunctions.vbCrLf()) > 0 ||
                        StringFunctions.InStr(-1, Placeholder, "<") > 0 ||
                        StringFunctions.InStr(-1, Placeholder, ">") > 0)
                        return gsGetFirstPlaceholder(sString, iEnd - 1);
                    else
                        return Placeholder;
                }
            }
        }
        /// <summary>
        /// Gives a handler of the Placeholders/GetDefaultValue before-event the first chance to
        /// supply a value. Otherwise it falls back to the built-in names below.
        /// </summary>
        private static string msGetDefaultValue(ClientInfo oClientInfo, string sDefault)
        {
            string sDefaultValue;

            string sRes = "";
            // The event's return value is ignored; only a non-empty sRes counts as an override.
            SysEvents.gbRaiseBeforeEvent(oClientInfo, "Placeholders", "GetDefaultValue", sDefault, ref sRes);
            if (Extensions.bIsNotNullOrEmpty(sRes))
            {
                sDefaultValue = sRes;
                return sDefaultValue;
            }
            else
            {
                // The name is wrapped in dollar signs so the switch labels match the token form.
                sDefault = "$" + sDefault + "$";
                switch (sDefault)
                {
                    case "$Year$":
                        {
                            // The current period is held as year * 1000 + period number, so
                            // integer division yields the year. For example, period 5006 gives
                            // year 5.
                            sRes = Convert.ToString(oClientInfo.oClientProperties.lCurrentPeriod / 1000);
                            break;
                        }

                    case "$Period$":
                        {
                            sRes = Convert.ToString(oClientInfo.oClientProperties.lCurrentPeriod);
                            break;
                        }

                    case "$Division$":
                        {
                            sRes = Convert.ToString(oClientInfo.oClientProperties.lDivisionNr);
                            break;
                        }

                    case "$Date$":
                        {
                            sRes = DataTypeFunctions.gsCStr(oClientInfo.oClientProperties.dtBookingDate);
                            break;
                        }

                    case "$YearFirstPeriod$":
                        {
                            // Appends period 001 to the year: period 5006 gives "5001".
                            sRes = (oClientInfo.oClientProperties.lCurrentPeriod / 1000).ToString() + "001";
                            break;
                        }

                    case "$YearLastPeriod$":
                        {
                            // Appends period 012 to the year: period 5006 gives "5012".
                            sRes = (oClientInfo.oClientProperties.lCurrentPeriod / 1000).ToString() + "012";
                            break;
                        }

                    case "$YearFirstDate$":
                        {
                            // Converts the year's first period to a date, passing true.
                            sRes = DataTypeFunctions.gsCStr(Period.gdtPeriod2Date(oClientInfo, DataTypeFunctions.glCInt((oClientInfo.oClientProperties.lCurrentPeriod / 1000).ToString() + "001"), true));
                            break;
                        }

                    case "$YearLastDate$":
                        {
                            // Converts the year's last period (012) to a date, passing false.
                            sRes = DataTypeFunctions.gsCStr(Period.gdtPeriod2Date(oClientInfo, DataTypeFunctions.glCInt((oClientInfo.oClientProperties.lCurrentPeriod / 1000).ToString() + "012"), false));
                            break;
                        }

                    case "$InternalCurrUnit$":
                        {
                            sRes = Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);
                            break;
                        }

                    case "$User$":
                        {
                            sRes = oClientInfo.oClientProperties.sCurrentUser;
                            break;
                        }

                    case "$UserDesc$":
                        {
                            sRes = User.gsGetUserDesc(oClientInfo);
                            break;
                        }

                    case "$UserTelephone$":
                        {
                            // Telephone, e-mail, fax and mobile lookups also pass the application
                            // name; the other user lookups take only the client.
                            sRes = User.gsGetUserTelephone(oClientInfo, oClientInfo.sAppName);
                            break;
                        }

                    case "$UserEMail$":
                        {
                            sRes = User.gsGetUserEMail(oClientInfo, oClientInfo.sAppName);
                            break;
                        }

                    case "$UserFax$":
                        {
                            sRes = User.gsGetUserFax(oClientInfo, oClientInfo.sAppName);
                            break;
                        }

                    case "$UserFirstName$":
                        {
                            sRes = User.gsGetUserFirstName(oClientInfo);
                            break;
                        }

                    case "$UserLastName$":
                        {
                            sRes = User.gsGetUserLastName(oClientInfo);
                            break;
                        }

                    case "$UserFunction$":
                        {
                            sRes = User.gsGetUserFunction(oClientInfo);
                            break;
                        }

                    case "$UserMobilePhone$":
                        {
                            sRes = User.gsGetUserMobilePhone(oClientInfo, oClientInfo.sAppName);
                            break;
                        }

                    default:
                        {
                            // An unknown name returns itself in dollar form, so the text keeps a
                            // token instead of losing it.
                            sRes = sDefault;
                            break;
                        }
                }
            }
            sDefaultValue = sRes;
            return sDefaultValue;
        }
#pragma warning restore CS0168 // Die Variable ist deklariert, wird aber nie verwendet.
    }
}
