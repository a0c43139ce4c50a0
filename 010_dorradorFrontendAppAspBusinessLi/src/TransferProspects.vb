' Imports a prospect record sent as XML into the local lead, prospect and contact tables, starting
' from the OnBefore event handler, which passes the XML and the caller number to mbImportProspect.
' mbImportProspect parses the XML once and maps the sender's IDs to local ones through
' tdLeadBusinessLinks. For an address with no link it runs the duplicate check, creates a lead
' with its transfer row and task data when none is linked, and makes sure prospect, contact and
' link rows exist; for a linked address it only makes sure the prospect exists. Contact lookups
' for group, title, AddrTitle, position, department and profession either set the contact column
' or append the unknown value to the lead transfer protocol. mbImportProspect ignores the helpers'
' return values and returns False only after an XML load failure, a lead template failure or an
' exception; OnBefore turns that into a logged error message.
Imports dorrador.Sys.Main
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Main.SysEvents
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports dorrador.BusinessTasks.Tables.Sales
Imports dorrador.Sys.Main.TableDefFunctions
Imports dorrador.Sys.Email
''' <summary>
''' Implements ISysEvents2 but does work only in OnBefore. The class has no fields, so every call
''' works only from its arguments and the database.
''' </summary>
Public Class TransferProspects
    Implements dorrador.Sys.Main.ISysEvents2

    ''' <summary>
    ''' Does nothing; present because ISysEvents2 requires it.
    ''' </summary>
    Public Sub OnAfter(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bError As Boolean, ByRef sMsg As String) Implements ISysEvents2.OnAfter

    End Sub

    ''' <summary>
    ''' oParam must be a DynamicObject with the properties Params (the XML), ProspectNumber and
    ''' CallerNumber; the prospect number is only used in the error text. The result goes back
    ''' through sMsg only, either "OK" or an error text that is also logged; bCancel is left as
    ''' passed in.
    ''' </summary>
    Public Sub OnBefore(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bCancel As Boolean, ByRef sMsg As String) Implements ISysEvents2.OnBefore
        Dim oDyn As DynamicObject
        Dim sXML, sProspectNumber, sCallerNumber As String

        Dim sResult As String = ""

        ' The Object is converted to DynamicObject at run time, so any other type throws here,
        ' outside the Try that guards the import.
        oDyn = oParam
        sXML = oDyn.sProp("Params")
        sProspectNumber = oDyn.sProp("ProspectNumber")
        sCallerNumber = oDyn.sProp("CallerNumber")
        ' sResult receives the duplicate check result, but only in the new-address path, and it is
        ' not read afterwards.
        If Not mbImportProspect(oClientInfo, sXML, sCallerNumber, sResult) Then
            sMsg = "Error - Fehler beim Import von Interessent, ProspectNumber " & sProspectNumber
            oClientInfo.LogSysEvent(sMsg)
        Else
            sMsg = "OK"
        End If

    End Sub

    ''' <summary>
    ''' Does nothing; present because ISysEvents2 requires it.
    ''' </summary>
    Public Sub OnInfo(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef sMsg As String) Implements ISysEvents2.OnInfo

    End Sub

    ''' <summary>
    ''' Runs the whole import. The lookups that follow must run in order: first the responsible
    ''' partner and any lead already linked, then the local address, and only then prospect,
    ''' contacts and event. Every database step inside the Try is guarded, so any exception,
    ''' including reading .text of a missing XML element, is logged and gives False.
    ''' </summary>
    Public Function mbImportProspect(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sXML As String, ByVal sCallerNumber As String, ByRef sResult As String) As Boolean
        Dim lExternalAddressID, lExternalLeadID, lExternalProspectID, lInternalAddressID, lInternalLeadID, lInternalPartnerID, lCurrentAddressID, lInternalProspectID, lNewLeadID, lNewTransferID As Integer
        Dim oDocument As XmlDocument
        Dim oNodeAddress, oNodeAddressGroup, oNodeLead, oNodeLeadBusinessLinks, oNodeProspect, oNodeContacts As XmlNode
        Dim sCurrentErrorKey As String = ""
        Dim lExternalContactID As Integer = 0
        Dim lInternalContactID As Integer = 0
        Dim sInsertSQLLeads As String = ""
        Dim sCaption, sProtokoll, sResponsiblePartnerID, sSQL As String
        Dim sParamsLeads As String = ""
        Dim sError As String = ""
        Dim dCreationDate As Date
        Dim oObj As DynamicObject

        oDocument = New XmlDocument
        ' On a load failure the raw XML is logged and the import ends before any database access.
        If Not oDocument.loadXML(sXML) Then
            sError = gsTranslate(oClientInfo, "Error - Fehler bei der Parameterübergabe :") & sXML
            oClientInfo.LogSysEvent(sError)
            Return False
        End If

        ' Each path selects the first RECORD of its section. A missing section gives Nothing, and
        ' reading .text on it later throws, which the Catch turns into a False result.
        oNodeAddress = oDocument.documentElement.selectSingleNode("//DlgParams/RecordAddress/RECORD")
        oNodeAddressGroup = oDocument.documentElement.selectSingleNode("//DlgParams/RecordAddressGroup/RECORD")
        oNodeProspect = oDocument.documentElement.selectSingleNode("//DlgParams/RecordProspect/RECORD")
        oNodeLead = oDocument.documentElement.selectSingleNode("//DlgParams/RecordLead/RECORD")
        oNodeLeadBusinessLinks = oDocument.documentElement.selectSingleNode("//DlgParams/RecordLeadBusinessLinks/RECORD")
        ' Unlike the others, this selects the section element itself, whose children are one
        ' element per contact. It is the only node in this method that is checked for Nothing
        ' before use.
        oNodeContacts = oDocument.documentElement.selectSingleNode("//DlgParams/RecordContacts")

        Try
            ' These are the sender's own address, lead and partner IDs. The lookups below match
            ' them against the External* columns of the link table.
            lInternalAddressID = glCInt(oNodeLeadBusinessLinks.selectSingleNode("InternalAddressID").text)
            lInternalLeadID = glCInt(oNodeLeadBusinessLinks.selectSingleNode("InternalLeadID").text)
            lInternalPartnerID = glCInt(oNodeLeadBusinessLinks.selectSingleNode("InternalPartnerID").text)
            ' Maps the caller number to the local partner ID. When no partner matches, the default
            ' "" is used and goes into every lead, transfer and link value that takes the
            ' responsible partner.
            sResponsiblePartnerID = gsGetDBValue(oClientInfo, "PartnerID", "tdPartners", "PartnerNumber=" & gsStr2Sql(sCallerNumber), "", enDS)


            ' Finds the local lead already linked to the sender's three IDs. From here on
            ' lCurrentAddressID holds a lead ID, not an address ID; 0 means none was found.
            lCurrentAddressID = glGetDBValue(oClientInfo, "InternalLeadID", "tdLeadBusinessLinks", "ExternalAddressID=" & gsStr2Sql(lInternalAddressID.ToString) &
                                                  " AND ExternalLeadID=" & gsStr2Sql(lInternalLeadID.ToString) & " AND ExternalPartnerID=" & gsStr2Sql(lInternalPartnerID.ToString), 0, enDS)
            ' When no link exists, a lead is matched instead by the sender's address ID in
            ' AddressERPID, the sender's lead ID in LeadERPID and the responsible partner as
            ' sender.
            If lCurrentAddressID = 0 Then
                lCurrentAddressID = glGetDBValue(oClientInfo, "L.LeadID", "tdLeads L INNER JOIN tdAddresses A ON L.AddressID = A.AddressID", "A.AddressERPID=" & gsStr2Sql(lInternalAddressID.ToString) &
                                                          " AND L.LeadERPID=" & gsStr2Sql(lInternalLeadID.ToString) & " AND SenderPartnerID=" & gsStr2Sql(sResponsiblePartnerID), 0, enDS)
            End If

            ' These IDs come from the Lead, Address and Prospect records, not from the link
            ' record, and are stored as ERP IDs or External* values below.
            lExternalLeadID = glCInt(oNodeLead.selectSingleNode("LeadID").text)
            lExternalAddressID = glCInt(oNodeAddress.selectSingleNode("AddressID").text)
            lExternalProspectID = glCInt(oNodeProspect.selectSingleNode("ProspectID").text)

            ' Overwrites the sender's address ID with the local one from the same link row. A
            ' result of 0 means the sender's address has no link yet and takes the new-address
            ' path.
            lInternalAddressID = glGetDBValue(oClientInfo, "InternalAddressID", "tdLeadBusinessLinks", "ExternalAddressID=" & gsStr2Sql(lInternalAddressID.ToString) &
                                                  " AND ExternalLeadID=" & gsStr2Sql(lInternalLeadID.ToString) & " AND ExternalPartnerID=" & gsStr2Sql(lInternalPartnerID.ToString), 0, enDS)

            ' New-address path. If the duplicate check finds no match, lInternalAddressID stays 0,
            ' and the prospect, lead, link and contacts below are written with address 0.
            If lInternalAddressID = 0 Then
                sResult = msDoubleCheck(oClientInfo, oNodeAddress, sCurrentErrorKey)
                If sResult = "DOUBLE" Then
                    Dim asTmp() As String = Split(sCurrentErrorKey, ";")
                    ' The duplicate check returns the matching IDs separated by ";", and only the
                    ' first is taken; for example "12;15" gives address 12.
                    lInternalAddressID = glCInt(asTmp(0))
                End If
                ' Prospect prüfen
                mbCheckProspect(oClientInfo, oNodeProspect, lInternalAddressID)

                ' Lead only if AddressexlbetBusinessLinks wasn't already set
                If lCurrentAddressID = 0 Then ' Current Addres business link was not set
                    ' Reselects the same RECORD node. Lead creation runs only when neither the
                    ' link table nor the ERP-ID match found a lead.
                    oNodeLead = oDocument.documentElement.selectSingleNode("//DlgParams/RecordLead/RECORD")
                    ' The template turns the lead RECORD into a column list (sInsertSQLLeads) and
                    ' a matching value list (sParamsLeads). On failure the error goes into
                    ' oErrors, and Exit Function returns False without raising the event.
                    If Not TableDefFunctions.gbBuildInsertExpression(oClientInfo, oNodeLead.xml, oClientInfo.sAppPath & "/ie50/crm/Partner/leads/leadmain/TemplateLeads.xml", sInsertSQLLeads, sParamsLeads, sError) Then
                        sError = gsTranslate(oClientInfo, "Fehler bei Generierung INSERT:") & sError
                        oClientInfo.oErrors.bAdd(0, sError, "", enEtError, 0)
                        Exit Function
                    End If
                    ' An empty column list means the template produced nothing to insert. No lead
                    ' is created then, and lCurrentAddressID stays 0 for the link steps below.
                    If sInsertSQLLeads <> "" Then 'Lead doesn't exist (leadbusinesslink = 0 && leadID = 0)
                        ' dCreationDate is taken once so that the lead's TransferDate, its
                        ' protocol text and the transfer row share the same timestamp.
                        lNewLeadID = glGetNextRecordID(oClientInfo, "tdLeads")
                        dCreationDate = Date.Now
                        sProtokoll = gsTranslate(oClientInfo, "LeadTransfer am " & dCreationDate & ": ")
                        sCaption = gsFormatBaseNumberNew(oClientInfo, "*", "Leads")
                        ' The fixed columns come first and the template columns after them, with
                        ' values in the same order. The responsible partner fills both
                        ' SenderPartnerID and PartnerID, and LeadERPID keeps the sender's lead ID
                        ' from the Lead record.
                        sSQL = "INSERT INTO tdLeads(LeadID,LeadNumber,AddressID,LeadERPID,SenderPartnerID, " &
                               "PartnerID,TransferDate,CreationDate,LeadTransferProtocoll," & sInsertSQLLeads & ")" &
                               "VALUES (" & gsStr2Sql(lNewLeadID.ToString) & "," & gsStr2Sql(sCaption) & "," & gsStr2Sql(lInternalAddressID.ToString) & "," &
                               gsStr2Sql(lExternalLeadID.ToString) & "," & gsStr2Sql(sResponsiblePartnerID) & "," & gsStr2Sql(sResponsiblePartnerID) &
                               "," & gsDateTime2Sql(dCreationDate) & "," & gsDate2Sql(Date.Now) & "," & gsStr2Sql(sProtokoll) & "," & sParamsLeads & ")"

                        glDBExecute(oClientInfo, sSQL)
                        ' The new lead becomes the local lead for the link update and the
                        ' mbCheckLeadBusinessLink call below.
                        lCurrentAddressID = lNewLeadID

                        oObj = New DynamicObject
                        oObj.Prop("LeadID") = lNewLeadID
                        oObj.Prop("PartnerID") = sResponsiblePartnerID

                        ' Lets other handlers react to the new lead; they receive only its ID and
                        ' the responsible partner.
                        gbRaiseAfterEventObject(oClientInfo, "TransferLeads", "Create", "", oObj)

                        'Alte PartnerLeadTransfer
                        lNewTransferID = glGetNextRecordID(oClientInfo, "tdLeadTransfers")

                        sSQL = ""
                        ' Records the transfer of the new lead to the responsible partner with the
                        ' same timestamp as the lead.
                        sSQL = "INSERT INTO tdLeadTransfers(TransferID, LeadID,PartnerID,TransferDate) " &
                                       "VALUES (" & lNewTransferID & "," & gsStr2Sql(lNewLeadID.ToString) & "," & gsStr2Sql(sResponsiblePartnerID) &
                                   "," & gsDateTime2Sql(dCreationDate) & ")"
                        glDBExecute(oClientInfo, sSQL)

                        ' Must run after the lead INSERT, because mCreateTask reads LeadDesc and
                        ' AddressID back from the new row.
                        mCreateTask(oClientInfo, lNewLeadID, "Insert")

                        ' Updates the link rows that match the Address record's ID together with
                        ' the local address. If no row matches, nothing changes here, and
                        ' mbCheckLeadBusinessLink below inserts the link instead.
                        sSQL = "ExternalLeadID=" & gsStr2Sql(lExternalLeadID.ToString) & ",InternalLeadID= " & gsStr2Sql(lCurrentAddressID.ToString) &
                    ",ExternalPartnerID=" & gsStr2Sql(lInternalPartnerID.ToString) & ",InternalPartnerID=" & gsStr2Sql(sResponsiblePartnerID)

                        'set LeadBusinessLinks
                        glDBUpdate(oClientInfo, "tdLeadBusinessLinks",
                       sSQL,
                       "ExternalAddressID=" & gsStr2Sql(lExternalAddressID.ToString) & " AND InternalAddressID=" & gsStr2Sql(lInternalAddressID.ToString))
                    End If
                End If
                ' Positional mapping: local lead = lCurrentAddressID, external lead = the sender's
                ' lead ID, local partner = the responsible partner converted to Integer, external
                ' partner = the sender's partner ID. With no lead, 0 is passed as the local lead.
                mbCheckLeadBusinessLink(oClientInfo, lInternalAddressID, lExternalAddressID, lCurrentAddressID, lInternalLeadID, glCInt(sResponsiblePartnerID), lInternalPartnerID)
                ' checking contact
                mbSaveContactsData(oClientInfo, sXML, gsCStr(lInternalAddressID))

                ' mbCheckProspect ran earlier in this path, so a prospect for the address normally
                ' exists already. The fallback creates one only when none is found, and then reads
                ' it back by address and ERP ID.
                lInternalProspectID = glGetDBValue(oClientInfo, "ProspectID", "tdProspects", "AddressID=" & lInternalAddressID, 0, enDS)

                If lInternalProspectID = 0 Then
                    mbCreateProspect(oClientInfo, oNodeProspect, lInternalAddressID)
                    lInternalProspectID = glGetDBValue(oClientInfo, "ProspectID", "tdProspects", "AddressID=" & lInternalAddressID & " AND ProspectERPID=" & gsStr2Sql(lExternalProspectID.ToString), 0, enDS)
                End If
            Else

                ' Linked-address path. It creates a prospect only when the address has none with
                ' this ERP ID, and it leaves leads and contacts unchanged.
                mbCreateProspect(oClientInfo, oNodeProspect, lInternalAddressID)
                lInternalProspectID = glGetDBValue(oClientInfo, "ProspectID", "tdProspects", "AddressID=" & lInternalAddressID & " AND ProspectERPID=" & gsStr2Sql(lExternalProspectID.ToString), 0, enDS)
            End If

            ' The setting is read from the settings store (enTS) and defaults to False when
            ' absent.
            Dim bDorraDorOnly As Boolean = gbGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='DorraDorOnly'", False, enTS)

            ' Each pass overwrites the value, so after the loop it holds the local ID of the last
            ' contact element, or 0 when there are no contacts or the last one was not found.
            lInternalContactID = 0
            If Not oNodeContacts Is Nothing Then
                For Each oNodeContact As XmlNode In oNodeContacts.childNodes
                    lExternalContactID = glCInt(oNodeContact.selectSingleNode("RECORD/ContactID").text)
                    lInternalContactID = glGetDBValue(oClientInfo, "ContactID", "tdContacts", "AddressID=" & lInternalAddressID & " AND ContactERPID=" & gsStr2Sql(lExternalContactID.ToString), 0, enDS)
                Next
            End If

            ' When the setting is on, a sales contact is added and address defaults are set for
            ' the imported address.
            If bDorraDorOnly Then
                mbDorraDorOnly(oClientInfo, lInternalAddressID, lInternalProspectID, lInternalContactID, sXML)
            End If


            ' The event carries the final local IDs, the responsible partner and the unchanged
            ' XML, so handlers can read further sections themselves.
            oObj = New DynamicObject
            oObj.Prop("AddressID") = lInternalAddressID
            oObj.Prop("ContactID") = lInternalContactID
            oObj.Prop("ProspectID") = lInternalProspectID
            oObj.Prop("PartnerID") = sResponsiblePartnerID
            oObj.Prop("XML") = sXML

            gbRaiseAfterEventObject(oClientInfo, "TransferProspects", "Create", "", oObj)

        Catch ex As Exception
            ' The message is prefixed with the class and method name; the False result makes
            ' OnBefore report an error.
            oClientInfo.LogSysEvent("TransferProspects.mbImportProspect:" & ex.Message)
            Return False
        End Try

        ' Exceptions inside the Try are logged and return False. A failed XML load, an
        ' exception or an Exit Function (default False) makes OnBefore report an error.
        Return True
    End Function
    ''' <summary>
    ''' Inserts a link row when none matches the external address, lead and partner. Insert errors
    ''' are swallowed, and the result is always True.
    ''' </summary>
    Private Function mbCheckLeadBusinessLink(ByVal oClientInfo As ClientInfo, ByVal lInternalAddressID As Integer, ByVal lExternalAddressID As Integer, ByVal lInternalLeadID As Integer, ByVal lExternalLeadID As Integer, ByVal lInternalPartnerID As Integer, ByVal lExternalPartnerID As Integer) As Boolean
        Dim lTmp As Integer
        Dim sSQL As String
        lTmp = glGetDBValue(oClientInfo, "InternalAddressID", "tdLeadBusinessLinks", "ExternalAddressID=" & gsStr2Sql(lExternalAddressID.ToString) &
                             " AND ExternalLeadID=" & gsStr2Sql(lExternalLeadID.ToString) & " AND ExternalPartnerID=" & gsStr2Sql(lExternalPartnerID.ToString), 0, enDS)

        If lTmp = 0 Then
            sSQL = "INSERT INTO tdLeadBusinessLinks(InternalAddressID,ExternalAddressID,InternalLeadID,ExternalLeadID,InternalPartnerID,ExternalPartnerID) " &
                "VALUES(" & gsStr2Sql(lInternalAddressID.ToString) & "," & gsStr2Sql(lExternalAddressID.ToString) & "," & gsStr2Sql(lInternalLeadID.ToString) & "," & gsStr2Sql(lExternalLeadID.ToString) &
            "," & gsStr2Sql(lInternalPartnerID.ToString) & "," & gsStr2Sql(lExternalPartnerID.ToString) & ")"
            Try
                glDBExecute(oClientInfo, sSQL)
            Catch ex As Exception

            End Try
        End If
        Return True
    End Function
    ''' <summary>
    ''' Adds defaults to the address and creates one sales contact for it. Topic, type and result
    ''' are found or created by their fixed descriptions; the entry is dated now and credited to the
    ''' current user. Always returns True.
    ''' </summary>
    Private Function mbDorraDorOnly(ByVal oClientInfo As ClientInfo, ByVal lInternalAddressID As Integer, ByVal lInternalProspectID As Integer,
                                     ByVal lInternalContactID As Integer, ByVal sXML As String) As Boolean

        Dim sInsert As String
        Dim sTopic As String
        Dim sParams As String = ""

        Dim oDocument As XmlDocument
        Dim oNodeProspect, oNodeUserData As XmlNode
        Dim sError As String
        Dim sMarketingAttribute As String = ""

        Dim lDivisionNr As Integer
        Dim lNewSalesContactID As Integer
        Dim lSalesTopic As Integer
        Dim lSalesType As Integer
        Dim lSalesResult As Integer

        ' The marketing attribute is set only when the address has none, so an existing value is
        ' kept.
        sMarketingAttribute = gsGetDBValue(oClientInfo, "MarketingAttribute", "tdAddresses", "AddressID=" & lInternalAddressID, "", enDS)
        If sMarketingAttribute = "" Then
            glDBUpdate(oClientInfo, "tdAddresses", "MarketingAttribute='Abo-I'", "AddressID=" & lInternalAddressID)
        End If

        ' DivisionNr is set only when it is 0 or absent, because the lookup default is 0.
        lDivisionNr = glGetDBValue(oClientInfo, "DivisionNr", "tdAddresses", "AddressID=" & lInternalAddressID, 0, enDS)
        If lDivisionNr = 0 Then
            glDBUpdate(oClientInfo, "tdAddresses", "DivisionNr=2", "AddressID=" & lInternalAddressID)
        End If


        ' A load failure is only logged here; execution continues.
        oDocument = New XmlDocument
        If Not oDocument.loadXML(sXML) Then
            sError = gsTranslate(oClientInfo, "Error - Fehler bei der Parameterübergabe :") & sXML
            oClientInfo.LogSysEvent(sError)
        End If

        oNodeProspect = oDocument.documentElement.selectSingleNode("//DlgParams/RecordProspect/RECORD")
        oNodeUserData = oDocument.documentElement.selectSingleNode("//DlgParams/UserData/RECORD")

        ' The new ID is taken before the lookups, which may themselves take IDs for new topic,
        ' type or result rows.
        lNewSalesContactID = glGetNextRecordID(oClientInfo, "tdSalesContacts")
        sTopic = gsTranslate(oClientInfo, "Demoregistrierung")
        ' Each lookup returns the ID of an existing row with that description, or creates the row
        ' first.
        lSalesTopic = mlGetContactTopic(oClientInfo, "Demoregistrierung")
        lSalesType = mlGetContactType(oClientInfo, "WebShop")
        lSalesResult = mlGetContactResult(oClientInfo, "Offen")

        ' ContactDesc holds the translated topic text, while ContactTopic holds the ID of the
        ' untranslated description.
        sInsert = "INSERT INTO tdSalesContacts(ContactID, AddressID, ContactDate, ContactDesc,ContactTopic,ContactType, ContactResult,UserName,CreationDate, CreationUser)" &
        "VALUES(" & lNewSalesContactID & "," & lInternalAddressID & "," & gsDateTime2Sql(Date.Now) & "," & gsStr2Sql(sTopic) & "," & lSalesTopic & "," & lSalesType &
        "," & lSalesResult & "," & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & "," & gsDateTime2Sql(Date.Now) & "," & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & ")"

        glDBExecute(oClientInfo, sInsert)

        Return True
    End Function

    ''' <summary>
    ''' Get-or-create by description. An existence check is followed either by an INSERT with the
    ''' next record ID, which is returned, or by a read of the stored ID, which falls back to 0.
    ''' </summary>
    Private Function mlGetContactResult(ByVal oClientInfo As ClientInfo, ByVal sResult As String) As Integer
        Dim lTmp As Integer
        Dim sSql As String
        If Not gbDBExists(oClientInfo, "ResultDesc", "tdSalesContactResults", "ResultDesc=" & gsStr2Sql(sResult), enDS) Then
            lTmp = glGetNextRecordID(oClientInfo, "tdSalesContactResults")
            sSql = "INSERT tdSalesContactResults(ResultID, ResultDesc) VALUES(" & lTmp & "," & gsStr2Sql(sResult) & ")"
            glDBExecute(oClientInfo, sSql)
        Else
            lTmp = glGetDBValue(oClientInfo, "ResultID", "tdSalesContactResults", "ResultDesc=" & gsStr2Sql(sResult), 0, enDS)
        End If
        Return lTmp
    End Function

    ''' <summary>
    ''' Same pattern as mlGetContactResult. A new type gets the four flag columns set to 0.
    ''' </summary>
    Private Function mlGetContactType(ByVal oClientInfo As ClientInfo, ByVal sType As String) As Integer
        Dim lTmp As Integer
        Dim sSql As String
        If Not gbDBExists(oClientInfo, "TypeDesc", "tdSalesContactTypes", "TypeDesc=" & gsStr2Sql(sType), enDS) Then
            lTmp = glGetNextRecordID(oClientInfo, "tdSalesContactTypes")
            sSql = "INSERT tdSalesContactTypes(TypeID, TypeDesc, CRMEventInvitation, CRMEventRegistration, CRMEventConfirmation, IsVisit) " &
                "VALUES(" & lTmp & "," & gsStr2Sql(sType) & ",0,0,0,0)"
            glDBExecute(oClientInfo, sSql)
        Else
            lTmp = glGetDBValue(oClientInfo, "TypeID", "tdSalesContactTypes", "TypeDesc=" & gsStr2Sql(sType), 0, enDS)
        End If
        Return lTmp
    End Function

    ''' <summary>
    ''' Same pattern as mlGetContactResult, applied to topics.
    ''' </summary>
    Private Function mlGetContactTopic(ByVal oClientInfo As ClientInfo, ByVal sTopic As String) As Integer
        Dim lTmp As Integer
        Dim sSql As String
        If Not gbDBExists(oClientInfo, "TopicDesc", "tdSalesContactTopics", "TopicDesc=" & gsStr2Sql(sTopic), enDS) Then
            lTmp = glGetNextRecordID(oClientInfo, "tdSalesContactTopics")
            sSql = "INSERT tdSalesContactTopics(TopicID, TopicDesc) VALUES(" & lTmp & "," & gsStr2Sql(sTopic) & ")"
            glDBExecute(oClientInfo, sSql)
        Else
            lTmp = glGetDBValue(oClientInfo, "TopicID", "tdSalesContactTopics", "TopicDesc=" & gsStr2Sql(sTopic), 0, enDS)
        End If
        Return lTmp
    End Function

    ''' <summary>
    ''' Creates a prospect from the Prospect RECORD only when the address has no prospect at all. It
    ''' ensures the prospect group first, adds creation columns the template left out, inserts the
    ''' row, and then sets the prospect number.
    ''' </summary>
    Private Function mbCheckProspect(ByVal oClientInfo As ClientInfo, ByVal oNodeProspect As XmlNode, ByVal lInternalAddressID As Integer) As Boolean
        Dim lNewProspectID, lInternalProspectID, lExternalProspectID As Integer
        Dim sParams As String = ""
        Dim sProspectGroup, sNewProspectNumber As String
        Dim sBody As String = ""
        Dim sError As String = ""
        Dim sSql As String = ""

        ' Missing ProspectID, AddressID or ProspectGroup elements throw here, and the exception
        ' reaches the caller's Catch.
        lExternalProspectID = glCInt(oNodeProspect.selectSingleNode("ProspectID").text)
        lInternalProspectID = glCInt(oNodeProspect.selectSingleNode("AddressID").text)
        sProspectGroup = gsCStr(oNodeProspect.selectSingleNode("ProspectGroup").text)

        ' The group row is ensured even when no prospect will be created.
        mbCheckProspectGroup(oClientInfo, sProspectGroup)


        ' Any prospect of this address, regardless of ERP ID, counts as existing.
        If gbDBExists(oClientInfo, "ProspectID", "tdProspects", "AddressID=" & lInternalAddressID, enDS) Then
        Else
            ' sParams receives the column list and sBody the matching values. On failure the error
            ' is logged, and Exit Function returns False, which the caller ignores.
            If Not TableDefFunctions.gbBuildInsertExpression(oClientInfo, oNodeProspect.xml, oClientInfo.sAppPath & "/ie50/Transfer/Prospects/tableProspects.xml", sParams, sBody, sError) Then
                sError = gsTranslate(oClientInfo, "Fehler bei Generierung INSERT:") & sError
                oClientInfo.LogSysEvent("TransferProspects.CheckProspect:" & sError)
                Exit Function
            End If
            If sParams <> "" Then
                ' Creation columns are appended only when the text is not already in the column
                ' list, so template-supplied values win.
                If InStr(1, sParams, "CreationDate", True) = 0 Then
                    sParams = sParams & ",CreationDate"
                    sBody = sBody & "," & gsDateTime2Sql(Date.Now)
                End If
                If InStr(1, sParams, "CreationUser", True) = 0 Then
                    sParams = sParams & ",CreationUser"
                    sBody = sBody & "," & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser)
                End If
            End If

            If sParams <> "" Then
                lNewProspectID = glGetNextRecordID(oClientInfo, "tdProspects")
                ' The number is generated before the INSERT but written by a separate UPDATE of
                ' the new row.
                sNewProspectNumber = gsFormatBaseNumberNew(oClientInfo, "*", "Prospects")
                sParams = sParams & ",ProspectERPID"
                sBody = sBody & "," & gsStr2Sql(lExternalProspectID.ToString)


                ' ProspectID and AddressID come first, then the template columns and
                ' ProspectERPID, with values in the same order.
                sSql = "INSERT INTO tdProspects(ProspectID,AddressID," & sParams & ")" &
                         "VALUES (" & lNewProspectID & "," & lInternalAddressID & "," & sBody & ")"

                glDBExecute(oClientInfo, sSql)

                sSql = "UPDATE tdProspects SET ProspectNumber=" & gsStr2Sql(sNewProspectNumber) & " WHERE ProspectID=" & lNewProspectID
                glDBExecute(oClientInfo, sSql)

            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Same as mbCheckProspect except for the existence test: a prospect is created unless this
    ''' address already has one with the same ERP ID.
    ''' </summary>
    Private Function mbCreateProspect(ByVal oClientInfo As ClientInfo, ByVal oNodeProspect As XmlNode, ByVal lInternalAddressID As Integer) As Boolean
        Dim lNewProspectID, lInternalProspectID, lExternalProspectID As Integer
        Dim sParams As String = ""
        Dim sProspectGroup, sNewProspectNumber As String
        Dim sBody As String = ""
        Dim sError As String = ""
        Dim sSql As String = ""

        lExternalProspectID = glCInt(oNodeProspect.selectSingleNode("ProspectID").text)
        lInternalProspectID = glCInt(oNodeProspect.selectSingleNode("AddressID").text)
        sProspectGroup = gsCStr(oNodeProspect.selectSingleNode("ProspectGroup").text)

        mbCheckProspectGroup(oClientInfo, sProspectGroup)

        ' Matching on both address and ERP ID lets one address hold several prospects from
        ' different sender records.
        If gbDBExists(oClientInfo, "ProspectID", "tdProspects", "AddressID=" & lInternalAddressID & " AND ProspectERPID=" & gsStr2Sql(lExternalProspectID.ToString), enDS) Then

        Else
            If Not TableDefFunctions.gbBuildInsertExpression(oClientInfo, oNodeProspect.xml, oClientInfo.sAppPath & "/ie50/Transfer/Prospects/tableProspects.xml", sParams, sBody, sError) Then
                sError = gsTranslate(oClientInfo, "Fehler bei Generierung INSERT:") & sError
                oClientInfo.LogSysEvent("TransferProspects.CreateProspect:" & sError)
                Exit Function
            End If
            If sParams <> "" Then
                If InStr(1, sParams, "CreationDate", True) = 0 Then
                    sParams = sParams & ",CreationDate"
                    sBody = sBody & "," & gsDateTime2Sql(Date.Now)
                End If
                If InStr(1, sParams, "CreationUser", True) = 0 Then
                    sParams = sParams & ",CreationUser"
                    sBody = sBody & "," & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser)
                End If
            End If

            If sParams <> "" Then
                lNewProspectID = glGetNextRecordID(oClientInfo, "tdProspects")
                sNewProspectNumber = gsFormatBaseNumberNew(oClientInfo, "*", "Prospects")
                sParams = sParams & ",ProspectERPID"
                sBody = sBody & "," & gsStr2Sql(lExternalProspectID.ToString)


                sSql = "INSERT INTO tdProspects(ProspectID,AddressID," & sParams & ")" &
                         "VALUES (" & lNewProspectID & "," & lInternalAddressID & "," & sBody & ")"

                glDBExecute(oClientInfo, sSql)

                sSql = "UPDATE tdProspects SET ProspectNumber=" & gsStr2Sql(sNewProspectNumber) & " WHERE ProspectID=" & lNewProspectID
                glDBExecute(oClientInfo, sSql)

            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Runs the duplicate check for entity 1000 on the Address RECORD. It returns "DOUBLE" with the
    ''' matching IDs in sIDs, or "OK" when checking is not set up or nothing matched.
    ''' </summary>
    Private Function msDoubleCheck(ByVal oClientInfo As ClientInfo, ByVal oNodeAddress As XmlNode, ByRef sIDs As String) As String
        Dim lEntityID As Integer = 1000
        Dim oObj As DynamicObject
        ' Without configured check fields for the entity, every address counts as new.
        If Not gbDBExists(oClientInfo, "EntityID", "tsDoubleCheckFields", "EntityID=" & lEntityID, enDS) Then
            Return "OK"
        End If
        oObj = New DynamicObject
        ' Only non-empty elements become properties, each named after its XML element.
        For Each oNode As XmlNode In oNodeAddress.childNodes
            If oNode.text <> "" Then
                oObj.Prop(oNode.nodeName) = oNode.text
            End If
        Next
        If Not dorrador.BusinessTasks.Base.General.DoubleCheck.gbDoubleCheck(oClientInfo, lEntityID, oObj, sIDs) Then
            Return "OK"
        Else
            ' The wrap and the two trims cancel out: "12;15" becomes ";12;15;", then "12;15;",
            ' then "12;15" again. An empty list goes ";;", ";", "" and returns "OK".
            sIDs = ";" & sIDs & ";"
            sIDs = Mid(sIDs, 2)
            sIDs = Left(sIDs, Len(sIDs) - 1)
            If sIDs = "" Then
                Return "OK"
            Else
                Return "DOUBLE"
            End If
        End If
    End Function

    ''' <summary>
    ''' Ensures a prospect group row exists for a non-empty name; an empty name is accepted without
    ''' a database call. Always returns True.
    ''' </summary>
    Private Function mbCheckProspectGroup(ByVal oClientInfo As ClientInfo, ByVal sProspectGroupName As String) As Boolean
        Dim sSQL As String

        If sProspectGroupName = "" Then Return True
        If Not gbDBExists(oClientInfo, "ProspectGroupName", "tdProspectGroups", "ProspectGroupName=" & gsStr2Sql(sProspectGroupName), enDS) Then
            ' Both placeholders get the same quoted name, so a new group's description equals its
            ' name.
            sSQL = "INSERT tdProspectGroups(ProspectGroupName,ProspectGroupDesc) VALUES($1$,$1$)"
            sSQL = Replace(sSQL, "$1$", gsStr2Sql(sProspectGroupName), True)
            glDBExecute(oClientInfo, sSQL)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Creates local contacts for the contact elements of the XML, which it parses again. It
    ''' appends each created contact's matchcode to the address's leads and resolves its lookup
    ''' values. Returns False on a load or template failure.
    ''' </summary>
    Private Function mbSaveContactsData(ByVal oClientInfo As ClientInfo, ByVal sXML As String, ByVal lInternalAddressID As String) As Boolean
        Dim sContactID, sInternalContactID, sContactTitle, sContactGroup, sContactDepartments As String
        Dim sContactPositions, sContactAddrTitles, sContactProfessions As String
        Dim oNode As XmlNode = Nothing
        Dim lMainContact As Integer
        Dim lNewContactID As Integer
        Dim oNodeContactGroup As XmlNode = Nothing
        Dim oNodeContactTitle As XmlNode = Nothing
        Dim oNodeContactAddrTitle As XmlNode = Nothing
        Dim oNodeContactDepartment As XmlNode = Nothing
        Dim oNodeContactPosition As XmlNode = Nothing
        Dim oNodeContacts As XmlNode = Nothing
        Dim oNodeContact As XmlNode = Nothing
        Dim oNodeContactProfession As XmlNode = Nothing
        Dim oDocument As XmlDocument
        Dim sContactNumber, sLastTransferProtocolEntry As String
        Dim sContactKey As String = ""
        Dim sError As String = ""
        Dim sTransferInfo As String = ""
        Dim sInsertSQLContacts As String = ""
        Dim sParamsContacts As String = ""
        Dim sNewNumber As String = ""
        Dim sSQL As String = ""
        Dim sMatchCode As String = ""
        Dim lContactCount As Integer
        Dim lMaxContactNo As Integer
        Dim lMain As Integer
        Dim sFirstName, sLastName As String

        oDocument = New XmlDocument

        If Not oDocument.loadXML(sXML) Then
            sError = gsTranslate(oClientInfo, "Error - Fehler bei der Parameterübergabe ") & sXML
            oClientInfo.LogSysEvent(sError)
            Return False
        End If

        oNodeContacts = oDocument.documentElement.selectSingleNode("//DlgParams/RecordContacts")

        If Not oNodeContacts Is Nothing Then
            ' The element name of each child is the key used to reach its RECORD and lookup
            ' sections. With two children of the same name, both passes read the first one.
            For Each oNode In oNodeContacts.childNodes
                sContactKey = oNode.nodeName
                oNodeContact = oNodeContacts.selectSingleNode("" & sContactKey & "/RECORD")
                oNodeContactGroup = oDocument.documentElement.selectSingleNode("//DlgParams/RecordContacts/" & sContactKey & "/RecordContactGroups/RECORD")
                oNodeContactTitle = oDocument.documentElement.selectSingleNode("//DlgParams/RecordContacts/" & sContactKey & "/RecordContactTitles/RECORD")
                oNodeContactPosition = oDocument.documentElement.selectSingleNode("//DlgParams/RecordContacts/" & sContactKey & "/RecordContactPositions/RECORD")
                oNodeContactDepartment = oDocument.documentElement.selectSingleNode("//DlgParams/RecordContacts/" & sContactKey & "/RecordContactDepartments/RECORD")
                oNodeContactProfession = oDocument.documentElement.selectSingleNode("//DlgParams/RecordContacts/" & sContactKey & "/RecordContactProfessions/RECORD")
                oNodeContactAddrTitle = oDocument.documentElement.selectSingleNode("//DlgParams/RecordContacts/" & sContactKey & "/RecordContactAddrTitles/RECORD")

                ' Every listed element must be present in the contact RECORD; a missing one throws
                ' and ends the whole import through the caller's Catch.
                sContactID = oNodeContact.selectSingleNode("ContactID").text
                sContactGroup = oNodeContact.selectSingleNode("ContactGroup").text
                sContactTitle = oNodeContact.selectSingleNode("ContactTitle").text
                sContactPositions = oNodeContact.selectSingleNode("Position").text
                sContactDepartments = oNodeContact.selectSingleNode("Department").text
                sContactProfessions = oNodeContact.selectSingleNode("Profession").text
                sContactAddrTitles = oNodeContact.selectSingleNode("AddrTitle").text
                ' An empty MainContact is read as 0.
                lMainContact = glCInt(oNodeContact.selectSingleNode("MainContact").text)
                sMatchCode = oNodeContact.selectSingleNode("Matchcode").text
                sFirstName = oNodeContact.selectSingleNode("FirstName").text
                sLastName = oNodeContact.selectSingleNode("LastName").text


                ' A name match is only tried when a first name is given. The count is limited to
                ' this address and requires the last name to match too.
                If sFirstName <> "" Then
                    lContactCount = glGetDBCount(oClientInfo, "tdContacts", "AddressID=" & lInternalAddressID & " AND FirstName=" & gsStr2Sql(sFirstName) & " AND LastName=" & gsStr2Sql(sLastName), "*", enDS)
                Else
                    lContactCount = 0
                End If

                ' The ERP-ID lookup is not limited to this address, so a contact with the same ERP
                ' ID anywhere blocks creation.
                sInternalContactID = gsGetDBValue(oClientInfo, "ContactID", "tdContacts", "ContactERPID=" & gsStr2Sql(sContactID), "", enDS)


                ' A contact is created only when neither the name match nor the ERP-ID match found
                ' one; otherwise the element is skipped without changes.
                If lContactCount = 0 Then
                    If sInternalContactID = "" Then ' jetzt wissen wir, daß wirklich KEIN Ansprechpartner existiert!
                        'get new contact ID
                        lNewContactID = glGetNextRecordID(oClientInfo, "tdContacts")
                        ' The contact number is the address number plus the next position. For
                        ' example, address number 10045 with two contacts gives 10045.3.
                        lMaxContactNo = glGetDBCount(oClientInfo, "tdContacts", "AddressID=" & lInternalAddressID, "ContactID", enDS) + 1

                        sNewNumber = gsGetDBValue(oClientInfo, "AddressNumber", "tdAddresses", "AddressID=" & lInternalAddressID, "", enDS)
                        sContactNumber = sNewNumber & "." & lMaxContactNo

                        'parameters and values for INSERT command
                        If Not TableDefFunctions.gbBuildInsertExpression(oClientInfo, oNodeContact.xml, oClientInfo.sAppPath & "/ie50/crm/Partner/leads/leadmain/TemplateContacts.xml", sInsertSQLContacts, sParamsContacts, sError) Then
                            sError = gsTranslate(oClientInfo, "Fehler bei Generierung INSERT:") & sError
                            oClientInfo.LogSysEvent("TransferProspects.SaveContacts:" & sError)
                            ' Ends the method with False, so contacts after this one are not
                            ' processed.
                            Exit Function
                        End If

                        If sInsertSQLContacts <> "" Then
                            ' An address keeps at most one contact with MainContact=-1 set by this
                            ' import. When one exists, the new contact is stored with 0 instead of
                            ' the transferred value.
                            lMain = glGetDBCount(oClientInfo, "tdContacts", "AddressID=" & lInternalAddressID & " AND MainContact=-1", "*", enDS)
                            If lMain <> 0 Then ' if parameter = hauptansprechpartner and value already exists set 0
                                lMainContact = 0
                            End If
                            sSQL = "INSERT INTO tdContacts(ContactID,AddressID,ContactNumber,ContactERPID,MainContact," & sInsertSQLContacts & ")" &
                                "VALUES (" & lNewContactID & "," & gsStr2Sql(lInternalAddressID) & "," & gsStr2Sql(sContactNumber) & "," & gsStr2Sql(sContactID) & "," & lMainContact & "," & sParamsContacts & ")"

                            glDBExecute(oClientInfo, sSQL)
                        Else
                            oClientInfo.LogSysEvent("TransferProspects.SaveContacts: No contact created")
                        End If

                        ' The entry is appended to the own text of every lead of the address.
                        ' This happens even when the INSERT above was skipped. For example,
                        ' matchcode "ABC" appends "AP:ABC ->".
                        sLastTransferProtocolEntry = gsTranslate(oClientInfo, "AP:") & sMatchCode & " ->"

                        'update leads with contact MatchCode
                        sSQL = "LeadTransferProtocoll=ISNULL(LeadTransferProtocoll,'') + " & gsStr2Sql(sLastTransferProtocolEntry)
                        glDBUpdate(oClientInfo, "tdLeads", sSQL, "AddressID=" & lInternalAddressID)


                        ' The lookups run with lNewContactID even when no contact was inserted;
                        ' their contact updates then match no row.
                        If sContactGroup <> "" Then
                            mbCheckContactGroup(oClientInfo, oNodeContactGroup, sContactGroup, lInternalAddressID, lNewContactID)
                        End If
                        If sContactTitle <> "" Then
                            mbCheckContactTitle(oClientInfo, oNodeContactTitle, sContactTitle, lInternalAddressID, lNewContactID)
                        End If
                        If sContactAddrTitles <> "" Then
                            mbCheckContactAddrTitle(oClientInfo, oNodeContactAddrTitle, sContactAddrTitles, lInternalAddressID, lNewContactID)
                        End If
                        If sContactPositions <> "" Then
                            mbCheckContactPosition(oClientInfo, oNodeContactPosition, sContactPositions, lInternalAddressID, lNewContactID)
                        End If
                        If sContactDepartments <> "" Then
                            mbCheckContactDepartment(oClientInfo, oNodeContactDepartment, sContactDepartments, lInternalAddressID, lNewContactID)
                        End If
                        If sContactProfessions <> "" Then
                            mbCheckContactProfession(oClientInfo, oNodeContactProfession, sContactProfessions, lInternalAddressID, lNewContactID)
                        End If


                    End If
                Else


                End If
            Next oNode
        End If

        Return True
    End Function

    ''' <summary>
    ''' If the group code from the contact record is unknown locally, its name and description are
    ''' appended to the protocol of every lead of the address. Otherwise the new contact's
    ''' ContactGroup is set to the name from the group record.
    ''' </summary>
    Private Function mbCheckContactGroup(ByVal oClientInfo As ClientInfo, ByVal oNodeContactGroup As XmlNode, ByVal sContactGroup As String, ByVal lInternalAddressID As String, ByVal lInternalContactID As Integer) As Boolean
        Dim sParams, sContactGroupName, sContactGroupDesc, sLastTransferProtocolEntry As String

        If sContactGroup = "" Then Return True
        sContactGroupName = oNodeContactGroup.selectSingleNode("ContactGroupName").text
        sContactGroupDesc = oNodeContactGroup.selectSingleNode("ContactGroupDesc").text

        If sContactGroupName <> "" Then
            ' The check uses the code value from the contact record, while the protocol entry and
            ' the update use the name from the ContactGroups record.
            If Not gbDBExists(oClientInfo, "ContactGroupName", "tdContactGroups", "ContactGroupName=" & gsStr2Sql(sContactGroup), enDS) Then
                'update leads with group information
                sLastTransferProtocolEntry = gsTranslate(oClientInfo, "Kontaktgruppe:") & sContactGroupName & " , " & sContactGroupDesc & "| "

                sParams = "LeadTransferProtocoll=ISNULL(LeadTransferProtocoll,'') + " & gsStr2Sql(sLastTransferProtocolEntry)
                glDBUpdate(oClientInfo, "tdLeads", sParams, "AddressID=" & lInternalAddressID)
            Else
                sParams = "ContactGroup=" & gsStr2Sql(sContactGroupName)
                glDBUpdate(oClientInfo, "tdContacts", sParams, "ContactID=" & lInternalContactID)
            End If

        End If

        Return True

    End Function

    ''' <summary>
    ''' Same pattern as mbCheckContactGroup for titles: an unknown code goes into the lead protocol,
    ''' and a known one sets the contact's ContactTitle to the record's name.
    ''' </summary>
    Private Function mbCheckContactTitle(ByVal oClientInfo As ClientInfo, ByVal oNodeContactTitle As XmlNode, ByVal sContactTitle As String, ByVal lInternalAddressID As String, ByVal lInternalContactID As Integer) As Boolean
        Dim sParams, sContactTitleName, sContactTitleDesc, sLastTransferProtocolEntry As String

        If sContactTitle = "" Then Return True

        sContactTitleName = oNodeContactTitle.selectSingleNode("ContactTitleName").text
        sContactTitleDesc = oNodeContactTitle.selectSingleNode("ContactTitleDesc").text


        If sContactTitleName <> "" Then
            If Not gbDBExists(oClientInfo, "ContactTitleName", "tdContactTitles", "ContactTitleName=" & gsStr2Sql(sContactTitle), enDS) Then
                'update leads with ContactTitle information
                sLastTransferProtocolEntry = gsTranslate(oClientInfo, "Titel:") & sContactTitleName & " , " & sContactTitleDesc & "| "
                sParams = "LeadTransferProtocoll=ISNULL(LeadTransferProtocoll,'') + " & gsStr2Sql(sLastTransferProtocolEntry)

                glDBUpdate(oClientInfo, "tdLeads", sParams, "AddressID=" & lInternalAddressID)
            Else
                sParams = "ContactTitle=" & gsStr2Sql(sContactTitleName)
                glDBUpdate(oClientInfo, "tdContacts", sParams, "ContactID=" & lInternalContactID)

            End If
        End If
        Return True
    End Function


    ''' <summary>
    ''' Same pattern for AddrTitle, but keyed only by TitleID. The parameter is replaced by the
    ''' TitleID from the AddrTitles record, which is both checked and stored.
    ''' </summary>
    Private Function mbCheckContactAddrTitle(ByVal oClientInfo As ClientInfo, ByVal oNodeContactAddrTitle As XmlNode, ByVal sContactAddrTitle As String, ByVal lInternalAddressID As String, ByVal lInternalContactID As Integer) As Boolean
        Dim sParams, sLastTransferProtocolEntry As String

        If sContactAddrTitle = "" Then Return True

        ' From here on the TitleID replaces the value from the contact record, so an empty TitleID
        ' skips both branches.
        sContactAddrTitle = oNodeContactAddrTitle.selectSingleNode("TitleID").text


        If sContactAddrTitle <> "" Then
            If Not gbDBExists(oClientInfo, "TitleID", "tdAddressTitles", "TitleID=" & gsStr2Sql(sContactAddrTitle), enDS) Then
                'update leads with ContactTitle information
                sLastTransferProtocolEntry = gsTranslate(oClientInfo, "Anrede:") & sContactAddrTitle & "| "
                sParams = "LeadTransferProtocoll=ISNULL(LeadTransferProtocoll,'') + " & gsStr2Sql(sLastTransferProtocolEntry)

                glDBUpdate(oClientInfo, "tdLeads", sParams, "AddressID=" & lInternalAddressID)
            Else
                sParams = "AddrTitle=" & gsStr2Sql(sContactAddrTitle)
                glDBUpdate(oClientInfo, "tdContacts", sParams, "ContactID=" & lInternalContactID)
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Same pattern for professions; a known value sets the contact's Profession column.
    ''' </summary>
    Private Function mbCheckContactProfession(ByVal oClientInfo As ClientInfo, ByVal oNodeContactProfessions As XmlNode, ByVal sContactProfessions As String, ByVal lInternalAddressID As String, ByVal lInternalContactID As Integer) As Boolean
        Dim sParams, sContactProfessionName, sContactProfessionDesc, sLastTransferProtocolEntry As String

        If sContactProfessions = "" Then Return True

        sContactProfessionName = oNodeContactProfessions.selectSingleNode("ContactProfessionName").text
        sContactProfessionDesc = oNodeContactProfessions.selectSingleNode("ContactProfessionDesc").text


        If sContactProfessionName <> "" Then
            If Not gbDBExists(oClientInfo, "ContactProfessionName", " tdContactProfessions", "ContactProfessionName=" & gsStr2Sql(sContactProfessions), enDS) Then
                'update leads with ContactProfession information
                sLastTransferProtocolEntry = gsTranslate(oClientInfo, "Akademischer Grad:") & sContactProfessionName & " , " & sContactProfessionDesc & "| "
                sParams = "LeadTransferProtocoll=ISNULL(LeadTransferProtocoll,'') + " & gsStr2Sql(sLastTransferProtocolEntry)

                glDBUpdate(oClientInfo, "tdLeads", sParams, "AddressID=" & lInternalAddressID)
            Else
                sParams = "Profession=" & gsStr2Sql(sContactProfessionName)
                glDBUpdate(oClientInfo, "tdContacts", sParams, "ContactID=" & lInternalContactID)
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Same pattern for departments; a known value sets the contact's Department column.
    ''' </summary>
    Private Function mbCheckContactDepartment(ByVal oClientInfo As ClientInfo, ByVal oNodeContactDepartment As XmlNode, ByVal sContactDepartment As String, ByVal lInternalAddressID As String, ByVal lInternalContactID As Integer) As Boolean
        Dim sParams, sContactDepartmentName, sContactDepartmentDesc, sLastTransferProtocolEntry As String

        If sContactDepartment = "" Then Return True

        sContactDepartmentName = oNodeContactDepartment.selectSingleNode("ContactDepartmentName").text
        sContactDepartmentDesc = oNodeContactDepartment.selectSingleNode("ContactDepartmentDesc").text


        If sContactDepartmentName <> "" Then
            If Not gbDBExists(oClientInfo, "ContactDepartmentName", "tdContactDepartments", "ContactDepartmentName=" & gsStr2Sql(sContactDepartment), enDS) Then
                'update leads with ContactDepartment information
                sLastTransferProtocolEntry = gsTranslate(oClientInfo, "Abteilung:") & sContactDepartmentName & " , " & sContactDepartmentDesc & "| "
                sParams = "LeadTransferProtocoll=ISNULL(LeadTransferProtocoll,'') + " & gsStr2Sql(sLastTransferProtocolEntry)

                glDBUpdate(oClientInfo, "tdLeads", sParams, "AddressID=" & lInternalAddressID)
            Else
                sParams = "Department=" & gsStr2Sql(sContactDepartmentName)
                glDBUpdate(oClientInfo, "tdContacts", sParams, "ContactID=" & lInternalContactID)

            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Same pattern for positions; a known value sets the contact's Position column.
    ''' </summary>
    Private Function mbCheckContactPosition(ByVal oClientInfo As ClientInfo, ByVal oNodeContactPosition As XmlNode, ByVal sContactPosition As String, ByVal lInternalAddressID As String, ByVal lInternalContactID As Integer) As Boolean
        Dim sParams, sContactPositionName, sContactPositionDesc, sLastTransferProtocolEntry As String

        If sContactPosition = "" Then Return True

        sContactPositionName = oNodeContactPosition.selectSingleNode("ContactPositionName").text
        sContactPositionDesc = oNodeContactPosition.selectSingleNode("ContactPositionDesc").text

        If sContactPositionName <> "" Then
            If Not gbDBExists(oClientInfo, "ContactPositionName", "tdContactPositions", "ContactPositionName=" & gsStr2Sql(sContactPosition), enDS) Then
                'update leads with ContactPosition information
                sLastTransferProtocolEntry = gsTranslate(oClientInfo, "Position:") & sContactPositionName & " , " & sContactPositionDesc & "| "
                sParams = "LeadTransferProtocoll=ISNULL(LeadTransferProtocoll,'') + " & gsStr2Sql(sLastTransferProtocolEntry)

                glDBUpdate(oClientInfo, "tdLeads", sParams, "AddressID=" & lInternalAddressID)
            Else
                sParams = "Position=" & gsStr2Sql(sContactPositionName)
                glDBUpdate(oClientInfo, "tdContacts", sParams, "ContactID=" & lInternalContactID)
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Fills an EmailClient with the subject and body arguments and with fixed sender, recipient
    ''' and format values. It is Shared and uses no instance state.
    ''' </summary>
    Private Shared Sub mProtokollMail(ByVal oClientInfo As ClientInfo, ByVal sSubject As String, ByVal sBody As String)
        Dim oMail As EmailClient
        Dim bError As Boolean

        oMail = New EmailClient
        bError = False

        ' Fill email object
        oMail.lMailFormat = 1
        oMail.sFrom = "Abo-Verwaltung <abo@vendor.example>"

        oMail.sTo = "developer@vendor.example"
        oMail.sSubject = sSubject
        oMail.sBody = sBody


    End Sub

    ''' <summary>
    ''' Puts task data for a lead into the session cache. Any action other than "Insert" gets the
    ''' update text, and a lead that is not found gives an empty description and address 0.
    ''' </summary>
    Private Sub mCreateTask(ByVal oClientInfo As ClientInfo, ByVal lNewLeadID As Integer, ByVal sAction As String)
        Dim sDesc As String
        Dim lAddressID As Integer
        Dim sLeadDesc As String = gsGetDBValue(oClientInfo, "LeadDesc", "tdLeads", "LeadID=" & gsStr2Sql(lNewLeadID.ToString), "", enDS)
        If sAction = "Insert" Then
            sDesc = gsTranslate(oClientInfo, "Neues Lead") & " " & sLeadDesc
        Else
            sDesc = gsTranslate(oClientInfo, "Lead wurde aktualisiert") & " " & sLeadDesc
        End If

        lAddressID = glGetDBValue(oClientInfo, "AddressID", "tdLeads", "LeadID=" & lNewLeadID, 0, enDS)

        ' The three values share the "BusinessLink"/"Task" keys, so a later call replaces the task
        ' data of an earlier one in the same session.
        oClientInfo.oSessionCache.gbSetValue("BusinessLink", "Task", "TaskDesc", sDesc)
        oClientInfo.oSessionCache.gbSetValue("BusinessLink", "Task", "EntityName", "Leads")
        oClientInfo.oSessionCache.gbSetValue("BusinessLink", "Task", "RecordID", lAddressID)
    End Sub

End Class
