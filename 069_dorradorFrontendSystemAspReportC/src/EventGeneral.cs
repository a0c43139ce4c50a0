/*
 * Fills computed values for custom report fields when a report bound to the "wfreminder" data
 * source asks for them. OnBefore casts the event parameter to a DynamicObject and reads its
 * DataSource, and reminder requests go to mGetReminderField. That method reads the DataField name
 * and the current Recordset row, then writes the result back through the "Value" property. It
 * handles address blocks, prolog and epilog text with placeholders replaced, and details of the
 * user named on the reminder's batch, while OnAfter and OnInfo do nothing.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.OpenItems.Reminders;



namespace dorrador.FrontendSystem.AspReportCustomFields
{
    class EventGeneral : ISysEvents2
    {
        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
        }
        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {

        }
        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
            // oParam must be a DynamicObject, or the cast throws.
            DynamicObject oDynParam = (DynamicObject)oParam;
            // Lowercasing makes the match case-insensitive, and a missing DataSource gives an
            // empty string that matches no case, so the event passes through untouched.
            string sDataSource = oDynParam.get_sProp("DataSource", "").ToLower();
            switch (sDataSource)
            {
                case "wfreminder":
                    mGetReminderField(oClientInfo, oDynParam);
                    break;
            }
        }

        private void mGetReminderField(ClientInfo oClientInfo, DynamicObject oDynParam)
        {
            // Every label below is lowercase because the field name is lowercased here.
            string sDataField = oDynParam.get_sProp("DataField", "").ToLower();

            switch (sDataField)
            {
                case "addressblock (postfach)":
                    {
                        Recordset rs = (Recordset)oDynParam.get_oProp("Recordset", null);
                        // With no current row the method returns early and Value stays as the
                        // caller set it.
                        if (rs == null || rs.EOF)
                            return;

                        oDynParam.set_Prop("Value", ToolFunctions.gsGetAddressBlockPOBox(oClientInfo, rs));

                        break;
                    }
                case "addressblock":
                    {
                        Recordset rs = (Recordset)oDynParam.get_oProp("Recordset", null);
                        if (rs == null || rs.EOF)
                            return;

                        string Name1 = rs["Name1"].sValue;
                        string Name2 = rs["Name2"].sValue;

                        // For private addresses the two name lines are rebuilt from the names plus
                        // AddrTitle and AddrContactTitle through the ref outputs, replacing the
                        // raw Name1 and Name2.
                        if (rs["IsPrivateAddress"].bValue)
                        {
                            string Name1Private = "";
                            string Name2Private = "";

                            dorrador.BusinessTasks.Sales.Orders.SalesOrderTools.gGetPrivateAddressLines(oClientInfo, rs["Name1"].sValue, rs["Name2"].sValue, rs["AddrTitle"].sValue, rs["AddrContactTitle"].sValue, ref Name1Private, ref Name2Private);

                            Name1 = Name1Private;
                            Name2 = Name2Private;

                        }



                       // DivisionNr is read as text and converted with glCInt before the address
                       // block is built.
                       string sAB = ToolFunctions.gsGetAddressBlock(oClientInfo, DataTypeFunctions.glCInt(rs["DivisionNr"].sValue), "", Name1, Name2, rs["Street"].sValue, rs["Street2"].sValue, rs["Country"].sValue, rs["PostalCode"].sValue, rs["City"].sValue, "", false);
                        oDynParam.set_Prop("Value", sAB);

                        break;
                    }
                case "prolog":
                case "epilog":
                    {
                        Recordset rs = (Recordset)oDynParam.get_oProp("Recordset", null);
                        if (rs == null || rs.EOF)
                            return;
                        // The Reminder-ID must be numeric and non-zero, so a row with "" or "0"
                        // leaves Value unset.
                        if (!DataTypeFunctions.IsNumeric(rs["Reminder-ID"].sValue) || rs["Reminder-ID"].lValue == 0)
                            return;
                        // The field name also selects the column of the same name, whose text has
                        // its placeholders resolved against this reminder.
                        if (sDataField == "prolog")
                            oDynParam.set_Prop("Value", Toolfunctions.gsReplacePlaceHolders(oClientInfo, rs["Reminder-ID"].lValue, rs["prolog"].sValue));
                        if (sDataField == "epilog")
                            oDynParam.set_Prop("Value", Toolfunctions.gsReplacePlaceHolders(oClientInfo, rs["Reminder-ID"].lValue, rs["epilog"].sValue));

                        break;
                    }
                default:
                    {
                        // Any field starting with "cf_user" is handled here. A name such as
                        // "cf_userx" that matches no inner case still sets Value to "" and
                        // UseValue to true.
                        if (sDataField.StartsWith("cf_user"))
                        {
                            Recordset rs = (Recordset)oDynParam.get_oProp("Recordset", null);
                            if (rs == null || rs.EOF)
                                return;

                            string sValue = "";
                            // Finds the user name on the batch that produced this reminder by
                            // joining the reminder results to their batch on BatchID.
                            string sData = DataMethods.gsGetDBValue(oClientInfo, "rb.UserName",
                                "tdReminderResults r       INNER JOIN tdReminderBatches rb ON r.BatchID = rb.BatchID",
                                "r.ReminderID=" + rs["Reminder-ID"].lValue.ToString());

                            switch (sDataField)
                            {
                                case "cf_userdesc":
                                    {
                                        sValue = User.gsGetUserDesc(oClientInfo, sData);
                                        break;
                                    }
                                case "cf_useremail":
                                    {
                                        sValue = User.gsGetUserEMail(oClientInfo, oClientInfo.sAppName, sData);
                                        break;
                                    }
                                case "cf_userfax":
                                    {
                                        sValue = User.gsGetUserFax(oClientInfo, oClientInfo.sAppName, sData);
                                        break;
                                    }
                                case "cf_usertelephone":
                                    {
                                        sValue = User.gsGetUserTelephone(oClientInfo, oClientInfo.sAppName, sData);
                                        break;
                                    }
                                case "cf_usertitle":
                                    {
                                        // sData is used as the user's initials to look up the
                                        // address title in tsUsers, quoted through gs2Sql.
                                        sValue = DataMethods.gsGetDBValue(oClientInfo, "UserAddrTitle", "tsUsers", "UserInitials=" + sData.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                                        break;
                                    }

                            }

                            oDynParam.set_Prop("Value", sValue);
                            // Only this branch sets UseValue; the other branches set Value alone.
                            oDynParam.set_Prop("UseValue", true);

                        }

                        break;
                    }
            }
        }
    }
}
