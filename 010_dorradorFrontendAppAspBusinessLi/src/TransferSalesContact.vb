' Imports a sales contact, sent as XML in an event parameter, into the local CRM tables. OnBefore
' checks that the XML parses and passes it to mbSaveData. mbSaveData maps the sender's address to
' a local one, refuses a contact already transferred, inserts the tdSalesContacts row and writes a
' line to the lead's LeadTransferProtocoll. Along the way mlSaveContactsData may create the
' contact person and apply group, title, position, department and profession through the
' mbCheckContact* helpers, and type, topic and result are matched by description after the insert.
' The outcome goes back only through sMsg, which is "OK" on success.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Email

''' <summary>
''' Event handler for ISysEvents2 that keeps no fields, so every call works only from its arguments;
''' data passes between the private functions as the XML text and resolved IDs.
''' </summary>
Public Class TransferSalesContact
    Implements ISysEvents2


    ''' <summary>
    ''' Does nothing; the transfer is finished once OnBefore returns.
    ''' </summary>
    Public Sub OnAfter(oClientInfo As ClientInfo, sPublisher As String, sEventName As String, sParams As String, _
                       oParam As Object, ByRef bError As Boolean, ByRef sMsg As String) _
           Implements ISysEvents2.OnAfter

    End Sub

    ''' <summary>
    ''' Expects oParam to be a DynamicObject with the XML in "Params" and the sender's partner
    ''' number in "CallerNumber"; a missing property gives an empty string. bCancel is never set
    ''' here, so the caller learns the outcome only from sMsg: "OK", a translated error text, or
    ''' whatever sMsg held when an exception was caught and logged.
    ''' </summary>
    Public Sub OnBefore(oClientInfo As ClientInfo, sPublisher As String, sEventName As String, sParams As String, _
                        oParam As Object, ByRef bCancel As Boolean, ByRef sMsg As String) _
            Implements ISysEvents2.OnBefore

        ' This assignment and the property reads below run before the Try, so a parameter that is
        ' Nothing or not a DynamicObject throws straight to the caller.
        Dim oData As DynamicObject = oParam
        Dim oXML As XmlDocument
        Dim sAdminUser As String
        Dim sCallerNumber As String
        Dim sParameters As String = oData.sProp("Params", "")
        sCallerNumber = oData.sProp("CallerNumber", "")

        Try

            ' Parsed here only to validate. mbSaveData parses the same text again into its own
            ' document, and on failure the raw parameter text is appended to the logged message.
            oXML = New XmlDocument
            If oXML.loadXML(sParameters) = False Then
                sMsg = gsTranslate(oClientInfo, "Error - Fehler bei der Parameterübergabe ") & sParameters
                oClientInfo.LogSysEvent(sMsg)
                Exit Sub
            End If
            sAdminUser = DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tsSecBaseData", "PropertyName='AdminUser'", "")
            If sAdminUser = "" Then sAdminUser = "Shop"

            ' mbSaveData leaves its reason in sMsg, which gets this prefix; a repeat transfer also
            ' returns False, so that notice arrives with the same prefix.
            If Not mbSaveData(oClientInfo, sParameters, sCallerNumber, sMsg) Then
                sMsg = gsTranslate(oClientInfo, "Fehler beim Speichern des Kontaktes: ") & sMsg
                Exit Sub
            End If
            sMsg = "OK"

        Catch ex As Exception
            ' Exceptions from the lookups, SQL calls and XML reads in the functions below land
            ' here. They are logged and not rethrown, and rows already written before the
            ' exception stay in place, since this code opens no transaction.
            oClientInfo.LogSysEvent("Fehler bei mbSaveData: Err:" & ex.Message)
        End Try

    End Sub


''' <summary>
''' Returns True only after the sales contact row is inserted and sMsg is "OK". It returns False
''' with a message for unparsable XML, an insert-expression failure or a repeat transfer. It also
''' returns False, with sMsg not set by this function, when the template yields an empty field list.
''' </summary>
Private Function mbSaveData(ByVal oClientInfo As ClientInfo, ByVal sXML As String, ByVal sCallerNumber As String, ByRef sMsg As String) As Boolean
    Dim sSqlFeldliste As String
    Dim oXML As XmlDocument
    Dim sSqlWerte As String
    Dim oDocNodeContactData As XmlNode
    Dim oDocNodeContactType As XmlNode, oDocNodeContactTopic As XmlNode, oDocNodeContactResult As XmlNode
    Dim dContactDate As Date, dLastContactDate As Date, dNow As Date
    Dim lContactID As Integer
    Dim lAddressERPID As Integer
    Dim lContactType As Integer
    Dim lContactTopic As Integer
    Dim lContactResult As Integer
    Dim lContactPartner As Integer
    Dim lNextContactID As Integer
    Dim hlExternCallerPartner As Integer
    Dim lExternAddressERPID As Integer
    Dim lNewContactPartnerID As Integer
    Dim sNewProtocollEntry As String
    Dim ActLeadRecord As String
    Dim sBemerkung As String
    Dim lIAddressID As Integer
    Dim lCheckContactID As Integer
    Dim sUpdateExpression As String
    Dim sAdminUser As String
    Dim sSql As String

    sSqlFeldliste = ""
    sSqlWerte = ""
    oXML = New XmlDocument

    If oXML.loadXML(sXML) = False Then
        sMsg = gsTranslate(oClientInfo, "Error - Fehler bei der Parameterübergabe ") & sXML
        oClientInfo.LogSysEvent(sMsg)
        mbSaveData = False
        Exit Function
    End If

    ' Local partner whose PartnerNumber equals the caller number, or 0 when none matches. A
    ' nonzero value selects the branch below and also takes part in the business-link lookup.
    hlExternCallerPartner = DataMethods.glGetDBValue(oClientInfo, "PartnerID", "tdPartners", "PartnerNumber=" & DataTools.gsStr2Sql(sCallerNumber))

    ' The paths start with //, so they search the whole document whatever its root is. If the
    ' contact RECORD is missing, the node stays Nothing and every read under Resume Next below is
    ' skipped, leaving all IDs at 0.
    oDocNodeContactData = oXML.documentElement.selectSingleNode("//DlgParams/RecordSalesContact/RECORD")

    ' These three records may be absent. The type, topic and result helpers return without changes
    ' when given Nothing.
    oDocNodeContactType = oXML.documentElement.selectSingleNode("//DlgParams/RecordSalesContactType/RECORD")
    oDocNodeContactTopic = oXML.documentElement.selectSingleNode("//DlgParams/RecordSalesContactTopic/RECORD")
    oDocNodeContactResult = oXML.documentElement.selectSingleNode("//DlgParams/RecordSalesContactResult/RECORD")

    'ContactDaten auslesen
    On Error Resume Next
    ' On Error Resume Next is in force while the contact data is read, so a missing element or
    ' text that does not convert is skipped and leaves the variable at 0, empty or the default
    ' date. Later failing calls in this function are thrown to OnBefore.
    lContactID = oDocNodeContactData.selectSingleNode("ContactID").text
    ' Two sender IDs are kept. AddressID is matched against the local AddressERPID column, while
    ' AddressERPID is matched against the local AddressID when the caller is a known partner.
    lAddressERPID = oDocNodeContactData.selectSingleNode("AddressID").text
    lExternAddressERPID = oDocNodeContactData.selectSingleNode("AddressERPID").text
    lContactType = oDocNodeContactData.selectSingleNode("ContactType").text
    lContactTopic = oDocNodeContactData.selectSingleNode("ContactTopic").text
    lContactResult = oDocNodeContactData.selectSingleNode("ContactResult").text
    lContactPartner = oDocNodeContactData.selectSingleNode("ContactPartner").text
    ' If ContactDate is missing or does not convert, it stays at Date's default, the earliest
    ' possible date. It then goes into the INSERT and can never be later than a stored
    ' LastContactDate, so that update below does not fire.
    dContactDate = oDocNodeContactData.selectSingleNode("ContactDate").text
    sBemerkung = oDocNodeContactData.selectSingleNode("ContactDesc").text
    On Error GoTo 0

    ' With a known caller partner, the duplicate check on SalesContactERPID is skipped and
    ' lCheckContactID stays 0, so the function goes on to the insert. AddressERPID is taken as the
    ' local address only if a row with that AddressID exists.
    If hlExternCallerPartner <> 0 Then
        lIAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdAddresses", "AddressID=" & lExternAddressERPID)
    Else
        ' Otherwise the sender's ContactID is looked up as SalesContactERPID. A hit means the
        ' contact was stored before and makes the function return False further down.
        lCheckContactID = DataMethods.glGetDBValue(oClientInfo, "ContactID", "tdSalesContacts", "SalesContactERPID=" & lContactID)
        lIAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdAddresses", "AddressERPID=" & lAddressERPID)
    End If

    ' Fallback chain when no local address was found: first the business link for this external
    ' address and caller partner, then the raw AddressERPID, then the raw AddressID. Example: no
    ' matches, AddressERPID 0 and AddressID 57 give 57. If every step yields 0, the rows below are
    ' written and updated with AddressID 0.
    If lIAddressID = 0 Then
        lIAddressID = DataMethods.glGetDBValue(oClientInfo, "InternalAddressID", "tdLeadBusinessLinks", "ExternalAddressID=" & lAddressERPID & " AND InternalPartnerID=" & hlExternCallerPartner)
        If lIAddressID = 0 Then
            lIAddressID = lExternAddressERPID
            If lIAddressID = 0 Then
                lIAddressID = lAddressERPID
            End If
        End If
    End If

    If lCheckContactID = 0 Then

        ' Builds the column and value lists for template-defined fields from the contact RECORD.
        ' They are appended after the seven fixed columns of the INSERT below, so a template
        ' column that repeats one of those would make the statement fail.
        If Not TableDefFunctions.gbBuildInsertExpression(oClientInfo, oDocNodeContactData.xml, oClientInfo.sAppPath & "/ie50/crm/Partner/leads/leadmain/TemplateSalesContact.xml", sSqlFeldliste, sSqlWerte, sMsg) Then

            sMsg = gsTranslate(oClientInfo, "Fehler bei Generierung INSERT:") & sMsg
            oClientInfo.oErrors.bAdd(0, sMsg, "")
            mbSaveData = False
            Exit Function
        End If

        ' An empty field list skips everything below. Nothing is written, and the function returns
        ' its default False.
        If sSqlFeldliste <> "" Then
            ' Fetched before any write because this ID goes into the INSERT. It is then the key
            ' for the type, topic and result updates and for the session cache task.
            lNextContactID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesContacts")

            dNow = Date.Now

            ' Starts this transfer's protocol line, and the whole text, including the time, date
            ' and description, passes through gsTranslate. Entries from the contact-person helpers
            ' are appended after it, and SetTransferProtocollEnd closes it with CR LF. Example: a
            ' contact group unknown locally adds "Kontaktgruppe:name , desc| " to the same line
            ' before the line break.
            sNewProtocollEntry = gsTranslate(oClientInfo, "KontaktTransfer am " & dNow & " (" & CStr(dContactDate) & "-" & sBemerkung & "): ")
            ActLeadRecord = DataMethods.gsGetDBValue(oClientInfo, "LeadTransferProtocoll", "tdLeads", "AddressID=" & lIAddressID)
            ' Read, append, write: the existing protocol text stays in front of the new entry.
            sUpdateExpression = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(ActLeadRecord & sNewProtocollEntry)
            DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sUpdateExpression, "AddressID=" & lIAddressID)

            ' A contact person is resolved only when the sender names one; otherwise 0 is stored
            ' as ContactPartner. A local contact at this address that already carries the sender's
            ' ID is reused. If there is none, mlSaveContactsData may create one, but it can still
            ' return 0.
            If lContactPartner <> 0 Then
                lNewContactPartnerID = DataMethods.glGetDBValue(oClientInfo, "ContactID", "tdContacts", "AddressID=" & lIAddressID & " AND ContactERPID=" & lContactPartner)
                If lNewContactPartnerID = 0 Then
                    lNewContactPartnerID = mlSaveContactsData(oClientInfo, sXML, lIAddressID)
                End If
            End If

            ' UserName for the new row comes from the AdminUser property in tsSecBaseData, or
            ' "Shop" when that property is empty.
            sAdminUser = DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tsSecBaseData", "PropertyName='AdminUser'", "")
            If sAdminUser = "" Then sAdminUser = "Shop"

            ' The fixed columns come first, in the same order as the values on the next lines.
            ' sSqlFeldliste and sSqlWerte close both lists, so their orders must match each other.
            sSql = "INSERT INTO tdSalesContacts(ContactID,AddressID,ContactDate,UserName,ContactPartner,SalesContactERPID,AddressERPID, "
            sSql = sSql & sSqlFeldliste & ")VALUES ("
            ' Dates and strings go through the DataTools SQL helpers. The IDs are Integers and are
            ' concatenated directly.
            sSql = sSql & lNextContactID & "," & lIAddressID & "," & DataTools.gsDate2Sql(dContactDate) & "," & DataTools.gsStr2Sql(sAdminUser)
            sSql = sSql & "," & lNewContactPartnerID & "," & lContactID & "," & lAddressERPID & "," & sSqlWerte & ")"

            DataMethods2.glDBExecute(oClientInfo, sSql)
            ' Must come after every protocol append for this contact, including those made inside
            ' mlSaveContactsData above, because it ends the line with CR LF.
            SetTransferProtocollEnd(oClientInfo, lIAddressID)
            'Kontaktstatistik('LastContactDate') aktualisieren
            dLastContactDate = DataMethods.gdtGetDBValue(oClientInfo, "LastContactDate", "tdLeads", "AddressID=" & lIAddressID)
            ' Only ever moves LastContactDate forward. Example: if the stored date is a week ago
            ' and the contact is from yesterday, the date is updated. If the contact is from a
            ' month ago, the stored date stays.
            If dLastContactDate < dContactDate Then
                sUpdateExpression = "LastContactDate=" & DataTools.gsDate2Sql(dContactDate)
                DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sUpdateExpression, "AddressID=" & lIAddressID)
            End If

            ' The numeric type, topic and result in the contact record act only as flags here. The
            ' value finally stored is the local ID that is found or created by matching the
            ' description in the separate lookup records. These calls must follow the INSERT
            ' because they update the new row.
            If lContactType <> 0 Then
                mbCheckContactType(oClientInfo, lNextContactID, oDocNodeContactType)
            End If

            If lContactTopic <> 0 Then
                mbCheckContactTopic(oClientInfo, lNextContactID, oDocNodeContactTopic)
            End If

            If lContactResult <> 0 Then
                mbCheckContactResult(oClientInfo, lNextContactID, oDocNodeContactResult)
            End If
            ' sAdminUser is reused here to hold the address Matchcode for the task description.
            sAdminUser = DataMethods.gsGetDBValue(oClientInfo, "Matchcode", "tdAddresses", "AddressID=" & lIAddressID)
            ' Puts a task under BusinessLink/Task in the session cache, naming the SalesContacts
            ' entity and the new record ID.
            oClientInfo.oSessionCache.gbSetValue("BusinessLink", "Task", "TaskDesc", gsTranslate(oClientInfo, "Neuer BusinessLink-Kontakt") & " " & sAdminUser)
            oClientInfo.oSessionCache.gbSetValue("BusinessLink", "Task", "EntityName", "SalesContacts")
            oClientInfo.oSessionCache.gbSetValue("BusinessLink", "Task", "RecordID", lNextContactID)

            sMsg = "OK"
            mbSaveData = True

        End If
    Else
        ' Reached only in the branch without a known caller partner, when SalesContactERPID
        ' already holds the sender's ContactID.
        sMsg = gsTranslate(oClientInfo, "Dieser Kontakt wurde bereits einmal übertragen!")
        mbSaveData = False
    End If


End Function

''' <summary>
''' Appends CR LF to the lead protocol for the address, closing the line begun in mbSaveData; an
''' empty protocol becomes CR LF alone. Always returns True.
''' </summary>
Private Function SetTransferProtocollEnd(ByVal oClientInfo As ClientInfo, ByVal lInternalAddressID As Integer) As Boolean
    Dim sProtocollVorher As String
    Dim sProtocoll As String
    Dim sUpdateExpression As String
    Dim sCRLF As String

    sProtocollVorher = DataMethods.gsGetDBValue(oClientInfo, "LeadTransferProtocoll", "tdLeads", "AddressID=" & lInternalAddressID)
    sCRLF = StringFunctions.vbCrLf()
    If sProtocollVorher <> "" Then
        sUpdateExpression = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(sProtocollVorher & sCRLF)
    Else
        sUpdateExpression = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(sCRLF)
    End If
    DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sUpdateExpression, "AddressID=" & lInternalAddressID)

    Return True

End Function

''' <summary>
''' Finds or creates the local contact person and returns its ContactID. It returns 0 when the XML
''' does not parse, when there is no partner RECORD, when the sender's ID already exists at the
''' address, when the insert expression fails, or when the template gives no fields. The XML is
''' parsed again from the text rather than shared with mbSaveData.
''' </summary>
Private Function mlSaveContactsData(ByVal oClientInfo As ClientInfo, ByVal sXML As String, ByVal lInternalAddressID As Integer) As Integer
    Dim sSqlFeldliste As String
    Dim sMsg As String = ""
    Dim oXML As XmlDocument
    Dim sSqlWerte As String
    Dim oDocNodeContacts As XmlNode, oDocNodeContactTitle As XmlNode, oDocNodeContactDepartment As XmlNode, oDocNodeContactGroup As XmlNode, oDocNodeContactPosition As XmlNode, oDocNodeContactProfessions As XmlNode
    Dim lContactID As Integer
    Dim sFirstName As String, sLastName As String, sContactGroup As String, sContactTitle As String, sPosition As String, sDepartment As String, sProfessions As String
    Dim lMainContact As Integer
    Dim sAddressNumber As String
    Dim hlContactNumber As String
    Dim lCountContacs As Integer
    Dim lExistContactID As Integer
    Dim lERPContactID As Integer
    Dim lNewContactID As Integer
    Dim lNewContactPartnerID As Integer
    Dim lMainContactsCount As Integer
    Dim sSql As String

    sSqlFeldliste = ""
    sSqlWerte = ""
    sAddressNumber = ""
    oXML = New XmlDocument

    ' On a parse failure the error is only logged, and the function returns 0.
    If oXML.loadXML(sXML) = False Then
        sMsg = gsTranslate(oClientInfo, "Error - Fehler bei der Parameterübergabe ") & sXML
        oClientInfo.LogSysEvent(sMsg)
    Else

        ' Only the first RECORD under RecordContactPartner is used.
        oDocNodeContacts = oXML.documentElement.selectSingleNode("//DlgParams/RecordSalesContactPartner/RecordContactPartner/RECORD")

        'Kontaktpartner
        If Not oDocNodeContacts Is Nothing Then

            oDocNodeContactGroup = oXML.documentElement.selectSingleNode("//DlgParams/RecordSalesContactPartner/RecordContactGroups/RECORD")
            oDocNodeContactTitle = oXML.documentElement.selectSingleNode("//DlgParams/RecordSalesContactPartner/RecordContactTitles/RECORD")
            oDocNodeContactPosition = oXML.documentElement.selectSingleNode("//DlgParams/RecordSalesContactPartner/RecordContactPositions/RECORD")
            oDocNodeContactDepartment = oXML.documentElement.selectSingleNode("//DlgParams/RecordSalesContactPartner/RecordContactDepartments/RECORD")
            oDocNodeContactProfessions = oXML.documentElement.selectSingleNode("//DlgParams/RecordSalesContactPartner/RecordContactProfessions/RECORD")

            'Kontaktpartnerdaten auslesen
            lContactID = oDocNodeContacts.selectSingleNode("ContactID").text
            ' No On Error Resume Next is active here. A missing child element, or a ContactID or
            ' MainContact that is not numeric, throws, and the exception reaches the Catch in
            ' OnBefore.
            sFirstName = oDocNodeContacts.selectSingleNode("FirstName").text
            sLastName = oDocNodeContacts.selectSingleNode("LastName").text
            sContactGroup = oDocNodeContacts.selectSingleNode("ContactGroup").text
            sContactTitle = oDocNodeContacts.selectSingleNode("ContactTitle").text
            sPosition = oDocNodeContacts.selectSingleNode("Position").text
            sDepartment = oDocNodeContacts.selectSingleNode("Department").text
            sProfessions = oDocNodeContacts.selectSingleNode("Profession").text
            lMainContact = oDocNodeContacts.selectSingleNode("MainContact").text

            ' This lookup is limited to the address. If a contact there already carries this
            ' ERP ID, no contact is created, no group or title is applied, and 0 is returned,
            ' so the sales contact is stored with ContactPartner 0.
            lERPContactID = DataMethods.glGetDBValue(oClientInfo, "ContactID", "tdContacts", "AddressID=" & lInternalAddressID & " AND ContactERPID=" & lContactID)
            If lERPContactID = 0 Then
                ' Name matching is tried only when a first name is given. An empty first name
                ' leaves lExistContactID at 0, so a new contact is created.
                If sFirstName <> "" Then
                    lExistContactID = DataMethods.glGetDBValue(oClientInfo, "ContactID", "tdContacts", "AddressID=" & lInternalAddressID & " AND FirstName=" & DataTools.gsStr2Sql(sFirstName) & " AND LastName=" & DataTools.gsStr2Sql(sLastName))
                End If
                If lExistContactID = 0 Then
                    lNewContactPartnerID = RecordID.glGetNextRecordID(oClientInfo, "tdContacts")
                    ' The contact number is the address number plus one more than the count of
                    ' contacts at that address. Example: AddressNumber "10045" with two contacts
                    ' gives "10045.3".
                    lCountContacs = DataMethods.glGetDBCount(oClientInfo, "tdContacts", "AddressID=" & lInternalAddressID, "ContactID") + 1
                    sAddressNumber = DataMethods.gsGetDBValue(oClientInfo, "AddressNumber", "tdAddresses", "AddressID=" & lInternalAddressID)
                    hlContactNumber = sAddressNumber & "." & CStr(lCountContacs)

                    If Not TableDefFunctions.gbBuildInsertExpression(oClientInfo, oDocNodeContacts.xml, oClientInfo.sAppPath & "/ie50/crm/Partner/leads/leadmain/TemplateContacts.xml", sSqlFeldliste, sSqlWerte, sMsg) Then
                        sMsg = gsTranslate(oClientInfo, "Fehler bei Generierung INSERT:") & sMsg
                        oClientInfo.oErrors.bAdd(0, sMsg, "")
                        ' lNewContactID is still 0 at this point.
                        Return lNewContactID
                    End If
                    If sSqlFeldliste <> "" Then
                        ' If the address already has a contact with MainContact=-1, the sender's
                        ' flag is cleared and the new contact is stored as not main.
                        lMainContactsCount = DataMethods.glGetDBCount(oClientInfo, "tdContacts", "AddressID=" & lInternalAddressID & " AND MainContact=-1", "*")
                        If lMainContactsCount <> 0 Then
                            lMainContact = 0
                        End If
                        sSql = "INSERT INTO tdContacts(ContactID,AddressID,ContactNumber,ContactERPID,MainContact," & sSqlFeldliste & ")VALUES (" & lNewContactPartnerID & "," & lInternalAddressID & "," & DataTools.gsStr2Sql(hlContactNumber) & "," & lContactID & "," & lMainContact & "," & sSqlWerte & ")"
                        DataMethods2.glDBExecute(oClientInfo, sSql)
                        lNewContactID = lNewContactPartnerID
                    End If
                Else
                    ' A contact matched by name is reused as it is. The sender's ERP ID is not
                    ' written to it; only the attributes below are applied.
                    lNewContactID = lExistContactID
                End If

                ' Each attribute is applied only when the contact record has a value. These calls
                ' also run with lNewContactID still 0 when the template yielded no fields.
                If sContactGroup <> "" Then
                    mbCheckContactGroup(oClientInfo, oDocNodeContactGroup, sContactGroup, lInternalAddressID, lNewContactID)
                End If
                If sContactTitle <> "" Then
                    mbCheckContactTitle(oClientInfo, oDocNodeContactTitle, sContactTitle, lInternalAddressID, lNewContactID)
                End If
                If sPosition <> "" Then
                    mbCheckContactPosition(oClientInfo, oDocNodeContactPosition, sPosition, lInternalAddressID, lNewContactID)
                End If
                If sDepartment <> "" Then
                    mbCheckContactDepartment(oClientInfo, oDocNodeContactDepartment, sDepartment, lInternalAddressID, lNewContactID)
                End If
                If sProfessions <> "" Then
                    mbCheckContactProfession(oClientInfo, oDocNodeContactProfessions, sProfessions, lInternalAddressID, lNewContactID)
                End If
            End If
        End If
    End If
    Return lNewContactID

End Function

''' <summary>
''' Pattern shared by the five attribute helpers. The value from the contact record is looked up in
''' the local list. If it is absent, "label:name , desc| " is appended to the lead protocol and the
''' contact is left unchanged. If it is present, the contact's column is set to the name from the
''' lookup record. The lookup node must not be Nothing, because its children are read without a
''' check. Returns True in every case that does not throw.
''' </summary>
Private Function mbCheckContactProfession(ByVal oClientInfo As ClientInfo, ByVal oNodeContactProfessions As XmlNode, ByVal sContactProfessions As String, ByVal lInternalAddressID As Integer, ByVal lInternalContactID As Integer) As Boolean
    Dim sContactProfessionName As String
    Dim sContactProfessionDesc As String
    Dim sBemerkung As String
    Dim ActLeadRecord As String
    Dim sUpdateExpression As String

    If sContactProfessions = "" Then
        mbCheckContactProfession = True
        Exit Function
    End If
    sContactProfessionName = oNodeContactProfessions.selectSingleNode("ContactProfessionName").text
    sContactProfessionDesc = oNodeContactProfessions.selectSingleNode("ContactProfessionDesc").text
    ' Nothing changes when the lookup record has no name. The existence check uses the contact
    ' record's value, while the update writes the lookup record's name, so the two sources decide
    ' different steps.
    If sContactProfessionName <> "" Then
        If Not DataMethods.gbDBExists(oClientInfo, "ContactProfessionName", " tdContactProfessions", "ContactProfessionName=" & DataTools.gsStr2Sql(sContactProfessions)) Then
            ActLeadRecord = DataMethods.gsGetDBValue(oClientInfo, "LeadTransferProtocoll", "tdLeads", "AddressID=" & lInternalAddressID)
            sBemerkung = gsTranslate(oClientInfo, "Akademischer Grad:") & sContactProfessionName & " , " & sContactProfessionDesc & "| "
            If ActLeadRecord <> "" Then
                sUpdateExpression = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(ActLeadRecord & sBemerkung)
            Else
                sUpdateExpression = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(sBemerkung)
            End If
            DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sUpdateExpression, "AddressID=" & lInternalAddressID)
        Else
            sUpdateExpression = "Profession=" & DataTools.gsStr2Sql(sContactProfessionName)
            DataMethods2.glDBUpdate(oClientInfo, "tdContacts", sUpdateExpression, "ContactID=" & lInternalContactID)
        End If
    End If
    Return True

End Function


''' <summary>
''' Department variant of the pattern: the protocol label is "Abteilung:" and the contact column is
''' Department.
''' </summary>
Private Function mbCheckContactDepartment(ByVal oClientInfo As ClientInfo, ByVal oNodeContactDepartment As XmlNode, ByVal sContactDepartment As String, ByVal lInternalAddressID As Integer, ByVal lInternalContactID As Integer) As Boolean
    Dim sContactDepartmentName As String
    Dim sContactDepartmentDesc As String
    Dim sBemerkung As String
    Dim ActLeadRecord As String
    Dim sUpdateExpression As String

    If sContactDepartment = "" Then
        mbCheckContactDepartment = True
        Exit Function
    End If
    sContactDepartmentName = oNodeContactDepartment.selectSingleNode("ContactDepartmentName").text
    sContactDepartmentDesc = oNodeContactDepartment.selectSingleNode("ContactDepartmentDesc").text
    If sContactDepartmentName <> "" Then
        If Not DataMethods.gbDBExists(oClientInfo, "ContactDepartmentName", "tdContactDepartments", "ContactDepartmentName=" & DataTools.gsStr2Sql(sContactDepartment)) Then
            ActLeadRecord = DataMethods.gsGetDBValue(oClientInfo, "LeadTransferProtocoll", "tdLeads", "AddressID=" & lInternalAddressID)
            sBemerkung = gsTranslate(oClientInfo, "Abteilung:") & sContactDepartmentName & " , " & sContactDepartmentDesc & "| "
            If ActLeadRecord <> "" Then
                sUpdateExpression = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(ActLeadRecord & sBemerkung)
            Else
                sUpdateExpression = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(sBemerkung)
            End If
            DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sUpdateExpression, "AddressID=" & lInternalAddressID)
        Else
            sUpdateExpression = "Department=" & DataTools.gsStr2Sql(sContactDepartmentName)
            DataMethods2.glDBUpdate(oClientInfo, "tdContacts", sUpdateExpression, "ContactID=" & lInternalContactID)
        End If
    End If
    Return True

End Function

''' <summary>
''' Position variant: the label is "Position:" and the contact column is Position.
''' </summary>
Private Function mbCheckContactPosition(ByVal oClientInfo As ClientInfo, ByVal oNodeContactPosition As XmlNode, ByVal sContactPosition As String, ByVal lInternalAddressID As Integer, ByVal lInternalContactID As Integer) As Boolean
    Dim sContactPositionName As String
    Dim sContactPositionDesc As String
    Dim sBemerkung As String
    Dim ActLeadRecord As String
    Dim sUpdateExpression As String

    If sContactPosition = "" Then
        mbCheckContactPosition = True
        Exit Function
    End If
    sContactPositionName = oNodeContactPosition.selectSingleNode("ContactPositionName").text
    sContactPositionDesc = oNodeContactPosition.selectSingleNode("ContactPositionDesc").text
    If sContactPositionName <> "" Then
        If Not DataMethods.gbDBExists(oClientInfo, "ContactPositionName", "tdContactPositions", "ContactPositionName=" & DataTools.gsStr2Sql(sContactPosition)) Then
            ActLeadRecord = DataMethods.gsGetDBValue(oClientInfo, "LeadTransferProtocoll", "tdLeads", "AddressID=" & lInternalAddressID)
            sBemerkung = gsTranslate(oClientInfo, "Position:") & sContactPositionName & " , " & sContactPositionDesc & "| "
            If ActLeadRecord <> "" Then
                sUpdateExpression = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(ActLeadRecord & sBemerkung)
            Else
                sUpdateExpression = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(sBemerkung)
            End If
            DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sUpdateExpression, "AddressID=" & lInternalAddressID)
        Else
            sUpdateExpression = "Position=" & DataTools.gsStr2Sql(sContactPositionName)
            DataMethods2.glDBUpdate(oClientInfo, "tdContacts", sUpdateExpression, "ContactID=" & lInternalContactID)
        End If
    End If
    Return True

End Function

''' <summary>
''' Title variant: the label is "Titel:" and the contact column is ContactTitle.
''' </summary>
Private Function mbCheckContactTitle(ByVal oClientInfo As ClientInfo, ByVal oNodeContactTitle As XmlNode, ByVal sContactTitle As String, ByVal lInternalAddressID As Integer, ByVal lInternalContactID As Integer) As Boolean
    Dim sContactTitleName As String
    Dim sContactTitleDesc As String
    Dim sBemerkung As String
    Dim ActLeadRecord As String
    Dim sUpdateExpression As String

    If sContactTitle = "" Then
        mbCheckContactTitle = True
        Exit Function
    End If
    sContactTitleName = oNodeContactTitle.selectSingleNode("ContactTitleName").text
    sContactTitleDesc = oNodeContactTitle.selectSingleNode("ContactTitleDesc").text
    If sContactTitleName <> "" Then
        If Not DataMethods.gbDBExists(oClientInfo, "ContactTitleName", "tdContactTitles", "ContactTitleName=" & DataTools.gsStr2Sql(sContactTitle)) Then
            ActLeadRecord = DataMethods.gsGetDBValue(oClientInfo, "LeadTransferProtocoll", "tdLeads", "AddressID=" & lInternalAddressID)
            sBemerkung = gsTranslate(oClientInfo, "Titel:") & sContactTitleName & " , " & sContactTitleDesc & "| "
            If ActLeadRecord <> "" Then
                sUpdateExpression = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(ActLeadRecord & sBemerkung)
            Else
                sUpdateExpression = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(sBemerkung)
            End If
            DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sUpdateExpression, "AddressID=" & lInternalAddressID)
        Else
            sUpdateExpression = "ContactTitle=" & DataTools.gsStr2Sql(sContactTitleName)
            DataMethods2.glDBUpdate(oClientInfo, "tdContacts", sUpdateExpression, "ContactID=" & lInternalContactID)
        End If
    End If
    Return True

End Function

''' <summary>
''' Group variant: the label is "Kontaktgruppe:" and the contact column is ContactGroup.
''' </summary>
Private Function mbCheckContactGroup(ByVal oClientInfo As ClientInfo, ByVal oNodeContactGroup As XmlNode, ByVal sContactGroup As String, ByVal lInternalAddressID As Integer, ByVal lInternalContactID As Integer) As Boolean
    Dim sContactGroupName As String
    Dim sContactGroupDesc As String
    Dim sBemerkung As String
    Dim ActLeadRecord As String
    Dim sUpdateExpression As String

    If sContactGroup = "" Then
        mbCheckContactGroup = True
        Exit Function
    End If
    sContactGroupName = oNodeContactGroup.selectSingleNode("ContactGroupName").text
    sContactGroupDesc = oNodeContactGroup.selectSingleNode("ContactGroupDesc").text
    If sContactGroupName <> "" Then
        If Not DataMethods.gbDBExists(oClientInfo, "ContactGroupName", "tdContactGroups", "ContactGroupName=" & DataTools.gsStr2Sql(sContactGroup)) Then
            ActLeadRecord = DataMethods.gsGetDBValue(oClientInfo, "LeadTransferProtocoll", "tdLeads", "AddressID=" & lInternalAddressID)

            sBemerkung = gsTranslate(oClientInfo, "Kontaktgruppe:") & sContactGroupName & " , " & sContactGroupDesc & "| "

            If ActLeadRecord <> "" Then
                sUpdateExpression = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(ActLeadRecord & sBemerkung)
            Else
                sUpdateExpression = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(sBemerkung)
            End If
            DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sUpdateExpression, "AddressID=" & lInternalAddressID)
        Else
            sUpdateExpression = "ContactGroup=" & DataTools.gsStr2Sql(sContactGroupName)
            DataMethods2.glDBUpdate(oClientInfo, "tdContacts", sUpdateExpression, "ContactID=" & lInternalContactID)
        End If
    End If
    Return True

End Function


''' <summary>
''' Sets the new sales contact's ContactResult to a local result ID matched by ResultDesc. Returns
''' False without changes when the node is Nothing, and a missing ResultDesc child throws. Example:
''' an unknown description gets the next ID, say 12, is inserted with that ID, and ContactResult
''' becomes 12.
''' </summary>
Private Function mbCheckContactResult(ByVal oClientInfo As ClientInfo, ByVal lContactID As Integer, ByVal oNodeContactResult As XmlNode) As Boolean
    Dim lResultID As Integer
    Dim lNewResultID As Integer
    Dim sResultDesc As String
    Dim sSqlUpdate As String
    Dim sSqlInsert As String

    If Not oNodeContactResult Is Nothing Then
        sResultDesc = oNodeContactResult.selectSingleNode("ResultDesc").text
        ' An exact match on the description decides between reusing an existing result and
        ' inserting a new one; the new row must be inserted before the contact is pointed at its
        ' ID.
        If Not DataMethods.gbDBExists(oClientInfo, "ResultDesc", "tdSalesContactResults", "ResultDesc=" & DataTools.gsStr2Sql(sResultDesc)) Then
            lNewResultID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesContactResults")
            sSqlInsert = "INSERT INTO tdSalesContactResults(ResultID,ResultDesc) VALUES(" & lNewResultID & "," & DataTools.gsStr2Sql(sResultDesc) & ")"
            DataMethods2.glDBExecute(oClientInfo, sSqlInsert)
            sSqlUpdate = "ContactResult=" & lNewResultID
            DataMethods2.glDBUpdate(oClientInfo, "tdSalesContacts", sSqlUpdate, "ContactID=" & lContactID)
        Else
            lResultID = DataMethods.glGetDBValue(oClientInfo, "ResultID", "tdSalesContactResults", "ResultDesc=" & DataTools.gsStr2Sql(sResultDesc))
            sSqlUpdate = "ContactResult=" & lResultID
            DataMethods2.glDBUpdate(oClientInfo, "tdSalesContacts", sSqlUpdate, "ContactID=" & lContactID)
        End If
    Else
        Exit Function
    End If
    mbCheckContactResult = True
End Function


''' <summary>
''' Same scheme for topics: TopicDesc is matched in tdSalesContactTopics, a missing description is
''' inserted under the next ID, and the new sales contact's ContactTopic is set to the matched or
''' new ID.
''' </summary>
Private Function mbCheckContactTopic(ByVal oClientInfo As ClientInfo, ByVal lContactID As Integer, ByVal oNodeContactTopic As XmlNode) As Boolean
    Dim lTopicID As Integer
    Dim lNewTopicID As Integer
    Dim sTopicDesc As String
    Dim sSqlUpdate As String
    Dim sSqlInsert As String

    If Not oNodeContactTopic Is Nothing Then
        sTopicDesc = oNodeContactTopic.selectSingleNode("TopicDesc").text
        If Not DataMethods.gbDBExists(oClientInfo, "TopicDesc", "tdSalesContactTopics", "TopicDesc=" & DataTools.gsStr2Sql(sTopicDesc)) Then
            lNewTopicID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesContactTopics")
            sSqlInsert = "INSERT INTO tdSalesContactTopics(TopicID,TopicDesc) VALUES(" & lNewTopicID & "," & DataTools.gsStr2Sql(sTopicDesc) & ")"
            DataMethods2.glDBExecute(oClientInfo, sSqlInsert)
            sSqlUpdate = "ContactTopic=" & lNewTopicID
            DataMethods2.glDBUpdate(oClientInfo, "tdSalesContacts", sSqlUpdate, "ContactID=" & lContactID)
        Else
            lTopicID = DataMethods.glGetDBValue(oClientInfo, "TopicID", "tdSalesContactTopics", "TopicDesc=" & DataTools.gsStr2Sql(sTopicDesc))
            sSqlUpdate = "ContactTopic=" & lTopicID
            DataMethods2.glDBUpdate(oClientInfo, "tdSalesContacts", sSqlUpdate, "ContactID=" & lContactID)
        End If
    Else
        Exit Function
    End If
    mbCheckContactTopic = True
End Function

''' <summary>
''' Same scheme for types: TypeDesc is matched in tdSalesContactTypes, and the new sales contact's
''' ContactType is set to the local ID. Returns False without changes when the node is Nothing.
''' </summary>
Private Function mbCheckContactType(ByVal oClientInfo As ClientInfo, ByVal lContactID As Integer, ByVal oNodeContactType As XmlNode) As Boolean
    Dim lTypeID As Integer
    Dim lNewTypeID As Integer
    Dim sTypeDesc As String
    Dim sSqlUpdate As String
    Dim sSqlInsert As String

    If Not oNodeContactType Is Nothing Then
        sTypeDesc = oNodeContactType.selectSingleNode("TypeDesc").text
        If Not DataMethods.gbDBExists(oClientInfo, "TypeDesc", "tdSalesContactTypes", "TypeDesc=" & DataTools.gsStr2Sql(sTypeDesc)) Then
            lNewTypeID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesContactTypes")
            sSqlInsert = "INSERT INTO tdSalesContactTypes(TypeID,TypeDesc) VALUES(" & lNewTypeID & "," & DataTools.gsStr2Sql(sTypeDesc) & ")"
            DataMethods2.glDBExecute(oClientInfo, sSqlInsert)
            sSqlUpdate = "ContactType=" & lNewTypeID
            DataMethods2.glDBUpdate(oClientInfo, "tdSalesContacts", sSqlUpdate, "ContactID=" & lContactID)
        Else
            lTypeID = DataMethods.glGetDBValue(oClientInfo, "TypeID", "tdSalesContactTypes", "TypeDesc=" & DataTools.gsStr2Sql(sTypeDesc))
            sSqlUpdate = "ContactType=" & lTypeID
            DataMethods2.glDBUpdate(oClientInfo, "tdSalesContacts", sSqlUpdate, "ContactID=" & lContactID)
        End If
    Else
        Exit Function
    End If
    mbCheckContactType = True

End Function

''' <summary>
''' Does nothing; info events bring no data to transfer.
''' </summary>
Public Sub OnInfo(oClientInfo As ClientInfo, sPublisher As String, sEventName As String, sParams As String, _
                  oParam As Object, ByRef sMsg As String) _
           Implements ISysEvents2.OnInfo

End Sub

End Class
