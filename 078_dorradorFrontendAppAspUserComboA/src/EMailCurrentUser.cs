/*
 * Builds the list of sender e-mail choices for a user: sParams, or the current user when it is
 * empty. Candidates are collected in this order: the user's own address, addresses of employees
 * linked to that user account, contacts of the last such employee's address, and mailing lists.
 * Every candidate is filtered through the user's AddressFrom setting in tdMailDefaultProperties.
 * Each value packs the e-mail, address ID, contact ID, list ID, 0 and a label, joined by "$,$",
 * and entries are separated by ";". At the end the lists pass through an after-event, so
 * registered handlers can change them.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys;
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.FrontendSystem.AspTools;

namespace dorrador.FrontendApp.AspUserCombo.AspUserComboGeneral
{
    public class EMailCurrentUser : IAspUserCombo
    {
        public bool gbGetUserCombo(ClientInfo oClientInfo, string sParams, ref string sDescriptions, ref string sValues)
        {
            Recordset oRs;
            int lAddressID = 0;
            try
            {
                // With an empty sParams, both lists start as ";", which is an empty first entry.
                // When sParams is given, the caller's strings are kept and appended to.
                if (sParams.bIsNullOrEmpty())
                {
                    sParams = oClientInfo.oClientProperties.sCurrentUser;
                    sDescriptions = ";";
                    sValues = ";";
                }



                string sMail;

                string sTmp = DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties", "PropertyName='AddressFrom'  AND UserID=" + sParams.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                
                // The setting is wrapped in ";" so that each ID can be matched whole. For example,
                // "0,0,0,0;5,0,0,0" becomes ";0,0,0,0;5,0,0,0;". Searching for ";5,0,0,0;" then
                // finds 5 but not 15. An empty setting becomes the <ALL> marker, which allows
                // every user and employee address.
                if (sTmp.bIsNotNullOrEmpty()) sTmp =";" + sTmp +";"; else sTmp = "<ALL>";
                string sCurMailID = "0,0,0,0";
                string sCurMailDesc;
                
                #region Die Aktuelle Maailadresse des Users EIntragen
                
                // The user's own address has the ID "0,0,0,0". A positive InStr result counts as a
                // match.
                if  (sTmp.InStr(";" + sCurMailID + ";")>0
                    || sTmp == "<ALL>")
                {
                    sMail = DataMethods.gsGetDBValue(oClientInfo, "UserEMail", "tsUsers", "UserInitials=" + DataTools.gsStr2Sql(sParams), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    sCurMailDesc = DataMethods.gsGetDBValue(oClientInfo, "UserDesc", "tsUsers", "UserInitials=" + DataTools.gsStr2Sql(sParams), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (sMail.bIsNotNullOrEmpty())
                    {
                        sDescriptions = sValues + sMail + " " + Dictionary.gsTranslate(oClientInfo, "(Benutzer)");
                        // The user's own entry has all IDs set to 0, and its label is the UserDesc
                        // from tsUsers.
                        sValues = sValues + sMail + "$,$0$,$0$,$0$,$0$,$" + sCurMailDesc ;
                    }
                }
#endregion
                
                
                #region Emails suchen
                // Only employees whose UserAccount is this user and whose EMail is not null are
                // fetched.
                oRs = DataMethods.grsGetDBRecordset(oClientInfo
                     , "tdAddresses.AddressID,tdAddresses.EMail,tdAddresses.Matchcode"
                     , "tdAddresses inner join tdEmployees  on tdEmployees.AddressID=tdAddresses.AddressID"
                     , "UserAccount=" + DataTools.gsStr2Sql(sParams) + " AND tdAddresses.EMail is not null"
                     , "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);


                while (!oRs.EOF)
                {
                    // lAddressID keeps the last row's AddressID after the loop, and the contact
                    // query below uses only that one address. With no employee rows it stays 0,
                    // and contacts are skipped.
                    lAddressID = oRs["AddressID"].lValue;
                    // An employee address is identified as "addressID,0,0,0" in the AddressFrom
                    // setting.
                    sCurMailID = lAddressID + ",0,0,0" ;
                    if  (sTmp.InStr(";" + sCurMailID + ";")>0
                        || sTmp == "<ALL>")
                    {
                        #region EmailAdresse aktuellem Mitarbeiter hinzufügen

                        // A separator is added unless the list is empty or just the leading ";".
                        // That way the first real entry after the bare ";" joins it directly, as
                        // in ";e@x (…)".
                        if (sDescriptions != ";" && sDescriptions.bIsNotNullOrEmpty() )
                        {
                            sDescriptions = sDescriptions + ";";
                            sValues = sValues + ";";
                        }

                        // The translated pattern carries a $1$ placeholder, which is replaced by
                        // the employee's Matchcode to form the label.
                        sCurMailDesc = Dictionary.gsTranslate(oClientInfo, "(Mitarbeiter:$1$)");
                        sCurMailDesc =  sCurMailDesc.Replace("$1$", oRs["Matchcode"].sValue);
                        if (oRs["EMail"].sValue.bIsNotNullOrEmpty())
                        {
                            sDescriptions += oRs["EMail"].sValue + " " + sCurMailDesc ;
                            sValues += oRs["EMail"].sValue + "$,$" + lAddressID + "$,$0$,$0$,$0$,$" + oRs["Matchcode"].sValue;
                        }
                        #endregion
                    }

                    oRs.MoveNext();
                }
                if (lAddressID != 0)
                {
                    oRs = DataMethods.grsGetDBRecordset(oClientInfo
                        , "tdContacts.ContactID,tdContacts.EMail,tdContacts.Matchcode"
                        , "tdAddresses inner join tdContacts  on tdContacts.AddressID=tdAddresses.AddressID"
                        , "tdAddresses.AddressID=" + lAddressID + " AND tdContacts.EMail is not null"
                        , "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    while (!oRs.EOF)
                    {
                        // A contact is identified as "addressID,contactID,0,0", so it must be
                        // listed with its parent address ID to be allowed.
                        sCurMailID = lAddressID + "," + oRs["ContactID"].sValue+ ",0,0";
                        if  (sTmp.InStr(";" + sCurMailID + ";")>0
                            || sTmp == "<ALL>")
                        {
                            #region EmailAdresse aktuellem Mitarbeiter hinzufügen


                            if (sDescriptions != ";" && sDescriptions.bIsNotNullOrEmpty())
                            {
                                sDescriptions = sDescriptions + ";";
                                sValues = sValues + ";";
                            }

                            sCurMailDesc = Dictionary.gsTranslate(oClientInfo, "(ASP:$1$)");
                            sCurMailDesc =  sCurMailDesc.Replace("$1$", oRs["Matchcode"].sValue);

                            if (oRs["EMail"].sValue.bIsNotNullOrEmpty())
                            {
                                sDescriptions += oRs["EMail"].sValue + " " + sCurMailDesc;
                                // The value carries both the address ID and the ContactID, with
                                // the list ID left at 0.
                                sValues += oRs["EMail"].sValue + "$,$" + lAddressID + "$,$" + oRs["ContactID"].sValue + "$,$0$,$0$,$" + oRs["Matchcode"].sValue;

                            }
                            #endregion
                        }

                        oRs.MoveNext();
                    }
                }

#endregion

                #region Emails suchen aus Verteilerlisten

                // Mailing lists are considered only when an explicit AddressFrom setting exists,
                // and each list must be named in it as "0,0,listID,0".
                if (sTmp != "<ALL>")
                {
                    oRs = DataMethods.grsGetDBRecordset(oClientInfo
                                            , "*"
                                            , "tdMailingLists", "", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    while (!oRs.EOF)
                    {
                        sCurMailID = "0,0," + oRs["MailingListID"].lValue + ",0";
                        if (sTmp.InStr(";" + sCurMailID + ";") > 0
                            || sTmp == "<ALL>")
                        {
                            #region EmailAdresse Verteiler hinzufügen


                            // Here only the bare ";" suppresses the separator; an empty string
                            // does not.
                            if (sDescriptions !=";" )
                            {
                                sDescriptions = sDescriptions + ";";
                                sValues = sValues + ";";
                            }

                            sCurMailDesc = Dictionary.gsTranslate(oClientInfo, "(Verteiler:$1$)");
                            sCurMailDesc = sCurMailDesc.Replace("$1$", oRs["MailingListDesc"].sValue);

                            if (oRs["EMail"].sValue.bIsNotNullOrEmpty())
                            {
                                sDescriptions += oRs["EMail"].sValue + " " + sCurMailDesc;
                                // In a mailing-list value the address and contact IDs are 0, the
                                // list ID is set, and MailingListDesc is the label.
                                sValues += oRs["EMail"].sValue + "$,$0$,$0$,$" + oRs["MailingListID"].lValue + "$,$0$,$" + oRs["MailingListDesc"].sValue;
                            }
                            #endregion
                        }
                        
                        oRs.MoveNext();
                    }
                }
                #endregion

                // The parameters and both lists are packed into a DynamicObject and handed to the
                // after-event. They are then read back, so any handler's changes become the
                // returned lists, with "" passed as the fallback.
                DynamicObject oParam = new dorrador.Sys.Tools.DynamicObject();
                oParam.set_Prop("Params", sParams);
                oParam.set_Prop("Descriptions", sDescriptions);
                oParam.set_Prop("Values", sValues);

                SysEvents.gbRaiseAfterEventObject(oClientInfo, "AspUserComboGeneral", "EMailCurrentUser", "",oParam);

                sDescriptions = oParam.get_sProp("Descriptions", "");
                sValues = oParam.get_sProp("Values", "");

                return true;
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("IUserCombo_gbGetUserCombo:" + StringFunctions.vbCrLf() + e.Message);
                throw e;
            }


        }

    }
}
