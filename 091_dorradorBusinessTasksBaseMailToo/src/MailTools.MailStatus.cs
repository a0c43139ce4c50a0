/*
 * Keeps per-user and shared state about stored mails in database tables: read dates and follow-up
 * priorities in tdMailReads, per-user and global category links, one responsible user per mail,
 * and the answer state in tdMailInfos. Some methods also create follow-on records: contacts,
 * through a raised AddContact after-event; appointments and tasks built from a loaded mail; CRM
 * event participants; and employee plus address rows for a user account. Most public methods are
 * overload chains that fill in defaults, often the current session user, and forward to the
 * longest overload. Successful status changes usually end by raising a SysEvents after-event, and
 * read or answer changes can also start uploading mail flags to the mail's server folder. Failures
 * are mostly reported by adding to oClientInfo.oErrors or by returning false or 0, though some
 * database calls sit outside any try block.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Email;
using dorrador.BusinessTasks.Base.General;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Base.MailTools
{

    public partial class MailTools
    {

        #region "Private-Methoden"

        /// <summary>
        /// Returns the EmployeeID already linked to the account sUser. Otherwise it creates an
        /// address row and an employee row from the tsUsers row whose UserInitials equal sUser, and
        /// returns the new EmployeeID. The same string is therefore used both as the account name
        /// and as the user initials. It returns 0 and writes nothing when no such user row exists.
        /// </summary>
        static int mlCreateEmployee(ClientInfo oClientInfo, string sUser)
        {
            int lAddressID, lRecordID;
            // A non-zero result means an employee is already joined to an address with this
            // UserAccount, so calling the method again does not insert a second pair of rows.
            lRecordID = DataMethods.glGetDBValue(oClientInfo, "EmployeeID", "tdEmployees inner join tdAddresses on tdEmployees.AddressID = tdAddresses.AddressID", "UserAccount=" + DataTools.gsStr2Sql(sUser));
            if (lRecordID != 0)
                return lRecordID;
            string sSQL;
            Recordset oRS = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsUsers", "UserInitials=" + DataTools.gsStr2Sql(sUser), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            // With no tsUsers row there is no source for the name, mail and phone values, so the
            // method stops before reserving any IDs or numbers.
            if (oRS.EOF)
                return 0;
            // Both IDs are reserved before any insert because the employee row stores lAddressID
            // as its reference to the address. The address insert must run first.
            lAddressID = RecordID.glGetNextRecordID(oClientInfo, "tdAddresses");
            lRecordID = RecordID.glGetNextRecordID(oClientInfo, "tdEmployees");
            string sAdressNr = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "Addresses");
            string sEmployeeNr = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "Employees");
            // The where clause "1=1 order by EmployeeGroupDesc" takes the group name from the row
            // that sorts first by description, so the new employee lands in that group.
            string sEmployeeGroup = DataMethods.gsGetDBValue(oClientInfo, "EmployeeGroupName", "tdEmployeeGroups", " 1=1 order by EmployeeGroupDesc");

            // Each $n$ placeholder is replaced in turn with a literal. String values go through
            // gsStr2Sql, so quoting is handled there. As written, Name2 takes UserName1 and Name1
            // takes UserName2.
            sSQL = "INSERT tdAddresses(AddressID,AddressNumber,Name2,Name1,EMail,PhoneNr,FaxNr,CreationDate,CreationUser) VALUES($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$)";
            sSQL = StringFunctions.Replace(sSQL, "$1$", lAddressID, true);
            sSQL = StringFunctions.Replace(sSQL, "$2$", DataTools.gsStr2Sql(sAdressNr), true);
            sSQL = StringFunctions.Replace(sSQL, "$3$", DataTools.gsStr2Sql(oRS["UserName1"].sValue), true);
            sSQL = StringFunctions.Replace(sSQL, "$4$", DataTools.gsStr2Sql(oRS["UserName2"].sValue), true);
            sSQL = StringFunctions.Replace(sSQL, "$5$", DataTools.gsStr2Sql(oRS["UserEMail"].sValue), true);
            sSQL = StringFunctions.Replace(sSQL, "$6$", DataTools.gsStr2Sql(oRS["UserTelephone"].sValue), true);
            sSQL = StringFunctions.Replace(sSQL, "$7$", DataTools.gsStr2Sql(oRS["UserFax"].sValue), true);
            // The creation date is the current time, and the creation user is the session's
            // current user, not sUser.
            sSQL = StringFunctions.Replace(sSQL, "$8$", DataTools.gsDate2Sql(DateTime.Now), true);
            sSQL = StringFunctions.Replace(sSQL, "$9$", DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), true);
            DataMethods2.glDBExecute(oClientInfo, sSQL);

            sSQL = "INSERT tdEmployees(AddressID,EmployeeID,EmployeeNumber,UserAccount,CreationDate,CreationUser,EmployeeGroup) VALUES($1$,$2$,$3$,$4$,$5$,$6$,$7$)";
            sSQL = StringFunctions.Replace(sSQL, "$1$", lAddressID, true);
            sSQL = StringFunctions.Replace(sSQL, "$2$", lRecordID, true);
            sSQL = StringFunctions.Replace(sSQL, "$3$", DataTools.gsStr2Sql(sEmployeeNr), true);
            sSQL = StringFunctions.Replace(sSQL, "$4$", DataTools.gsStr2Sql(sUser), true);
            sSQL = StringFunctions.Replace(sSQL, "$5$", DataTools.gsDate2Sql(DateTime.Now), true);
            sSQL = StringFunctions.Replace(sSQL, "$6$", DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), true);
            sSQL = StringFunctions.Replace(sSQL, "$7$", DataTools.gsStr2Sql(sEmployeeGroup), true);
            DataMethods2.glDBExecute(oClientInfo, sSQL);

            // Both mail defaults for sUser point at the new address in the form
            // "<AddressID>,0,0,0". For example, address 57 gives "57,0,0,0".
            MailDefaultProperties.gbUpdateMailDefaultProperties(oClientInfo, sUser, "DefaultFrom", lAddressID.ToString() + ",0,0,0");
            MailDefaultProperties.gbUpdateMailDefaultProperties(oClientInfo, sUser, "AddressFrom", lAddressID.ToString() + ",0,0,0");

            return lRecordID;
        }

        #endregion

        /// <summary>
        /// Passes the set-up request straight to the client object for the given folder and returns
        /// its result.
        /// </summary>
        public static bool gbSetUpMailClient(ClientInfo oClientInfo, int lFolderID, EmailClient oEMailClient)
        {
            return oEMailClient.gbSetUpClient(oClientInfo, lFolderID);
        }

        /// <summary>
        /// Adds a contact to a mail
        /// </summary>
        public static int lAddContact(ClientInfo oClientInfo, int lAddressID, int lContactType, int lContactTopic, string sContactDesc, int lContactResult, int lMailID)
        {
            // Each lAddContact overload adds one more argument with a default (0, an empty string,
            // the current user, then null) and forwards. Every call therefore ends in the
            // fifteen-parameter version below.
            return lAddContact(oClientInfo, lAddressID, lContactType, lContactTopic, sContactDesc, lContactResult, lMailID, 0);
        }


        /// <summary>
        /// Adds a contact to a mail
        /// </summary>
        public static int lAddContact(ClientInfo oClientInfo, int lAddressID, int lContactType, int lContactTopic, string sContactDesc, int lContactResult, int lMailID, int lContactPartnerID)
        {
            return lAddContact(oClientInfo, lAddressID, lContactType, lContactTopic, sContactDesc, lContactResult, lMailID, lContactPartnerID, 0);
        }

        /// <summary>
        /// Adds a contact to a mail
        /// </summary>
        public static int lAddContact(ClientInfo oClientInfo, int lAddressID, int lContactType, int lContactTopic, string sContactDesc, int lContactResult, int lMailID, int lContactPartnerID, int lEventID)
        {
            return lAddContact(oClientInfo, lAddressID, lContactType, lContactTopic, sContactDesc, lContactResult, lMailID, lContactPartnerID, lEventID, 0);
        }

        /// <summary>
        /// Adds a contact to a mail
        /// </summary>
        public static int lAddContact(ClientInfo oClientInfo, int lAddressID, int lContactType, int lContactTopic, string sContactDesc, int lContactResult, int lMailID, int lContactPartnerID, int lEventID, int lProjectID)
        {
            return lAddContact(oClientInfo, lAddressID, lContactType, lContactTopic, sContactDesc, lContactResult, lMailID, lContactPartnerID, lEventID, lProjectID, "");
        }

        /// <summary>
        /// Adds a contact to a mail
        /// </summary>
        public static int lAddContact(ClientInfo oClientInfo, int lAddressID, int lContactType, int lContactTopic, string sContactDesc, int lContactResult, int lMailID, int lContactPartnerID, int lEventID, int lProjectID, string sContactDescText)
        {
            return lAddContact(oClientInfo, lAddressID, lContactType, lContactTopic, sContactDesc, lContactResult, lMailID, lContactPartnerID, lEventID, lProjectID, sContactDescText, 0);
        }

        /// <summary>
        /// Adds a contact to a mail
        /// </summary>
        public static int lAddContact(ClientInfo oClientInfo, int lAddressID, int lContactType, int lContactTopic, string sContactDesc, int lContactResult, int lMailID, int lContactPartnerID, int lEventID, int lProjectID, string sContactDescText, int lSalesProject)
        {
            return lAddContact(oClientInfo, lAddressID, lContactType, lContactTopic, sContactDesc, lContactResult, lMailID, lContactPartnerID, lEventID, lProjectID, sContactDescText, lSalesProject, "");
        }

        /// <summary>
        /// Erstellt einen Kontakteintrag an einer Adresse
        /// </summary>
        public static int lAddContact(ClientInfo oClientInfo, int lAddressID, int lContactType, int lContactTopic, string sContactDesc, int lContactResult, int lMailID, int lContactPartnerID, int lEventID, int lProjectID, string sContactDescText, int lSalesProject, string sDocIDs)
        {
            // From this overload on, the contact is attributed to the session's current user
            // unless the caller names another user.
            return lAddContact(oClientInfo, lAddressID, lContactType, lContactTopic, sContactDesc, lContactResult, lMailID, lContactPartnerID, lEventID, lProjectID, sContactDescText, lSalesProject, sDocIDs, oClientInfo.oClientProperties.sCurrentUser);
        }

        /// <summary>
        /// Erstellt einen Kontakteintrag an einer Adresse
        /// </summary>
        public static int lAddContact(ClientInfo oClientInfo, int lAddressID, int lContactType, int lContactTopic, string sContactDesc, int lContactResult, int lMailID, int lContactPartnerID, int lEventID, int lProjectID, string sContactDescText, int lSalesProject, string sDocIDs, string sUserName)
        {
            return lAddContact(oClientInfo, lAddressID, lContactType, lContactTopic, sContactDesc, lContactResult, lMailID, lContactPartnerID, lEventID, lProjectID, sContactDescText, lSalesProject, sDocIDs, sUserName, null);
        }


        /// <summary>
        /// Erstellt einen Kontakteintrag an einer Adresse
        /// </summary>
        public static int lAddContact(ClientInfo oClientInfo, int lAddressID, int lContactType, int lContactTopic, string sContactDesc, 
            int lContactResult, int lMailID, int lContactPartnerID, int lEventID, int lProjectID, string sContactDescText, int lSalesProject, 
            string sDocIDs, string sUserName, DynamicObject oDynParams)
        {
            // The null argument is replaced by an empty object so that the get_lProp lookup below
            // and the AdditionalParams entry always have an object to work with.
            if (oDynParams == null)
                oDynParams = new DynamicObject();
            int lRetVal;
            string sMessage = "";
            // No contact row is written here. All values are packed into a property bag and handed
            // to the MailTools/AddContact after-event, with ReferenceType fixed to "EMail". The
            // caller's extra bag travels along whole as AdditionalParams, and ContactOpportunityID
            // is read from it with 0 as the default.
            DynamicObject oParams = new DynamicObject();
            oParams.set_Prop("AddressID", lAddressID);
            oParams.set_Prop("ContactType", lContactType);
            oParams.set_Prop("ContactTopic", lContactTopic);
            oParams.set_Prop("ContactDesc", sContactDesc);
            oParams.set_Prop("ContactResult", lContactResult);
            oParams.set_Prop("ContactOpportunityID", oDynParams.get_lProp("ContactOpportunityID", 0));
            oParams.set_Prop("MailID", lMailID);
            oParams.set_Prop("ReferenceType", "EMail");
            oParams.set_Prop("ContactPartnerID", lContactPartnerID);
            oParams.set_Prop("CRMEventID", lEventID);
            oParams.set_Prop("ProjectID", lProjectID);
            oParams.set_Prop("ContactDescText", sContactDescText);
            oParams.set_Prop("SalesProject", lSalesProject);
            oParams.set_Prop("DocIDs", sDocIDs);
            oParams.set_Prop("UserName", sUserName);
            oParams.set_Prop("AdditionalParams", oDynParams);
            // When the event reports failure, its message is recorded as an error and 0 is
            // returned. That makes 0 the failure value for the whole chain.
            if (!SysEvents.gbRaiseAfterEventObject(oClientInfo, "MailTools", "AddContact", "", oParams, ref sMessage))
            {
                oClientInfo.oErrors.bAdd(0, sMessage, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return 0;
            }
            // The new ID is read back from the same bag under ContactID. If no handler set it, the
            // default of 0 is returned, the same value as a failure.
            lRetVal = oParams.get_lProp("ContactID", 0);
            return lRetVal;
        }

        /// <summary>
        /// Creates an appointment based on a mail
        /// </summary>
        public static int glCreateAppointment(ClientInfo oClientInfo, int lMailID)
        {
            // The result stays 0 when lMailID is not positive, when the mail cannot be loaded, or
            // when saving returns 0. Only a failed load adds an error.
            int lTaskID = 0;
            if (lMailID > 0)
            {
                EMail oMail = new EMail();
                if (oMail.gbLoadInfo(oClientInfo, lMailID, false, oClientInfo.oClientProperties.sCurrentUser))
                {
                    // The sender is re-linked to address records first, so that lAddressID and
                    // lContactID read from oMail.oFrom further down refer to the sender's address
                    // and contact.
                    oMail.oFrom.gbReAssignAddresses(oClientInfo, lMailID, wfEnumMailAddressTyes.From);
                    // Builds the appointment text as a header block. Each translated label is
                    // followed by tabs to line up the values: two tabs for From and Subject, three
                    // for To and one for the received date.
                    StringBuilder sbMail = new StringBuilder();
                    sbMail.Append(Dictionary.gsTranslate(oClientInfo, "Von") + ": ");
                    sbMail.Append(StringFunctions.vbTab());
                    sbMail.Append(StringFunctions.vbTab());
                    sbMail.AppendLine(oMail.oFrom.sAliasWithEMail);
                    sbMail.Append(Dictionary.gsTranslate(oClientInfo, "An") + ": ");
                    sbMail.Append(StringFunctions.vbTab());
                    sbMail.Append(StringFunctions.vbTab());
                    sbMail.Append(StringFunctions.vbTab());
                    sbMail.AppendLine(oMail.sToAliasWithEMail);
                    sbMail.Append(Dictionary.gsTranslate(oClientInfo, "Betreff") + ": ");
                    sbMail.Append(StringFunctions.vbTab());
                    sbMail.Append(StringFunctions.vbTab());
                    sbMail.AppendLine(oMail.sSubject);
                    // DateTime.MinValue stands for "no date", so the received line is added only
                    // when the mail carries a real date.
                    if (oMail.dtDate > DateTime.MinValue)
                    {
                        sbMail.Append(Dictionary.gsTranslate(oClientInfo, "Erhalten am") + ": ");
                        sbMail.Append(StringFunctions.vbTab());
                        sbMail.AppendLine(oMail.dtDate.ToString());
                    }
                    string sDummy = string.Empty;
                    string sContentType = "";
                    bool bContentIsAttachment = false;
                    // gbGetContentBody fills sDummy with the body text by reference. The body is
                    // appended after two blank lines, and only when it is not empty.
                    gbGetContentBody(oMail, ref sContentType, ref sDummy, ref bContentIsAttachment);
                    if (!String.IsNullOrEmpty(sDummy))
                    {
                        sbMail.AppendLine();
                        sbMail.AppendLine();
                        sbMail.AppendLine(sDummy);
                    }
                    Appointment oTask = new Appointment();
                    oTask.gbNew(oClientInfo);
                    oTask.oMember.set_Prop("AddressID", oMail.oFrom.lAddressID);
                    oTask.oMember.set_Prop("ContactID", oMail.oFrom.lContactID);
                    // The "E-Mail: " prefix counts toward the 200-character limit. A 250-character
                    // subject therefore keeps only its first 192 characters.
                    oTask.oMember.set_Prop("TaskDesc", StringFunctions.Left(("E-Mail: " + oMail.sSubject), 200));
                    oTask.oMember.set_Prop("TaskText", sbMail.ToString());
                    // The ID returned by saving becomes the method's result.
                    lTaskID = oTask.glSave(oClientInfo, false, false);
                }
                else
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Die Nachricht kann nicht geladen werden."));
            }
            return lTaskID;
        }


        /// <summary>
        /// Sets an event as visited
        /// </summary>
        public static void gAddEvent(ClientInfo oClientInfo, int lAddressID, int lContactPartnerID, int lEventID)
        {
            // Marks a CRM event as visited by an address. Nothing happens without both an event
            // and an address. A contact partner ID of 0 is allowed and stored as 0.
            if (lEventID == 0 || lAddressID == 0)
                return;
            string sWhere;
            string sSQl;
            sWhere = "CRMEventID=" + lEventID.ToString() + " AND CRMAddressID=" + lAddressID.ToString() + " AND CRMContactID=" + lContactPartnerID.ToString();
            // The existence check on the full event/address/contact triple keeps repeated calls
            // from inserting duplicate participant rows.
            if (!DataMethods.gbDBExists(oClientInfo, "CRMEventID", "tdCRMEventParticipants", sWhere))
            {
                sSQl = "INSERT INTO tdCRMEventParticipants(CRMEventID, CRMAddressID, CRMContactID) VALUES (" + lEventID.ToString() + "," + lAddressID.ToString() + "," + lContactPartnerID.ToString() + ")";
                DataMethods2.glDBExecute(oClientInfo, sSQl);
            }
        }

        /// <summary>
        /// Applies the priority for the session's current user.
        /// </summary>
        public static bool gbMailPrioStatus(ClientInfo oClientInfo, int lMailID, int lPriorityID)
        {
            return gbMailPrioStatus(oClientInfo, lMailID, lPriorityID, oClientInfo.oClientProperties.sCurrentUser);
        }

        /// <summary>
        /// A priority of 0 clears the flag. Any other priority is written to the user's tdMailReads
        /// row, may create a follow-up task, and raises ChangePrioStatus. A mail ID of 0 returns
        /// true and changes nothing.
        /// </summary>
        public static bool gbMailPrioStatus(ClientInfo oClientInfo, int lMailID, int lPriorityID, string sUser)
        {
            string sSQL;
            EMail oMail = new EMail();
            string sMessage = "";
            if (lMailID == 0)
                return true;
            if (lPriorityID != 0)
            {
                // tdMailReads holds at most one row per mail and user here, so this check decides
                // between insert and update. In both branches the mail must load first, because
                // its subject and body are used for the task and the event.
                if (!DataMethods.gbDBExists(oClientInfo, "MailID", "tdMailReads", "MailID=" + lMailID.ToString() + " AND UserInitials=" + DataTools.gsStr2Sql(sUser)))
                {
                    if (!oMail.gbLoadInfo(oClientInfo, lMailID))
                    {
                        sMessage = Dictionary.gsTranslate(oClientInfo, "Die E-Mail konnte nicht geladen werden. Fehler beim Setzen des Nachverfolgungskennzeichens. ID:") + lMailID.ToString();
                        oClientInfo.oErrors.bAdd(0, sMessage, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                        return false;
                    }
                    sSQL = "INSERT tdMailReads(MailID,UserInitials,PriorityID) VALUES($1$,$2$,$3$)";
                    sSQL = StringFunctions.Replace(sSQL, "$1$", lMailID, true);
                    sSQL = StringFunctions.Replace(sSQL, "$2$", DataTools.gsStr2Sql(sUser), true);
                    sSQL = StringFunctions.Replace(sSQL, "$3$", lPriorityID, true);
                    // A failed insert returns false without adding an error entry, unlike a failed
                    // load.
                    try
                    {
                        DataMethods2.glDBExecute(oClientInfo, sSQL);
                    }
                    catch (Exception)
                    {
                        return false;
                    }
                }
                else
                {
                    if (!oMail.gbLoadInfo(oClientInfo, lMailID))
                    {
                        sMessage = Dictionary.gsTranslate(oClientInfo, "Die E-Mail konnte nicht geladen werden. Fehler beim Aktualisieren des Nachverfolgungskennzeichens. ID:") + lMailID.ToString();
                        oClientInfo.oErrors.bAdd(0, sMessage, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                        return false;
                    }
                    // The existing row keeps its other columns, such as ReadDate. Only PriorityID
                    // changes.
                    DataMethods2.glDBUpdate(oClientInfo, "tdMailReads", "PriorityID=" + lPriorityID.ToString(), "MailID=" + lMailID.ToString() + " AND UserInitials=" + DataTools.gsStr2Sql(sUser));
                }
                
                Task oTask = new Task();
                // The priority's definition decides whether a task is created. Nothing more
                // happens when the priority ID has no row in tdMailPriorities.
                Recordset oRS = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdMailPriorities", "PriorityID=" + lPriorityID.ToString());
                if (!oRS.EOF)
                {
                    // A task is created only when CreateTask holds -1.
                    if (oRS["CreateTask"].lValue == -1)
                    {
                        oTask.gbNew(oClientInfo);
                        oTask.oMember.set_Prop("TaskDesc", oMail.sSubject);
                        oTask.oMember.set_Prop("UserName", sUser);
                        oTask.oMember.set_Prop("CreatorName", sUser);
                        oTask.oMember.set_Prop("TaskDate", DateTime.Today);
                        // The due date is today plus TaskAddDueDays. For example, 3 days gives a
                        // due date three days from today, and 0 makes the task due today.
                        oTask.oMember.set_Prop("TaskDueDate", DateTime.Today.AddDays(oRS["TaskAddDueDays"].lValue));
                        oTask.oMember.set_Prop("TaskType", 2);
                        oTask.oMember.set_Prop("PercentComplete", 0);
                        oTask.oMember.set_Prop("TaskState", (int) wfEnumTaskStates.NotStarted);
                        oTask.oMember.set_Prop("CreationDate", DateTime.Now);
                        // The command string ties the task back to its mail. For example, mail
                        // 4711 gives "EMail;4711".
                        oTask.oMember.set_Prop("TaskCommand", "EMail;" + lMailID.ToString());
                        oTask.oMember.set_Prop("TaskText", oMail.sContentBody("text/plain"));
                        int lRetVal = oTask.glSave(oClientInfo, false, false);
                    }
                }

                // By this point the tdMailReads change and any task are already saved. A failing
                // after-event only adds its message and turns the result into false.
                if (!SysEvents.gbRaiseAfterEventObject(oClientInfo, "Mail", "ChangePrioStatus", Convert.ToString(lMailID), oMail, ref sMessage))
                {
                    oClientInfo.oErrors.bAdd(0, sMessage, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                    return false;
                }
                return true;
            }
            else
            {
                // Clearing sets PriorityID to 0 on an existing row and then passes the mail and
                // user to mbClearMailRead. This branch loads no mail and raises no event.
                DataMethods2.glDBUpdate(oClientInfo, "tdMailReads", "PriorityID=" + lPriorityID.ToString(), "MailID=" + lMailID.ToString() + " AND UserInitials=" + DataTools.gsStr2Sql(sUser));
                mbClearMailRead(oClientInfo, lMailID, sUser);
                return true;
            }

        }

        /// <summary>
        /// deleted or insert a relation table MailID <-> tdMailCategories 
        /// </summary>
        /// <param name="lMailID">ID of Mail</param>
        /// <param name="lMailCategoryID">ID of MailCategory</param>
        /// <returns>true = OK</returns>
        public static bool gblMailCategoryChange(ClientInfo oClientInfo, int lMailID, int lMailCategoryID)
        {
            // Uses the session's current user for the per-user category assignment.
            return gblMailCategoryChange(oClientInfo, lMailID, lMailCategoryID, oClientInfo.oClientProperties.sCurrentUser);
        }

        /// <summary>
        /// A non-zero category toggles one assignment row for this mail and user: it is removed if
        /// present, otherwise inserted. Category 0 removes all of this user's categories on the
        /// mail. Any exception along the way turns the result into false.
        /// </summary>
        public static bool gblMailCategoryChange(ClientInfo oClientInfo, int lMailID, int lMailCategoryID, string sUser)
        {
            string sSQL;
            string sWhere;
            bool bDeleted = false;
            try
            {
                if (lMailCategoryID != 0)
                {
                    sWhere = "MailID="+lMailID.ToString()+" and UserInitials="+DataTools.gsStr2Sql(sUser)+" and MailCategoryID="+lMailCategoryID.ToString();
                    if (DataMethods.gbDBExists(oClientInfo, "MailID", "tdMailAssignCategories", sWhere))
                    {
                        DataMethods2.glDBDelete(oClientInfo, "tdMailAssignCategories", sWhere);
                        // bDeleted tells event handlers which way the toggle went. It is true for
                        // a removal and false for an insert.
                        bDeleted = true;
                    }
                    else
                    {
                        sSQL = "INSERT tdMailAssignCategories(MailID,UserInitials,MailCategoryID) VALUES($1$,$2$,$3$)";
                        sSQL = StringFunctions.Replace(sSQL, "$1$", lMailID, true);
                        sSQL = StringFunctions.Replace(sSQL, "$2$", DataTools.gsStr2Sql(sUser), true);
                        sSQL = StringFunctions.Replace(sSQL, "$3$", lMailCategoryID, true);
                        DataMethods2.glDBExecute(oClientInfo, sSQL);
                    }
                }
                else
                {
                    sWhere = "MailID=" + lMailID.ToString() + " and UserInitials=" + DataTools.gsStr2Sql(sUser);
                    DataMethods2.glDBDelete(oClientInfo, "tdMailAssignCategories", sWhere);
                    bDeleted = true;
                }

                DynamicObject oData = new DynamicObject();
                oData.set_Prop("MailID", lMailID);
                oData.set_Prop("MailCategoryID", lMailCategoryID);
                oData.set_Prop("User", sUser);
                oData.set_Prop("Deleted", bDeleted);
                // This overload passes no message back, and its return value is not checked. A
                // failing handler therefore still leaves the result true.
                SysEvents.gbRaiseAfterEventObject(oClientInfo, "BaseMailTools", "MailCategoryChange", "", oData);

                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// deleted or insert a relation table MailID <-> tdMailCategoriesGlobal 
        /// </summary>
        public static bool gbMailCategoryGlobalChange(ClientInfo oClientInfo, int lMailID, int lMailCategoryID)
        {
            // Same toggle as the per-user version, but on the shared table with no user column and
            // without raising an event. Category 0 removes every global category from the mail.
            try
            {
                string sSQL;
                string sWhere;
                if (lMailCategoryID != 0)
                {
                    sWhere = "MailID=" + lMailID.ToString() + " and MailCategoryID=" + lMailCategoryID.ToString();
                    if (DataMethods.gbDBExists(oClientInfo, "MailID", "tdMailAssignCategoriesGlobal", sWhere))
                        DataMethods2.glDBDelete(oClientInfo, "tdMailAssignCategoriesGlobal", sWhere);
                    else
                    {
                        sSQL = "INSERT tdMailAssignCategoriesGlobal(MailID,MailCategoryID) VALUES($1$,$2$)";
                        sSQL = StringFunctions.Replace(sSQL, "$1$", lMailID, true);
                        sSQL = StringFunctions.Replace(sSQL, "$2$", lMailCategoryID, true);
                        DataMethods2.glDBExecute(oClientInfo, sSQL);
                    }
                }
                else
                {
                    sWhere = "MailID=" + lMailID.ToString();
                    DataMethods2.glDBDelete(oClientInfo, "tdMailAssignCategoriesGlobal", sWhere);
                }

                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }


        /// <summary>
        /// deleted or insert a relation table MailID <-> tdMailAssignResponsibles 
        /// </summary>
        public static bool gbMailResponsibleChange(ClientInfo oClientInfo, int lMailID, string sMailResponsibleUserInitials)
        {
            // Keeps at most one responsible user per mail. It updates the existing row or inserts
            // a new one, and an empty string deletes the row. Only string.Empty selects deletion,
            // so null goes down the update/insert path. Exceptions return false.
            try
            {
                string sSQL;
                string sWhere;
                if (sMailResponsibleUserInitials != string.Empty)
                {
                    sWhere = "MailID=" + lMailID.ToString();
                    if (DataMethods.gbDBExists(oClientInfo, "MailID", "tdMailAssignResponsibles", sWhere))
                    {
                        sSQL = "MailResponsibleUserInitials=" + DataTools.gsStr2Sql(sMailResponsibleUserInitials);
                        DataMethods2.glDBUpdate(oClientInfo, "tdMailAssignResponsibles", sSQL, sWhere);
                    }
                    else
                    {
                        sSQL = "INSERT tdMailAssignResponsibles(MailID,MailResponsibleUserInitials) VALUES($1$,$2$)";
                        sSQL = StringFunctions.Replace(sSQL, "$1$", lMailID, true);
                        sSQL = StringFunctions.Replace(sSQL, "$2$", DataTools.gsStr2Sql(sMailResponsibleUserInitials), true);
                        DataMethods2.glDBExecute(oClientInfo, sSQL);
                    }
                }
                else
                {
                    sWhere = "MailID=" + lMailID.ToString();
                    DataMethods2.glDBDelete(oClientInfo, "tdMailAssignResponsibles", sWhere);
                }

                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Set MailRead-Property in DB
        /// called by Client/Model and by IMAP-Server
        /// </summary>
        /// <returns>Success Flag</returns>
        public static bool gbMailReadStatus(ClientInfo oClientInfo, int lMailID, bool bRead)
        {
            // Uses the current user and also pushes the flag to the mail's server folder.
            return gbMailReadStatus(oClientInfo, lMailID, bRead, oClientInfo.oClientProperties.sCurrentUser);
        }

        public static bool gbMailReadStatus(ClientInfo oClientInfo, int lMailID, bool bRead, string sUser)
        {
            // Flag upload is on by default. Passing false to the next overload skips pushing the
            // change back to the server.
            return gbMailReadStatus(oClientInfo, lMailID, bRead, sUser, true);
        }


        /// <summary>
        /// Set MailRead-Property in DB
        /// called by Client/Model and by IMAP-Server
        /// </summary>
        /// <returns>Success Flag</returns>
        public static bool gbMailReadStatus(ClientInfo oClientInfo, int lMailID, bool bRead, string sUser, bool bUpdateOnImapServer)
        {
            // Mail ID 0 is treated as nothing to do and reported as success.
            if (lMailID == 0)
                return true;

            // One parameter set serves the existence check, the update and the insert alike, so
            // every write in this call uses the same ReadDate timestamp.
            QueryParams oQueryParams = new QueryParams("MailID", lMailID);
            oQueryParams.AddParamString("UserInitials", sUser);
            oQueryParams.AddParamDateTime("ReadDate", DateTime.Now);

            string sWhere = "MailID=@MailID AND UserInitials=@UserInitials";
            if (bRead)
            {
                string sMessage = string.Empty;
                EMail oMail = new EMail();
                // Marking as read requires the mail to load for sUser. On failure an error is
                // added and nothing is written.
                if (!oMail.gbLoadInfo(oClientInfo, lMailID, false, sUser, false, true))
                {
                    sMessage = Dictionary.gsTranslate(oClientInfo, "Die E-Mail konnte nicht geladen werden. Fehler beim Setzen des Gelesen-Kennzeichens. ID:") + lMailID.ToString();
                    oClientInfo.oErrors.bAdd(0, sMessage, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                    return false;
                }
                // Upsert on the (MailID, UserInitials) row: an existing row, for example one
                // created by setting a priority, only gets its ReadDate refreshed.
                if (DataMethods.gbDBExistsPQ(oClientInfo, "MailID", "tdMailReads", sWhere, oQueryParams))
                {
                    DataMethods2.glDBUpdatePQ(oClientInfo, "tdMailReads", "ReadDate=@ReadDate", sWhere, oQueryParams);
                }
                else
                {
                    try
                    {
                        // A failing insert is written to the system log rather than oErrors, and
                        // the method returns false.
                        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT tdMailReads(MailID,UserInitials,ReadDate) VALUES(@MailID,@UserInitials,@ReadDate)", oQueryParams);
                    }
                    catch (Exception ex)
                    {
                        oClientInfo.LogSysEvent(ex.ToString());
                        return false;
                    }
                }
                // A read receipt goes out only when the mail asks for one (ToSendNotification =
                // -1) and the session's current user has SendDispositionNotification set to -1.
                // That user may differ from sUser.
                if (DataMethods.glGetDBValue(oClientInfo, "ToSendNotification", "tdMailInfos", "MailID=" + lMailID.ToString()) == -1)
                {
                    if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties", "PropertyName = 'SendDispositionNotification' and UserID=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser))
                        == -1)
                        gbSendNotification(oClientInfo, oMail);
                }

                // Flags are uploaded only for folders whose type name starts with mfIMAP or mfEWS,
                // and only when the caller asked for it.
                if (bUpdateOnImapServer)
                {
                    if (oMail.sFolderTypeName.StartsWith("mfIMAP") || oMail.sFolderTypeName.StartsWith("mfEWS"))
                        ImapTools.gbStartUploadMailFlags(oClientInfo, oMail.lFolderID, lMailID.ToString(), null);
                }

                // The ReadMail after-event runs after the database write. If it fails, the read
                // date stays stored but the method returns false.
                if (!SysEvents.gbRaiseAfterEventObject(oClientInfo, "Mail", "ReadMail", lMailID.ToString(), oMail, ref sMessage))
                {
                    oClientInfo.oErrors.bAdd(0, sMessage, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                    return false;
                }
            }
            else
            {
                // Marking as unread keeps the row and only nulls ReadDate, then hands over to
                // mbClearMailRead with the same upload flag. No mail is loaded and no event is
                // raised.
                DataMethods2.glDBUpdatePQ(oClientInfo, "tdMailReads", "ReadDate=NULL", sWhere, oQueryParams);
                mbClearMailRead(oClientInfo, lMailID, sUser, bUpdateOnImapServer);
            }
            return true;
        }


        /// <summary>
        /// Set AnswerState flag of a Mail
        /// </summary>
        /// <returns>OK-Flag</returns>
        public static bool gbMailAnswerStatus(ClientInfo oClientInfo, int lMailID, int lAnswerMode)
        {
            // Also pushes the answer flag to the mail's server folder.
            return gbMailAnswerStatus(oClientInfo, lMailID, lAnswerMode, true);
        }

        /// <summary>
        /// Set AnswerState flag of a Mail
        /// </summary>
        /// <returns>OK-Flag</returns>
        public static bool gbMailAnswerStatus(ClientInfo oClientInfo, int lMailID, int lAnswerMode, bool bUpdateOnImapServer)
        {
            // The update only hits rows whose AnswerState is still 0, so the first recorded answer
            // mode sticks and later calls leave it unchanged. The method returns true whether or
            // not a row changed.
            DataMethods2.glDBUpdate(oClientInfo, "tdMailInfos", "AnswerState=" + lAnswerMode.ToString(), "AnswerState=0 AND MailID=" + lMailID.ToString());
            if (bUpdateOnImapServer)
            {
                // No mail object is loaded here, so the folder and its type are looked up by mail
                // ID. Only folder types starting with mfIMAP get the upload, not mfEWS as in the
                // read status.
                int lFolderID = dorrador.Sys.Email.FolderFunctions.glGetMailFolderID(oClientInfo, lMailID);
                string sFolderType = dorrador.Sys.Email.FolderFunctions.gsGetFolderTypeName(oClientInfo, lFolderID);
                if (sFolderType.StartsWith("mfIMAP"))
                    ImapTools.gbStartUploadMailFlags(oClientInfo, lFolderID, lMailID.ToString(), null);
            }
            return true;
        }

    }  //end class MailTools

}  //end namespace BusinessTasks.Base.MailTools
