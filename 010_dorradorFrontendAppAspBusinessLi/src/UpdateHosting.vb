' Turns a before-event whose parameter object carries an XML document and a caller number into
' changes to a customer's hosting contract, address, bank and contact data. OnBefore unpacks the
' parameters and hands them to mbUpdateData, which reads the first record of each table section
' and maps the sender's IDs onto local address, lead, contact and customer IDs. It then branches
' on the method name in the XML. The four package and user-count methods end the active SaaS
' contract, build a new sales order and contract, put task data into the session cache and log a
' sales contact. UpdateHostingInfo rewrites address, bank and contact rows from a property list,
' and any other method only checks that the hosting user exists. The outcome goes back to the
' event caller through sMsg, which is "OK" on success or a translated error text.
Imports System.Collections.Generic
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.BusinessTasks.Sales.Orders
Imports dorrador.Sys.Xml

''' <summary>
''' Event listener for the ISysEvents2 interface; all the work happens in OnBefore, and every other
''' member is a private helper that mbUpdateData reaches directly or indirectly.
''' </summary>
Public Class UpdateHosting : Implements ISysEvents2
    ''' <summary>
    ''' Does nothing after the event, so bError and sMsg keep whatever values the caller passed in.
    ''' </summary>
    Public Sub OnAfter(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bError As Boolean, ByRef sMsg As String) Implements ISysEvents2.OnAfter

    End Sub

    ''' <summary>
    ''' Reports failure only through sMsg and leaves bCancel unchanged. The parameter unpacking runs
    ''' outside any Try block, so an exception there goes back to the event caller instead of being
    ''' turned into a message.
    ''' </summary>
    Public Sub OnBefore(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bCancel As Boolean, ByRef sMsg As String) Implements ISysEvents2.OnBefore

        'Übergabeparameter auspacken 
        Dim oDynParams As DynamicObject
        ' Implicit conversion from Object; a parameter object that cannot convert raises a cast
        ' exception at this line.
        oDynParams = oParam
        ' The "Params" property holds the whole XML document as a string, which mbUpdateData
        ' parses.
        Dim sParam As String = oDynParams.sProp("Params")
        Dim sCallerNumber As String

        ' The caller number is matched against tdPartners.PartnerNumber further on to find the
        ' sending partner.
        sCallerNumber = oDynParams.sProp("CallerNumber")

        ' On failure mbUpdateData has already put the detail text into sMsg, so the translated
        ' prefix is placed in front of it before the combined text is logged.
        If mbUpdateData(oClientInfo, sParam, sCallerNumber, sMsg) = False Then
            sMsg = Dictionary.gsTranslate(oClientInfo, "Fehler beim Aktualisieren Hosting.") & sMsg
            oClientInfo.LogSysEvent("UpdateHosting" & sMsg)
            Return
        End If
        ' Replaces any text a helper may have left in sMsg, so a successful run always ends with
        ' exactly "OK".
        sMsg = "OK"
    End Sub

    ''' <summary>
    ''' Informational events are ignored and sMsg is left as passed.
    ''' </summary>
    Public Sub OnInfo(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef sMsg As String) Implements ISysEvents2.OnInfo


    End Sub

    ' Do not forget to add this Task as event Listener to SysEvents Table with New typ "Task"   '

    Private Function mbUpdateData(ByVal oClientInfo As ClientInfo, ByVal sXML As String, ByVal sCallerNumber As String, ByRef sMsg As String) As Boolean

        ' Shared ByRef between mbTerminateOldContract, mCreateTaskContract and
        ' mbCreateNewContract. Terminating sets it to the old contract, or to 0 when no single
        ' contract matched. Creating overwrites it with the new contract only on success.
        Dim lContractID As Integer
        Dim lInternalAddressID As Integer
        Dim lInternalContactID As Integer
        Dim lInternalLeadID As Integer
        Dim lInternalCustomerID As Integer
        Dim lLeadID As Integer
        Dim lAddressID As Integer
        ' Return value of mbUpdateData. Each named method branch sets it to True, and the default
        ' branch sets it to the result of mbProcess.
        Dim bDorraDorHosting As Boolean
        Dim oNodeAddress As XmlNode
        Dim oNodeContact As XmlNode
        Dim oNodeCustomer As XmlNode
        Dim oNodeGeneralProperties As XmlNode
        Dim oNodeLeads As XmlNode
        Dim oNodeLeadBusinessLink As XmlNode
        Dim oNodeHosting As XmlNode
        Dim oNodePackage As XmlNode
        Dim oNodeMethod As XmlNode
        Dim oXML As XmlDocument
        Dim sType, sPartnerID As String
        Dim lExternalAddressID, lExternalLeadID, lExternalPartnerID As Integer
        Dim lExternalContactID, lExternalCustomerID As Integer
        Dim lPackageID, lTeamCount, lBusinessCount, lGlobalCount, lFactoryCount As Integer
        Dim sPackage As String

        ' Any exception below, such as .text on a section the XML does not contain, ends up in the
        ' Catch block, which turns it into False and a message.
        Try
            oXML = New XmlDocument
            ' Malformed XML stops processing before any lookup runs. The raw XML string is added
            ' to the logged message.
            If oXML.loadXML(sXML) = False Then
                sMsg = Dictionary.gsTranslate(oClientInfo, "Error - Fehler bei der Parameterübergabe ") & sXML
                oClientInfo.LogSysEvent(sMsg)
                Return False
            End If

            ' Each path starts with //, so the section is found at any depth, and selectSingleNode
            ' returns only the first RECORD of each table.
            oNodeAddress = oXML.documentElement.selectSingleNode("//DlgParams/tdAddresses/RECORD")
            oNodeContact = oXML.documentElement.selectSingleNode("//DlgParams/tdContacts/RECORD")
            oNodeLeads = oXML.documentElement.selectSingleNode("//DlgParams/tdLeads/RECORD")
            oNodeLeadBusinessLink = oXML.documentElement.selectSingleNode("//DlgParams/tdLeadBusinessLinks/RECORD")
            oNodeHosting = oXML.documentElement.selectSingleNode("//DlgParams/tdHosting/RECORD")
            oNodePackage = oXML.documentElement.selectSingleNode("//DlgParams/PackageData")

            ' The sender's Internal* IDs from the link record become this side's external IDs.
            ' They are compared with the External* columns of tdLeadBusinessLinks and with the ERP
            ' ID columns.
            lExternalAddressID = glCInt(oNodeLeadBusinessLink.selectSingleNode("InternalAddressID").text)
            lExternalLeadID = glCInt(oNodeLeadBusinessLink.selectSingleNode("InternalLeadID").text)
            lExternalPartnerID = glCInt(oNodeLeadBusinessLink.selectSingleNode("InternalPartnerID").text)
            ' The partner number is quoted as a string literal. The PartnerID that comes back is
            ' used both for the lead fallback and for the contract tasks.
            sPartnerID = gsGetDBValue(oClientInfo, "PartnerID", "tdPartners", "PartnerNumber=" & gsStr2Sql(sCallerNumber))

            'Neue Adresse auf vorhandene Adresse mappen da DorraDor.ON!User
            lInternalLeadID = glGetDBValue(oClientInfo, "InternalLeadID", "tdLeadBusinessLinks", "ExternalAddressID=" & gsStr2Sql(lExternalAddressID.ToString) & " AND ExternalLeadID=" & gsStr2Sql(lExternalLeadID.ToString) & " AND ExternalPartnerID=" & gsStr2Sql(lExternalPartnerID.ToString))
            ' A result of 0 counts as no link row. The code then falls back to a lead whose
            ' address and lead ERP IDs match the external IDs and whose SenderPartnerID is this
            ' partner.
            If lInternalLeadID = 0 Then
                lInternalLeadID = glGetDBValue(oClientInfo, "L.LeadID", "tdLeads L INNER JOIN tdAddresses A ON L.AddressID = A.AddressID", "A.AddressERPID=" & gsStr2Sql(lExternalAddressID.ToString) & " AND L.LeadERPID=" & gsStr2Sql(lExternalLeadID.ToString) & " AND SenderPartnerID=" & gsStr2Sql(sPartnerID))
            End If
            lLeadID = glCInt(oNodeLeads.selectSingleNode("LeadID").text)
            lAddressID = glCInt(oNodeAddress.selectSingleNode("AddressID").text)
            ' The sender's ContactID is treated as an ERP ID and resolved below under the internal
            ' address.
            lExternalContactID = glCInt(oNodeContact.selectSingleNode("ContactID").text)
            ' Contact and customer are looked up by their ERP IDs under the internal address found
            ' through tdLeadBusinessLinks, or else under the address of the internal lead.
            lInternalAddressID = glGetDBValue(oClientInfo, "InternalAddressID", "tdLeadBusinessLinks", "ExternalAddressID=" & gsStr2Sql(lExternalAddressID.ToString) & " AND ExternalLeadID=" & gsStr2Sql(lExternalLeadID.ToString) & " AND ExternalPartnerID=" & gsStr2Sql(lExternalPartnerID.ToString))
            ' When the link table gives no address, the address of the internal lead is used. If
            ' the lead was not found either, this looks up LeadID=0.
            If lInternalAddressID = 0 Then
                lInternalAddressID = glGetDBValue(oClientInfo, "AddressID", "tdLeads", "LeadID=" & lInternalLeadID)
            End If
            ' When lInternalAddressID is 0, the query runs with AddressID=0, and whatever it
            ' returns is later used as the ContactID for the contact update.
            lInternalContactID = glGetDBValue(oClientInfo, "ContactID", "tdContacts", "AddressID=" & lInternalAddressID & " AND ContactERPID=" & gsStr2Sql(lExternalContactID.ToString))

            ' This section is a RECORDSET, not a single RECORD. Its RECORD children are
            ' PropertyName/PropertyValue pairs that the three UpdateHostingInfo helpers each scan
            ' for their own property names.
            oNodeGeneralProperties = oXML.documentElement.selectSingleNode("//DlgParams/tdGeneralProperties/RECORDSET")
            oNodeCustomer = oXML.documentElement.selectSingleNode("//DlgParams/tdCustomers/RECORD")
            ' The node text goes straight into an Integer through implicit conversion, so
            ' non-numeric text raises an exception here that the Catch block handles.
            lExternalCustomerID = oNodeCustomer.selectSingleNode("CustomerID").text
            ' Unlike the contact lookup, the customer ERP ID is put into the filter unquoted, as a
            ' number.
            lInternalCustomerID = glGetDBValue(oClientInfo, "CustomerID", "tdCustomers", "AddressID=" & lInternalAddressID & " AND CustomerERPID=" & lExternalCustomerID)

            ' MethodName selects one of the branches below; a name that none of them lists falls
            ' to the default case.
            oNodeMethod = oXML.documentElement.selectSingleNode("//Method")
            sType = oNodeMethod.selectSingleNode("MethodName").text

            ' glCInt turns each package field into an Integer; these counts are used only to build
            ' the label text below.
            lPackageID = glCInt(oNodePackage.selectSingleNode("PackageID").text)
            lTeamCount = glCInt(oNodePackage.selectSingleNode("UserCount1").text)
            lBusinessCount = glCInt(oNodePackage.selectSingleNode("UserCount3").text)
            lGlobalCount = glCInt(oNodePackage.selectSingleNode("UserCount5").text)
            lFactoryCount = glCInt(oNodePackage.selectSingleNode("UserCount10").text)
            ' Example: PackageID 2 with UserCount1=2, UserCount3=1, UserCount5=0 and UserCount10=1
            ' gives 2*3+1*3+0+1*10=19, so the text is the name for package 2 followed by " mit 19
            ' Benutzern". The whole text is cut to 36 characters. An unknown package ID gives an
            ' empty name, so the text then starts with " mit".
            sPackage = Left(msGetPackageName(lPackageID) & " mit " & mlCountUser(lTeamCount, lBusinessCount, lGlobalCount, lFactoryCount) & " Benutzern", 36)

            ' The four contract branches differ only in the months passed for the notice period
            ' and in the sales contact texts. Each of them ignores the Boolean results of its
            ' helpers.
            Select Case sType
                Case "RaisePackage"
                    'Paket anheben
                    '1. Bisherigen Vertrag störnieren, Kündigungsdatum + 1 Monat
                    '2. Outbound Task für partner Vertrag Beendet
                    '3. Neuen Vertrag anlegen mit neuen Infos
                    '4. Outbound Task für Partner Vertrag angelegt
                    '5. Optional: Task für Vertrieb mit "neues Paket+User angelegt"
                    '6. Partner Info ist bereits aktualisiert worden
                    'Bisherigen Vertrag kündigen 30-04-2013
                        mbTerminateOldContract(oClientInfo, lInternalCustomerID, 0, lContractID)
                        ' Task for the ended contract. When termination found no single contract,
                        ' lContractID is 0 and the task description is read for ContractID=0.
                        mCreateTaskContract(oClientInfo, sPartnerID, lContractID, False)
                        ' Uses the package record for the order lines and Name1 of the hosting
                        ' record for the description. If the sales order fails, it returns False
                        ' without changing lContractID.
                        mbCreateNewContract(oClientInfo, oNodeHosting, oNodePackage, lInternalCustomerID, lContractID)
                        ' Writes the same three session cache keys as the call before it, this
                        ' time with the new contract ID and the "angelegt" wording.
                        mCreateTaskContract(oClientInfo, sPartnerID, lContractID, True)
                    ' The sales contact goes to the internal address; its topic row is created the
                    ' first time this text is used.
                    mbCreateSalesContact(oClientInfo, lInternalAddressID, "Upgrade Package", "Upgrade auf " & sPackage, "")
                    ' Set without looking at the helpers' results, so this branch always reports
                    ' success unless an exception occurs.
                    bDorraDorHosting = True
                ' Same steps as RaisePackage, except that the old contract runs six months longer.
                Case "LowerPackage"
                    'Paket umbuchen
                    '1. Bisherigen Vertrag störnieren, Kündigungsdatum + 6 Monat
                    '2. Outbound Task für partner Vertrag Beendet
                    '3. Neuen Vertrag anlegen mit neuen Infos
                    '4. Outbound Task für Partner Vertrag angelegt
                    '5. Optional: Task für Vertrieb mit "neues Paket+User angelegt"
                    '6. Partner Info ist bereits aktualisiert worden
                    'Bisherigen Vertrag kündigen 30-04-2013
                        mbTerminateOldContract(oClientInfo, lInternalCustomerID, 6, lContractID)
                        ' Same partner task sequence as in the upgrade branch: first for the ended
                        ' contract, then for the new one.
                        mCreateTaskContract(oClientInfo, sPartnerID, lContractID, False)
                        mbCreateNewContract(oClientInfo, oNodeHosting, oNodePackage, lInternalCustomerID, lContractID)
                        mCreateTaskContract(oClientInfo, sPartnerID, lContractID, True)
                        ' The only branch that fills ContactDescText, here with a note that the
                        ' downgrade must wait for the notice period.
                        mbCreateSalesContact(oClientInfo, lInternalAddressID, "Downgrade Package", "Downgrade von " & sPackage, "Downgrade beantragt, muss nach Kündigungsfrist ausgeführt werden!")
                        bDorraDorHosting = True
                ' Same as RaisePackage with no added notice months; only the sales contact topic
                ' differs.
                Case "RaiseUserCount"
                    'User bei gleicher Infrastruktur anheben
                    'Bisherigen Vertrag kündigen 30-04-2013
                        mbTerminateOldContract(oClientInfo, lInternalCustomerID, 0, lContractID)
                        mCreateTaskContract(oClientInfo, sPartnerID, lContractID, False)
                        mbCreateNewContract(oClientInfo, oNodeHosting, oNodePackage, lInternalCustomerID, lContractID)
                        mCreateTaskContract(oClientInfo, sPartnerID, lContractID, True)
                        mbCreateSalesContact(oClientInfo, lInternalAddressID, "Upgrade User", "Upgrade auf " & sPackage, "")
                        bDorraDorHosting = True
                ' Same six-month notice period as LowerPackage. The sales contact reuses the
                ' "Downgrade Package" topic but with the "Downgrade auf" wording.
                Case "LowerUserCount"
                    'User bei gleicher Infrastruktur senken
                    'Bisherigen Vertrag kündigen 30-04-2013
                        mbTerminateOldContract(oClientInfo, lInternalCustomerID, 6, lContractID)
                        mCreateTaskContract(oClientInfo, sPartnerID, lContractID, False)
                        mbCreateNewContract(oClientInfo, oNodeHosting, oNodePackage, lInternalCustomerID, lContractID)
                        mCreateTaskContract(oClientInfo, sPartnerID, lContractID, True)
                        mbCreateSalesContact(oClientInfo, lInternalAddressID, "Downgrade Package", "Downgrade auf " & sPackage, "")
                        bDorraDorHosting = True
                ' Each of the three helpers scans the same property list and picks out only its
                ' own property names.
                Case "UpdateHostingInfo"
                    'Adressdaten aktualisieren
                    '1. DorraDor-Firma Daten aktualisieren
                    '2. Partner Info ist bereits aktualisiert worden
                    mbUpdateAddress(oClientInfo, oNodeGeneralProperties, lInternalAddressID)
                    ' Bank data belongs to the customer, while the address update above and the
                    ' contact update below use their own resolved IDs.
                    mbUpdateBankData(oClientInfo, oNodeGeneralProperties, lInternalCustomerID)
                    ' lInternalContactID can be 0 when no contact matched, in which case the
                    ' update targets ContactID=0.
                    mbUpdateContact(oClientInfo, oNodeGeneralProperties, lInternalContactID)
                    ' One sales contact records the whole address and bank update.
                    mbCreateSalesContact(oClientInfo, lInternalAddressID, "Adressdaten aktualisiert", "Adressdaten/Kontodaten aktualisiert", "")
                    bDorraDorHosting = True
                ' For any other method name nothing is written; the result only says whether the
                ' hosting user exists.
                Case Else
                    'Vertragsdaten aktualisieren
                    'Partner Info ist bereits aktualisiert worden
                    bDorraDorHosting = mbProcess(oClientInfo, oXML)
            End Select
            ' For the four contract branches and the info branch, True is returned whether or not
            ' the individual helpers succeeded.
            Return bDorraDorHosting

        Catch ex As Exception
            ' The same exception text is logged and returned in sMsg, and OnBefore then puts its
            ' translated prefix in front of it.
            oClientInfo.LogSysEvent("Fehler bei UpdateHosting.mbUpdateData Err:" & ex.Message)
            sMsg = "Fehler bei UpdateHosting.mbUpdateData Err:" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one tdSalesContacts row for the address. The type is always "WebShop" and the result
    ''' always "Offen". Topic, type and result IDs are resolved through the get-or-create helpers,
    ''' so a new text creates its lookup row on first use. The function always returns True, and
    ''' database errors surface as exceptions.
    ''' </summary>
    Private Function mbCreateSalesContact(ByVal oClientInfo As ClientInfo, ByVal lInternalAddressID As Integer, ByVal sContactTopic As String, ByVal sContactDesc As String, ByVal sContactDescText As String) As Boolean
        Dim lContactID, lContactTopic, lContactType, lContactResult As Integer
        Dim sSQL As String

        ' The contact ID is taken before the lookups, and those lookups may themselves take IDs
        ' from other tables.
        lContactID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesContacts")
        lContactTopic = mlGetContactTopic(oClientInfo, sContactTopic)
        lContactType = mlGetContactType(oClientInfo, "WebShop")
        lContactResult = mlGetContactResult(oClientInfo, "Offen")

        sSQL = "INSERT INTO tdSalesContacts(ContactID, AddressID, ContactDate, ContactDesc," & _
                                            "ContactTopic,ContactType, ContactResult,UserName,CreationDate, CreationUser,ContactDescText)" & _
                                    "VALUES(" & lContactID & "," & lInternalAddressID & "," & _
                                        gsDateTime2Sql(DateTime.Now) & "," & _
                                        gsStr2Sql(sContactDesc) & "," & _
                                        lContactTopic & "," & _
                                        lContactType & "," & _
                                        lContactResult & "," & _
                                        gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & "," & _
                                        gsDateTime2Sql(DateTime.Now) & "," & _
                                        gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & "," & _
                                        gsStr2Sql(sContactDescText) & ")"
        ' ContactDate and CreationDate both use the current time, and UserName and CreationUser
        ' both use the current session user.
        glDBExecute(oClientInfo, sSQL)

        Return True
    End Function

    ''' <summary>
    ''' Weighted total of users: the first two counts weigh 3 each, the others 5 and 10. Example:
    ''' (1, 2, 0, 1) gives 3 + 6 + 0 + 10 = 19.
    ''' </summary>
    Private Function mlCountUser(ByVal lUserCount1 As Integer, lUserCount3 As Integer, lUserCount5 As Integer, lUserCount10 As Integer) As Integer
        Return (lUserCount1 * 3) + (lUserCount3 * 3) + (lUserCount5 * 5) + (lUserCount10 * 10)
    End Function

    ''' <summary>
    ''' Maps package IDs 1 to 4 to fixed display names. Any other ID, including the 0 that glCInt
    ''' may return for empty text, gives an empty string.
    ''' </summary>
    Private Function msGetPackageName(ByVal lPackageID As Integer) As String
        Dim sPackage As String = ""

        Select Case lPackageID
            Case 1
                sPackage = "Team.ON!"
            Case 2
                sPackage = "Business.ON!"
            Case 3
                sPackage = "Global.ON!"
            Case 4
                sPackage = "Factory.ON!"
            Case Else
                sPackage = ""
        End Select

        Return sPackage
    End Function

    ''' <summary>
    ''' Get-or-create on tdSalesContactResults by description. The same pattern is used by
    ''' mlGetContactType and mlGetContactTopic: an existence check, then either an insert with the
    ''' next record ID or a second query for the existing ID.
    ''' </summary>
    Private Function mlGetContactResult(ByVal oClientInfo As ClientInfo, ByVal sResult As String) As Integer
        Dim sSQL As String
        Dim lResultID As Integer
        ' The existence check and the insert are separate statements with nothing here holding a
        ' lock between them.
        If DataMethods.gbDBExists(oClientInfo, "ResultDesc", "tdSalesContactResults", "ResultDesc=" & gsStr2Sql(sResult)) = False Then
            lResultID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesContactResults")
            sSQL = "INSERT tdSalesContactResults(ResultID, ResultDesc) VALUES(" & lResultID & "," & gsStr2Sql(sResult) & ")"
            glDBExecute(oClientInfo, sSQL)
        Else
            ' When several rows share the description, the ID comes from whichever row
            ' glGetDBValue returns.
            lResultID = glGetDBValue(oClientInfo, "ResultID", "tdSalesContactResults", "ResultDesc=" & gsStr2Sql(sResult))

        End If
        Return lResultID
    End Function

    Private Function mlGetContactType(ByVal oClientInfo As ClientInfo, ByVal sType As String) As Integer
        Dim sSQL As String
        Dim lTypeID As Integer
        ' Type rows are looked up by TypeDesc, in the same way as the result lookup.
        If DataMethods.gbDBExists(oClientInfo, "TypeDesc", "tdSalesContactTypes", "TypeDesc=" & gsStr2Sql(sType)) = False Then
            lTypeID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesContactTypes")
            ' New contact types are inserted with all four CRM and visit flags set to 0.
            sSQL = "INSERT tdSalesContactTypes(TypeID, TypeDesc, CRMEventInvitation, CRMEventRegistration, CRMEventConfirmation, IsVisit) VALUES(" & lTypeID & "," & gsStr2Sql(sType) & ",0,0,0,0)"
            glDBExecute(oClientInfo, sSQL)
        Else
            lTypeID = glGetDBValue(oClientInfo, "TypeID", "tdSalesContactTypes", "TypeDesc=" & gsStr2Sql(sType))

        End If
        Return lTypeID
    End Function

    Private Function mlGetContactTopic(ByVal oClientInfo As ClientInfo, ByVal sTopic As String) As Integer
        Dim sSQL As String
        Dim lTopicID As Integer
        ' Topics are matched by their full description text, so every distinct topic text passed
        ' in creates its own topic row.
        If DataMethods.gbDBExists(oClientInfo, "TopicDesc", "tdSalesContactTopics", "TopicDesc=" & gsStr2Sql(sTopic)) = False Then
            lTopicID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesContactTopics")
            sSQL = "INSERT tdSalesContactTopics(TopicID, TopicDesc) VALUES(" & lTopicID & "," & gsStr2Sql(sTopic) & ")"
            glDBExecute(oClientInfo, sSQL)
        Else
            lTopicID = glGetDBValue(oClientInfo, "TopicID", "tdSalesContactTopics", "TopicDesc=" & gsStr2Sql(sTopic))

        End If
        Return lTopicID
    End Function

    ''' <summary>
    ''' Checks only whether the UserName of the first Hosting element exists in tsUsers of the
    ''' application database. A missing Hosting element or UserName node raises an exception that
    ''' mbUpdateData catches.
    ''' </summary>
    Private Function mbProcess(ByVal oClientInfo As ClientInfo, ByVal oXML As XmlDocument) As Boolean
        Dim bResult As Boolean
        Dim sUserName As String
        Dim oNodeHosting As XmlNode
        Dim lPackageID As Integer

        oNodeHosting = oXML.documentElement.selectSingleNode("//Hosting")
        sUserName = oNodeHosting.selectSingleNode("UserName").text
        lPackageID = glCInt(oNodeHosting.selectSingleNode("PackageID").text)

        ' The fifth argument selects the application database connection instead of the default
        ' one.
        bResult = DataMethods.gbDBExists(oClientInfo, "UserName", "tsUsers", "UserName=" & gsStr2Sql(sUserName), DBAPPDB)

        Return bResult

    End Function

    ''' <summary>
    ''' Fills an UPDATE SET list for tdAddresses from the property records. Each $n placeholder is
    ''' replaced by the quoted value of its property, and DatabaseDesc supplies Name1.
    ''' </summary>
    Private Function mbUpdateAddress(ByVal oClientInfo As ClientInfo, ByVal oNodeGeneralProperties As XmlNode, ByVal lInternalAddressID As Integer) As Boolean
        Dim sUPDATE, sFirstName, sPropertyName As String
        Dim bResult As Boolean
        Dim oRecord As XmlNode

        sFirstName = ""
        sUPDATE = "Name1=$1,Street=$2,PostalCode=$3,City=$4,Country=$5,EMail=$6"

        ' A placeholder disappears the first time it is replaced, so if a property name occurs
        ' twice, only its first value is used.
        For Each oRecord In oNodeGeneralProperties.selectNodes("RECORD")
            sPropertyName = oRecord.selectSingleNode("PropertyName").text
            sFirstName = oRecord.selectSingleNode("PropertyValue").text
            Select Case sPropertyName
                Case "DatabaseDesc"
                    ' Placeholders are single digits from 1 to 6, so replacing one cannot touch
                    ' another.
                    sUPDATE = Replace(sUPDATE, "$1", gsStr2Sql(sFirstName))
                Case "Street"
                    sUPDATE = Replace(sUPDATE, "$2", gsStr2Sql(sFirstName))
                Case "PostalCode"
                    sUPDATE = Replace(sUPDATE, "$3", gsStr2Sql(sFirstName))
                Case "City"
                    sUPDATE = Replace(sUPDATE, "$4", gsStr2Sql(sFirstName))
                Case "Country"
                    sUPDATE = Replace(sUPDATE, "$5", gsStr2Sql(sFirstName))
                Case "EMail"
                    sUPDATE = Replace(sUPDATE, "$6", gsStr2Sql(sFirstName))
                Case Else
                    'Wert aus $xx entfernen
            End Select
        Next

        ' Any column whose property was missing is set to an empty string literal, not left
        ' unchanged. Example: with only City given, Name1, Street, PostalCode, Country and EMail
        ' are all blanked.
        If sUPDATE.Contains("$1") Then
            sUPDATE = Replace(sUPDATE, "$1", gsStr2Sql(""))
        End If
        If sUPDATE.Contains("$2") Then
            sUPDATE = Replace(sUPDATE, "$2", gsStr2Sql(""))
        End If
        If sUPDATE.Contains("$3") Then
            sUPDATE = Replace(sUPDATE, "$3", gsStr2Sql(""))
        End If
        If sUPDATE.Contains("$4") Then
            sUPDATE = Replace(sUPDATE, "$4", gsStr2Sql(""))
        End If
        If sUPDATE.Contains("$5") Then
            sUPDATE = Replace(sUPDATE, "$5", gsStr2Sql(""))
        End If
        If sUPDATE.Contains("$6") Then
            sUPDATE = Replace(sUPDATE, "$6", gsStr2Sql(""))
        End If

        ' Only the row with the resolved address ID is updated. When that ID is 0, the filter is
        ' AddressID=0.
        DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", sUPDATE, "AddressID=" & lInternalAddressID)

        Return bResult
    End Function
    ''' <summary>
    ''' Builds two statements from the same property records: a SET list for existing tdBankData
    ''' rows and a VALUES list for a new row. Unlike the address and contact helpers, missing bank
    ''' fields are left out of the update, and they become NULL only when a row is inserted.
    ''' </summary>
    Private Function mbUpdateBankData(ByVal oClientInfo As ClientInfo, ByVal oNodeGeneralProperties As XmlNode, ByVal lInternalCustomerID As Integer) As Boolean
        Dim sStringUpdate, sFirstName, sPropertyName As String
        Dim lBankDataID As Integer
        Dim oRecord As XmlNode
        Dim lIndex As Integer

        ' Positions $1 to $4 stand for Bank, BankNumber, BankAccountNumber and BankAccountOwner,
        ' in that order.
        sStringUpdate = "$1, $2, $3, $4"

        Dim sBankFirstPart As String = "INSERT INTO tdBankData(BankDataID, Bank, BankNumber, BankAccountNumber, BankAccountOwner, CustomerID)"
        ' $0 and $5 are filled only in the insert path, with the new BankDataID and the customer
        ' ID.
        Dim sBankLastPart As String = "VALUES($0,$1,$2,$3,$4,$5)"

        For Each oRecord In oNodeGeneralProperties.selectNodes("RECORD")
            sPropertyName = oRecord.selectSingleNode("PropertyName").text
            sFirstName = oRecord.selectSingleNode("PropertyValue").text

            Select Case sPropertyName
                Case "Bank"
                    ' The update list gets a "Column=value" pair, while the insert list gets the
                    ' bare quoted value at the same position.
                    sStringUpdate = Replace(sStringUpdate, "$1", "Bank=" & gsStr2Sql(sFirstName))
                    sBankLastPart = Replace(sBankLastPart, "$1", gsStr2Sql(sFirstName))
                Case "BankNumber"
                    sStringUpdate = Replace(sStringUpdate, "$2", "BankNumber=" & gsStr2Sql(sFirstName))
                    sBankLastPart = Replace(sBankLastPart, "$2", gsStr2Sql(sFirstName))
                Case "BankAccountNumber"
                    sStringUpdate = Replace(sStringUpdate, "$3", "BankAccountNumber=" & gsStr2Sql(sFirstName))
                    sBankLastPart = Replace(sBankLastPart, "$3", gsStr2Sql(sFirstName))
                Case "BankAccountOwner"
                    sStringUpdate = Replace(sStringUpdate, "$4", "BankAccountOwner=" & gsStr2Sql(sFirstName))
                    sBankLastPart = Replace(sBankLastPart, "$4", gsStr2Sql(sFirstName))
                Case Else
                    'Wert aus $xx entfernen
            End Select
        Next

        ' Removes each unused "$n," from the SET list and replaces each unused $1 to $4 in VALUES
        ' with NULL. $0 and $5 are outside this range, so they survive. Example: with only Bank
        ' and BankAccountOwner given, the list becomes "Bank='a',   BankAccountOwner='b'".
        For lIndex = 1 To 4
            sStringUpdate = Replace(sStringUpdate, "$" & lIndex & ",", "")
            sBankLastPart = Replace(sBankLastPart, "$" & lIndex, "NULL")
        Next lIndex
        ' The last placeholder has no trailing comma, so it is removed here, and the comma it
        ' leaves behind is trimmed. Example: with only Bank given, "Bank='a',   $4" becomes
        ' "Bank='a'". With no bank properties at all, the list ends up empty.
        sStringUpdate = Trim(Replace(sStringUpdate, "$4", "")).TrimEnd(","c)

        ' If the customer already has bank rows, every one of them is updated when the list is not
        ' empty. Otherwise one row is inserted with the next BankDataID.
        If glGetDBCount(oClientInfo, "tdBankData", "CustomerID=" & lInternalCustomerID, "CustomerID") >= 1 Then
            If sStringUpdate <> "" Then Call DataMethods2.glDBUpdate(oClientInfo, "tdBankData", sStringUpdate, "CustomerID=" & lInternalCustomerID)
        Else
            ' Runs even when no bank property was supplied, which inserts a row whose four bank
            ' columns are all NULL.
            lBankDataID = RecordID.glGetNextRecordID(oClientInfo, "tdBankData")
            ' The Integer IDs are turned into text implicitly by Replace.
            sBankLastPart = Replace(sBankLastPart, "$0", lBankDataID)
            sBankLastPart = Replace(sBankLastPart, "$5", lInternalCustomerID)
            Call glDBExecute(oClientInfo, sBankFirstPart & sBankLastPart)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Same placeholder scheme as the address update, for the tdContacts row. Properties prefixed
    ''' with Contact map to AddrTitle, FirstName, LastName, PhoneNr, MobilePhone and EMail.
    ''' </summary>
    Private Function mbUpdateContact(ByVal oClientInfo As ClientInfo, ByVal oNodeGeneralProperties As XmlNode, ByVal lInternalContactID As Integer) As Boolean
        Dim sFirstName, sUPDATE, sPropertyName As String
        Dim bResult As Boolean
        Dim oRecord As XmlNode

        sUPDATE = "AddrTitle=$1,FirstName=$2,LastName=$3,PhoneNr=$4,MobilePhone=$5,EMail=$6"

        For Each oRecord In oNodeGeneralProperties.selectNodes("RECORD")
            sPropertyName = oRecord.selectSingleNode("PropertyName").text
            sFirstName = oRecord.selectSingleNode("PropertyValue").text
            Select Case sPropertyName
                Case "ContactAddrTitle"
                    sUPDATE = Replace(sUPDATE, "$1", gsStr2Sql(sFirstName))
                Case "ContactFirstName"
                    sUPDATE = Replace(sUPDATE, "$2", gsStr2Sql(sFirstName))
                Case "ContactLastName"
                    sUPDATE = Replace(sUPDATE, "$3", gsStr2Sql(sFirstName))
                Case "ContactPhoneNr"
                    sUPDATE = Replace(sUPDATE, "$4", gsStr2Sql(sFirstName))
                Case "ContactMobilePhone"
                    sUPDATE = Replace(sUPDATE, "$5", gsStr2Sql(sFirstName))
                Case "ContactEMail"
                    sUPDATE = Replace(sUPDATE, "$6", gsStr2Sql(sFirstName))
                Case Else
                    'Wert aus $xx entfernen
            End Select
        Next

        Dim lIndex As Integer
        ' Every placeholder still left becomes an empty string literal, so all six columns are
        ' always written and missing properties blank their columns.
        For lIndex = 1 To 6
            sUPDATE = Replace(sUPDATE, "$" & lIndex, gsStr2Sql(""))
        Next lIndex

        ' When no contact was resolved, this targets ContactID=0.
        DataMethods2.glDBUpdate(oClientInfo, "tdContacts", sUPDATE, "ContactID=" & lInternalContactID)

        Return bResult
    End Function

    ''' <summary>
    ''' Walks the property records like the other update helpers, but the four package property
    ''' names fall into empty branches, so nothing is written.
    ''' </summary>
    Private Function mbUpdatePackageData(ByVal oClientInfo As ClientInfo, ByVal oNodeGeneralProperties As XmlNode, ByVal lInternalAddressID As Integer) As Boolean
        Dim sFirstName, sPropertyName As String
        Dim bResult As Boolean
        Dim oRecord As XmlNode

        For Each oRecord In oNodeGeneralProperties.selectNodes("RECORD")
            sPropertyName = oRecord.selectSingleNode("PropertyName").text
            sFirstName = oRecord.selectSingleNode("PropertyValue").text
            Select Case sPropertyName
                'ok nicht Updaten
                Case "PackageID"
                Case "PackageIDNew"
                Case "UserCount"
                Case "PackageName"
                Case Else
                    'Wert aus $xx entfernen
            End Select
        Next

        Return bResult
    End Function

    ''' <summary>
    ''' Ends the one active SaaS contract of the customer and returns its ID through lContractID.
    ''' The end date is the last day of the current month, moved lAddMonths months further on.
    ''' </summary>
    Private Function mbTerminateOldContract(ByVal oClientInfo As ClientInfo, ByVal lCustomerID As Integer, ByVal lAddMonths As Integer, ByRef lContractID As Integer) As Boolean
        Dim sWhere, sUpdate, sContractTypeName As String
        Dim dEndDate As DateTime
        ' The contract type name comes from the application settings and is cut to 10 characters.
        ' mbCreateNewContract reads the same setting, so contracts it creates carry the type name
        ' this filter looks for.
        sContractTypeName = Left(gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSContractTypeName'", "", DBAPPDB), 10)

        ' Selects contracts whose description contains Saas. mbCreateNewContract starts its
        ' descriptions with "SaaS ".
        sWhere = "ContractDesc Like '%Saas%'"
        sWhere = gsClauseAnd(sWhere, "CustomerID=" & lCustomerID)
        sWhere = gsClauseAnd(sWhere, "ContractTypeName=" & gsStr2Sql(sContractTypeName))

        'Bisher gültigen Vertrag Kündigen
        lContractID = 0
        ' Exactly one matching contract must exist. With none or several, nothing is ended, the
        ' case is only logged and lContractID stays 0. Only active contracts are counted.
        sWhere = gsClauseAnd(sWhere, "Active<>0")
        ' The count uses the full filter including Active<>0, so the ID lookup and the update
        ' below work on that same single row.
        If glGetDBCount(oClientInfo, "tdSalesOrderContracts", sWhere) = 1 Then
            lContractID = glGetDBValue(oClientInfo, "ContractID", "tdSalesOrderContracts", sWhere)

            ' Starts from the first day of the current month. Adding one month and then removing a
            ' day gives the last day of the current month when lAddMonths is 0. With 6, on any day
            ' of month M it gives the last day of month M+6.
            dEndDate = New DateTime(System.DateTime.Today.Year, System.DateTime.Today.Month, 1)
            dEndDate = DateAdd("m", 1, dEndDate)
            dEndDate = DateAdd("m", lAddMonths, dEndDate)
            dEndDate = DateAdd("d", -1, dEndDate)

            sUpdate = "Active=0, EndDate=" & gsDate2Sql(dEndDate)
            ' The update reuses the filter, so only the counted contract is set inactive and given
            ' the end date.
            DataMethods2.glDBUpdate(oClientInfo, "tdSalesOrderContracts", sUpdate, sWhere)

            Return True
        Else
            ' lContractID stays 0 on this path, and the calling branch goes on to use it.
            oClientInfo.LogSysEvent("Can't terminate Contract for CustomerID " & lCustomerID)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Creates a sales order first, then a tdSalesOrderContracts row linked to it, and, when the
    ''' order got product lines, one billing row in tdSalesOrderContractOrders. The contract inserts
    ''' run after mlCreateSalesOrder has already committed or rolled back its own transaction, so
    ''' they are not part of that transaction.
    ''' </summary>
    Private Function mbCreateNewContract(ByVal oClientInfo As ClientInfo, ByVal oNodeHosting As XmlNode, ByVal oNodePackage As XmlNode, ByVal lCustomerID As Integer, ByRef lContractID As Integer) As Boolean
        Dim sFIELD_DEF, sContractDesc, sAddHeadText, sCancelID, sContractNumber, sPackageName, sContractFirstName, sSO, sCreateNEWContract, sSQL As String
        Dim sPositionType, sContractTypeName As String
        Dim lNEWContractID, lContractOrderID, lOrderID As Integer
        Dim bCreateSOContractOrders As Boolean

        sContractNumber = ""
        bCreateSOContractOrders = False
        lOrderID = mlCreateSalesOrder(oClientInfo, lCustomerID, oNodePackage, sContractNumber, bCreateSOContractOrders)
        ' A 0 order ID means the order could not be built or saved. lContractID is then left as it
        ' was.
        If lOrderID = 0 Then Return False


        ' The order number becomes the contract number. A leading "WV" in either case is removed,
        ' so "WV1234" becomes "1234", and other numbers are kept as they are.
        If UCase(Left(sContractNumber, 2)) = "WV" Then
            'Bei Contracts entfernen
            sContractNumber = Mid(sContractNumber, 3)
        End If

        ' The contract ID is taken after the order exists, so a failed order uses no contract ID.
        lNEWContractID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrderContracts")

        sPackageName = oNodePackage.selectSingleNode("PackageName").text
        sContractFirstName = oNodeHosting.selectSingleNode("Name1").text
        ' Example: package name P and Name1 N give "SaaS P - N", cut to 50 characters.
        sContractDesc = Left("SaaS " & sPackageName & " - " & sContractFirstName, 50)
        sContractTypeName = Left(gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSContractTypeName'", "", DBAPPDB), 10)
        ' The three numeric settings are read with a default of 0. CancelID is written below
        ' unquoted, as a number, while PositionType is quoted as a string.
        sSO = gsCStr(glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSOrderID'", 0, DBAPPDB))
        sCancelID = gsCStr(glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSCancelID'", 0, DBAPPDB))
        sPositionType = gsCStr(glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSPositionType'", 0, DBAPPDB))
        sAddHeadText = gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSAddheadText'", "", DBAPPDB)

        'Neuen SO-Vertrag angehen
        sFIELD_DEF = "ContractNumber,DocumentsSent,DocumentsReceived,ContractTypeName,StartDate,Active,CancelID,PositionType,AddheadText,CreationDate,CreationUser"

        ' The values must follow the column order of sFIELD_DEF. StartDate, both document dates
        ' and CreationDate are today, and Active is -1.
        sCreateNEWContract = gsStr2Sql(sContractNumber) & "," & gsDate2Sql(Date.Today) & _
                                   "," & gsDate2Sql(Date.Today) & "," & gsStr2Sql(sContractTypeName) & _
                                   "," & gsDate2Sql(Date.Today) & ",-1," & sCancelID & "," & gsStr2Sql(sPositionType) & "," & gsStr2Sql(sAddHeadText) & "," & gsDate2Sql(Date.Today) & "," & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser)

        sSQL = "INSERT INTO tdSalesOrderContracts(ContractID,OrderID,CustomerID,ContractDesc," & _
                sFIELD_DEF & ")VALUES (" & lNEWContractID & "," & lOrderID & "," & lCustomerID & "," & gsStr2Sql(sContractDesc) & "," & sCreateNEWContract & ")"

        Call glDBExecute(oClientInfo, sSQL)

        ' Set by mlCreateSalesOrder only when at least one user count above zero added an order
        ' line.
        If bCreateSOContractOrders Then

            Dim lVertragNeuOrderType As Integer = 6         '6=Monatsrechnung
            Dim lPrintQuantity As Integer = 1               '1
            Dim lContractTermID As Integer = 1              '1 = Monatlich
            Dim lBatchPrint As Integer = -1                 '-1 = Drucken
            Dim lDueDateFirst As Integer = -1               '-1 = nächste Abrechnung zum ersten Fälligkeitsdatum

            ' One billing row per new contract, using the fixed settings commented on the
            ' constants above.
            lContractOrderID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrderContractOrders")
            sSQL = "INSERT INTO tdSalesOrderContractOrders(ContractOrderID, ContractID, OrderType, PrintQuantity, ContractTermID, BatchPrint, DueDateFirst) VALUES(" & _
                                               lContractOrderID & "," & lNEWContractID & "," & lVertragNeuOrderType & "," & lPrintQuantity & "," & lContractTermID & "," & lBatchPrint & "," & lDueDateFirst & ")"
            Call glDBExecute(oClientInfo, sSQL)

        End If
        ' Only a contract that has been fully written updates the caller's ID.
        lContractID = lNEWContractID
        Return True
    End Function

    ''' <summary>
    ''' Builds, recalculates and saves a sales order for the customer inside a transaction, with one
    ''' product line for each user count above zero, and returns the saved order ID or 0. Count
    ''' fields map to variables as UserCount1 to lBISI, UserCount3 to lTEAM, UserCount5 to lUSER and
    ''' UserCount10 to lFABR. Each one is matched to a tdHostingProducts row with the same
    ''' UserCount.
    ''' </summary>
    Private Function mlCreateSalesOrder(ByVal oClientInfo As ClientInfo, ByVal lCustomerID As Integer, ByVal oNodePackage As XmlNode, ByRef sContractNumber As String, ByRef bCreateContractOrders As Boolean) As Integer
        Dim lResult, lPaymentConditionID, lPackageID, lProductID As Integer
        Dim oSO As SalesOrder = New SalesOrder
        Dim oPos As SalesOrderPos
        Dim bOK As Boolean
        Dim bMF_ON_Process As Boolean
        Dim lTEAM As Integer
        Dim lBISI As Integer
        Dim lUSER As Integer
        Dim lFABR As Integer
        Dim sQUERY As String
        Dim sResult As String = ""
        ' Passed to gbInitOrderType as the order type of the new document.
        Dim lPosTypeID As Integer = 13
        Dim enPosType As dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes = dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct

        ' Reset first, so the caller sees True only if at least one order line block runs.
        bCreateContractOrders = False

        lPackageID = glCInt(oNodePackage.selectSingleNode("PackageID").text)
        lBISI = glCInt(oNodePackage.selectSingleNode("UserCount1").text)
        lTEAM = glCInt(oNodePackage.selectSingleNode("UserCount3").text)
        lUSER = glCInt(oNodePackage.selectSingleNode("UserCount5").text)
        lFABR = glCInt(oNodePackage.selectSingleNode("UserCount10").text)

        ' A true setting puts the order into division 2.
        bMF_ON_Process = gbGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='DorraDorOnly'", False, DBAPPDB)
        ' Failures in this step and the next return 0 before the transaction starts, so they need
        ' no rollback.
        bOK = oSO.gbNew(oClientInfo)

        If bOK = False Then
            sResult = "Fehler bei Beleginitialisierung"
            oClientInfo.LogSysEvent(sResult)
            Return 0
        End If

        bOK = oSO.gbInitOrderType(oClientInfo, lPosTypeID)

        If bOK = False Then
            sResult = "Fehler beim Belegart setzen"
            oClientInfo.LogSysEvent(sResult)
            Return 0
        End If

        'Transaktion starten
        oClientInfo.oDataConn.gbBeginTrans(oClientInfo)
        ' Any exception after the transaction has begun rolls it back and is rethrown, for
        ' mbUpdateData to catch.
        Try

        'Settings differenzieren (DE, CH...)
        Dim lTaxation As Integer = Tax.glGetCustomerDeliveryTax(oClientInfo, lCustomerID, "DE")
        ' The customer's delivery tax is worked out for country code "DE".
        oSO.oMember.Prop("Taxation") = lTaxation

        'Division DorraDor.ON! = 2
        If bMF_ON_Process Then oSO.oMember.Prop("DivisionNr") = 2

        'Zahlungskondition des Kunden suchen
        lPaymentConditionID = glGetDBValue(oClientInfo, "PaymentConditions", "tdCustomers", "CustomerID= " & lCustomerID)
        ' The payment condition comes from the customer's own PaymentConditions column.
        bOK = SalesOrderMethods.gbSetPayment(oClientInfo, oSO, lPaymentConditionID)

        If bOK = False Then
            sResult = "Fehler beim Setzen der Zahlungskondition des Beleges"
            oClientInfo.LogSysEvent(sResult)
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            Return 0
        End If

        ' From here on, each failed step logs its message, rolls back and returns 0.
        bOK = SalesOrderMethods.gbSetCustomer(oClientInfo, oSO, lCustomerID)

        If bOK = False Then
            sResult = "Fehler beim Kunden setzen"
            oClientInfo.LogSysEvent(sResult)
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            Return 0
        End If

        ' Lines are added in the order UserCount 5, 3, 10, 1, and each block repeats the same
        ' steps. Example: counts 0, 2, 0, 1 for UserCount1, 3, 5, 10 give a line of quantity 2 for
        ' the UserCount=3 product, then a line of quantity 1 for the UserCount=10 product.
        If lUSER > 0 Then
            bCreateContractOrders = True
            'Products holen
            sQUERY = "PackageID=" & lPackageID & " AND UserCount=5"
            lProductID = glGetDBValue(oClientInfo, "ProductID", "tdHostingProducts", sQUERY)
            ' Leaves sResult holding the number of the last position that is not deleted. A
            ' position of type 7 gets ".0" appended. On the first block no position may exist yet,
            ' so sResult stays empty.
            For Each oPos In oSO.Positions
                If oPos.oMember.lProp("PosDeleted") = 0 Then
                    sResult = oPos.oMember.sProp("PosNumber")
                    If sResult <> "" And oPos.oMember.lProp("PosType") = 7 Then sResult = sResult & ".0"
                End If
            Next

            'Create Position
            oPos = New SalesOrderPos
            ' Each line is created as a product position.
            bOK = oPos.gbNew(oClientInfo, enPosType)
            ' A failed position or product setup is logged, the transaction is rolled back and 0
            ' is returned.
            If bOK = False Then
                sResult = "Fehler bei Positionsinitialisierung"
                oClientInfo.LogSysEvent(sResult)
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                Return 0
            End If

            ' lProductID comes from the tdHostingProducts lookup above for this package and user
            ' count.
            bOK = SalesOrderPosMethods.gbSetProduct(oClientInfo, oSO, oPos, lProductID, True)
            If bOK = False Then
                sResult = "Fehler beim Setzen des Artikels"
                oClientInfo.LogSysEvent(sResult)
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                Return 0
            End If

            'Einstellen der Menge
            oPos.oMember.Prop("Quantity") = lUSER
            ' The new line's number is derived from the last number found in the scan.
            oPos.oMember.Prop("PosNumber") = SalesOrderTools.gsGetNextPositionNumber(sResult)

            ' The result of adding the line is not checked.
            bOK = oSO.Positions.bAdd(oPos, -1)
        End If

        ' Every block with a count above zero sets bCreateContractOrders.
        If lTEAM > 0 Then
            ' Same steps as the UserCount=5 block, with the UserCount=3 product and lTEAM as the
            ' quantity.
            bCreateContractOrders = True
            'Products holen
            sQUERY = "PackageID=" & lPackageID & " AND UserCount=3"
            lProductID = glGetDBValue(oClientInfo, "ProductID", "tdHostingProducts", sQUERY)
            For Each oPos In oSO.Positions
                If oPos.oMember.lProp("PosDeleted") = 0 Then
                    sResult = oPos.oMember.sProp("PosNumber")
                    If sResult <> "" And oPos.oMember.lProp("PosType") = 7 Then sResult = sResult & ".0"
                End If
            Next

            'Create Position
            oPos = New SalesOrderPos
            bOK = oPos.gbNew(oClientInfo, enPosType)
            If bOK = False Then
                sResult = "Fehler bei Positionsinitialisierung"
                oClientInfo.LogSysEvent(sResult)
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                Return 0
            End If

            bOK = SalesOrderPosMethods.gbSetProduct(oClientInfo, oSO, oPos, lProductID, True)
            If bOK = False Then
                sResult = "Fehler beim Setzen des Artikels"
                oClientInfo.LogSysEvent(sResult)
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                Return 0
            End If

            'Einstellen der Menge
            oPos.oMember.Prop("Quantity") = lTEAM
            oPos.oMember.Prop("PosNumber") = SalesOrderTools.gsGetNextPositionNumber(sResult)

            bOK = oSO.Positions.bAdd(oPos, -1)
        End If

        ' Same steps again, with the UserCount=10 product.
        If lFABR > 0 Then
            bCreateContractOrders = True
            'Products holen
            sQUERY = "PackageID=" & lPackageID & " AND UserCount=10"
            lProductID = glGetDBValue(oClientInfo, "ProductID", "tdHostingProducts", sQUERY)
            For Each oPos In oSO.Positions
                If oPos.oMember.lProp("PosDeleted") = 0 Then
                    sResult = oPos.oMember.sProp("PosNumber")
                    If sResult <> "" And oPos.oMember.lProp("PosType") = 7 Then sResult = sResult & ".0"
                End If
            Next

            'Create Position
            oPos = New SalesOrderPos
            bOK = oPos.gbNew(oClientInfo, enPosType)
            If bOK = False Then
                sResult = "Fehler bei Positionsinitialisierung"
                oClientInfo.LogSysEvent(sResult)
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                Return 0
            End If

            bOK = SalesOrderPosMethods.gbSetProduct(oClientInfo, oSO, oPos, lProductID, True)
            If bOK = False Then
                sResult = "Fehler beim Setzen des Artikels"
                oClientInfo.LogSysEvent(sResult)
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                Return 0
            End If

            'Einstellen der Menge
            oPos.oMember.Prop("Quantity") = lFABR
            oPos.oMember.Prop("PosNumber") = SalesOrderTools.gsGetNextPositionNumber(sResult)

            bOK = oSO.Positions.bAdd(oPos, -1)
        End If

        ' Last block, with the UserCount=1 product. If every count is 0, the order is saved
        ' without lines and bCreateContractOrders stays False.
        If lBISI > 0 Then
            bCreateContractOrders = True
            'Products holen
            sQUERY = "PackageID=" & lPackageID & " AND UserCount=1"
            lProductID = glGetDBValue(oClientInfo, "ProductID", "tdHostingProducts", sQUERY)
            For Each oPos In oSO.Positions
                If oPos.oMember.lProp("PosDeleted") = 0 Then
                    sResult = oPos.oMember.sProp("PosNumber")
                    If sResult <> "" And oPos.oMember.lProp("PosType") = 7 Then sResult = sResult & ".0"
                End If
            Next

            'Create Position
            oPos = New SalesOrderPos
            bOK = oPos.gbNew(oClientInfo, enPosType)
            If bOK = False Then
                sResult = "Fehler bei Positionsinitialisierung"
                oClientInfo.LogSysEvent(sResult)
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                Return 0
            End If

            bOK = SalesOrderPosMethods.gbSetProduct(oClientInfo, oSO, oPos, lProductID, True)
            If bOK = False Then
                sResult = "Fehler beim Setzen des Artikels"
                oClientInfo.LogSysEvent(sResult)
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                Return 0
            End If

            'Einstellen der Menge
            oPos.oMember.Prop("Quantity") = lBISI
            oPos.oMember.Prop("PosNumber") = SalesOrderTools.gsGetNextPositionNumber(sResult)

            bOK = oSO.Positions.bAdd(oPos, -1)
        End If

        ' Recalculation
        bOK = SalesOrderMethods.gbRecalcOrder(oClientInfo, oSO)

        ' Recalculation runs after all lines have been added, so totals cover every line.
        If bOK = False Then
            sResult = "Fehler beim Recalc des Beleges"
            oClientInfo.LogSysEvent(sResult)
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            Return 0
        End If

        'Nummerierung der Positionen anpassen
        bOK = SalesOrderMethods.gbRenumberPos(oClientInfo, oSO)
        ' Renumbering replaces the numbers given to the lines while they were being added.
        If bOK = False Then
            sResult = "Fehler beim Nummerieren der Positionen"
            oClientInfo.LogSysEvent(sResult)
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            Return 0
        End If

        ' A non-zero result is the saved order ID, which becomes the contract's OrderID.
        lResult = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oSO, True)

        ' Read even when saving failed. mbCreateNewContract uses it only when the returned ID is
        ' not 0.
        sContractNumber = oSO.oMember.sProp("OrderNumber")

        ' A failed save logs the order's Message property and rolls back, and lResult of 0 is then
        ' returned.
        If lResult = 0 Then
            sResult = oSO.oMember.sProp("Message")
            sResult = "Beleg konnte nicht gespeichert werden. Fehler:" & oSO.oMember.sProp("Message")
            oClientInfo.LogSysEvent(sResult)
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
        Else
            oClientInfo.oDataConn.gbCommitTrans(oClientInfo)
        End If
        Catch ex As Exception
            ' Rolls back and rethrows so the failure is not swallowed here.
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            Throw
        End Try
        ' 0 for any handled failure, otherwise the ID of the committed order.
        Return lResult
    End Function

    ''' <summary>
    ''' Puts a task description, entity name and contract ID into the session cache under
    ''' BusinessLink/Task. bNew chooses between the wording for a created contract and the wording
    ''' for an updated one. sPartnerID is accepted but not used in the body.
    ''' </summary>
    Private Sub mCreateTaskContract(ByVal oClientInfo As ClientInfo, ByVal sPartnerID As String, ByVal lContractID As Integer, ByVal bNew As Boolean)

        ' Task
        Dim sContractDesc As String
        Dim sTaskDesc As String
        sContractDesc = ""
        ' With lContractID 0, this looks up ContractID=0, and the task text is then only the
        ' translated prefix followed by whatever this returns.
        sContractDesc = gsGetDBValue(oClientInfo, "ContractDesc", "tdSalesOrderContracts", "ContractID=" & lContractID)
        ' The wording is translated first and then joined to the contract description with a
        ' space.
        If bNew Then
            sTaskDesc = Dictionary.gsTranslate(oClientInfo, "Vertrag wurde angelegt:") & " " & sContractDesc
        Else
            sTaskDesc = Dictionary.gsTranslate(oClientInfo, "Vertrag wurde aktualisiert:") & " " & sContractDesc
        End If

        ' Optional: aus jedem Vertrag einen Task bei der Partner Firma anlegen (partner.intelligence  Vertrieb)
        oClientInfo.oSessionCache.gbSetValue("BusinessLink", "Task", "TaskDesc", sTaskDesc)
        ' Every call uses the same three keys, so a later call in the same session writes over the
        ' values of an earlier one.
        oClientInfo.oSessionCache.gbSetValue("BusinessLink", "Task", "EntityName", "Contracts")
        ' The contract ID is stored as the task's RecordID.
        oClientInfo.oSessionCache.gbSetValue("BusinessLink", "Task", "RecordID", lContractID)
    End Sub

End Class
