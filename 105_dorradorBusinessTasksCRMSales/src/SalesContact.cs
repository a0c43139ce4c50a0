/*
 * Holds one tdSalesContacts row as a dynamic property bag that can be filled new, from the
 * database or from XML. The class can save that row as an insert or an update and can delete it.
 * System before and after events are raised around load and delete, and an after event follows
 * save. gbNew, gbLoad and glSave store the ClientInfo in moClientInfo, and gbDel relies on that
 * stored value, so one of them must run first. A static helper awards a marketing score for a
 * contact and creates a follow-up Task from the contact's result settings.
 */
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using System;
using System.Collections.Generic;
using dorrador.BusinessTasks.Base.General;
using dorrador.BusinessTasks.CRM.Marketing;

namespace dorrador.BusinessTasks.CRM.Sales
{
    public class SalesContact
    {
        /// <summary>
        /// Created on first access through oMember, so set_Prop calls never meet a null bag.
        /// </summary>
        private DynamicObject moDynamic;
        public DynamicObject oMember
        {
            get
            {
                if (moDynamic == null) moDynamic = new DynamicObject();
                return moDynamic;
            }
        }
        /// <summary>
        /// gbLoad always overwrites this; gbNew and glSave set it only when it is still null, so a
        /// first context stays in place.
        /// </summary>
        private ClientInfo moClientInfo;

        /// <summary>
        /// A value of 0 marks an unsaved contact, and glSave uses it to choose between INSERT and
        /// UPDATE.
        /// </summary>
        public int lSalesContactID
        {
            get { return oMember.get_lProp("ContactID"); }
        }
        /// <summary>
        /// Setting ContactID to 0 makes the next glSave insert a new row with a freshly reserved
        /// ID.
        /// </summary>
        public bool gbNew(ClientInfo oClientInfo)
        {
            if (moClientInfo == null) moClientInfo = oClientInfo;

            mbClear();

            this.oMember.set_Prop("CreationDate", DateTime.Now);
            this.oMember.set_Prop("CreationUser", oClientInfo.oClientProperties.sCurrentUser);
            this.oMember.set_Prop("ContactID", 0);
            return true;
        }
        
        /// <summary>
        /// Returns false when the before event vetoes (adding its message as an error), the row
        /// does not exist, the bag cannot be filled, or the after event vetoes; an exception is
        /// logged and then rethrown.
        /// </summary>
        public bool gbLoad(ClientInfo oClientInfo, int lSalesContactID)
        {
            String sResult = "";
            Recordset oContact; 
            try
	        {
                moClientInfo = oClientInfo;

                mbClear();

                // The bag is already cleared at this point, so a veto leaves the object empty.
                if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo,"SalesContact","Load",Convert.ToString(lSalesContactID),this,ref sResult))
                {

                    oClientInfo.oErrors.bAdd(0, sResult, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                    return false;
                }

               oContact = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSalesContacts", "ContactID=" + lSalesContactID);
                if (oContact.EOF)
                    return false;


                if (!DynamicObjectTools.gbInit(oMember, oContact))
                    return false;

                if (!SysEvents.gbRaiseAfterEventObject(oClientInfo,"SalesContact","Load",Convert.ToString(lSalesContactID),this,ref sResult))
                {
                    oClientInfo.oErrors.bAdd(0, sResult, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                    return false;
                }

                return true;
            }
	        catch (Exception e)
	        {
                oClientInfo.LogSysEvent("Error in SalesContact.gbLoad: " + e.Message);
                throw e;
	        }
        }

        /// <summary>
        /// Each child element of the root overwrites the property of the same name with its text.
        /// When an ID is given, the stored row is loaded first, and XML values win over loaded ones
        /// while other loaded values stay. A parse failure logs the parser's reason and returns
        /// false.
        /// </summary>
        public bool gbInitFromXML(ClientInfo oClientInfo, string sXml, Int32 lSalesContactID = 0)
        {
            mbClear();

            XmlDocument oDocument = new XmlDocument();

            string sProp;

            if (!oDocument.loadXML(sXml))
            {
                oClientInfo.LogSysEvent(StringFunctions.vbCrLf() + "SalesContact.gbInitFromXml " + oDocument.parseError.reason +  StringFunctions.vbCrLf());
                return false; ;
            }

            if (lSalesContactID > 0)
                this.gbLoad(oClientInfo, lSalesContactID);

            XmlNode oNode = oDocument.documentElement;

            // For example, <Contact><ContactDesc>Call</ContactDesc></Contact> sets ContactDesc to
            // "Call".
            foreach (XmlNode oSubNode in oNode.childNodes())
            {
                sProp = oSubNode.nodeName;
                this.oMember.set_Prop(sProp, oSubNode.text);
            }
            return true;
        }

        /// <summary>
        /// Works like gbInitFromXML, but reads the children of the first DlgParams element found
        /// anywhere in the document and strips control prefixes from their names.
        /// </summary>
        public bool gbInitFromDialogXML(ClientInfo oClientInfo, string sXml, Int32 lSalesContactID = 0)
        {
            mbClear();

            XmlDocument oDocument = new XmlDocument();

            string sProp;

            if (!oDocument.loadXML(sXml))
            {
                oClientInfo.LogSysEvent(StringFunctions.vbCrLf() + "SalesContact.gbInitFromDialogXML " + oDocument.parseError.reason + StringFunctions.vbCrLf());
                return false; ;
            }

            if(lSalesContactID > 0)
                this.gbLoad(oClientInfo, lSalesContactID);
                
            XmlNode oXmlNode = oDocument.documentElement.selectSingleNode("//DlgParams");

            foreach (XmlNode oSubNode in oXmlNode.childNodes())
            {
                // "txt", "cbo" and "chk" are removed wherever they occur in the name, so
                // txtContactDesc becomes ContactDesc and chkDone becomes Done.
                sProp = StringFunctions.Replace(oSubNode.nodeName, "txt", "", true);
                sProp = StringFunctions.Replace(sProp, "cbo", "", true);
                sProp = StringFunctions.Replace(sProp, "chk", "", true);
                 this.oMember.set_Prop(sProp, oSubNode.text);
            }
            return true;
        }

        /// <summary>
        /// Uses the ClientInfo stored by an earlier gbNew, gbLoad or glSave. Without delete
        /// permission on BaseEdit_SalesContacts, an error is added and false is returned after the
        /// before event has already run.
        /// </summary>
        public bool gbDel()
        {
            String sResult = "";

            if (!SysEvents.gbRaiseBeforeEventObject(moClientInfo,"SalesContact","Delete",DataTypeFunctions.gsCStr(lSalesContactID),this,ref sResult))
            {
                moClientInfo.oErrors.bAdd(0, sResult, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return false;
            }

            if(Permissions.gbCheckDataPermissionDelete(moClientInfo, "BaseEdit_SalesContacts", ""))
                DataMethods2.glDBDelete(moClientInfo, "tdSalesContacts", "ContactID=" + this.lSalesContactID);
            else
            {
                moClientInfo.oErrors.bAdd(0, "Sie haben keine Berechtigung!", "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return false;
            }
               
            if (!SysEvents.gbRaiseAfterEventObject(moClientInfo, "SalesContact", "Delete", DataTypeFunctions.gsCStr(lSalesContactID), this, ref sResult))
            {
                moClientInfo.oErrors.bAdd(0, sResult, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return false;
            }
           
            return true;
        }

        /// <summary>
        /// When ContactID is 0, a new ID is reserved and written into the bag before the INSERT is
        /// built, so the returned ID matches the stored row. When ContactID is set, the method
        /// stamps ChangeDate (today's date, no time) and ChangeUser, then updates. Only an after
        /// event is raised. If it vetoes, 0 is returned although the row is already written.
        /// </summary>
        public int glSave(ClientInfo oClientInfo)
        {
            String sQuery = "";
            Recordset oRecordset;
            String sUpdateExpression, sFieldExpression;
            String sResult = "";

            if (moClientInfo == null) moClientInfo = oClientInfo;

            if (lSalesContactID == 0)
            {
                oMember.set_Prop("ContactID", RecordID.glGetNextRecordID(oClientInfo, "tdSalesContacts"));
                // The condition 1=2 matches no rows, so the recordset supplies only the table's
                // column layout for the insert expression.
                oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSalesContacts", "1=2");
                sUpdateExpression = "";
                sFieldExpression = "";
                DynamicObjectTools.gbBuildInsertExpression(oClientInfo, this.oMember, oRecordset, "", ref sFieldExpression, ref sUpdateExpression);
                oRecordset.Close();

                sQuery = "INSERT INTO tdSalesContacts(" + sFieldExpression + ") VALUES (" + sUpdateExpression + ")";
                DataMethods2.glDBExecute(oClientInfo, sQuery);
            }
            else
            {
                oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSalesContacts", "ContactID=" + lSalesContactID);
                sUpdateExpression = "";
                sFieldExpression = "";
                oMember.set_Prop("ChangeDate", System.DateTime.Today);
                oMember.set_Prop("ChangeUser", oClientInfo.oClientProperties.sCurrentUser);
                DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, this.oMember, oRecordset, "ContactID", ref sFieldExpression);
                oRecordset.Close();

                // An empty expression means there is nothing to update, so no UPDATE is sent.
                if (sFieldExpression.bIsNotNullOrEmpty())
                    DataMethods2.glDBUpdate(oClientInfo, "tdSalesContacts", sFieldExpression, "ContactID=" + lSalesContactID);
            }

            if (!SysEvents.gbRaiseAfterEventObject(moClientInfo, "SalesContact", "Save", DataTypeFunctions.gsCStr(lSalesContactID), this, ref sResult))
            {
                moClientInfo.oErrors.bAdd(0, sResult, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return 0;
            }
            return lSalesContactID;
        }

        /// <summary>
        /// Always returns true; every caller ignores the result.
        /// </summary>
        private bool mbClear()
        {
            this.oMember.gbClear();

            return true;
        }

        /// <summary>
        /// An address of 0 makes the overload below read AddressID from the contact when it needs
        /// it.
        /// </summary>
        public static int glCreateBasicTaskFromSalesContact(ClientInfo oClientInfo, int lRecordID)
        {
            return glCreateBasicTaskFromSalesContact(oClientInfo, lRecordID, 0);
        }

        /// <summary>
        /// Adds the MarketingScore of the contact's result to that of its type and awards the total
        /// when it is positive. If the result's FollowUpPeriod is positive, it creates a reminder
        /// Task and returns that Task's glSave result; otherwise it returns 0.
        /// </summary>
        public static int glCreateBasicTaskFromSalesContact(ClientInfo oClientInfo, int lRecordID, int lAddressID)
        {
            int lResultID = DataMethods.glGetDBValue(oClientInfo, "ContactResult", "tdSalesContacts", "ContactID=" + lRecordID);
            int lFollowUpPeriod = DataMethods.glGetDBValue(oClientInfo, "FollowUpPeriod", "tdSalesContactResults", "ResultID=" + lResultID) ;
            int lTypeID = DataMethods.glGetDBValue(oClientInfo, "ContactType", "tdSalesContacts", "ContactID=" + lRecordID);

            // For example, a result scoring 3 and a type scoring 2 give 5, so a score is awarded;
            // 0 plus 0 awards nothing.
            decimal cMarketingScore = DataMethods.gcGetDBValuePQ(oClientInfo, "MarketingScore", "tdSalesContactResults", "ResultID=@ResultID", new QueryParams("ResultID", lResultID));
            cMarketingScore += DataMethods.gcGetDBValuePQ(oClientInfo, "MarketingScore", "tdSalesContactTypes", "TypeID=@TypeID", new QueryParams("TypeID", lTypeID));
            // Bonuspunkte bei Kontakterfassung
            if (cMarketingScore > 0)
            {
                // AddressID holen falls noch nicht vorhanden
                if (lAddressID == 0)
                    lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdSalesContacts", "ContactID=" + lRecordID);

                // The contact's ContactPartner is passed as the address contact for the score
                // entry.
                int lAddressContactID = DataMethods.glGetDBValue(oClientInfo, "ContactPartner", "tdSalesContacts", "ContactID=" + lRecordID);

                // Bonuspunkte vergeben Event 5 ist SalesContacts
                MarketingScore.glAddScoreValue(oClientInfo, lAddressID, lAddressContactID, 5, lRecordID, cMarketingScore, true);
            }

            // Wieder vorlage erstellen (Aufgabe)
            if (lFollowUpPeriod > 0)
            {
                // AddressID holen falls noch nicht vorhanden
                if (lAddressID == 0)
                    lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdSalesContacts", "ContactID=" + lRecordID);
            
                // Matchcode holen für Aufgabentitel
                string sKontakt = Dictionary.gsTranslate(oClientInfo, "Kontakt");
                string sMatchcode = DataMethods.gsGetDBValue(oClientInfo, "Matchcode", "tdAddresses", "AddressID=" + lAddressID, "");
                string sContactTitel = DataMethods.gsGetDBValue(oClientInfo, "ContactDesc", "tdSalesContacts", "ContactID=" + lRecordID, "");
                
                // Datum erstellen
                DateTime dReminder = DateTime.Today.AddDays(lFollowUpPeriod);
                String sUser = DataMethods.gsGetDBValue(oClientInfo, "TaskUserInitials", "tdSalesContactResults", "ResultID=" + lResultID, "");
                int lTaskTeamID = DataMethods.glGetDBValue(oClientInfo, "TaskTeamID", "tdSalesContactResults", "ResultID=" + lResultID);                

                // Termin anlegen
                Task oReminder = new Task();
                oReminder.gbNew(oClientInfo);
                oReminder.oMember.set_Prop("TaskDesc", String.Format("{0}: {1} - {2}", sKontakt, sMatchcode, sContactTitel));
                // The result's TaskUserInitials take priority. The current user is used only when
                // neither initials nor a team are set, so a task with a team and no initials gets
                // a team but no UserName.
                if (!String.IsNullOrWhiteSpace(sUser))
                    oReminder.oMember.set_Prop("UserName", sUser);
                else if (lTaskTeamID == 0)
                    oReminder.oMember.set_Prop("UserName", oClientInfo.oClientProperties.sCurrentUser);
                if (lTaskTeamID > 0)
                    oReminder.oMember.set_Prop("TaskTeam", lTaskTeamID);                
                oReminder.oMember.set_Prop("TaskDate", dReminder);
                oReminder.oMember.set_Prop("TaskDueDate", dReminder);
                oReminder.oMember.set_Prop("ReminderDate", dReminder);
                oReminder.oMember.set_Prop("Remind", 1);
                // For contact 42, the command is "CRMDesktopContact;42".
                oReminder.oMember.set_Prop("TaskCommand", String.Format("{0};{1}", "CRMDesktopContact", lRecordID));
                oReminder.oMember.set_Prop("PercentComplete", 0);
                oReminder.oMember.set_Prop("TaskState", 0);

                return oReminder.glSave(oClientInfo, false, false);
            }
            return 0;
        }
    }
}
