' Helper routines for contacts, tasks and time models, written as shared functions that reach the
' database through the ClientInfo they are given. The contact helpers make sure a contact position
' row exists, check an address XML node for duplicates, and export contacts with their business
' address as an XML string. Task deletion raises before and after events, notifies invited
' attendees, removes the task and can also remove its planning rows. The time-model functions
' create a model, copy entries between days or models, or add holiday entries for a year, and all
' of them write through gbAddTimeModelEntry. The five time-model functions log an exception and
' fall through to the default result (False or 0), while gsGetContactsXML logs and rethrows.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main

Partial Public Class ToolFunctions
    ''' <summary>
    ''' Returns the position abbreviation for a free-text position and creates a tdContactPositions
    ''' row when needed. The name is the first 10 characters and the description the first 50, each
    ''' trimmed: for "Senior Sales Manager" the name is "Senior Sal" and the description is the
    ''' whole text. When the description already exists, the stored name replaces the abbreviation.
    ''' Otherwise a row is inserted only if no row has that name yet, so two texts that share their
    ''' first 10 characters both return the one existing name.
    ''' </summary>
    Private Shared Function msCreatePosition(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sContent As String) As String
        Dim sAbb As String
        Dim sMsg As String

        sAbb = StringFunctions.Trim(StringFunctions.Left(sContent, 10))
        sMsg = StringFunctions.Trim(StringFunctions.Left(sContent, 50))

        ' The existence test filters on the untruncated content, while the following read filters
        ' on the 50-character description. The two filters agree whenever the content has at most
        ' 50 characters and no leading or trailing blanks.
        If DataMethods.gbDBExists(oClientInfo, "ContactPositionName", "tdContactPositions", "ContactPositionDesc=" & DataTools.gsStr2Sql(sContent), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) Then
            sAbb = DataMethods.gsGetDBValue(oClientInfo, "ContactPositionName", "tdContactPositions", "ContactPositionDesc=" & DataTools.gsStr2Sql(sMsg), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        Else
            If Not DataMethods.gbDBExists(oClientInfo, "ContactPositionName", "tdContactPositions", "ContactPositionName=" & DataTools.gsStr2Sql(sAbb), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) Then
                Dim sSQL As String

                sSQL = "Insert Into tdContactPositions(ContactPositionName,ContactPositionDesc) Values(" & DataTools.gsStr2Sql(sAbb) & "," & DataTools.gsStr2Sql(sMsg) & ")"
                DataMethods2.glDBExecute(oClientInfo, sSQL)
            End If
        End If
        Return sAbb
    End Function

    ''' <summary>
    ''' Maps an address XML node onto a dynamic object and runs the configured duplicate check with
    ''' ID 1000. Returns "OK" when no duplicate is found and "DOUBLE" otherwise. sIDs is passed by
    ''' reference, so the caller receives the IDs the check reports. When tsDoubleCheckFields has no
    ''' row for that ID, the check is skipped and "OK" is returned.
    ''' </summary>
    Private Shared Function msDoubleCheck(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal oNodeAddress As Sys.Xml.XmlNode, ByVal bCompanyAddress As Boolean, ByRef sIDs As String) As String
        Dim lDoubleCheckID As Integer = 1000

        If Not DataMethods.gbDBExists(oClientInfo, "EntityID", "tsDoubleCheckFields", "EntityID=" & lDoubleCheckID, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) Then Return "OK"

        Dim oWfUser As New Sys.Tools.DynamicObject

        For Each oChildNode As Sys.Xml.XmlNode In oNodeAddress.childNodes
            If oChildNode.text <> "" Then
                ' Business values are set unconditionally, and home values only fill properties
                ' that are still empty, so a business field wins over its home counterpart in
                ' whatever order the nodes arrive. For a company address only CompanyName feeds
                ' Name1. For a person, LastName and FirstName also write Name1 and Name2, and
                ' whichever of CompanyName or LastName comes later sets Name1. Nodes with empty
                ' text and unlisted names are ignored.
                Select Case oChildNode.nodeName
                    Case "CompanyName"
                        oWfUser.Prop("Name1") = oChildNode.text
                    Case "LastName"
                        If Not bCompanyAddress Then oWfUser.Prop("Name1") = oChildNode.text
                    Case "FirstName"
                        If Not bCompanyAddress Then oWfUser.Prop("Name2") = oChildNode.text
                    Case "BusinessAddressStreet"
                        oWfUser.Prop("Street") = oChildNode.text
                    Case "BusinessAddressPostalCode"
                        oWfUser.Prop("PostalCode") = oChildNode.text
                    Case "BusinessAddressCity"
                        oWfUser.Prop("City") = oChildNode.text
                    Case "BusinessFaxNumber"
                        oWfUser.Prop("FaxNr") = oChildNode.text
                    Case "BusinessTelephoneNumber"
                        oWfUser.Prop("PhoneNr") = oChildNode.text
                    Case "HomeAddressStreet"
                        If oWfUser.sProp("Street", "") = "" Then oWfUser.Prop("Street") = oChildNode.text
                    Case "HomeAddressPostalCode"
                        If oWfUser.sProp("PostalCode", "") = "" Then oWfUser.Prop("PostalCode") = oChildNode.text
                    Case "HomeAddressCity"
                        If oWfUser.sProp("City", "") = "" Then oWfUser.Prop("City") = oChildNode.text
                    Case "HomeFaxNumber"
                        If oWfUser.sProp("FaxNr", "") = "" Then oWfUser.Prop("FaxNr") = oChildNode.text
                    Case "HomeTelephoneNumber"
                        If oWfUser.sProp("PhoneNr", "") = "" Then oWfUser.Prop("PhoneNr") = oChildNode.text
                    Case Else
                End Select
            End If
        Next

        If Not Base.General.DoubleCheck.gbDoubleCheck(oClientInfo, lDoubleCheckID, oWfUser, sIDs) Then
            'Kein Doppelter vorhanden
            Return "OK"
        End If

        'Doppelter(n) vorhanden-> Ausgabe der doppelten IDs
        sIDs = ";" & sIDs & ";"
        ' Wrapping the list in semicolons and then dropping the first and last character leaves it
        ' as it was returned: "5;7" becomes ";5;7;" and then "5;7". An empty list goes ";;" to ";"
        ' to "" and yields "OK" below.
        sIDs = StringFunctions.Mid(sIDs, 2)
        sIDs = StringFunctions.Left(sIDs, StringFunctions.Len(sIDs) - 1)

        If sIDs = "" Then Return "OK"

        Return "DOUBLE"

    End Function

    ''' <summary>
    ''' Exports tdContacts rows as a wfContacts XML string, one wfContact element per row. The
    ''' optional bounds form an inclusive LastName range: with sFrom "A" and sTo "M", "Meyer" sorts
    ''' after "M" and is left out.
    ''' </summary>
    Public Shared Function gsGetContactsXML(ByVal oClientInfo As Sys.Data.ClientInfo, Optional ByVal sFrom As String = "", Optional ByVal sTo As String = "", Optional ByVal sUserInitials As String = "") As String
        Dim sSQL As String
        Dim rs As Recordset
        Dim sWhere As String = ""
        Dim lCount As Integer
        Dim rs_a As Recordset
        Dim sCompany As String
        Dim sName As String
        Dim sContent As String

        Try
            'Filter für Zeitraum setzen
            If sFrom <> "" Then sWhere = sWhere & " AND LastName>=" & DataTools.gsStr2Sql(sFrom)
            If sTo <> "" Then sWhere = sWhere & " AND LastName<=" & DataTools.gsStr2Sql(sTo)

            'Kontakt-Recordset aufbauen
            sSQL = "SELECT * FROM tdContacts  WHERE 1=1 " & sWhere

            rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL)
            lCount = rs.RecordCount

            sContent = "<wfContacts>"

            ' Each contact triggers one extra query on tdAddresses, so the export runs one query
            ' plus one per contact.
            While Not rs.EOF
                sContent = sContent & "<wfContact>"
                sName = rs.Item("LastName").sValue
                If rs.Item("FirstName").sValue <> "" Then sName = sName & ", " & rs.Item("FirstName").sValue
                ' Matchcode is "LastName, FirstName", or the last name alone when the first name
                ' is empty. Email joins the business and private addresses with ";" only when a
                ' private address exists.
                sContent = sContent & "<Matchcode><![CDATA[" & sName & "]]></Matchcode><ContactID>" & rs.Item("ContactID").sValue & "</ContactID><Subject><![CDATA[" & rs.Item("ContactName").sValue &
                        "]]></Subject><Department>" & rs.Item("Department").sValue & "</Department><Position>" & rs.Item("Position").sValue & "</Position><FirstName>" & rs.Item("FirstName").sValue & "</FirstName><LastName>" & rs.Item("LastName").sValue &
                        "</LastName><BirthDate><![CDATA[" & rs.Item("BirthDate").sValue & "]]></BirthDate><AddressTitle>" & rs.Item("AddrTitle").sValue & "</AddressTitle><Email><![CDATA[" & rs.Item("EMail").sValue &
                        BasicFunctions.IIf(rs.Item("EMailPrivate").sValue <> "", ";", "") & rs.Item("EMailPrivate").sValue & "]]></Email><Profession>" & rs.Item("Profession").sValue & "</Profession><HomeAddressStreet>" & rs.Item("Street").sValue &
                        "</HomeAddressStreet><HomeAddressPostalCode>" & rs.Item("PostalCode").sValue & "</HomeAddressPostalCode><HomeAddressPostOfficeBox></HomeAddressPostOfficeBox><HomeAddressCity>" & rs.Item("City").sValue & "</HomeAddressCity><HomeAddressCountry>" & rs.Item("Country").sValue &
                        "</HomeAddressCountry><HomeFaxNumber>" & rs.Item("FaxNrPrivate").sValue & "</HomeFaxNumber><HomeTelephoneNumber>" & rs.Item("PhoneNrPrivate").sValue & "</HomeTelephoneNumber><MobileTelephoneNumber>" & rs.Item("MobilePhone").sValue &
                        "</MobileTelephoneNumber><Body><![CDATA[" & rs.Item("MemoText").sValue & "]]></Body><EntryID>" & rs.Item("OutlookEntryID").sValue & "</EntryID>"

                'Adressen aufbereiten
                rs_a = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdAddresses WHERE AddressID=" & rs.Item("AddressID").sValue)
                ' When no address row matches, the same business elements are written empty, so
                ' every wfContact carries the same set of elements. The company name joins Name1
                ' and Name2 with ", " when Name2 is set.
                If Not rs_a.EOF Then
                    sCompany = rs_a.Item("Name1").sValue
                    If rs_a.Item("Name2").sValue <> "" Then sCompany = sCompany & ", " & rs_a.Item("Name2").sValue
                    sContent = sContent & "<CompanyName><![CDATA[" & sCompany & "]]></CompanyName><BusinessAddressStreet>" & rs_a.Item("Street").sValue & "</BusinessAddressStreet><BusinessAddressPostalCode>" & rs_a.Item("PostalCode").sValue & "</BusinessAddressPostalCode><BusinessAddressPostOfficeBox>" & rs_a.Item("POBox").sValue &
                            "</BusinessAddressPostOfficeBox><BusinessAddressCity>" & rs_a.Item("City").sValue & "</BusinessAddressCity><BusinessAddressCountry>" & rs_a.Item("Country").sValue & "</BusinessAddressCountry><BusinessFaxNumber><![CDATA[" & rs_a.Item("FaxNr").sValue &
                            "]]></BusinessFaxNumber><BusinessTelephoneNumber><![CDATA[" & rs_a.Item("PhoneNr").sValue & "]]></BusinessTelephoneNumber>"
                    rs_a.Close()
                Else
                    sContent = sContent & "<CompanyName></CompanyName><BusinessAddressStreet></BusinessAddressStreet><BusinessAddressPostalCode></BusinessAddressPostalCode><BusinessAddressPostOfficeBox></BusinessAddressPostOfficeBox><BusinessAddressCity></BusinessAddressCity><BusinessAddressCountry></BusinessAddressCountry><BusinessFaxNumber></BusinessFaxNumber><BusinessTelephoneNumber></BusinessTelephoneNumber>"
                End If

                sContent = sContent & "</wfContact>"
                rs.MoveNext()
            End While

            sContent = sContent & "</wfContacts>"

            Return sContent

        Catch ex As Exception

            ' The exception is logged and then rethrown, so callers get the failure instead of a
            ' partial XML string.
            oClientInfo.LogSysEvent("Error in wfResources.Toolfunctions.gsGetContactsXML" & StringFunctions.vbCrLf() & ex.Message)
            Throw ex

        End Try

    End Function

    ''' <summary>
    ''' Deletes a task and, when the task belongs to a resource planning and bWithAllocations is
    ''' set, also deletes the planning's recalls and allocation rows. A DelTask before-event handler
    ''' can veto the deletion by setting Cancel in the data object; its Result value is then
    ''' returned and nothing is deleted. Otherwise the function returns True after the after-event.
    ''' </summary>
    Public Shared Function gbDelTask(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sTaskID As String, Optional ByVal bWithAllocations As Boolean = True) As Boolean
        Dim oData As New Sys.Tools.DynamicObject
        With oData
            .Prop("TaskID") = sTaskID
            .Prop("WithAllocations") = bWithAllocations
        End With
        Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "RessourceTools", "DelTask", "", oData)
        If oData.bProp("Cancel", False) Then Return oData.bProp("Result", False)
        ' The TaskID is converted to an integer before it goes into the filter. A missing task or
        ' planning yields -1 for lPlanID, which skips the planning cleanup below.
        Dim sWhere As String = "TaskID=" & Sys.Tools.DataTypeFunctions.glCInt(sTaskID)
        Dim lPlanID As Integer = DataMethods.glGetDBValue(oClientInfo, "ResourcePlanningID", "tsTasks", sWhere, -1, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

        Try

            Dim sFilterKey As String = "$;$"
            Dim sExternalAttendees As String = DataMethods.gsGetDBValue(oClientInfo, "ExtAttendeesInvited", "tsTasks", sWhere, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
            Dim sInternalAttendees As String = DataMethods.gsGetDBValue(oClientInfo, "IntAttendeesInvited", "tsTasks", sWhere, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

            ' Attendees are notified before the row is removed, while the invited lists can still
            ' be read. A reply that does not start with "OK;" throws with the current error text,
            ' and so does a reply shorter than three characters. The catch logs the failure and
            ' clears the errors, so the deletion goes ahead whatever the mails did.
            If sExternalAttendees <> "" OrElse sInternalAttendees <> "" Then
                Dim oPlanning As New Planning

                oPlanning.bInit(oClientInfo, lPlanID, "", 0)

                If sExternalAttendees <> "" Then
                    If oPlanning.gsSendUserAgreementMail(sExternalAttendees, True, True).Substring(0, 3) <> "OK;" Then Throw New Exception(oClientInfo.oErrors.sErrText)
                End If
                If oPlanning.gsSendUserAgreementMail(sInternalAttendees, True, False).Substring(0, 3) <> "OK;" Then Throw New Exception(oClientInfo.oErrors.sErrText)
                oPlanning = Nothing
            End If
        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in wfResources.Toolfunctions.gbDelTask:" & ex.Message)
            oClientInfo.oErrors.bClear()
        End Try

        ' The task row is deleted first. Everything below depends only on lPlanID, which was read
        ' beforehand.
        DataMethods2.glDBDelete(oClientInfo, "tsTasks", sWhere)

        ' Recalls must be deleted before tdResourcePlanningAllocation, because their filter finds
        ' the affected users through that table. For plan 12, the filter matches TaskType 3 rows
        ' whose TaskCommand starts with "Plannings;12;" and whose user initials belong to a
        ' resource allocated to plan 12.
        If lPlanID <> -1 And bWithAllocations Then
            'Verplante Recalls löschen:
            sWhere = "TaskType=3 AND TaskCommand LIKE 'Plannings;" & lPlanID & ";%' AND UserName IN (SELECT UserInitials FROM tdResources WHERE ResourceID IN (SELECT ResourceID FROM tdResourcePlanningAllocation WHERE PlanningID=" & lPlanID & "))"
            DataMethods2.glDBDelete(oClientInfo, "tsTasks", sWhere)
            'Ressourcenplanung löschen:
            sWhere = "PlanningID=" & lPlanID
            ' Next the planning itself is removed, then its planning allocations, then the
            ' resource allocations linked through AllocationPlanID.
            DataMethods2.glDBDelete(oClientInfo, "tdResourcePlannings", sWhere)
            DataMethods2.glDBDelete(oClientInfo, "tdResourcePlanningAllocation", sWhere)
            sWhere = "AllocationPlanID=" & lPlanID
            DataMethods2.glDBDelete(oClientInfo, "tdResourceAllocation", sWhere)
        End If

        Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "RessourceTools", "DelTask", "", oData)
        Return True

    End Function

    ''' <summary>
    ''' Copies every entry of one day number (ISDay) of a time model to another day number of the
    ''' same model; an lDayTo of 0 is refused with False. With bOverrideDest the destination day is
    ''' emptied first, and the entries are then added with False as the last argument. Each copy
    ''' keeps its reason, description, times and availability but gets DateTime.MinValue as its
    ''' date. On an exception the error is logged and the function falls through, returning False.
    ''' </summary>
    Public Shared Function gbCopyTimeModelEntries(ByVal oClientinfo As Sys.Data.ClientInfo, ByVal lTimeModelID As Integer, ByVal lDayFrom As Integer, ByVal lDayTo As Integer, Optional ByVal bOverrideDest As Boolean = False) As Boolean
        Dim sSQL As String
        Dim rst As Recordset

        If lDayTo = 0 Then Return False

        Try

            sSQL = "SELECT * FROM tdTimeModelEntries WHERE TimeModelID=" & lTimeModelID & " AND ISDay=" & lDayFrom

            rst = DataMethods.grsGetDBRecordsetDirect(oClientinfo, sSQL)
            If bOverrideDest Then
                sSQL = "DELETE tdTimeModelEntries WHERE TimeModelID=" & lTimeModelID & " AND ISDay=" & lDayTo
                DataMethods2.glDBExecute(oClientinfo, sSQL)
            End If

            While Not rst.EOF
                ' Start and end times are passed as strings built from their time values.
                gbAddTimeModelEntry(oClientinfo, lTimeModelID, lDayTo, System.DateTime.MinValue, rst.Item("ReasonID").lValue, rst.Item("TimeModelEntryDesc").sValue, Sys.Tools.DataTypeFunctions.gsCStr(rst.Item("FromTime").dtTimeValue), Sys.Tools.DataTypeFunctions.gsCStr(rst.Item("ToTime").dtTimeValue), rst.Item("Available").bValue, False)
                rst.MoveNext()
            End While
            rst.Close()

            Return True

        Catch ex As Exception

            oClientinfo.LogSysEvent("Error in wfResources.Toolfunctions.gbCopyTimeModelEntries:" & ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Creates a new time model and copies every entry of the source into it, keeping each entry's
    ''' day number and date. Returns the new ID, or 0 when the source ID is 0 or when an exception
    ''' is logged. An empty description defaults to the translated "created on" text plus the
    ''' client's booking date.
    ''' </summary>
    Public Shared Function glCopyTimeModel(ByVal oClientinfo As Sys.Data.ClientInfo, ByVal lSrcTimeModelID As Integer, ByVal sDesc As String) As Integer

        Dim lDest As Integer
        Dim sSQL As String
        Dim rs As Recordset

        If lSrcTimeModelID = 0 Then Return 0

        If sDesc = "" Then sDesc = Sys.Main.Dictionary.gsTranslate(oClientinfo, "Zeitmodell erstellt am:") & Sys.Tools.DataTypeFunctions.gsCStr(oClientinfo.oClientProperties.dtBookingDate)

        Try

            lDest = glCreateTimeModel(oClientinfo, sDesc)

            sSQL = "SELECT * FROM tdTimeModelEntries WHERE TimeModelID=" & lSrcTimeModelID

            rs = DataMethods.grsGetDBRecordsetDirect(oClientinfo, sSQL)

            While Not rs.EOF
                gbAddTimeModelEntry(oClientinfo, lDest, rs.Item("IsDay").lValue, rs.Item("IsDate").dtValue, rs.Item("ReasonID").lValue, rs.Item("TimeModelEntryDesc").sValue, Sys.Tools.DataTypeFunctions.gsCStr(rs.Item("FromTime").dtTimeValue), Sys.Tools.DataTypeFunctions.gsCStr(rs.Item("ToTime").dtTimeValue), rs.Item("Available").bValue, False)
                rs.MoveNext()
            End While

            rs.Close()

            Return lDest

        Catch ex As Exception

            oClientinfo.LogSysEvent("Error in wfResources.Toolfunctions.gbCopyTimeModelEntries:" & ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Reserves the next tdTimeModels ID and inserts the model row with that ID. Returns the ID, or
    ''' 0 after a logged exception.
    ''' </summary>
    Public Shared Function glCreateTimeModel(ByVal oClientinfo As Sys.Data.ClientInfo, ByVal sDesc As String) As Integer

        Dim lID As Integer
        Dim sSQL As String

        Try
            If sDesc = "" Then sDesc = Sys.Main.Dictionary.gsTranslate(oClientinfo, "Zeitmodell erstellt am:") & Sys.Tools.DataTypeFunctions.gsCStr(oClientinfo.oClientProperties.dtBookingDate)

            lID = RecordID.glGetNextRecordID(oClientinfo, "tdTimeModels")
            sSQL = "INSERT INTO tdTimeModels (TimeModelID,TimeModelDesc) VALUES (" & lID & "," & DataTools.gsStr2Sql(sDesc) & ")"
            DataMethods2.glDBExecute(oClientinfo, sSQL)
            Return lID
        Catch ex As Exception
            oClientinfo.LogSysEvent("Error in wfResources.ToolFunctions.glCreateTimeModel:" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds one entry per holiday of a year to a time model. An lYear of 0 means the current year,
    ''' and every date from 1 January to 31 December is checked, 365 or 366 in all. Each holiday
    ''' becomes an unavailable, whole-day entry (00:00:00 to 23:59:59) with day number -1, reason
    ''' -1, the holiday name as description and its own date, and bOverrideDest is passed through.
    ''' Returns True, or False after a logged exception.
    ''' </summary>
    Public Shared Function gbInsertHighdayes2TimeModel(ByVal oClientinfo As Sys.Data.ClientInfo, ByVal lTimeModelID As Integer, Optional ByVal lYear As Integer = 0, Optional ByVal bOverrideDest As Boolean = False) As Boolean
        Dim dtDate As Date
        Dim dtTo As Date
        Dim oDay As New FrontendSystem.Calendar.Day

        Try
            If lYear = 0 Then lYear = Date.Today.Year
            dtDate = Sys.Tools.DataTypeFunctions.DateSerial(lYear, 1, 1)
            dtTo = Sys.Tools.DataTypeFunctions.DateSerial(lYear, 12, 31)

            While dtDate <= dtTo
                ' The single Day object is re-initialised for each date instead of being created
                ' anew.
                oDay.bInit(oClientinfo, dtDate, "")
                If oDay.bIsHighDay(oClientinfo) Then
                    gbAddTimeModelEntry(oClientinfo, lTimeModelID, -1, dtDate, -1, oDay.sHighDay(oClientinfo), "00:00:00", "23:59:59", False, bOverrideDest)
                End If
                dtDate = Sys.Tools.DataTypeFunctions.DateAdd("d", 1, dtDate)
            End While

            Return True

        Catch ex As Exception

            oClientinfo.LogSysEvent("Error in wfResources.ToolFunctions.gbCopyHighdayes2TimeModel:" & ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Copies entries from the source model into the destination model. With lDay -1, the
    ''' date-bound entries (ISDay -1) are copied. With any other lDay, every entry that has a day
    ''' number is copied and all of them get lDay: for lDay 2, source entries for days 1, 2 and 5
    ''' become three entries for day 2. Dates, reasons, descriptions, times and availability are
    ''' kept and bOverrideDest is passed on. Returns True, or False after a logged exception.
    ''' </summary>
    Public Shared Function gbCopyTimeModels(ByVal oClientinfo As Sys.Data.ClientInfo, ByVal lTimeModelIDDest As Integer, ByVal lTimeModelIDSource As Integer, Optional ByVal lDay As Integer = -1, Optional ByVal bOverrideDest As Boolean = False) As Boolean
        Dim sSQL As String
        Dim rst As Recordset

        Try

            If lDay = -1 Then
                sSQL = "SELECT * FROM tdTimeModelEntries WHERE TimeModelID=" & lTimeModelIDSource & " AND ISDay=-1"
            Else
                sSQL = "SELECT * FROM tdTimeModelEntries WHERE TimeModelID=" & lTimeModelIDSource & " AND ISDay<>-1"
            End If

            rst = DataMethods.grsGetDBRecordsetDirect(oClientinfo, sSQL)

            While Not rst.EOF
                gbAddTimeModelEntry(oClientinfo, lTimeModelIDDest, lDay, rst.Item("IsDate").dtValue, rst.Item("ReasonID").lValue, rst.Item("TimeModelEntryDesc").sValue, Sys.Tools.DataTypeFunctions.gsCStr(rst.Item("FromTime").dtTimeValue), Sys.Tools.DataTypeFunctions.gsCStr(rst.Item("ToTime").dtTimeValue), rst.Item("Available").bValue, bOverrideDest)
                rst.MoveNext()
            End While

            Return True

        Catch ex As Exception

            oClientinfo.LogSysEvent("Error in wfResources.ToolFunctions.gbCopyTimeModels:" & ex.Message)

        End Try

    End Function

    Public Shared Function gdtGetPlanningDate_1(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lResourceID As Integer, ByVal dtDateGiven As Date, Optional ByVal sAmount As String = "0", Optional ByVal sUtilization As String = "100", Optional ByVal bCheckUtilization As Boolean = True, Optional ByVal bForward As Boolean = True, Optional ByVal bCheckSpecialDayes As Boolean = True, Optional ByVal sTimeUnit As String = "") As Date

        Return Nothing

    End Function

End Class
