Option Strict On
Option Explicit On

Imports dorrador.Sys.Main
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports dorrador.BusinessTasks.Base.General

''' <summary>
''' Imports a lead that a sender, identified by its partner number, delivers as an XML
''' dialog-parameter string, and merges it into the local address, contact, lead, opportunity and
''' competitor tables. OnBefore hands the XML and caller number to mbSaveData, which runs the steps
''' in a fixed order: address, then lead (with source, state, opportunity, competitors and address
''' attributes), then contacts, delivery address and a closing protocol line. Every mbSave* method
''' reparses the same XML string. The sender's IDs in RecordLeadBusinessLinks are matched against
''' tdLeadBusinessLinks to choose between insert and update.
''' </summary>
Public Class TransferLeads
    Implements ISysEvents2


    ''' <summary>
    ''' Left empty, because all transfer work happens in OnBefore and nothing runs after the
    ''' published event.
    ''' </summary>
    Public Sub OnAfter(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bError As Boolean, ByRef sMsg As String) Implements ISysEvents2.OnAfter

    End Sub


    ''' <summary>
    ''' Entry point for the transfer. oParam must be a DynamicObject, since CType throws otherwise
    ''' before any save starts. It carries the XML under "Params" and the sender's partner number
    ''' under "CallerNumber". The outcome is reported only through sMsg: "OK" on success, otherwise
    ''' the translated failure prefix followed by the detail left by mbSaveData. bCancel is not
    ''' assigned.
    ''' </summary>
    Public Sub OnBefore(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bCancel As Boolean, ByRef sMsg As String) Implements ISysEvents2.OnBefore
        Dim oGeneralParam As DynamicObject = CType(oParam, DynamicObject)

        ' The XML string is passed on unchanged to every save method, which each parse it again.
        ' The caller number is later resolved to a local PartnerID through
        ' tdPartners.PartnerNumber.
        Dim sXML As String = oGeneralParam.sProp("Params", "")
        Dim sCallerNumber As String = oGeneralParam.sProp("CallerNumber", "")

        'Saving the data of the transferred lead
        If mbSaveData(oClientInfo, sXML, sCallerNumber, sMsg) = False Then
            ' sMsg already holds the detail set by mbSaveData, such as the partner-conflict text
            ' or a parse message. The translated prefix is placed in front of it, and the combined
            ' text goes to the system log.
            sMsg = Dictionary.gsTranslate(oClientInfo, "Fehler beim Weiterleiten des Leads.") & sMsg
            oClientInfo.LogSysEvent("TransferLead:" & sMsg)
        Else
            ' Success overwrites whatever message mbSaveData left behind, so the publisher can
            ' test for the literal "OK".
            sMsg = "OK"
        End If

    End Sub


    ''' <summary>
    ''' Runs the whole transfer for one XML payload and returns True only when both the lead save
    ''' and the contact save succeed. The ID returned by mbSaveAddressData is the local tdAddresses
    ''' key, kept in lLeadID, and it ties every later step together. It is the local address for
    ''' mbSaveLeadData and mbSaveContactsData, and the key SetTransferProtocollEnd uses to find the
    ''' lead rows. Any exception in these steps is logged and turns the result into False.
    ''' </summary>
    Private Function mbSaveData(ByVal oClientInfo As ClientInfo, ByVal sXML As String, ByVal sCallerNumber As String, ByRef sMsg As String) As Boolean
        '
        '   Parameters:
        '   oClientInfo:        ClientInfo-Object for the actual user
        '   sXML:               Parameters from the Dialog Lead
        '
        '
        Dim lLeadID As String
        ' Receives the AddressID element of the incoming address record, which is the sender's own
        ' key. mbSaveAddressData stores it as AddressERPID or as
        ' tdLeadBusinessLinks.ExternalAddressID, and mbSaveLeadData uses it to find that link row
        ' again.
        Dim lInternalAddressID As String

        ' The address node provides both the sender's AddressID and the field values for a new
        ' tdAddresses row. The marketing and address-group nodes are selected alongside it and
        ' handed to mbSaveAddressData.
        Dim oNodeAddress As XmlNode
        Dim oNodeMarketing As XmlNode
        Dim oNodeAddressGroup As XmlNode

        Dim oXML As XmlDocument
        Dim sOrigin As String


        ' Everything after the parse check sits in one Try. An exception in any step, such as a
        ' .text access on an element that is not there, therefore ends the transfer with False and
        ' a log entry instead of reaching OnBefore.
        Try
            oXML = New XmlDocument

            'Check if de parameters were transferred correctly 
            If Not oXML.loadXML(sXML) Then
                ' The raw XML is appended so the log shows exactly what failed to parse. OnBefore
                ' prefixes the message again before logging it a second time.
                sMsg = Dictionary.gsTranslate(oClientInfo, "Error - Fehler bei der Parameterübergabe ") & sXML
                oClientInfo.LogSysEvent(sMsg)
                Return False
            End If

            'Search for the parameter settings in the XmlDocument xml
            oNodeAddress = oXML.documentElement.selectSingleNode("//DlgParams/RecordAddress/RECORD")
            oNodeMarketing = oXML.documentElement.selectSingleNode("//DlgParams/RecordMarketingAttributes/RECORD")
            oNodeAddressGroup = oXML.documentElement.selectSingleNode("//DlgParams/RecordAddressGroup/RECORD")


            'Get the Address ID from the target factory system
            lInternalAddressID = oNodeAddress.selectSingleNode("AddressID").text

            ' The origin "Address" makes mbSaveAddressData consult and write tdLeadBusinessLinks
            ' for the main lead address. It also makes mbSaveContactsData read the contacts from
            ' RecordContacts.
            sOrigin = "Address"

            'save the address and the LeadBusinessLink
            lLeadID = mbSaveAddressData(oClientInfo, sXML, lInternalAddressID, oNodeAddress, oNodeMarketing, oNodeAddressGroup, sOrigin, sMsg)

            ' mbSaveAddressData sets sMsg to "OK" only on success and returns the local AddressID
            ' in lLeadID. Every other outcome is reported with the same translated
            ' partner-conflict text, whether it is the "Error" marker for an address already
            ' transferred by another sender partner, a parse failure or an exception text. Nothing
            ' further is saved in that case.
            If sMsg <> "OK" Then
                sMsg = Dictionary.gsTranslate(oClientInfo, "Diese Adresse wurde bereits einem Partner zugeordnet!")
                Return False
            End If

            ' The local address ID and the sender's AddressID are passed as a pair. mbSaveLeadData
            ' uses them to find the link row that mbSaveAddressData created. The result is kept in
            ' the function's return variable so the contact step below can combine with it.
            If mbSaveLeadData(oClientInfo, sXML, lLeadID, lInternalAddressID, sCallerNumber) = False Then
                mbSaveData = False
            Else
                mbSaveData = True
            End If

            'Saving ContactsData

            sOrigin = "Address"

            ' mbSaveContactsData is evaluated first, so contacts are saved even when the lead save
            ' above failed. The result stays True only if both succeeded. Example: lead True and
            ' contacts False gives False, and lead False with contacts True also gives False.
            If mbSaveContactsData(oClientInfo, sXML, lLeadID, sOrigin) = False OrElse mbSaveData = False Then
                mbSaveData = False
            Else
                mbSaveData = True
            End If


            ' The delivery-address link is attempted only after a fully successful save. Its own
            ' return value is ignored, so a failure there only shows up in the log written by
            ' mbSaveDeliveryAddress.
            If mbSaveData Then
                'transfer delivery Address 
                mbSaveDeliveryAddress(oClientInfo, sXML)
            End If

            ' Runs whether or not the lead and contact saves succeeded, as long as no exception
            ' occurred first. It ends the protocol text of the lead rows on this address with a
            ' line break.
            SetTransferProtocollEnd(oClientInfo, lLeadID)

        Catch oEx As Exception
            ' The exception text goes only to the system log. It is not copied into sMsg, so
            ' OnBefore reports whatever message the last step left.
            mbSaveData = False
            oClientInfo.LogSysEvent("Fehler bei mbSaveData: Err:" & oEx.Message)
        End Try

    End Function


    ''' <summary>
    ''' Closes one transfer by appending a carriage return and line feed to LeadTransferProtocoll.
    ''' The parameter receives the local AddressID from mbSaveData and is placed into the filter
    ''' without quoting, so it has to be numeric text. The current protocol is read in VB and
    ''' written back as a whole. For example, "AP:M1 -&gt;" becomes "AP:M1 -&gt;" followed by the
    ''' line break, and an empty protocol becomes just the line break. It returns True whenever it
    ''' completes, and database exceptions propagate to the caller's Try.
    ''' </summary>
    Private Function SetTransferProtocollEnd(ByVal oClientInfo As ClientInfo, ByVal lInternalAddressID As String) As Boolean
        '
        '   Called by: mbSaveData
        '
        Dim sLeadTransferProtocoll As String
        Dim sTransferProtocollDiv As String
        Dim sValue As String

        'Get the transfer protocol of the lead
        sLeadTransferProtocoll = DataMethods.gsGetDBValue(oClientInfo, "LeadTransferProtocoll", "tdLeads", "AddressID=" & lInternalAddressID)
        sTransferProtocollDiv = StringFunctions.vbCrLf()
        ' Either branch ends with the separator. The first keeps the notes gathered during this
        ' transfer in front of it, and the second writes the separator alone.
        If sLeadTransferProtocoll <> "" Then
            sValue = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(sLeadTransferProtocoll & sTransferProtocollDiv)
        Else
            sValue = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(sTransferProtocollDiv)
        End If

        ' Every tdLeads row with this AddressID receives the same text, built from the single
        ' value read above.
        DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sValue, "AddressID=" & lInternalAddressID)


        Return True
    End Function


    ''' <summary>
    ''' Links the sender partner's address to the lead address in tdDeliveryAddresses under the
    ''' "Leads" link type. The sender's Internal* IDs from RecordLeadBusinessLinks are compared with
    ''' the External* columns of tdLeadBusinessLinks. The matched row's InternalAddressID and
    ''' InternalPartnerID give the local address and partner, and tdPartners supplies that partner's
    ''' AddressID. Returns False on a parse failure or an exception, both logged, and otherwise True
    ''' even when nothing was inserted.
    ''' </summary>
    Private Function mbSaveDeliveryAddress(ByVal oClientInfo As ClientInfo, ByVal sXML As String) As Boolean
        '
        '   to integrate a new deliveryaddress into the Sourcesystem
        '
        '   Called by: mbSaveData
        '
        Dim bOK As Boolean = True
        Dim oNode As XmlNode
        'variable definitions for the executable procedure
        Dim sExternalAddressID As String
        Dim sExternalLeadID As String
        Dim sExternalOpportunityID As String
        Dim sExternalPartnerID As String
        Dim lInternalAddressID As Integer
        Dim lInternalLeadID As Integer
        Dim lPartnerAddressID As Integer
        Dim lInternalPartnerID As Integer

        'parameters from the client
        Dim oXML As XmlDocument = New XmlDocument
        Dim sSQL As String
        Dim sErrorMsg As String
        Dim sWhere As String

        Dim lLinkType As Integer
        Dim lCount As Integer

        'Check if de parameters were transferred correctly 
        If Not oXML.loadXML(sXML) Then
            sErrorMsg = Dictionary.gsTranslate(oClientInfo, "Error - Fehler bei der Parameterübergabe ") & sXML
            oClientInfo.LogSysEvent(sErrorMsg)
            Return False
        End If

        'Search for the parameter settings in the XmlDocument xml
        oNode = oXML.documentElement.selectSingleNode("//DlgParams/RecordLeadBusinessLinks/RECORD")


        Try
            'Get the AddressID from the client system 
            sExternalAddressID = oNode.selectSingleNode("InternalAddressID").text

            sExternalLeadID = oNode.selectSingleNode("InternalLeadID").text
            sExternalOpportunityID = oNode.selectSingleNode("InternalOpportunityID").text
            sExternalPartnerID = oNode.selectSingleNode("InternalPartnerID").text

            ' Example: sender IDs 55, 7 and 3 select the link row whose ExternalAddressID,
            ' ExternalLeadID and ExternalPartnerID hold 55, 7 and 3. The same filter feeds the
            ' three lookups below, so they read their values from the same row.
            sWhere = "ExternalAddressID=" & DataTools.gsStr2Sql(sExternalAddressID) & " AND ExternalLeadID=" & DataTools.gsStr2Sql(sExternalLeadID) & " AND ExternalPartnerID=" & DataTools.gsStr2Sql(sExternalPartnerID)

            lInternalAddressID = DataMethods.glGetDBValue(oClientInfo, "InternalAddressID", "tdLeadBusinessLinks", sWhere)
            lInternalLeadID = DataMethods.glGetDBValue(oClientInfo, "InternalLeadID", "tdLeadBusinessLinks", sWhere)

            lInternalPartnerID = DataMethods.glGetDBValue(oClientInfo, "InternalPartnerID", "tdLeadBusinessLinks", sWhere)

            ' The partner's own address becomes the AddressID side of the delivery link, and the
            ' lead's local address becomes the DeliveryAddressID side.
            lPartnerAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdPartners", "PartnerID=" & lInternalPartnerID)

            'build an SQL 
            'get the record from table tdDeliveryAddresses
            lLinkType = mlGetLinkType(oClientInfo)
            sWhere = "AddressID=" & lPartnerAddressID & " AND DeliveryAddressID=" & lInternalAddressID & " AND LinkType=" & lLinkType
            ' Example: partner address 500, lead address 812 and link type 3 count the rows
            ' matching AddressID=500 AND DeliveryAddressID=812 AND LinkType=3. Only a count of 0
            ' leads to an insert, so repeated transfers of the same lead add no second row.
            lCount = DataMethods.glGetDBCount(oClientInfo, "tdDeliveryAddresses", sWhere, "DeliveryAddressID")

            If lCount = 0 Then
                'get the link type from the sourcesystem (LinkType = Leads)
                lLinkType = mlGetLinkType(oClientInfo)

                ' A local address ID of 0 skips the insert, so no delivery row is written with
                ' DeliveryAddressID 0.
                If lInternalAddressID <> 0 Then
                    'build the SQL statement for tdDeliverAddresses
                    sSQL = "INSERT INTO tdDeliveryAddresses(AddressID,DeliveryAddressID,LinkType) VALUES(" _
                        & lPartnerAddressID & "," _
                        & lInternalAddressID & "," _
                        & lLinkType & ")"
                    DataMethods2.glDBExecute(oClientInfo, sSQL)

                End If
            End If


        Catch oEx As Exception
            ' Failures are only logged and reported through the return value, which mbSaveData
            ' does not evaluate.
            oClientInfo.LogSysEvent("TransferLeads.mbSaveDeliveryAddress Exception:" & oEx.Message)
            bOK = False
        End Try

        Return bOK

    End Function


    ''' <summary>
    ''' Returns the LinkTypeID of the tdAddressLinkTypes row whose description is 'Leads', creating
    ''' that row first if it is missing. The ID is read back from the table after the optional
    ''' insert, so both cases return the stored row's ID. A new row takes its ID from
    ''' RecordID.glGetNextRecordID.
    ''' </summary>
    Private Function mlGetLinkType(ByVal oClientInfo As ClientInfo) As Integer
        '
        '   Called by: mbSaveDeliveryAddress
        '
        Dim lLinkTypeID As Integer
        Dim sSQL As String

        'load existing LinkTypeID from Table tdAddressLinkTypes where LinkTypeDesc = Leads
        If Not DataMethods.gbDBExists(oClientInfo, "LinkTypeID", "tdAddressLinkTypes", "LinkTypeDesc='Leads'") Then
            'Create a new LinkType
            lLinkTypeID = RecordID.glGetNextRecordID(oClientInfo, "tdAddressLinkTypes")
            ' Both description columns get fixed texts. Later calls find the row through
            ' LinkTypeDesc='Leads', so that value has to stay exactly as written here.
            sSQL = "INSERT INTO tdAddressLinkTypes(LinkTypeID,LinkTypeDesc,LinkTypeDesc2) " & _
                    "VALUES(" & lLinkTypeID & ",'Leads','Leads von')"

            DataMethods2.glDBExecute(oClientInfo, sSQL)
        End If

        lLinkTypeID = DataMethods.glGetDBValue(oClientInfo, "LinkTypeID", "tdAddressLinkTypes", "LinkTypeDesc='Leads'")

        Return lLinkTypeID
    End Function


    ''' <summary>
    ''' Finds or creates the local tdAddresses row for one incoming address record and returns its
    ''' AddressID as text. sMsg carries the status. It is "OK" together with the ID on success. It
    ''' is "Error" with an empty result when the matched address already has a lead transferred by a
    ''' different sender partner. It is a message text with an empty result after parse,
    ''' insert-expression or exception failures. lExternalAddressID is the sender's key for the
    ''' address. Only the origin "Address" reads and writes tdLeadBusinessLinks; "Opportunity" and
    ''' "Competitor" go straight to duplicate detection or insert.
    ''' </summary>
    Private Function mbSaveAddressData( _
        ByVal oClientInfo As ClientInfo, _
        ByVal sXML As String, _
        ByVal lExternalAddressID As String, _
        ByVal oNodeAddress As XmlNode, _
        ByVal oNodeMarketing As XmlNode, _
        ByVal oNodeAddressGroup As XmlNode, _
        ByVal sOrigin As String, _
        ByRef sMsg As String) As String
        '
        '   Called by:          mbSaveData, mbSaveLeadOpportunity, mbSaveLeadCompetitors
        '   Calling:            msDoubleCheck
        '   Writes Tables:      tdLeadBusinessLinks,tdAddresses
        '
        Dim arrTemp() As String
        Dim lAddressID As String
        Dim lCount As Integer
        Dim sExternalAddressID As String
        Dim sExternalLeadID As String
        Dim sExternalPartnerID As String
        Dim sInternalAddressID As String
        Dim sInternalLeadID As String
        Dim sInternalOpportunityID As String
        Dim sInternalPartnerID As String
        Dim lInternalAddressID As String
        Dim lNewAddressID As Integer
        Dim oNodeBusinessLink As XmlNode
        Dim oXML As XmlDocument
        'variable definition for the DoubleCheck
        Dim sDoubleCheck As String
        Dim sNumber As String
        Dim sInsertFields As String = ""
        Dim sID As String
        Dim sSQL As String
        Dim sInsertValues As String = ""


        'Initialisations
        lInternalAddressID = ""
        ' Starting from empty strings matters here. For origins other than "Address" the link
        ' lookup is skipped and lInternalAddressID stays "", so the method always continues to
        ' duplicate detection or creation.
        lAddressID = ""
        sDoubleCheck = ""


        oXML = New XmlDocument

        'Check if de parameters were transferred correctly 
        If Not oXML.loadXML(sXML) Then
            sMsg = Dictionary.gsTranslate(oClientInfo, "Error - Fehler bei der Parameterübergabe ") & sXML
            oClientInfo.LogSysEvent(sMsg)
            Return ""
        End If

        ' This record holds the sender's IDs. Its Internal* elements are compared with the
        ' External* columns of tdLeadBusinessLinks, and its External* elements with the Internal*
        ' columns.
        oNodeBusinessLink = oXML.documentElement.selectSingleNode("//DlgParams/RecordLeadBusinessLinks/RECORD")


        'Third save the Address if there is not a double partner address number then make a doublecheck with an AddressAddressID from the client


        Try
            'Get the IDs of the LeadBusinessLink from the client system
            sInternalAddressID = oNodeBusinessLink.selectSingleNode("InternalAddressID").text
            sInternalLeadID = oNodeBusinessLink.selectSingleNode("InternalLeadID").text
            sInternalPartnerID = oNodeBusinessLink.selectSingleNode("InternalPartnerID").text

            ' Only the main lead address can reuse an earlier transfer. When the sender's address,
            ' lead and partner keys match a link row, its stored InternalAddressID is returned and
            ' tdAddresses is not touched.
            If sOrigin = "Address" Then
                lInternalAddressID = DataMethods.gsGetDBValue(oClientInfo, "InternalAddressID", "tdLeadBusinessLinks", _
                                                                "ExternalAddressID=" & DataTools.gsStr2Sql(sInternalAddressID) & " AND ExternalLeadID=" & DataTools.gsStr2Sql(sInternalLeadID) & _
                                                                " AND ExternalPartnerID=" & DataTools.gsStr2Sql(sInternalPartnerID))

            End If

            ' When no earlier link exists, the address record is turned into a column list and a
            ' value list through TemplateAddresses.xml. If the column list comes back empty,
            ' nothing is stored, and the method returns an empty ID together with sMsg "OK".
            If lInternalAddressID = "" Then
                'generate the sql insert command (CallAppComponent)
                If Not TableDefFunctions.gbBuildInsertExpression(oClientInfo, oNodeAddress.xml, oClientInfo.sAppPath & "/ie50/crm/Partner/leads/leadmain/TemplateAddresses.xml", _
                                                                sInsertFields, sInsertValues, sMsg) Then
                    'Fehler bei Generierung INSERT
                    sMsg = Dictionary.gsTranslate(oClientInfo, "Fehler bei Generierung INSERT:") & sMsg
                    oClientInfo.LogSysEvent(sMsg)
                    ' Besides the log entry, the error is queued in oClientInfo.oErrors. The empty
                    ' return stops the caller, because sMsg is no longer "OK".
                    oClientInfo.oErrors.bAdd(0, sMsg, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError)
                    Return ""
                End If


                If sInsertFields <> "" Then

                    If sOrigin = "Address" Or sOrigin = "Opportunity" Or sOrigin = "Competitor" Then
                        ' All three origins passed by the callers in this class take the duplicate
                        ' check. The named argument hands sDoubleCheck over by reference, so it
                        ' comes back holding the semicolon-separated AddressIDs of the matches.
                        sID = msDoubleCheck(oClientInfo, oNodeAddress, sIDs:=sDoubleCheck)
                    Else
                        sID = "OK"
                    End If

                    If sID = "DOUBLE" Then
                        arrTemp = StringFunctions.Split(sDoubleCheck, ";")
                        ' Only the first match is used. Example: sDoubleCheck "812;905" gives
                        ' arrTemp(0) = "812", so the lead is attached to address 812 and 905 is
                        ' ignored.
                        lAddressID = arrTemp(0)

                        If sOrigin = "Address" Then


                            Try
                                ' The business-link record is read again here, including the
                                ' External* elements that only this duplicate branch needs. The
                                ' inner Try turns any failure into an empty result, with the
                                ' exception text in sMsg.
                                sExternalAddressID = oNodeBusinessLink.selectSingleNode("ExternalAddressID").text
                                sExternalLeadID = oNodeBusinessLink.selectSingleNode("ExternalLeadID").text
                                sExternalPartnerID = oNodeBusinessLink.selectSingleNode("ExternalPartnerID").text
                                sInternalAddressID = oNodeBusinessLink.selectSingleNode("InternalAddressID").text
                                sInternalLeadID = oNodeBusinessLink.selectSingleNode("InternalLeadID").text
                                sInternalOpportunityID = oNodeBusinessLink.selectSingleNode("InternalOpportunityID").text
                                ' The sender's External* values are then compared with the
                                ' Internal* columns of tdLeadBusinessLinks, to see whether a link
                                ' already holds them.
                                sInternalPartnerID = oNodeBusinessLink.selectSingleNode("InternalPartnerID").text

                                'is a LeadBusinessLink between the partners already created ?
                                lCount = DataMethods.glGetDBCount(oClientInfo, "tdLeadBusinessLinks", _
                                                                                    "InternalAddressID=" & DataTools.gsStr2Sql(sExternalAddressID) & " AND InternalLeadID=" & DataTools.gsStr2Sql(sExternalLeadID) & _
                                                                                     " AND InternalPartnerID=" & DataTools.gsStr2Sql(sExternalPartnerID))

                                'is the link between the addresses negative we must create it
                                If lCount = 0 Then
                                    'Check if there is an address which is already connected to another partner
                                    lCount = DataMethods.glGetDBCount(oClientInfo, "tdLeads", "TransferDate is not null AND AddressID=" & lAddressID & " AND SenderPartnerID<>" & DataTools.gsStr2Sql(sInternalPartnerID))
                                    ' A transferred lead (TransferDate set) on the matched address
                                    ' from any other sender partner blocks the transfer. The
                                    ' "Error" marker makes mbSaveData report the partner-conflict
                                    ' message. Example: address 812 has a lead sent by partner 3,
                                    ' and partner 9 now sends the same address, so the count is 1
                                    ' and nothing is written.
                                    If lCount <> 0 Then
                                        sMsg = "Error"
                                        Return ""
                                    End If

                                    ' A link from the sender's address key to the matched local
                                    ' address is inserted only once. Its partner and lead columns
                                    ' take the sender's own IDs, so later lookups keyed on those
                                    ' IDs can find it.
                                    lCount = DataMethods.glGetDBCount(oClientInfo, "tdLeadBusinessLinks", _
                                                                                    "ExternalAddressID=" & DataTools.gsStr2Sql(lExternalAddressID) & " AND InternalAddressID=" & lAddressID)
                                    'is the link between the addresses negative we must create it
                                    If lCount = 0 Then
                                        sSQL = ""
                                        sSQL = "INSERT INTO tdLeadBusinessLinks(ExternalAddressID,InternalAddressID,ExternalPartnerID,ExternalLeadID)VALUES(" _
                                            & DataTools.gsStr2Sql(lExternalAddressID) & "," _
                                            & DataTools.gsStr2Sql(lAddressID) & "," _
                                            & DataTools.gsStr2Sql(sInternalPartnerID) & "," _
                                            & DataTools.gsStr2Sql(sInternalLeadID) & ")"

                                        DataMethods2.glDBExecute(oClientInfo, sSQL)
                                    End If
                                Else
                                    'there is a LeadBusinessLink 
                                    'update the LeadBusinessLink table with the internal address id, the internal lead id and the internal partner id
                                    sSQL = "ExternalAddressID=" & DataTools.gsStr2Sql(sInternalAddressID) & _
                                           ",ExternalLeadID=" & DataTools.gsStr2Sql(sInternalLeadID) & _
                                           ",ExternalPartnerID=" & DataTools.gsStr2Sql(sInternalPartnerID)

                                    ' An existing link found through the sender's External* values
                                    ' is re-keyed. Its External* columns are overwritten with the
                                    ' sender's current Internal* IDs, so the lookups by those IDs
                                    ' elsewhere in this class match it afterwards.
                                    DataMethods2.glDBUpdate(oClientInfo, "tdLeadBusinessLinks", sSQL, _
                                                                "InternalAddressID=" & DataTools.gsStr2Sql(sExternalAddressID) & _
                                                                " AND InternalLeadID=" & DataTools.gsStr2Sql(sExternalLeadID) & _
                                                                " AND InternalPartnerID=" & DataTools.gsStr2Sql(sExternalPartnerID))

                                End If



                            Catch oEx As Exception
                                ' Only failures inside the duplicate branch land here. They return
                                ' before the outer Catch is reached, with the exception text in
                                ' sMsg.
                                oClientInfo.LogSysEvent("TransferLeads.mbSaveAddressData.DoubleCheck:" & oEx.Message)
                                sMsg = oEx.Message
                                Return ""
                            End Try

                        End If

                    Else
                        ' create the new Address

                        'set a new addressID
                        lNewAddressID = RecordID.glGetNextRecordID(oClientInfo, "tdAddresses")

                        'set a new number for the address
                        sNumber = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "Addresses")

                        ' The new row gets the next AddressID and a generated AddressNumber.
                        ' CreationDate and CreationUser are added only when the template output
                        ' lacks them. The test is a substring search on the column list, so any
                        ' column whose name contains the text also counts. Example: the fields
                        ' "Name1,City" become "Name1,City,CreationDate,CreationUser", and the
                        ' current time and user are appended to the values.
                        If StringFunctions.InStr(1, sInsertFields, "CreationDate") = 0 Then
                            sInsertFields = sInsertFields & ",CreationDate"
                            sInsertValues = sInsertValues & "," & DataTools.gsDateTime2Sql(System.DateTime.Now)
                        End If

                        If StringFunctions.InStr(1, sInsertFields, "CreationUser") = 0 Then
                            sInsertFields = sInsertFields & ",CreationUser"
                            sInsertValues = sInsertValues & "," & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser)
                        End If


                        'build an SQL 
                        sSQL = "INSERT INTO tdAddresses(AddressID,AddressNumber,AddressERPID," & sInsertFields & ")" _
                        & "VALUES (" & lNewAddressID & "," _
                        & DataTools.gsStr2Sql(sNumber) & "," _
                        & DataTools.gsStr2Sql(lExternalAddressID) & "," _
                        & sInsertValues & ")"

                        ' AddressERPID keeps the sender's key passed in lExternalAddressID. The
                        ' template's columns and values follow the three fixed columns in the same
                        ' order.
                        DataMethods2.glDBExecute(oClientInfo, sSQL)

                        'return the new AddressID
                        lAddressID = CStr(lNewAddressID)

                        If sOrigin = "Address" Then
                            ' For the main address, a bare link row holding only the two address
                            ' keys is added. mbSaveLeadData later fills in its lead and partner
                            ' columns by matching exactly this address pair.
                            lCount = DataMethods.glGetDBCount(oClientInfo, "tdLeadBusinessLinks", _
                                            "ExternalAddressID=" & DataTools.gsStr2Sql(lExternalAddressID) & " AND InternalAddressID=" & DataTools.gsStr2Sql(lAddressID))

                            If lCount = 0 Then

                                sSQL = ""
                                sSQL = "INSERT INTO tdLeadBusinessLinks(ExternalAddressID,InternalAddressID)VALUES(" _
                                    & DataTools.gsStr2Sql(lExternalAddressID) & "," _
                                    & DataTools.gsStr2Sql(lAddressID) & ")"

                                DataMethods2.glDBExecute(oClientInfo, sSQL)

                            End If
                        End If
                    End If
                End If
            Else
                ' An address that is already linked through an earlier transfer is reused as it
                ' is, and its fields are not updated from the new record.
                lAddressID = lInternalAddressID
            End If


        Catch oEx As Exception
            oClientInfo.LogSysEvent("TransferLeads.mbSaveAddressData Exception:" & oEx.Message)
            sMsg = oEx.Message
            Return ""

        End Try

        ' Reaching this point counts as success, even when no insert fields were produced and the
        ' returned ID is empty.
        sMsg = "OK"
        Return lAddressID



    End Function


    ''' <summary>
    ''' Saves the contacts of one address, choosing the container by origin. "Address" reads
    ''' RecordContacts and "Opportunity" reads RecordContactsOpp. "Competitor" reads
    ''' RecordContactsComp below the child named RECORD plus the competitor's CompetitorERPID. A
    ''' contact is created only when no contact on the address has the same ContactERPID and, if a
    ''' first name was sent, none has the same first and last name. Existing contacts are left
    ''' unchanged. Returns False on a parse or insert-expression failure and True otherwise.
    ''' Exceptions are not caught here and reach the caller's handler.
    ''' </summary>
    Private Function mbSaveContactsData( _
        ByVal oClientInfo As ClientInfo, _
        ByVal sXML As String, _
        ByVal lInternalAddressID As String, _
        ByVal sOrigin As String) As Boolean
        '
        '   Called by:          mbSaveData, mbSaveLeadOpportunity, mbSaveLeadCompetitors
        '   Calling:            mbCheck...
        '   Writes Tables:      tdContacts, tdLeads
        '
        Dim lContactID As Integer
        'for the Contactnumber
        Dim lContactNumberCount As Integer
        Dim sContactERPID As String
        Dim sContactNumber As String
        Dim sContactGroup As String
        Dim sContactTitle As String
        Dim sPosition As String
        Dim sDepartment As String
        Dim lLeadMainContact As Integer
        Dim lMainContactCount As Integer
        Dim lCount As Integer
        Dim sProfession As String
        Dim sAddrTitle As String
        Dim sMatchcode As String

        Dim oNode As XmlNode = Nothing
        Dim oNodeContact As XmlNode = Nothing
        Dim oNodeRecord As XmlNode = Nothing
        Dim oNodeContactGroup As XmlNode
        Dim oNodeContactTitle As XmlNode
        Dim oNodeContactPosition As XmlNode
        Dim oNodeContactDepartment As XmlNode
        Dim oNodeContactProfession As XmlNode
        Dim oNodeContactAddrTitle As XmlNode

        oNodeContactGroup = Nothing
        oNodeContactTitle = Nothing
        oNodeContactPosition = Nothing
        oNodeContactDepartment = Nothing
        oNodeContactProfession = Nothing
        oNodeContactAddrTitle = Nothing

        Dim sContact As String = ""
        Dim sName As String
        Dim sInsertFields As String
        Dim sSQL As String
        Dim sError As String
        Dim sProtocoll As String
        Dim oXML As XmlDocument
        Dim sContactID As String
        Dim sFirstName As String
        Dim sLastName As String
        Dim sInsertValues As String = ""
        Dim sAddressNumber As String



        'Initialization
        sError = ""
        sName = ""
        sInsertFields = ""
        sAddressNumber = ""
        sSQL = ""
        sMatchcode = ""

        oXML = New XmlDocument

        'Check if de parameters were transferred correctly 
        If Not oXML.loadXML(sXML) Then
            sError = Dictionary.gsTranslate(oClientInfo, "Error - Fehler bei der Parameterübergabe ") & sXML
            oClientInfo.LogSysEvent(sError)
            Return False
        End If

        Select Case sOrigin

            Case "Address"
                oNodeContact = oXML.documentElement.selectSingleNode("//DlgParams/RecordContacts")

            Case "Opportunity"
                oNodeContact = oXML.documentElement.selectSingleNode("//DlgParams/RecordContactsOpp")

            Case "Competitor"
                ' The competitor row must already exist for this address, because its
                ' CompetitorERPID forms part of the path. Example: CompetitorERPID 42 selects
                ' RecordLeadCompetitors/RECORD42/RecordLeadCompetitorsAddress/RecordContactsComp.
                ' mbSaveLeadCompetitors creates the competitor before calling this method.
                sName = DataMethods.gsGetDBValue(oClientInfo, "CompetitorERPID", "tdCompetitors", "AddressID=" & lInternalAddressID)
                oNodeContact = oXML.documentElement.selectSingleNode("//DlgParams/RecordLeadCompetitors/RECORD" & sName & "/RecordLeadCompetitorsAddress/RecordContactsComp")

        End Select

        ' Without a container no contacts were sent, and the method returns True without touching
        ' the database.
        If Not oNodeContact Is Nothing Then

            For Each oNode In oNodeContact.childNodes

                sContact = oNode.nodeName
                ' Each child's name is used to build both relative and absolute paths, and
                ' selectSingleNode returns the first match. Children therefore need distinct names
                ' to be read separately.
                oNodeRecord = oNodeContact.selectSingleNode(sContact & "/RECORD")

                Select Case sOrigin
                    Case "Address"
                        oNodeContactGroup = oXML.documentElement.selectSingleNode("//DlgParams/RecordContacts/" & sContact & "/RecordContactGroups/RECORD")
                        oNodeContactTitle = oXML.documentElement.selectSingleNode("//DlgParams/RecordContacts/" & sContact & "/RecordContactTitles/RECORD")
                        oNodeContactPosition = oXML.documentElement.selectSingleNode("//DlgParams/RecordContacts/" & sContact & "/RecordContactPositions/RECORD")
                        oNodeContactDepartment = oXML.documentElement.selectSingleNode("//DlgParams/RecordContacts/" & sContact & "/RecordContactDepartments/RECORD")
                        oNodeContactProfession = oXML.documentElement.selectSingleNode("//DlgParams/RecordContacts/" & sContact & "/RecordContactProfessions/RECORD")
                        oNodeContactAddrTitle = oXML.documentElement.selectSingleNode("//DlgParams/RecordContacts/" & sContact & "/RecordContactAddrTitles/RECORD")

                    ' The Opportunity and Competitor branches select no AddrTitle record.
                    ' oNodeContactAddrTitle therefore keeps the value from an earlier iteration,
                    ' or Nothing.
                    Case "Opportunity"
                        oNodeContactGroup = oXML.documentElement.selectSingleNode("//DlgParams/RecordContactsOpp/" & sContact & "/RecordContactGroupsOpp/RECORD")
                        oNodeContactTitle = oXML.documentElement.selectSingleNode("//DlgParams/RecordContactsOpp/" & sContact & "/RecordContactTitlesOpp/RECORD")
                        oNodeContactPosition = oXML.documentElement.selectSingleNode("//DlgParams/RecordContactsOpp/" & sContact & "/RecordContactPositionsOpp/RECORD")
                        oNodeContactDepartment = oXML.documentElement.selectSingleNode("//DlgParams/RecordContactsOpp/" & sContact & "/RecordContactDepartmentsOpp/RECORD")
                        oNodeContactProfession = oXML.documentElement.selectSingleNode("//DlgParams/RecordContactsOpp/" & sContact & "/RecordContactProfessionsOpp/RECORD")

                    Case "Competitor"
                        oNodeContactGroup = oXML.documentElement.selectSingleNode("//DlgParams/RecordLeadCompetitors/RECORD" & sName _
                                                                                                            & "/RecordLeadCompetitorsAddress/RecordContactsComp/" & sContact & "/RecordContactGroupsComp/RECORD")

                        oNodeContactTitle = oXML.documentElement.selectSingleNode("//DlgParams/RecordLeadCompetitors/RECORD" & sName _
                                                                                                            & "/RecordLeadCompetitorsAddress/RecordContactsComp/" & sContact & "/RecordContactTitlesComp/RECORD")

                        oNodeContactPosition = oXML.documentElement.selectSingleNode("//DlgParams/RecordLeadCompetitors/RECORD" & sName _
                                                                                                            & "/RecordLeadCompetitorsAddress/RecordContactsComp/" & sContact & "/RecordContactPositionsComp/RECORD")

                        oNodeContactDepartment = oXML.documentElement.selectSingleNode("//DlgParams/RecordLeadCompetitors/RECORD" & sName _
                                                                                                            & "/RecordLeadCompetitorsAddress/RecordContactsComp/" & sContact & "/RecordContactDepartmentsComp/RECORD")

                        oNodeContactProfession = oXML.documentElement.selectSingleNode("//DlgParams/RecordLeadCompetitors/RECORD" & sName _
                                                                                                            & "/RecordLeadCompetitorsAddress/RecordContactsComp/" & sContact & "/RecordContactProfessionsComp/RECORD")

                End Select


                sContactERPID = oNodeRecord.selectSingleNode("ContactID").text
                sContactGroup = oNodeRecord.selectSingleNode("ContactGroup").text
                sContactTitle = oNodeRecord.selectSingleNode("ContactTitle").text
                sPosition = oNodeRecord.selectSingleNode("Position").text
                sDepartment = oNodeRecord.selectSingleNode("Department").text
                sProfession = oNodeRecord.selectSingleNode("Profession").text
                sAddrTitle = oNodeRecord.selectSingleNode("AddrTitle").text
                ' MainContact goes through CInt, so it has to be numeric text. An empty or
                ' non-numeric value raises an exception that ends the whole contact save.
                lLeadMainContact = CInt(oNodeRecord.selectSingleNode("MainContact").text)
                sMatchcode = oNodeRecord.selectSingleNode("Matchcode").text
                sFirstName = oNodeRecord.selectSingleNode("FirstName").text
                sLastName = oNodeRecord.selectSingleNode("LastName").text

                ' The name check runs only when a first name was sent. Without one, lCount is 0
                ' and only the ContactERPID check below can prevent a new contact. Example: first
                ' name A and last name B already present on the address give lCount 1, and the
                ' contact is skipped.
                If sFirstName <> "" Then
                    'is there the name of the contact already existing in the sourcesystem
                    lCount = DataMethods.glGetDBCount(oClientInfo, "tdContacts", _
                                "AddressID=" & lInternalAddressID & _
                                " AND FirstName=" & DataTools.gsStr2Sql(sFirstName) & _
                                " AND LastName=" & DataTools.gsStr2Sql(sLastName))
                Else
                    lCount = 0
                End If

                'is there the ContactID already in the db
                sContactID = DataMethods.gsGetDBValue(oClientInfo, "ContactID", "tdContacts", "ContactERPID=" & DataTools.gsStr2Sql(sContactERPID) & " AND AddressID=" & lInternalAddressID)

                ' A contact is created only when the name check found none and no contact on this
                ' address carries the ContactERPID. Every other case falls through to the empty
                ' Yes branch.
                If lCount = 0 Then
                    'No
                    If sContactID = "" Then


                        'Get the next ContactID from the table tdContacts
                        lContactID = RecordID.glGetNextRecordID(oClientInfo, "tdContacts")

                        'for the ContactNumber
                        'count all the contacts of this address
                        lContactNumberCount = DataMethods.glGetDBCount(oClientInfo, "tdContacts", "AddressID=" & lInternalAddressID, "ContactID") + 1
                        ' The ContactNumber is the address number plus the running count. Example:
                        ' AddressNumber "10045" with two contacts already on the address gives
                        ' lContactNumberCount 3 and ContactNumber "10045.3".
                        sAddressNumber = DataMethods.gsGetDBValue(oClientInfo, "AddressNumber", "tdAddresses", "AddressID=" & lInternalAddressID)

                        sContactNumber = sAddressNumber & "." & lContactNumberCount

                        'call the new InsertExpression
                        If Not TableDefFunctions.gbBuildInsertExpression(oClientInfo, oNodeRecord.xml, oClientInfo.sAppPath & "/ie50/crm/Partner/leads/leadmain/TemplateContacts.xml", _
                                                                        sInsertFields, sInsertValues, sError) Then
                            'Fehler bei Generierung INSERT
                            sError = Dictionary.gsTranslate(oClientInfo, "Fehler bei Generierung INSERT:") & sError
                            oClientInfo.oErrors.bAdd(0, sError, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError)
                            Exit Function
                        End If

                        ' If the template yields no columns, no contact row is inserted. The
                        ' protocol note and the lookup checks below still run for the reserved
                        ' lContactID.
                        If sInsertFields <> "" Then
                            ' Only one main contact is kept per address. If a contact already has
                            ' MainContact=-1, the incoming flag is cleared to 0; otherwise the
                            ' sender's value is stored. Example: the sender marks a second contact
                            ' with -1 while the first is already main, so it is stored as 0.
                            lMainContactCount = DataMethods.glGetDBCount(oClientInfo, "tdContacts", "AddressID=" & lInternalAddressID & " AND MainContact=-1")
                            If lMainContactCount <> 0 Then
                                lLeadMainContact = 0
                            End If

                            'build the insert statement
                            sSQL = "INSERT INTO tdContacts(ContactID,AddressID,ContactNumber,ContactERPID,MainContact," & sInsertFields & ")" _
                                         & "VALUES (" _
                                         & lContactID & "," _
                                         & DataTools.gsStr2Sql(lInternalAddressID) & "," _
                                         & DataTools.gsStr2Sql(sContactNumber) & "," _
                                         & DataTools.gsStr2Sql(sContactERPID) & "," _
                                         & lLeadMainContact & "," _
                                         & sInsertValues & ")"

                            DataMethods2.glDBExecute(oClientInfo, sSQL)

                        Else
                            oClientInfo.LogSysEvent("TransferLeads.SaveContactsData: No contact created")
                        End If


                        'append the contact to the transfer protocol of the lead
                        sProtocoll = Dictionary.gsTranslate(oClientInfo, "AP:") & sMatchcode & " ->"
                        ' The note is appended inside SQL. ISNULL makes sure a NULL protocol does
                        ' not swallow the text, and no prior read is needed. Every tdLeads row
                        ' with this AddressID receives it. Example: protocol "X" and matchcode
                        ' "M1" become "X" followed by the translated prefix, "M1" and " ->".
                        sSQL = "LeadTransferProtocoll=ISNULL(LeadTransferProtocoll,'') + " & DataTools.gsStr2Sql(sProtocoll)
                        DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sSQL, "AddressID=" & lInternalAddressID)
                        'END - Protocol

                        '
                        'mbCheck... = the function to make a changing item into a normal item.
                        '
                        'call of the normal item functions 
                        'are there system fields that were changed

                        'call the function mbCheckContactGroup
                        If sContactGroup <> "" Then
                            ' Each lookup check runs only for a value that was sent on the
                            ' contact. It receives the origin-specific lookup record chosen above
                            ' and the new contact's ID, which it uses to set the contact's column.
                            mbCheckContactGroup(oClientInfo, oNodeContactGroup, sContactGroup, lInternalAddressID, lContactID)
                        End If

                        'call the function mbCheckContactTitle
                        If sContactTitle <> "" Then
                            mbCheckContactTitle(oClientInfo, oNodeContactTitle, sContactTitle, lInternalAddressID, lContactID)
                        End If

                        'call the function mbCheckContactAddrTitle
                        If sAddrTitle <> "" Then
                            mbCheckContactAddrTitle(oClientInfo, oNodeContactAddrTitle, sAddrTitle, lInternalAddressID, lContactID)
                        End If

                        'call the function mbCheckContactPosition
                        If sPosition <> "" Then
                            mbCheckContactPosition(oClientInfo, oNodeContactPosition, sPosition, lInternalAddressID, lContactID)
                        End If

                        'call the function mbCheckContactDepartment 
                        If sDepartment <> "" Then
                            mbCheckContactDepartment(oClientInfo, oNodeContactDepartment, sDepartment, lInternalAddressID, lContactID)
                        End If

                        'call the functions mbCheckContactProfession
                        If sProfession <> "" Then
                            mbCheckContactProfession(oClientInfo, oNodeContactProfession, sProfession, lInternalAddressID, lContactID)
                        End If

                    End If

                Else
                    'Yes
                End If

            Next

        End If

        Return True

    End Function


    ''' <summary>
    ''' Inserts or updates the tdLeads row for this transfer, then saves its source, state,
    ''' opportunity, competitors and address attributes. lInternalAddressID is the local AddressID
    ''' from mbSaveAddressData, and lExternalAddressID is the sender's address key. sCallerNumber
    ''' resolves to the local PartnerID, which becomes both SenderPartnerID and PartnerID of a new
    ''' lead. Every Exit Function returns the default False. That happens on expression failures
    ''' (also queued in oClientInfo.oErrors), on an update that changes no row and on a failed
    ''' sub-step. Parse errors and exceptions give False as well.
    ''' </summary>
    Private Function mbSaveLeadData(ByVal oClientInfo As ClientInfo, ByVal sXML As String, ByVal lInternalAddressID As String, ByVal lExternalAddressID As String, ByVal sCallerNumber As String) As Boolean
        '
        '   Called by: mbSaveData
        '
        Dim dDate As Date
        Dim lExternalLeadID As String
        Dim sExternalOpportunityID As String
        Dim sExternalAddressID As String
        Dim sExternalLeadID As String
        Dim sExternalPartnerID As String
        Dim sInternalLeadID As String
        Dim lLeadID As String
        Dim lNewLeadID As String
        Dim lTransferID As Integer
        Dim oPara As DynamicObject
        Dim oNodeLead As XmlNode
        Dim oNodeLeadBusinessLinks As XmlNode

        Dim oXML As XmlDocument
        Dim oRecordset As Recordset

        Dim sInsertFields As String
        Dim sNumber As String
        Dim lLeadSource As String
        Dim lLeadState As String
        Dim sTransferProtocoll As String
        Dim sMsg As String
        Dim sInternalPartnerID As String
        Dim sSql As String
        Dim sInsertValues As String = ""
        Dim sRecord As String

        'Initialization
        sMsg = ""
        lLeadID = ""
        sInsertFields = ""

        oPara = New DynamicObject
        oXML = New XmlDocument

        'Check if de parameters were transferred correctly 
        If Not oXML.loadXML(sXML) Then
            oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler bei der Parameterübergabe:") & " " & oXML.parseError.reason, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError)
            Return False
        End If

        'Search for the parameter settings in the XmlDocument xml
        oNodeLead = oXML.documentElement.selectSingleNode("//DlgParams/RecordLead/RECORD")
        oNodeLeadBusinessLinks = oXML.documentElement.selectSingleNode("//DlgParams/RecordLeadBusinessLinks/RECORD")


        Try

            sExternalAddressID = oNodeLeadBusinessLinks.selectSingleNode("InternalAddressID").text
            sExternalLeadID = oNodeLeadBusinessLinks.selectSingleNode("InternalLeadID").text
            sExternalPartnerID = oNodeLeadBusinessLinks.selectSingleNode("InternalPartnerID").text

            ' The caller's partner number is the only source of the local partner, and every later
            ' lookup and insert in this method uses the ID found here.
            sInternalPartnerID = DataMethods.gsGetDBValue(oClientInfo, "PartnerID", "tdPartners", "PartnerNumber=" & DataTools.gsStr2Sql(sCallerNumber))

            'is the lead already saved (dont double this partner and lead)
            sInternalLeadID = DataMethods.gsGetDBValue(oClientInfo, "InternalLeadID", "tdLeadBusinessLinks", _
                                                "ExternalAddressID=" & DataTools.gsStr2Sql(sExternalAddressID) & _
                                                " AND ExternalLeadID=" & DataTools.gsStr2Sql(sExternalLeadID) & _
                                                " AND ExternalPartnerID=" & DataTools.gsStr2Sql(sExternalPartnerID))

            ' A lead counts as already transferred when the link row for the sender's address,
            ' lead and partner IDs holds an InternalLeadID. Failing that, a lead is searched whose
            ' address has the sender's address key as AddressERPID and whose LeadERPID is the
            ' sender's lead ID, sent by the same partner. Either hit switches to the update
            ' branch.
            If sInternalLeadID = "" Then
                'if the LeadBusinessLinks is not existing 
                'then check if the lead was already transfered to the sourcesystem
                sInternalLeadID = DataMethods.gsGetDBValue(oClientInfo, "L.LeadID", "tdLeads L INNER JOIN tdAddresses A ON L.AddressID = A.AddressID", _
                                                                                    "A.AddressERPID=" & DataTools.gsStr2Sql(sExternalAddressID) & " AND L.LeadERPID=" & DataTools.gsStr2Sql(sExternalLeadID) & _
                                                                                    " AND SenderPartnerID=" & DataTools.gsStr2Sql(sInternalPartnerID))

            End If

            lExternalLeadID = oNodeLead.selectSingleNode("LeadID").text

            ' Source and state use absolute paths. They are found in RecordLeadSource and
            ' RecordLeadState anywhere in the document rather than under the lead record. A
            ' missing element raises, and the lead save returns False.
            lLeadSource = oNodeLead.selectSingleNode("//DlgParams/RecordLeadSource/RECORD/SourceDesc").text
            lLeadState = oNodeLead.selectSingleNode("//DlgParams/RecordLeadState/RECORD/StateDesc").text

            ' A non-empty OpportunityID on the lead record is what later triggers
            ' mbSaveLeadOpportunity.
            sExternalOpportunityID = oNodeLead.selectSingleNode("OpportunityID").text

            'Save the lead 
            If sInternalLeadID = "" Then

                'generate the sql insert command (CallAppComponent)
                If Not TableDefFunctions.gbBuildInsertExpression(oClientInfo, oNodeLead.xml, oClientInfo.sAppPath & "/ie50/crm/Partner/leads/leadmain/TemplateLeads.xml", _
                                                                sInsertFields, sInsertValues, sMsg) Then
                    'Fehler bei Generierung INSERT
                    sMsg = Dictionary.gsTranslate(oClientInfo, "Fehler bei Generierung INSERT:") & sMsg
                    oClientInfo.oErrors.bAdd(0, sMsg, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError)
                    Exit Function
                End If

                ' As with addresses, an empty template column list means no lead is created.
                ' lLeadID then stays "" for the steps that follow.
                If sInsertFields <> "" Then

                    'Get the next LeadID from the table tdLeads
                    lNewLeadID = CStr(RecordID.glGetNextRecordID(oClientInfo, "tdLeads"))

                    ' One timestamp serves as the TransferDate, the protocol header and the
                    ' tdLeadTransfers row, so the three agree. CreationDate is written through
                    ' gsDate2Sql from a separate Now call.
                    dDate = System.DateTime.Now

                    ' The date is part of the text handed to gsTranslate, and the result starts
                    ' the new lead's protocol. The notes written by later steps are appended to
                    ' it.
                    sTransferProtocoll = Dictionary.gsTranslate(oClientInfo, "LeadTransfer am " & dDate & ": ")

                    sNumber = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "Leads")

                    'build the SQL Insert command
                    sSql = "INSERT INTO tdLeads(LeadID,LeadNumber,AddressID,LeadERPID,SenderPartnerID, PartnerID,TransferDate,CreationDate,LeadTransferProtocoll," & sInsertFields & ")" _
                           & "VALUES (" & DataTools.gsStr2Sql(lNewLeadID) _
                           & "," & DataTools.gsStr2Sql(sNumber) _
                           & "," & DataTools.gsStr2Sql(lInternalAddressID) _
                           & "," & DataTools.gsStr2Sql(sExternalLeadID) _
                           & "," & DataTools.gsStr2Sql(sInternalPartnerID) _
                           & "," & DataTools.gsStr2Sql(sInternalPartnerID) _
                           & "," & DataTools.gsDateTime2Sql(dDate) _
                           & "," & DataTools.gsDate2Sql(System.DateTime.Now) _
                           & "," & DataTools.gsStr2Sql(sTransferProtocoll) _
                           & "," & sInsertValues & ")"


                    ' LeadERPID stores the sender's lead ID, which the fallback lookup above
                    ' matches on later transfers. The template's columns and values follow the
                    ' fixed columns in the same order.
                    DataMethods2.glDBExecute(oClientInfo, sSql)

                    lLeadID = lNewLeadID
                    ' this action is a created so set the CreateAction
                    oPara.Prop("LeadID") = lNewLeadID
                    oPara.Prop("PartnerID") = sInternalPartnerID

                    ' Subscribers to the TransferLeads "Create" event receive the new LeadID and
                    ' PartnerID. Any exception they raise is swallowed, so the transfer continues.
                    Try
                        SysEvents.gbRaiseAfterEventObject(oClientInfo, "TransferLeads", "Create", "", oPara)
                    Catch oEx As Exception

                    End Try

                    'Insert the transfer in the Tables
                    lTransferID = RecordID.glGetNextRecordID(oClientInfo, "tdLeadTransfers")

                    'build an SQL 
                    sSql = ""
                    ' Each lead created here gets one tdLeadTransfers row, carrying the same
                    ' timestamp as its TransferDate.
                    sSql = "INSERT INTO tdLeadTransfers(TransferID, LeadID,PartnerID,TransferDate) VALUES (" _
                        & lTransferID & "," _
                        & DataTools.gsStr2Sql(lNewLeadID) & "," _
                        & DataTools.gsStr2Sql(sInternalPartnerID) & "," _
                        & DataTools.gsDateTime2Sql(dDate) & ")"

                    DataMethods2.glDBExecute(oClientInfo, sSql)


                    ' mCreateTask only places the task text, entity name and LeadID in the session
                    ' cache; it writes nothing to the database.
                    mCreateTask(oClientInfo, lNewLeadID, "Insert")


                    'update the LeadBusinessLink table with the internal lead id and the internal partner id
                    sSql = "ExternalLeadID=" & DataTools.gsStr2Sql(sExternalLeadID) & _
                            ",InternalLeadID= " & DataTools.gsStr2Sql(lLeadID) & _
                            ",ExternalPartnerID=" & DataTools.gsStr2Sql(sExternalPartnerID) & _
                            ",InternalPartnerID=" & DataTools.gsStr2Sql(sInternalPartnerID)

                    ' The link row added by mbSaveAddressData is found by its two address keys. It
                    ' receives the lead IDs and partner IDs of both sides.
                    DataMethods2.glDBUpdate(oClientInfo, "tdLeadBusinessLinks", sSql, _
                                                "ExternalAddressID=" & DataTools.gsStr2Sql(lExternalAddressID) & _
                                                " AND InternalAddressID=" & DataTools.gsStr2Sql(lInternalAddressID))

                End If
            Else
                '
                'check the record in the table tdLeads 
                'update the attributes from the client
                oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdLeads", "LeadID=" & sInternalLeadID)
                ' The stored lead row, converted to XML, is handed together with the incoming
                ' record and TemplateLeads.xml to gbBuildUpdateExpression. That call returns the
                ' assignment list in sSql, and an empty list means nothing is written.
                sRecord = DataTools.gsRecord2Xml(oRecordset, True)


                'update the record with the parameters from the client
                lLeadID = sInternalLeadID
                sSql = ""

                If Not TableDefFunctions.gbBuildUpdateExpression(oClientInfo, sRecord, oNodeLead.xml, oClientInfo.sAppPath & "/ie50/crm/Partner/leads/leadmain/TemplateLeads.xml", sSql, sMsg) Then
                    'Fehler bei Generierung UPDATE
                    sMsg = Dictionary.gsTranslate(oClientInfo, "Fehler bei Generierung UPDATE:") & sMsg
                    oClientInfo.oErrors.bAdd(0, sMsg, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError)
                    Exit Function
                End If

                ' An update that affects no row ends the lead save with False, before the event is
                ' raised and before the later steps run.
                If sSql <> "" Then
                    'save the record in the table tdLeads
                    If DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sSql, "LeadID=" & sInternalLeadID) = 0 Then
                        Exit Function
                    End If

                    ' this action is an update so set the UpdateAction
                    oPara.Prop("LeadID") = sInternalLeadID
                    oPara.Prop("PartnerID") = sInternalPartnerID

                    ' The "Update" event is raised only when an assignment list was written.
                    ' Subscriber exceptions are swallowed, as they are for "Create".
                    Try
                        SysEvents.gbRaiseAfterEventObject(oClientInfo, "TransferLeads", "Update", "", oPara)
                    Catch oEx As Exception

                    End Try


                End If

                ' The task entry is refreshed on every transfer of an existing lead, even when no
                ' field changed.
                mCreateTask(oClientInfo, lLeadID, "Update")

            End If

            'Checking Attributes - Kontaktebene

            If Not mbCheckLeadSource(oClientInfo, lLeadSource, lLeadID) Then
                ' Source and state are applied after the lead row exists, because both checks
                ' update tdLeads by LeadID. A False result would end the lead save.
                Exit Function
            End If

            If Not mbCheckLeadState(oClientInfo, lLeadState, lLeadID) Then
                Exit Function
            End If


            'Deposit an existing or new Opportunity in the Lead - table
            '
            'Save Opportunity
            If sExternalOpportunityID <> "" Then
                ' Opportunity, competitors and address attributes follow in this order. The first
                ' one that fails ends the lead save with False, and the remaining ones are
                ' skipped.
                If Not mbSaveLeadOpportunity(oClientInfo, lLeadID, sExternalLeadID, sExternalOpportunityID, sXML, sCallerNumber) Then
                    Exit Function
                End If
            End If

            'Saving LeadCompetitors
            If Not mbSaveLeadCompetitors(oClientInfo, lLeadID, sXML) Then
                Exit Function
            End If

            'Saving LeadTransferProtocol
            If Not mbSaveLeadTransferProtocoll(oClientInfo, sXML, lInternalAddressID) Then
                Exit Function
            End If


        Catch oEx As Exception
            oClientInfo.LogSysEvent("TransferLeads.mbSaveLeadData Exception:" & oEx.Message)
            Return False
        End Try

        Return True

    End Function


    ''' <summary>
    ''' Applies the attributes of the main address. It reads MarketingAttribute, AddressGroup and
    ''' AdressSource from the address record and passes each non-empty value, with its lookup
    ''' record, to the matching check. The check either sets the tdAddresses column or notes the
    ''' value in the protocol of the address's leads. Returns False only on a parse failure or an
    ''' exception.
    ''' </summary>
    Private Function mbSaveLeadTransferProtocoll(ByVal oClientInfo As ClientInfo, ByVal sXML As String, ByVal lInternalAddressID As String) As Boolean
        '
        '   Save the Marketing Attributes, Address Group and the Address source of the address in the sourcesystem
        '
        Dim oXML As XmlDocument
        Dim oAddress As XmlNode
        Dim lMarketingAttribute As String
        Dim lAddressGroup As String
        Dim lAddressSource As String
        Dim oRecordAddressGroup As XmlNode
        Dim oRecordAddressSource As XmlNode
        Dim oRecordMarketing As XmlNode
        Dim sError As String

        Try
            oXML = New XmlDocument
            'Check if de parameters were transferred correctly 
            If Not oXML.loadXML(sXML) Then
                sError = Dictionary.gsTranslate(oClientInfo, "Error - Fehler bei der Parameterübergabe ") & sXML
                oClientInfo.LogSysEvent(sError)
                Return False
            End If


            oAddress = oXML.documentElement.selectSingleNode("//DlgParams/RecordAddress/RECORD")
            oRecordMarketing = oXML.documentElement.selectSingleNode("//DlgParams/RecordMarketingAttributes/RECORD")
            oRecordAddressGroup = oXML.documentElement.selectSingleNode("//DlgParams/RecordAddressGroup/RECORD")
            oRecordAddressSource = oXML.documentElement.selectSingleNode("//DlgParams/RecordAddressSource/RECORD")

            lMarketingAttribute = oAddress.selectSingleNode("MarketingAttribute").text
            lAddressGroup = oAddress.selectSingleNode("AddressGroup").text
            ' The element is read as AdressSource, and mbCheckAddressSource stores a known source
            ' in the tdAddresses column of the same spelling.
            lAddressSource = oAddress.selectSingleNode("AdressSource").text

            'Check the attributes
            'Checking Attributes with contactlevel 
            If lMarketingAttribute <> "" Then
                mbCheckMarketingAttribute(oClientInfo, oRecordMarketing, lMarketingAttribute, lInternalAddressID)
            End If

            If lAddressGroup <> "" Then
                mbCheckAddressGroup(oClientInfo, oRecordAddressGroup, lAddressGroup, lInternalAddressID)
            End If

            If lAddressSource <> "" Then
                mbCheckAddressSource(oClientInfo, oRecordAddressSource, lAddressSource, lInternalAddressID)
            End If

        Catch oEx As Exception
            ' Exceptions raised inside the three check methods, for example while reading a lookup
            ' record, also end up here and make this step return False.
            mbSaveLeadTransferProtocoll = False
            oClientInfo.LogSysEvent("Fehler bei Protokollierung: Err:" & oEx.Message)
            Return False
        End Try

        Return True

    End Function


    ''' <summary>
    ''' Applies a profession value to a newly created contact. The existence test uses the value
    ''' sent on the contact, while a known value is written as ContactProfessionName from the lookup
    ''' record. If no tdContactProfessions row has the sent value, the lookup's name and description
    ''' are appended to the protocol of the address's leads instead. Example: unknown P1 with
    ''' description D1 appends the translated label and "P1 , D1| ", while a known P1 sets the
    ''' contact's Profession to P1. Returns True on every path.
    ''' </summary>
    Private Function mbCheckContactProfession( _
                                    ByVal oClientInfo As ClientInfo, _
                                    ByVal oNodeContactProfessions As XmlNode, _
                                    ByVal sContactProfessions As String, _
                                    ByVal lInternalAddressID As String, _
                                    ByVal lInternalContactID As Integer) _
                                    As Boolean
        '
        '   Called by:          mbSaveContactsData
        '   Writes Tables:      tdLeads, tdContacts
        '
        Dim sContactProfessionName As String
        Dim sContactProfessionDesc As String
        Dim sSQL As String
        Dim sProtocoll As String

        ' An empty value counts as success and causes no database access.
        If sContactProfessions = "" Then
            Return True
        End If

        sContactProfessionName = oNodeContactProfessions.selectSingleNode("ContactProfessionName").text
        sContactProfessionDesc = oNodeContactProfessions.selectSingleNode("ContactProfessionDesc").text


        'check if the profession is already existing in the sourcesystem
        If sContactProfessionName <> "" Then
            ' Only a name in the lookup record leads anywhere. An empty name skips both the
            ' protocol note and the contact update.
            If Not DataMethods.gbDBExists(oClientInfo, "ContactProfessionName", " tdContactProfessions", _
                "ContactProfessionName=" & DataTools.gsStr2Sql(sContactProfessions)) Then

                sProtocoll = Dictionary.gsTranslate(oClientInfo, "Akademischer Grad:") & sContactProfessionName & " , " & sContactProfessionDesc & "| "

                ' The concatenation happens in SQL, so the note is added without reading the
                ' current text first. ISNULL keeps a NULL protocol from turning the result into
                ' NULL.
                sSQL = "LeadTransferProtocoll=ISNULL(LeadTransferProtocoll,'') + " & DataTools.gsStr2Sql(sProtocoll)

                DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sSQL, "AddressID=" & lInternalAddressID)

            Else
                sSQL = "Profession=" & DataTools.gsStr2Sql(sContactProfessionName)
                DataMethods2.glDBUpdate(oClientInfo, "tdContacts", sSQL, "ContactID=" & lInternalContactID)
            End If
        End If

        Return True

    End Function


    ''' <summary>
    ''' Same pattern for departments. Existence is tested with the contact's Department value
    ''' against tdContactDepartments.ContactDepartmentName. If found, the contact's Department
    ''' column receives the lookup record's name; otherwise the name and description are noted in
    ''' the protocol of the leads on the address. Returns True on every path.
    ''' </summary>
    Private Function mbCheckContactDepartment(ByVal oClientInfo As ClientInfo, ByVal oNodeContactDepartment As XmlNode, _
                                            ByVal sContactDepartment As String, ByVal lInternalAddressID As String, _
                                            ByVal lInternalContactID As Integer) As Boolean
        '
        '   Called by:          mbSaveContactsData
        '   Writes Tables:      tdLeads, tdContacts
        '
        Dim sContactDepartmentName As String
        Dim sContactDepartmentDesc As String
        Dim sSQL As String
        Dim sProtocoll As String


        If sContactDepartment = "" Then
            Return True
        End If

        sContactDepartmentName = oNodeContactDepartment.selectSingleNode("ContactDepartmentName").text
        sContactDepartmentDesc = oNodeContactDepartment.selectSingleNode("ContactDepartmentDesc").text

        'check if the Department is already existing in the sourcesystem
        If sContactDepartmentName <> "" Then
            ' Example: Department "SALES" with the lookup name "SALES" and the description "Sales
            ' team", and no local row, appends the translated label followed by "SALES , Sales
            ' team| ".
            If Not DataMethods.gbDBExists(oClientInfo, "ContactDepartmentName", "tdContactDepartments", "ContactDepartmentName=" & DataTools.gsStr2Sql(sContactDepartment)) Then

                sProtocoll = Dictionary.gsTranslate(oClientInfo, "Abteilung:") & sContactDepartmentName & " , " _
                            & sContactDepartmentDesc & "| "

                sSQL = "LeadTransferProtocoll=ISNULL(LeadTransferProtocoll,'') + " & DataTools.gsStr2Sql(sProtocoll)

                DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sSQL, "AddressID=" & lInternalAddressID)
            Else
                sSQL = "Department=" & DataTools.gsStr2Sql(sContactDepartmentName)
                DataMethods2.glDBUpdate(oClientInfo, "tdContacts", sSQL, "ContactID=" & lInternalContactID)
            End If
        End If

        Return True
    End Function


    ''' <summary>
    ''' Same pattern for positions. The sent value is checked against
    ''' tdContactPositions.ContactPositionName. A known value sets the contact's Position column to
    ''' the lookup record's name, and an unknown one adds the name and description to the lead
    ''' protocol. Returns True on every path.
    ''' </summary>
    Private Function mbCheckContactPosition(ByVal oClientInfo As ClientInfo, ByVal oNodeContactPosition As XmlNode, _
                                            ByVal sContactPosition As String, ByVal lInternalAddressID As String, _
                                            ByVal lInternalContactID As Integer) As Boolean
        '
        '   Called by:          mbSaveContactsData
        '   Writes Tables:      tdLeads, tdContacts
        '
        Dim sContactPositionName As String
        Dim sContactPositionDesc As String
        Dim sSQL As String
        Dim sProtocoll As String

        If sContactPosition = "" Then
            Return True
        End If

        sContactPositionName = oNodeContactPosition.selectSingleNode("ContactPositionName").text
        sContactPositionDesc = oNodeContactPosition.selectSingleNode("ContactPositionDesc").text

        'check if the Position is already existing in the sourcesystem
        If sContactPositionName <> "" Then

            ' Example: position value "CEO" with no local row and lookup description "Chief"
            ' appends the translated label and "CEO , Chief| " to each lead of the address.
            If Not DataMethods.gbDBExists(oClientInfo, "ContactPositionName", "tdContactPositions", "ContactPositionName=" & DataTools.gsStr2Sql(sContactPosition)) Then

                sProtocoll = Dictionary.gsTranslate(oClientInfo, "Position:") & sContactPositionName & " , " _
                            & sContactPositionDesc & "| "

                sSQL = "LeadTransferProtocoll=ISNULL(LeadTransferProtocoll,'') + " & DataTools.gsStr2Sql(sProtocoll)

                DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sSQL, "AddressID=" & lInternalAddressID)

            Else
                sSQL = "Position=" & DataTools.gsStr2Sql(sContactPositionName)
                DataMethods2.glDBUpdate(oClientInfo, "tdContacts", sSQL, "ContactID=" & lInternalContactID)
            End If
        End If

        Return True
    End Function


    ''' <summary>
    ''' Same pattern for titles. The sent value is checked against tdContactTitles.ContactTitleName.
    ''' If found, the contact's ContactTitle column receives the lookup record's name; otherwise the
    ''' title name and description go to the lead protocol. Returns True on every path.
    ''' </summary>
    Private Function mbCheckContactTitle(ByVal oClientInfo As ClientInfo, ByVal oNodeContactTitle As XmlNode, _
                                    ByVal sContactTitle As String, ByVal lInternalAddressID As String, _
                                    ByVal lInternalContactID As Integer) As Boolean
        '
        '   Called by:          mbSaveContactsData
        '   Writes Tables:      tdLeads, tdContacts
        '
        Dim sContactTitleName As String
        Dim sContactTitleDesc As String
        Dim sProtocoll As String
        Dim sSQL As String

        If sContactTitle = "" Then
            Return True
        End If

        sContactTitleName = oNodeContactTitle.selectSingleNode("ContactTitleName").text
        sContactTitleDesc = oNodeContactTitle.selectSingleNode("ContactTitleDesc").text

        'check if the Title is already existing in the sourcesystem
        If sContactTitleName <> "" Then
            ' The name from the lookup record is what gets stored or noted. The existence check,
            ' however, is run on the value sent with the contact.
            If Not DataMethods.gbDBExists(oClientInfo, "ContactTitleName", "tdContactTitles", "ContactTitleName=" & DataTools.gsStr2Sql(sContactTitle)) Then

                sProtocoll = Dictionary.gsTranslate(oClientInfo, "Titel:") & sContactTitleName & " , " & sContactTitleDesc & "| "

                sSQL = "LeadTransferProtocoll=ISNULL(LeadTransferProtocoll,'') + " & DataTools.gsStr2Sql(sProtocoll)

                DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sSQL, "AddressID=" & lInternalAddressID)

            Else
                sSQL = "ContactTitle=" & DataTools.gsStr2Sql(sContactTitleName)
                DataMethods2.glDBUpdate(oClientInfo, "tdContacts", sSQL, "ContactID=" & lInternalContactID)
            End If
        End If

        Return True
    End Function


    ''' <summary>
    ''' Handles the form of address differently from the other contact lookups. The sent value only
    ''' decides whether anything runs, and it is then replaced by the TitleID from the lookup
    ''' record. If tdAddressTitles has that TitleID, the contact's AddrTitle is set to it; otherwise
    ''' the TitleID alone is noted in the lead protocol. Returns True on every path.
    ''' </summary>
    Private Function mbCheckContactAddrTitle(ByVal oClientInfo As ClientInfo, ByVal oNodeContactAddrTitle As XmlNode, _
                                            ByVal sContactAddrTitle As String, ByVal lInternalAddressID As String, _
                                            ByVal lInternalContactID As Integer) As Boolean
        '
        '   Called by:          mbSaveContactsData
        '   Writes Tables:      tdLeads, tdContacts
        '
        Dim sProtocoll As String
        Dim sSQL As String

        If sContactAddrTitle = "" Then
            Return True
        End If

        ' Reassigning the ByVal parameter changes only the local copy. From here on the value is
        ' the lookup's TitleID, and an empty TitleID skips both branches.
        sContactAddrTitle = oNodeContactAddrTitle.selectSingleNode("TitleID").text

        'check if the AddrTitle is already existing in the sourcesystem
        If sContactAddrTitle <> "" Then
            If Not DataMethods.gbDBExists(oClientInfo, "TitleID", "tdAddressTitles", "TitleID=" & DataTools.gsStr2Sql(sContactAddrTitle)) Then

                sProtocoll = Dictionary.gsTranslate(oClientInfo, "Anrede:") & sContactAddrTitle & "| "

                sSQL = "LeadTransferProtocoll=ISNULL(LeadTransferProtocoll,'') + " & DataTools.gsStr2Sql(sProtocoll)

                DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sSQL, "AddressID=" & lInternalAddressID)

            Else
                sSQL = "AddrTitle=" & DataTools.gsStr2Sql(sContactAddrTitle)
                DataMethods2.glDBUpdate(oClientInfo, "tdContacts", sSQL, "ContactID=" & lInternalContactID)
            End If
        End If

        Return True
    End Function


    ''' <summary>
    ''' Same pattern for contact groups. The sent value is checked against
    ''' tdContactGroups.ContactGroupName. A known group sets the contact's ContactGroup column to
    ''' the lookup record's name, and an unknown one is noted with name and description in the lead
    ''' protocol. Returns True on every path.
    ''' </summary>
    Private Function mbCheckContactGroup(ByVal oClientInfo As ClientInfo, ByVal oNodeContactGroup As XmlNode, _
                                            ByVal sContactGroup As String, ByVal lInternalAddressID As String, _
                                            ByVal lInternalContactID As Integer) As Boolean
        '
        '   Called by:          mbSaveContactsData
        '   Writes Tables:      tdLeads, tdContacts
        '
        Dim sContactGroupName As String
        Dim sContactGroupDesc As String
        Dim sProtocoll As String
        Dim sSQL As String


        If sContactGroup = "" Then
            Return True
        End If

        sContactGroupName = oNodeContactGroup.selectSingleNode("ContactGroupName").text
        sContactGroupDesc = oNodeContactGroup.selectSingleNode("ContactGroupDesc").text

        'check if the ContactGroup is already existing in the sourcesystem
        If sContactGroupName <> "" Then
            ' Example: group "VIP" unknown locally, with the lookup description "Key customers",
            ' appends the translated label and "VIP , Key customers| ".
            If Not DataMethods.gbDBExists(oClientInfo, "ContactGroupName", "tdContactGroups", "ContactGroupName=" & DataTools.gsStr2Sql(sContactGroup)) Then

                sProtocoll = Dictionary.gsTranslate(oClientInfo, "Kontaktgruppe:") & sContactGroupName & " , " _
                            & sContactGroupDesc & "| "

                sSQL = "LeadTransferProtocoll=ISNULL(LeadTransferProtocoll,'') + " & DataTools.gsStr2Sql(sProtocoll)

                DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sSQL, "AddressID=" & lInternalAddressID)
            Else
                sSQL = "ContactGroup=" & DataTools.gsStr2Sql(sContactGroupName)

                DataMethods2.glDBUpdate(oClientInfo, "tdContacts", sSQL, "ContactID=" & lInternalContactID)
            End If
        End If

        Return True
    End Function


    ''' <summary>
    ''' Address-level counterpart of the contact checks, writing to tdAddresses instead of
    ''' tdContacts. It reads one protocol value for the address's leads in VB, appends the note and
    ''' writes the whole text back. All lead rows of the address therefore receive the same text:
    ''' the value read plus the note. The parameter named oNodeAddressGroup carries the
    ''' address-source record. Returns True on every path.
    ''' </summary>
    Private Function mbCheckAddressSource(ByVal oClientInfo As ClientInfo, ByVal oNodeAddressGroup As XmlNode, _
                                        ByVal sAddressSource As String, ByVal lInternalAddressID As String) As Boolean
        '
        '   Called by:          mbSaveLeadTransferProtocoll
        '   Writes Tables:      tdLeads, tdAddresses
        '
        Dim sAddressSourceName As String
        Dim sAddressSourceDesc As String
        Dim sLastValue As String
        Dim sSQL As String
        Dim sProtocoll As String


        If sAddressSource = "" Then
            Return True
        End If

        sAddressSourceName = oNodeAddressGroup.selectSingleNode("AddressSourceName").text
        sAddressSourceDesc = oNodeAddressGroup.selectSingleNode("AddressSourceDesc").text

        'check if the AddrSource is already existing in the sourcesystem
        If sAddressSourceName <> "" Then
            If Not DataMethods.gbDBExists(oClientInfo, "AddressSourceName", "tdAddressSources", "AddressSourceName=" & DataTools.gsStr2Sql(sAddressSource)) Then

                sLastValue = DataMethods.gsGetDBValue(oClientInfo, "LeadTransferProtocoll", "tdLeads", "AddressID=" & lInternalAddressID)

                sProtocoll = Dictionary.gsTranslate(oClientInfo, "Adressherkunft:") & sAddressSourceName & " , " _
                            & sAddressSourceDesc & "| "

                ' Example: the read value "AP:M1 ->" and source S1 with description D1 give "AP:M1
                ' ->" followed by the translated label and "S1 , D1| ". An empty read value gives
                ' the note alone.
                If sLastValue <> "" Then
                    sSQL = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(sLastValue & sProtocoll)
                Else
                    sSQL = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(sProtocoll)
                End If

                DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sSQL, "AddressID=" & lInternalAddressID)

            Else
                ' A known source is stored under the lookup record's name in the AdressSource
                ' column of the lead's address.
                sSQL = "AdressSource=" & DataTools.gsStr2Sql(sAddressSourceName)
                DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", sSQL, "AddressID=" & lInternalAddressID)

            End If
        End If


        Return True
    End Function


    ''' <summary>
    ''' Address-group counterpart. It reads the protocol, appends the translated label with the
    ''' group name and description, and writes it back to every lead of the address. When the group
    ''' is known locally, it stores the lookup record's name in tdAddresses.AddressGroup. Returns
    ''' True on every path.
    ''' </summary>
    Private Function mbCheckAddressGroup(ByVal oClientInfo As ClientInfo, ByVal oNodeAddressGroup As XmlNode, _
                                         ByVal sAddressGroup As String, ByVal lInternalAddressID As String) As Boolean
        '
        '   Called by:          mbSaveLeadTransferProtocoll
        '   Writes Tables:      tdLeads, tdAddresses
        '
        Dim sAddressGroupName As String
        Dim sAddressGroupDesc As String
        Dim sSQL As String
        Dim sLastValue As String
        Dim sProtocoll As String


        If sAddressGroup = "" Then
            Return True
        End If

        sAddressGroupName = oNodeAddressGroup.selectSingleNode("AddressGroupName").text
        sAddressGroupDesc = oNodeAddressGroup.selectSingleNode("AddressGroupDesc").text

        'check if the AddressGroup is already existing in the sourcesystem
        If sAddressGroupName <> "" Then
            ' The existence test uses the group value sent on the address, while a known group is
            ' stored as the lookup record's AddressGroupName.
            If Not DataMethods.gbDBExists(oClientInfo, "AddressGroupName", "tdAddressGroups", "AddressGroupName=" & DataTools.gsStr2Sql(sAddressGroup)) Then

                sLastValue = DataMethods.gsGetDBValue(oClientInfo, "LeadTransferProtocoll", "tdLeads", "AddressID=" & lInternalAddressID)
                sProtocoll = Dictionary.gsTranslate(oClientInfo, "Adressgruppe:") & sAddressGroupName & " , " _
                            & sAddressGroupDesc & "| "

                If sLastValue <> "" Then
                    sSQL = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(sLastValue & sProtocoll)
                Else
                    sSQL = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(sProtocoll)
                End If

                DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sSQL, "AddressID=" & lInternalAddressID)


            Else
                sSQL = "AddressGroup=" & DataTools.gsStr2Sql(sAddressGroupName)
                DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", sSQL, "AddressID=" & lInternalAddressID)
            End If
        End If

        Return True
    End Function


    ''' <summary>
    ''' Marketing-attribute counterpart of the group and source checks. Unlike those two, a known
    ''' attribute is stored as the value sent on the address rather than the lookup record's
    ''' AttributeName. The AttributeName only decides whether anything runs and supplies the
    ''' protocol note. Returns True on every path.
    ''' </summary>
    Private Function mbCheckMarketingAttribute(ByVal oClientInfo As ClientInfo, ByVal oNodeMarketing As XmlNode, _
                                                ByVal sMarketingAttribute As String, ByVal lInternalAddressID As String) As Boolean
        '
        '   Called by:          mbSaveLeadTransferProtocoll
        '   Writes Tables:      tdLeads, tdAddresses
        '
        Dim sAttributeName As String
        Dim sAttributeDesc As String
        Dim sSQL As String
        Dim sLastValue As String
        Dim sProtocoll As String


        If sMarketingAttribute = "" Then
            Return True
        End If

        sAttributeName = oNodeMarketing.selectSingleNode("AttributeName").text
        sAttributeDesc = oNodeMarketing.selectSingleNode("AttributeDesc").text

        'check if the MarketingAttribute is already existing in the sourcesystem
        If sAttributeName <> "" Then
            ' Example: attribute "M7" unknown locally, with lookup name "M7" and description
            ' "Mailing", appends the translated label and "M7 , Mailing| " to the read protocol.
            If Not DataMethods.gbDBExists(oClientInfo, "AttributeName", "tdMarketingAttributes", "AttributeName=" & DataTools.gsStr2Sql(sMarketingAttribute)) Then

                sLastValue = DataMethods.gsGetDBValue(oClientInfo, "LeadTransferProtocoll", "tdLeads", "AddressID=" & lInternalAddressID)
                sProtocoll = Dictionary.gsTranslate(oClientInfo, "Marketing-Kennzeichen:") & sAttributeName & " , " _
                            & sAttributeDesc & "| "

                If sLastValue <> "" Then
                    sSQL = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(sLastValue & sProtocoll)
                Else
                    sSQL = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(sProtocoll)
                End If

                DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sSQL, "AddressID=" & lInternalAddressID)

            Else
                ' Only the sent attribute value is written here. The lookup record plays no part
                ' in the stored value.
                sSQL = "MarketingAttribute=" & DataTools.gsStr2Sql(sMarketingAttribute)
                DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", sSQL, "AddressID=" & lInternalAddressID)
            End If
        End If

        Return True
    End Function


    ''' <summary>
    ''' Maps the state description sent with the lead to a StateID and writes it to
    ''' tdLeads.LeadState for this lead. An unknown description is added to tdLeadStates with the
    ''' next record ID, so each new text becomes a lasting state. Example: "Open" missing locally is
    ''' inserted as, say, StateID 12 and the lead gets LeadState=12; a later lead with "Open" reuses
    ''' 12. An empty description leaves the lead unchanged. Returns True on every path.
    ''' </summary>
    Private Function mbCheckLeadState( _
            ByVal oClientInfo As ClientInfo, _
            ByVal sLeadState As String, _
            ByVal lLeadID As String) As Boolean
        '
        '   Called by: mbSaveLeadData
        '
        Dim lLeadStateID As Integer
        Dim lNewLeadStateID As Integer
        Dim sSql As String

        If sLeadState = "" Then
            Return True
        End If

        ' Matching is on the description text, so a differently worded description creates another
        ' state row rather than reusing one.
        If Not DataMethods.gbDBExists(oClientInfo, "StateDesc", "tdLeadStates", "StateDesc=" & DataTools.gsStr2Sql(sLeadState)) Then

            'create a new state
            lLeadStateID = RecordID.glGetNextRecordID(oClientInfo, "tdLeadStates")

            sSql = "INSERT INTO tdLeadStates(StateID,StateDesc) VALUES(" & lLeadStateID & "," & DataTools.gsStr2Sql(sLeadState) & ")"

            DataMethods2.glDBExecute(oClientInfo, sSql)

            'update the actual lead record with the new value
            sSql = "LeadState=" & lLeadStateID
            DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sSql, "LeadID=" & DataTools.gsStr2Sql(lLeadID))
        Else
            'existing state
            lNewLeadStateID = DataMethods.glGetDBValue(oClientInfo, "StateID", "tdLeadStates", "StateDesc=" & DataTools.gsStr2Sql(sLeadState))

            'update the actual lead record with the new value
            sSql = "LeadState=" & lNewLeadStateID
            DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sSql, "LeadID=" & DataTools.gsStr2Sql(lLeadID))
        End If

        Return True

    End Function


    ''' <summary>
    ''' Maps the source description sent with the lead to a SourceID in the same way and writes it
    ''' to tdLeads.LeadSource. An unknown description becomes a new tdLeadSources row with the next
    ''' record ID. Example: "Fair" already stored as SourceID 4 sets LeadSource=4. An empty
    ''' description changes nothing. Returns True on every path.
    ''' </summary>
    Private Function mbCheckLeadSource( _
            ByVal oClientInfo As ClientInfo, _
            ByVal sLeadSource As String, _
            ByVal lLeadID As String) As Boolean
        '
        '   Called by: mbSaveLeadData
        '
        ' is the leadsource already saved
        '
        Dim lLeadSourceID As Integer
        Dim lNewLeadSource As Integer
        Dim sSql As String


        If sLeadSource = "" Then
            Return True
        End If

        ' A new source row is created before the lead is updated, so the lead always refers to a
        ' stored SourceID.
        If Not DataMethods.gbDBExists(oClientInfo, "SourceDesc", "tdLeadSources", "SourceDesc=" & DataTools.gsStr2Sql(sLeadSource)) Then

            'create a new source
            lLeadSourceID = RecordID.glGetNextRecordID(oClientInfo, "tdLeadSources")

            sSql = "INSERT INTO tdLeadSources(SourceID,SourceDesc) VALUES(" & lLeadSourceID & "," & DataTools.gsStr2Sql(sLeadSource) & ")"

            DataMethods2.glDBExecute(oClientInfo, sSql)

            'update the actual lead record with the new value
            sSql = "LeadSource=" & lLeadSourceID
            DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sSql, "LeadID=" & DataTools.gsStr2Sql(lLeadID))
        Else
            'existing source
            lNewLeadSource = DataMethods.glGetDBValue(oClientInfo, "SourceID", "tdLeadSources", "SourceDesc=" & DataTools.gsStr2Sql(sLeadSource))

            'update the actual lead record with the new value
            sSql = "LeadSource=" & lNewLeadSource
            DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sSql, "LeadID=" & DataTools.gsStr2Sql(lLeadID))
        End If

        Return True

    End Function


    ''' <summary>
    ''' Creates or updates the sales opportunity of a lead and links it to the lead and to the
    ''' business-link row. An existing opportunity is looked for first through
    ''' tdLeadBusinessLinks.InternalOpportunityID for the sender's IDs, then through
    ''' tdLeads.OpportunityID; "0" or "" from either lookup means none. Both branches resolve the
    ''' rating and sales-phase descriptions to local IDs, creating missing ones. Both then save the
    ''' opportunity's address and contacts with origin "Opportunity". Returns True when the
    ''' opportunity ID is empty or everything succeeds.
    ''' </summary>
    Private Function mbSaveLeadOpportunity(ByVal oClientInfo As ClientInfo, _
                                            ByVal lLeadID As String, _
                                            ByVal lExternalLeadID As String, _
                                            ByVal lExternalOpportunityID As String, _
                                            ByVal sXML As String, _
                                            ByVal sCallerNumber As String) As Boolean
        '
        '   Called by: mbSaveLeadData
        '
        '
        'Variables
        Dim oNodeBusinessLink As XmlNode
        Dim oNodeOpportunity As XmlNode
        Dim oNodeOpportunityAddress As XmlNode
        Dim oNodeMarketing As XmlNode
        Dim oNodeAddressGroup As XmlNode
        Dim oNodeOpportunitySalesPhase As XmlNode
        Dim oXML As XmlDocument
        Dim oRecordset As Recordset
        'variable definition for the update function
        Dim sSqlField As String
        Dim sSql As String = ""
        Dim lOpportunityID As Integer
        Dim sRecord As String
        Dim sInsertFields As String
        Dim sInsertValues As String = ""
        Dim sMsg As String
        Dim lRatingID As Integer
        Dim lPhaseValue As Integer
        Dim lPhaseID As Integer
        Dim sRatingDesc As String
        Dim sRatingValue As String
        Dim sPhaseDesc As String
        Dim sPhaseRatingValue As String
        Dim sExternalAddressID As String
        Dim sExternalLeadID As String
        Dim sExternalOpportunityID As String
        Dim sInternalAddressID As String
        Dim sInternalLeadID As String
        Dim sInternalOpportunityID As String
        Dim sInternalPartnerID As String
        Dim sOpportunityAddressID As String
        Dim sAddressID As String
        Dim sResult As String
        Dim sPartnerID As String
        Dim sAddOrigin As String


        'initializations
        sSqlField = ""
        sMsg = ""
        sPhaseRatingValue = ""
        sInsertFields = ""


        oXML = New XmlDocument

        'Check if de parameters were transferred correctly 
        If Not oXML.loadXML(sXML) Then
            sMsg = Dictionary.gsTranslate(oClientInfo, "Error - Fehler bei der Parameterübergabe ") & sXML
            oClientInfo.LogSysEvent(sMsg)
            Return False
        End If

        ' The parse check runs first, so even a call without an opportunity ID returns False when
        ' the XML cannot be parsed.
        If lExternalOpportunityID = "" Then
            Return True
        End If


        oNodeBusinessLink = oXML.documentElement.selectSingleNode("//DlgParams/RecordLeadBusinessLinks/RECORD")


        Try

            'get fields from xml
            sExternalAddressID = oNodeBusinessLink.selectSingleNode("ExternalAddressID").text
            sExternalLeadID = oNodeBusinessLink.selectSingleNode("ExternalLeadID").text
            sExternalOpportunityID = oNodeBusinessLink.selectSingleNode("ExternalOpportunityID").text
            sInternalOpportunityID = oNodeBusinessLink.selectSingleNode("InternalOpportunityID").text
            sInternalAddressID = oNodeBusinessLink.selectSingleNode("InternalAddressID").text
            sInternalLeadID = oNodeBusinessLink.selectSingleNode("InternalLeadID").text
            sInternalPartnerID = oNodeBusinessLink.selectSingleNode("InternalPartnerID").text

            oNodeOpportunity = oXML.documentElement.selectSingleNode("//DlgParams/RecordSalesOpportunity/RECORD")
            oNodeOpportunityAddress = oXML.documentElement.selectSingleNode("//DlgParams/RecordSalesOpportunityAddress/RECORD")
            oNodeMarketing = oXML.documentElement.selectSingleNode("//DlgParams/RecordSalesOpportunityMarketingAttributes/RECORD")
            oNodeAddressGroup = oXML.documentElement.selectSingleNode("//DlgParams/RecordSalesOpportunityAddressGroup/RECORD")
            oNodeOpportunitySalesPhase = oXML.documentElement.selectSingleNode("//DlgParams/RecordSalesOpportunitySalesPhase/RECORD")

            'Save opportunity
            sRatingDesc = oNodeOpportunity.selectSingleNode("RatingDesc").text
            sRatingValue = oNodeOpportunity.selectSingleNode("RatingValue").text

            sPhaseDesc = oNodeOpportunitySalesPhase.selectSingleNode("PhaseDesc").text

            ' PhaseValue and PhaseRatingValue are read only when a phase description exists, and
            ' PhaseValue has to be numeric for CInt. Without a description lPhaseValue stays 0 and
            ' the phase steps below are skipped.
            If sPhaseDesc <> "" Then
                lPhaseValue = CInt(oNodeOpportunitySalesPhase.selectSingleNode("PhaseValue").text)
                sPhaseRatingValue = oNodeOpportunitySalesPhase.selectSingleNode("PhaseRatingValue").text
            End If

            ' The partner is resolved again from the caller number, because this method receives
            ' only the number.
            sPartnerID = DataMethods.gsGetDBValue(oClientInfo, "PartnerID", "tdPartners", "PartnerNumber=" & DataTools.gsStr2Sql(sCallerNumber))

            'Check if we already saved a export Opportunity
            sResult = DataMethods.gsGetDBValue(oClientInfo, "InternalOpportunityID", "tdLeadBusinessLinks", _
                        "ExternalAddressID=" & DataTools.gsStr2Sql(sInternalAddressID) & _
                        " AND ExternalLeadID=" & DataTools.gsStr2Sql(sInternalLeadID) & _
                        " AND ExternalPartnerID=" & DataTools.gsStr2Sql(sInternalPartnerID))

            'check if there was saved an Opportunity before by creating the Lead
            If sResult = "0" Or sResult = "" Then
                'check the opportunity ID from the tdLead
                sResult = DataMethods.gsGetDBValue(oClientInfo, "OpportunityID", "tdLeads", _
                "LeadID=" & DataTools.gsStr2Sql(sExternalLeadID) & _
                " AND AddressID=" & DataTools.gsStr2Sql(sExternalAddressID) & _
                " AND SenderPartnerID=" & DataTools.gsStr2Sql(sPartnerID))
            End If

            ' The opportunity address's AddressID decides whether an address and its contacts are
            ' saved at all. It is read before the branch, so both branches use the same value.
            sOpportunityAddressID = oNodeOpportunityAddress.selectSingleNode("AddressID").text

            'Only insert the record if there are no entries in tdSalesOpportunity AddressID
            If sResult = "0" Or sResult = "" Then


                ' An empty column list from TemplateSalesOpportunities.xml inserts no opportunity.
                ' The rating, phase and address steps below still run.
                If Not TableDefFunctions.gbBuildInsertExpression(oClientInfo, oNodeOpportunity.xml, oClientInfo.sAppPath & "/ie50/crm/Partner/leads/leadmain/TemplateSalesOpportunities.xml", _
                                                                sInsertFields, sInsertValues, sMsg) Then
                    'Fehler bei Generierung INSERT
                    sMsg = Dictionary.gsTranslate(oClientInfo, "Fehler bei Generierung INSERT:") & sMsg
                    oClientInfo.oErrors.bAdd(0, sMsg, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError)
                    Exit Function
                End If

                If sInsertFields <> "" Then
                    'insert a new Opportunity for this Lead
                    lOpportunityID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesOpportunities")

                    'build an SQL 
                    sSql = "INSERT INTO tdSalesOpportunities(OpportunityID," & sInsertFields & ")VALUES (" _
                           & lOpportunityID & "," _
                           & sInsertValues & ")"

                    ' The new opportunity is attached in two places. tdLeads.OpportunityID of the
                    ' local lead receives it, and so does the link row for the sender's IDs. That
                    ' row's ExternalOpportunityID takes the sender's opportunity key, and its
                    ' InternalOpportunityID takes the new local ID.
                    DataMethods2.glDBExecute(oClientInfo, sSql)

                    '---------------------------------------------------------------
                    'update the lead table with the new OpportunityID
                    sSqlField = "OpportunityID=" & lOpportunityID
                    DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sSqlField, "LeadID=" & DataTools.gsStr2Sql(lLeadID))

                    sSql = ""
                    sSql = "ExternalOpportunityID=" & DataTools.gsStr2Sql(sInternalOpportunityID) & _
                            ",InternalOpportunityID= " & lOpportunityID

                    DataMethods2.glDBUpdate(oClientInfo, "tdLeadBusinessLinks", sSql, _
                                                "ExternalAddressID=" & DataTools.gsStr2Sql(sInternalAddressID) & _
                                                " AND ExternalLeadID=" & DataTools.gsStr2Sql(sInternalLeadID) & _
                                                " AND ExternalPartnerID=" & DataTools.gsStr2Sql(sInternalPartnerID))

                End If

                ' An unknown non-empty rating description is inserted with its value converted in
                ' SQL through CONVERT to MONEY, and then set on the opportunity. A known
                ' description sets its RatingID. An empty description without a matching row
                ' leaves the rating alone. Example: "Hot" with value "1500", missing locally,
                ' becomes a new rating row holding 1500 as money.
                If Not DataMethods.gbDBExists(oClientInfo, "RatingDesc", "tdSalesOpportunityRatings", "RatingDesc=" & DataTools.gsStr2Sql(sRatingDesc)) Then
                    'check if the RatingDesc is already existing in the sourcesystem

                    If sRatingDesc <> "" Then

                        lRatingID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesOpportunityRatings")

                        sSql = "INSERT INTO tdSalesOpportunityRatings(RatingID,RatingDesc,RatingValue)VALUES (" _
                             & lRatingID & "," _
                             & DataTools.gsStr2Sql(sRatingDesc) & "," _
                             & "CONVERT(MONEY," & DataTools.gsStr2Sql(sRatingValue) & "))"

                        DataMethods2.glDBExecute(oClientInfo, sSql)

                        sSqlField = "OpportunityRating=" & CStr(lRatingID)
                        DataMethods2.glDBUpdate(oClientInfo, "tdSalesOpportunities", sSqlField, "OpportunityID=" & lOpportunityID)
                    End If

                Else
                    lRatingID = DataMethods.glGetDBValue(oClientInfo, "RatingID", "tdSalesOpportunityRatings", "RatingDesc=" & DataTools.gsStr2Sql(sRatingDesc))
                    sSqlField = "OpportunityRating=" & lRatingID
                    DataMethods2.glDBUpdate(oClientInfo, "tdSalesOpportunities", sSqlField, "OpportunityID=" & lOpportunityID)
                End If


                If sPhaseDesc <> "" Then

                    ' Phases follow the same pattern with PhaseValue and PhaseRatingValue. A
                    ' PhaseID of 0 read back is treated as no match and leaves SalesPhaseID
                    ' unchanged.
                    If Not DataMethods.gbDBExists(oClientInfo, "PhaseDesc", "tdSalesOpportunitySalesPhases", "PhaseDesc=" & DataTools.gsStr2Sql(sPhaseDesc)) Then
                        'check if sales phase already existing in the sourcesystem

                        If sPhaseDesc <> "" Then
                            lPhaseID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesOpportunitySalesPhases")

                            sSql = "INSERT INTO  tdSalesOpportunitySalesPhases(PhaseID,PhaseDesc,PhaseValue,PhaseRatingValue)VALUES (" _
                            & lPhaseID & "," _
                            & DataTools.gsStr2Sql(sPhaseDesc) & "," _
                            & lPhaseValue & "," _
                            & "CONVERT(MONEY," & DataTools.gsStr2Sql(sPhaseRatingValue) & "))"

                            DataMethods2.glDBExecute(oClientInfo, sSql)

                            sSqlField = "SalesPhaseID=" & lPhaseID
                            DataMethods2.glDBUpdate(oClientInfo, "tdSalesOpportunities", sSqlField, "OpportunityID=" & lOpportunityID)
                        End If
                    Else
                        lPhaseID = DataMethods.glGetDBValue(oClientInfo, "PhaseID", "tdSalesOpportunitySalesPhases", "PhaseDesc=" & DataTools.gsStr2Sql(sPhaseDesc))
                        If lPhaseID <> 0 Then
                            sSqlField = "SalesPhaseID=" & lPhaseID
                            DataMethods2.glDBUpdate(oClientInfo, "tdSalesOpportunities", sSqlField, "OpportunityID=" & lOpportunityID)
                        End If
                    End If
                End If


                'save all mini address data
                If sOpportunityAddressID <> "" Then

                    sAddOrigin = "Opportunity"

                    ' The opportunity's address is saved with origin "Opportunity", so duplicate
                    ' detection may attach it to an existing address and no business link is
                    ' written. A status other than "OK" ends the opportunity save with False.
                    sAddressID = mbSaveAddressData( _
                                    oClientInfo, sXML, sOpportunityAddressID, _
                                    oNodeOpportunityAddress, _
                                    oNodeMarketing, _
                                    oNodeAddressGroup, _
                                    sAddOrigin, _
                                    sMsg)
                    If sMsg <> "OK" Then Return False

                    'update tdAddresses AddressID in SalesOpportunities
                    sSqlField = "AddressID=" & sAddressID
                    ' The opportunity row is pointed at the returned address before that address's
                    ' contacts are read from RecordContactsOpp.
                    DataMethods2.glDBUpdate(oClientInfo, "tdSalesOpportunities", sSqlField, "OpportunityID=" & lOpportunityID)
                    sAddOrigin = "Opportunity"

                    'save the contacts of the opportunity address
                    If Not mbSaveContactsData(oClientInfo, sXML, sAddressID, sAddOrigin) Then
                        Return False
                    Else
                        mbSaveLeadOpportunity = True
                    End If


                End If

            Else

                'Update the existing opportunity
                oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSalesOpportunities", "OpportunityID=" & sResult)
                ' Update branch. The stored opportunity row, converted to XML, is handed with the
                ' incoming record to gbBuildUpdateExpression. sSql is still "" at this point, and
                ' an empty result means no opportunity field is written.
                sRecord = DataTools.gsRecord2Xml(oRecordset, True)


                If Not TableDefFunctions.gbBuildUpdateExpression(oClientInfo, sRecord, oNodeOpportunity.xml, oClientInfo.sAppPath & "/ie50/crm/Partner/leads/leadmain/TemplateSalesOpportunities.xml", sSql, sMsg) Then
                    sMsg = Dictionary.gsTranslate(oClientInfo, "Fehler bei Generierung UPDATE:") & sMsg
                    oClientInfo.oErrors.bAdd(0, sMsg, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError)
                    Exit Function
                End If

                ' Unlike the lead update, the opportunity update has to affect exactly one row.
                ' Any other count ends the method with False.
                If sSql <> "" Then
                    'update SalesOpportunities

                    If DataMethods2.glDBUpdate(oClientInfo, "tdSalesOpportunities", sSql, "OpportunityID=" & sResult) <> 1 Then Exit Function
                End If

                'Update Lead SalesOpp
                sSql = "OpportunityID=" & sResult
                ' Even when no field changed, the lead and the link row are pointed at the
                ' existing opportunity. A lead found through the tdLeads fallback therefore also
                ' gets its link row filled.
                DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sSql, "LeadID=" & DataTools.gsStr2Sql(lLeadID))

                'Update LeadBusinessLink SalesOpp
                sSql = "ExternalOpportunityID=" & DataTools.gsStr2Sql(sInternalOpportunityID) & _
                        ",InternalOpportunityID= " & sResult

                DataMethods2.glDBUpdate(oClientInfo, "tdLeadBusinessLinks", sSql, _
                                            "ExternalAddressID=" & DataTools.gsStr2Sql(sInternalAddressID) & _
                                            " AND ExternalLeadID=" & DataTools.gsStr2Sql(sInternalLeadID) & _
                                            " AND ExternalPartnerID=" & DataTools.gsStr2Sql(sInternalPartnerID))

                ' Ratings, phases and the opportunity address are then handled as in the insert
                ' branch, but against the existing OpportunityID held in sResult.
                If Not DataMethods.gbDBExists(oClientInfo, "RatingDesc", "tdSalesOpportunityRatings", "RatingDesc=" & DataTools.gsStr2Sql(sRatingDesc)) Then
                    'check if the RatingDesc is already existing in the sourcesystem
                    If sRatingDesc <> "" Then
                        lRatingID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesOpportunityRatings")

                        sSql = "INSERT INTO tdSalesOpportunityRatings(RatingID,RatingDesc,RatingValue)VALUES (" _
                             & lRatingID & "," _
                             & DataTools.gsStr2Sql(sRatingDesc) & "," _
                             & "CONVERT(MONEY," & DataTools.gsStr2Sql(sRatingValue) & "))"

                        DataMethods2.glDBExecute(oClientInfo, sSql)

                        sSqlField = "OpportunityRating=" & lRatingID
                        DataMethods2.glDBUpdate(oClientInfo, "tdSalesOpportunities", sSqlField, "OpportunityID=" & sResult)
                    End If

                Else
                    lRatingID = DataMethods.glGetDBValue(oClientInfo, "RatingID", "tdSalesOpportunityRatings", "RatingDesc=" & DataTools.gsStr2Sql(sRatingDesc))
                    sSqlField = "OpportunityRating=" & lRatingID
                    DataMethods2.glDBUpdate(oClientInfo, "tdSalesOpportunities", sSqlField, "OpportunityID=" & sResult)
                End If

                If sPhaseDesc <> "" Then
                    If Not DataMethods.gbDBExists(oClientInfo, "PhaseDesc", "tdSalesOpportunitySalesPhases", "PhaseDesc=" & DataTools.gsStr2Sql(sPhaseDesc)) Then
                        'check if sales phase already existing in the sourcesystem
                        If sPhaseDesc <> "" Then
                            lPhaseID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesOpportunitySalesPhases")

                            sSql = "INSERT INTO  tdSalesOpportunitySalesPhases(PhaseID,PhaseDesc,PhaseValue,PhaseRatingValue)VALUES (" _
                            & lPhaseID & "," _
                            & DataTools.gsStr2Sql(sPhaseDesc) & "," _
                            & lPhaseValue & "," _
                            & "CONVERT(MONEY," & DataTools.gsStr2Sql(sPhaseRatingValue) & "))"

                            DataMethods2.glDBExecute(oClientInfo, sSql)

                            sSqlField = "SalesPhaseID=" & lPhaseID
                            DataMethods2.glDBUpdate(oClientInfo, "tdSalesOpportunities", sSqlField, "OpportunityID=" & sResult)
                        End If
                    Else
                        lPhaseID = DataMethods.glGetDBValue(oClientInfo, "PhaseID", "tdSalesOpportunitySalesPhases", "PhaseDesc=" & DataTools.gsStr2Sql(sPhaseDesc))
                        If lPhaseID <> 0 Then
                            sSqlField = "SalesPhaseID=" & lPhaseID
                            DataMethods2.glDBUpdate(oClientInfo, "tdSalesOpportunities", sSqlField, "OpportunityID=" & sResult)
                        End If
                    End If
                End If

                If sOpportunityAddressID <> "" Then

                    sAddOrigin = "Opportunity"

                    sAddressID = mbSaveAddressData( _
                                    oClientInfo, sXML, sOpportunityAddressID, _
                                    oNodeOpportunityAddress, _
                                    oNodeMarketing, _
                                    oNodeAddressGroup, _
                                    sAddOrigin, _
                                    sMsg)
                    If sMsg <> "OK" Then Return False

                    'update tdAddresses AddressID in SalesOpportunities
                    sSqlField = "AddressID=" & sAddressID
                    DataMethods2.glDBUpdate(oClientInfo, "tdSalesOpportunities", sSqlField, "OpportunityID=" & sResult)

                    sAddOrigin = "Opportunity"

                    'save the contacts of the opportunity address
                    If Not mbSaveContactsData(oClientInfo, sXML, sAddressID, sAddOrigin) Then
                        Return False
                    Else
                        mbSaveLeadOpportunity = True
                    End If


                End If

            End If

        Catch oEx As Exception
            ' Exceptions from any step, including the nested address and contact saves, are logged
            ' and make the opportunity save return False.
            oClientInfo.LogSysEvent("TransferLeads.mbSaveLeadOpportunity Exception:" & oEx.Message)
            Return False
        End Try

        Return True

    End Function


    ''' <summary>
    ''' Saves every competitor listed under RecordLeadCompetitors for the lead. For each child with
    ''' a non-empty AddressID, it saves the competitor address with origin "Competitor" and then
    ''' creates or updates the tdCompetitors row for that address. It then saves the competitor's
    ''' contacts and adds a tdLeadCompetitors row when the lead has none for that competitor. A
    ''' contact failure does not stop the loop but makes the result False, while an address failure
    ''' ends the method at once with False. Returns True when no competitors are sent.
    ''' </summary>
    Private Function mbSaveLeadCompetitors( _
                                         ByVal oClientInfo As ClientInfo, _
                                         ByVal lLeadID As String, _
                                         ByVal sXML As String) As Boolean
        '
        '   Called by: mbSaveLeadData
        '
        'Variables
        Dim lInternalCompetitorID As Integer
        Dim lCompetitorID As String
        Dim lExternalCompetitorID As Integer
        Dim lInternalCompAddressID As String
        Dim lInternalLeadCompID As Integer
        Dim lNewCompetitorID As Integer
        Dim lNewLeadCompID As Integer
        Dim oNodeCompetitor As XmlNode
        Dim oNodeCompetitorAddress As XmlNode
        Dim oNodeCompetitorAddressGroup As XmlNode
        Dim oNodeLeadCompetitors As XmlNode
        Dim oNodeCompetitorMarketing As XmlNode
        Dim oNodeCompetitorRecord As XmlNode
        Dim oXML As XmlDocument
        Dim sNumber As String
        Dim sInsertFields As String
        Dim lMatchcodeAdd As String
        Dim sMsg As String
        Dim sCompetitors As String
        Dim sContactOrigin As String
        Dim bContactsOK As Boolean = True
        Dim sSql As String = ""
        Dim sInsertValues As String = ""

        'initializations
        sMsg = ""
        sInsertFields = ""


        oXML = New XmlDocument

        'Check if de parameters were transferred correctly 
        If Not oXML.loadXML(sXML) Then
            sMsg = Dictionary.gsTranslate(oClientInfo, "Error - Fehler bei der Parameterübergabe ") & sXML
            oClientInfo.LogSysEvent(sMsg)
            Return False
        End If

        'Search for the parameter settings in the XmlDocument xml
        oNodeLeadCompetitors = oXML.documentElement.selectSingleNode("//DlgParams/RecordLeadCompetitors")

        If oNodeLeadCompetitors Is Nothing = False Then

            'Get all competitors from the xml form the client system
            For Each oNodeCompetitor In oNodeLeadCompetitors.childNodes

                ' Each child's name serves as the path prefix for its RECORD and sub-records. For
                ' its contacts to be found, the child must also be named RECORD followed by the
                ' CompetitorERPID, because mbSaveContactsData builds that name itself.
                sCompetitors = oNodeCompetitor.nodeName
                'lets set the recordnode by name (InternalCompetitorID)

                oNodeCompetitorRecord = oNodeLeadCompetitors.selectSingleNode(sCompetitors & "/RECORD")

                'get competitorAddressID from the tdLeadCompetitorsAddress 
                lCompetitorID = oNodeCompetitorRecord.selectSingleNode("AddressID").text

                'Save records
                If lCompetitorID <> "" Then

                    'get additional nodes 
                    oNodeCompetitorAddress = oNodeLeadCompetitors.selectSingleNode(sCompetitors & "/RecordLeadCompetitorsAddress/RECORD")
                    oNodeCompetitorAddressGroup = oNodeLeadCompetitors.selectSingleNode(sCompetitors & "/RecordLeadCompetitorsAddressGroup/RECORD")
                    oNodeCompetitorMarketing = oNodeLeadCompetitors.selectSingleNode(sCompetitors & "/RecordLeadCompetitorsMA/RECORD")


                    '1) Save the competitorAddress to the tdAddresses Table 

                    'InternalCompetitorAddressID = AddressID of the Address Element (tdAddresses)
                    sContactOrigin = "Competitor"
                    ' The sender's competitor AddressID is passed as the external key. A status
                    ' other than "OK" ends the whole competitor save with False.
                    lInternalCompAddressID = mbSaveAddressData(oClientInfo, sXML, lCompetitorID, oNodeCompetitorAddress, oNodeCompetitorMarketing, oNodeCompetitorAddressGroup, sContactOrigin, sMsg)
                    If sMsg <> "OK" Then Return False


                    '2) If the AddressID is new then create the Competitor (Create Relation to Address) 
                    '2) else get saved InternalCompetitorID to create the LeadCompetitor 


                    'get the saved competitor related to tdAddresses
                    lInternalCompetitorID = DataMethods.glGetDBValue(oClientInfo, "CompetitorID", "tdCompetitors", "AddressID=" & lInternalCompAddressID)

                    'Get the MatchcodeAdd from the xml data
                    lMatchcodeAdd = oNodeCompetitorRecord.selectSingleNode("MatchcodeAdd").text

                    ' A competitor already tied to this address only gets its MatchcodeAdd
                    ' refreshed. Otherwise a new competitor is created with a generated number and
                    ' the address link, and the sender's CompetitorID becomes its CompetitorERPID
                    ' through CInt, so it must be numeric. This happens before the contact save,
                    ' which needs the CompetitorERPID to locate the contacts.
                    If lInternalCompetitorID <> 0 Then
                        sSql = "MatchcodeAdd=" & DataTools.gsStr2Sql(lMatchcodeAdd)
                        DataMethods2.glDBUpdate(oClientInfo, "tdCompetitors", sSql, "CompetitorID=" & lInternalCompetitorID)
                    Else

                        'Create a new Competitor Record Relation AddressID 
                        lNewCompetitorID = RecordID.glGetNextRecordID(oClientInfo, "tdCompetitors")
                        sNumber = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "Competitors")

                        lExternalCompetitorID = CInt(oNodeCompetitorRecord.selectSingleNode("CompetitorID").text)


                        sSql = "INSERT INTO tdCompetitors(CompetitorID,AddressID,CompetitorNumber,MatchcodeAdd, CompetitorERPID)VALUES (" _
                               & lNewCompetitorID _
                               & "," & DataTools.gsStr2Sql(lInternalCompAddressID) _
                               & "," & DataTools.gsStr2Sql(sNumber) _
                               & "," & DataTools.gsStr2Sql(lMatchcodeAdd) _
                               & "," & lExternalCompetitorID _
                               & ")"

                        DataMethods2.glDBExecute(oClientInfo, sSql)

                        lInternalCompetitorID = lNewCompetitorID

                    End If

                    sContactOrigin = "Competitor"


                    'save the Contacts 
                    If Not mbSaveContactsData(oClientInfo, sXML, lInternalCompAddressID, sContactOrigin) Then
                        ' bContactsOK records any contact failure for the final result. The
                        ' assignment to the function name in the other branch matters only for the
                        ' Exit Function below.
                        bContactsOK = False
                    Else
                        mbSaveLeadCompetitors = True
                    End If

                    'check if the CompetitorID and lInternalLeadCompID matches
                    lInternalLeadCompID = DataMethods.glGetDBValue(oClientInfo, "LeadCompID", "tdLeadCompetitors", "LeadID=" & lLeadID & _
                                                                    " AND CompetitorID=" & lInternalCompetitorID)

                    'Insert the lNewLeadCompID if it is not already existing
                    If lInternalLeadCompID = 0 Then

                        ' The lead-competitor row is inserted only if none exists for this LeadID
                        ' and CompetitorID. Its extra columns come from the competitor record
                        ' through TemplateLeadCompetitors.xml.
                        If Not TableDefFunctions.gbBuildInsertExpression(oClientInfo, oNodeCompetitorRecord.xml, oClientInfo.sAppPath & "/ie50/crm/Partner/leads/leadmain/TemplateLeadCompetitors.xml", _
                        sInsertFields, sInsertValues, sMsg) Then
                            'Fehler bei Generierung INSERT
                            sMsg = Dictionary.gsTranslate(oClientInfo, "Fehler bei Generierung INSERT:") & sMsg
                            oClientInfo.oErrors.bAdd(0, sMsg, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError)
                            ' Exit Function returns whatever mbSaveLeadCompetitors currently
                            ' holds: False if no contact save has succeeded yet, True otherwise.
                            Exit Function
                        End If

                        If sInsertFields <> "" Then

                            'Get the next LeadCompID from the table tdLeadCompetitors
                            lNewLeadCompID = RecordID.glGetNextRecordID(oClientInfo, "tdLeadCompetitors")

                            sSql = "INSERT INTO tdLeadCompetitors(LeadCompID,LeadID,CompetitorID," & sInsertFields & ")VALUES (" _
                                    & lNewLeadCompID _
                                    & "," & DataTools.gsStr2Sql(lLeadID) _
                                    & "," & lInternalCompetitorID _
                                    & "," & sInsertValues & ")"

                            DataMethods2.glDBExecute(oClientInfo, sSql)
                        End If
                    Else
                        'existing leadCompID
                    End If
                End If

            Next

        End If
        ' The result reflects only the contact saves, because address and expression failures have
        ' already returned.
        Return bContactsOK

    End Function


    ''' <summary>
    ''' Runs the configured duplicate search for an address record. It returns "DOUBLE" with the
    ''' matching AddressIDs in sIDs, or "OK" when nothing matched or when tsDoubleCheckFields has no
    ''' entry for entity 1000. Each non-empty child element of the address record becomes a property
    ''' named after the element, and DoubleCheck.gbDoubleCheck receives these properties with the
    ''' entity ID.
    ''' </summary>
    Private Function msDoubleCheck(ByVal oClientInfo As ClientInfo, ByVal oNodeAddress As XmlNode, ByRef sIDs As String) As String

        Dim lEntityID As Integer = 1000
        Dim oPara As DynamicObject
        Dim oNode As XmlNode

        If DataMethods.gbDBExists(oClientInfo, "EntityID", "tsDoubleCheckFields", "EntityID=" & lEntityID) = False Then
            Return "OK"
        End If

        oPara = New DynamicObject

        ' Example: <Name1>X</Name1><City></City> yields only the property Name1 = X, because empty
        ' elements are not passed.
        For Each oNode In oNodeAddress.childNodes
            If oNode.text <> "" Then
                oPara.Prop(oNode.nodeName) = oNode.text
            End If
        Next

        If DoubleCheck.gbDoubleCheck(oClientInfo, lEntityID, oPara, sIDs) = False Then
            Return "OK"
        End If
        ' The wrap-and-trim steps leave the list as it was. "812;905" becomes ";812;905;", then
        ' "812;905;" after Mid from position 2, then "812;905" after dropping the last character.
        ' An empty list becomes ";;", then ";", then "", which returns "OK" even though
        ' gbDoubleCheck reported a hit.
        sIDs = ";" & sIDs & ";"
        sIDs = StringFunctions.Mid(sIDs, 2)
        sIDs = StringFunctions.Left(sIDs, StringFunctions.Len(sIDs) - 1)
        If sIDs = "" Then
            Return "OK"
        Else
            Return "DOUBLE"
        End If

    End Function


    ''' <summary>
    ''' Stores a task description for the lead in the session cache under the BusinessLink/Task
    ''' section. The text is the translated label for a new or updated lead followed by the lead's
    ''' LeadDesc. The entity name "Leads" and the lead ID are stored with it. The same three keys
    ''' are written on every call.
    ''' </summary>
    Private Sub mCreateTask(ByVal oClientInfo As ClientInfo, ByVal lNewLeadID As String, ByVal sAction As String)
        '
        '   called by: mbSaveLeadData
        '
        '
        Dim sLeadDesc As String
        Dim sTaskDesc As String

        'if we create a task for the introduction then create the task here
        sLeadDesc = DataMethods.gsGetDBValue(oClientInfo, "LeadDesc", "tdLeads", "LeadID=" & DataTools.gsStr2Sql(lNewLeadID))

        ' Any action other than "Insert" takes the update label, so mbSaveLeadData's "Update" call
        ' and any other value produce the same text.
        If sAction = "Insert" Then
            sTaskDesc = Dictionary.gsTranslate(oClientInfo, "Neues Lead") & " " & sLeadDesc
        Else
            sTaskDesc = Dictionary.gsTranslate(oClientInfo, "Lead wurde aktualisiert") & " " & sLeadDesc
        End If

        ' store the task data in the session cache
        oClientInfo.oSessionCache.gbSetValue("BusinessLink", "Task", "TaskDesc", sTaskDesc)
        oClientInfo.oSessionCache.gbSetValue("BusinessLink", "Task", "EntityName", "Leads")
        oClientInfo.oSessionCache.gbSetValue("BusinessLink", "Task", "RecordID", lNewLeadID)
    End Sub


    ''' <summary>
    ''' Informational notifications are not handled.
    ''' </summary>
    Public Sub OnInfo(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef sMsg As String) Implements ISysEvents2.OnInfo

    End Sub

End Class
