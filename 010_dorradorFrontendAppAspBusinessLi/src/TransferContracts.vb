' Imports a sales contract that arrives as XML through a before-event. OnBefore takes the XML and
' the caller number from the event object and passes them to mbImportContract, which reports
' success through sMsg. The import first resolves or creates the address, the lead link, the
' contacts and the customer. It then creates a sales order, a contract row and optional contract
' orders, raises an after-event and, when the DorraDorOnly setting is on, applies extra account
' defaults. Most helpers follow one pattern: find a master-data row by its description and insert
' it when missing. All writes use SQL text built by concatenation, and only the sales-order build
' is wrapped in a begin/commit pair here.
Option Explicit On
Option Strict On
Imports dorrador.BusinessTasks
Imports dorrador.BusinessTasks.Sales.Orders
Imports dorrador.Sys
Imports dorrador.Sys.Data
Imports dorrador.Sys.main
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports dorrador.BusinessTasks.Base.General

''' <summary>
''' Handler registered through ISysEvents2. Only OnBefore does any work; OnAfter and OnInfo are
''' empty.
''' </summary>
Public Class TransferContracts
    Implements main.ISysEvents2

    ''' <summary>
    ''' Left empty because the whole import runs in OnBefore, so nothing happens after the event.
    ''' </summary>
    Sub OnAfter(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bError As Boolean, ByRef sMsg As String) Implements main.ISysEvents2.OnAfter


    End Sub

    ''' <summary>
    ''' Runs the import. bCancel is never set, so the event goes on whether the import fails or not.
    ''' The outcome is reported only in sMsg: "OK", or an error text that is also logged.
    ''' </summary>
    Sub OnBefore(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bCancel As Boolean, ByRef sMsg As String) Implements main.ISysEvents2.OnBefore
        Dim bSuccess As Boolean
        Dim sResult As String = ""
        ' oParam must be a DynamicObject. With Option Strict on, CType throws for any other type,
        ' and no handler here catches it.
        Dim oDyn As DynamicObject = CType(oParam, DynamicObject)
        ' Params holds the whole XML document. CustomerNumber is used only in the error text, and
        ' CallerNumber selects the sending partner in tdPartners.
        Dim sXML As String = oDyn.sProp("Params", "")
        Dim sCustomerNumber As String = oDyn.sProp("CustomerNumber", "")
        Dim sCallerNumber As String = oDyn.sProp("CallerNumber", "")

        ' sResult is filled by the import but not passed on from here; only the Boolean result
        ' decides what goes into sMsg.
        bSuccess = mbImportContract(oClientInfo, sXML, sCallerNumber, sResult)
        If Not bSuccess Then
            sMsg = "Error - Fehler beim Import von Vertrag, CustomerNumber " & sCustomerNumber
            oClientInfo.LogSysEvent(sMsg)
        Else
            sMsg = "OK"
        End If
    End Sub

    Sub OnInfo(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef sMsg As String) Implements main.ISysEvents2.OnInfo

    End Sub

    ''' <summary>
    ''' Imports one contract from the XML and returns True when the run reaches its end. sResult can
    ''' carry the double-check result or an INSERT build error. The steps run in a fixed order:
    ''' address and lead link, contacts and customer, master data, sales order, contract row,
    ''' contract orders, contact lookup, after-event, DorraDorOnly defaults. Later steps use IDs
    ''' found or created by earlier ones, chiefly lAddressID and lInternalCustomerID.
    ''' </summary>
    Function mbImportContract(ByVal oClientInfo As ClientInfo, ByVal sXML As String, ByVal sCallerNumber As String, ByRef sResult As String) As Boolean
        Dim lAddressID As Integer
        Dim lCustomerID As Integer
        Dim lInternalCancelID As Integer
        Dim lInternalContractID As Integer
        Dim lSalesOrderID As Integer
        Dim lIntern As Integer
        Dim lExistingLeadID As Integer
        Dim lExternalLeadID As Integer
        Dim lExternalContactID As Integer
        Dim lInternalCustomerID As Integer
        Dim sInternalPartnerID As String = ""
        Dim sInsertColumnList As String = ""
        Dim sInsertColumnValues As String = ""
        Dim sSQL As String = ""
        Dim sMessage As String = ""
        Dim bCreateContractOrders As Boolean
        Dim sDouble As String = ""
        Dim arr() As String
        Dim sContractNumber As String = ""
        Dim oDoc As XmlDocument = New XmlDocument

        ' A parse failure is the only early exit that logs, and it comes before the error handler
        ' is set. The raw XML is appended to the logged message, which is built in sSQL.
        If Not oDoc.loadXML(sXML) Then
            sSQL = Dictionary.gsTranslate(oClientInfo, "Error - Fehler bei der Parameterübergabe :") & sXML
            oClientInfo.LogSysEvent(sSQL)
            mbImportContract = False
            Exit Function
        End If

        ' Each record is selected by absolute path, so a missing section yields Nothing. Reading
        ' from it later raises an error, which the On Error Resume Next below turns into a skipped
        ' statement.
        Dim oContractNode As XmlNode = oDoc.documentElement.selectSingleNode("//DlgParams/RecordLead/RECORD")
        Dim oContractBLNode As XmlNode = oDoc.documentElement.selectSingleNode("//DlgParams/RecordLeadBusinessLinks/RECORD")
        Dim oAddressNode As XmlNode = oDoc.documentElement.selectSingleNode("//DlgParams/RecordAddress/RECORD")
        Dim oBankdataNode As XmlNode = oDoc.documentElement.selectSingleNode("//DlgParams/RecordBankData/RECORD")
        Dim oContactNode As XmlNode
        Dim oContactsNode As XmlNode = oDoc.documentElement.selectSingleNode("//DlgParams/RecordContacts")
        Dim lInternalAddressID As Integer = 0
        Dim lInternalLeadID As Integer = 0
        Dim sExternalPartnerID As String = ""
        Dim lInternalContactID As Integer = 0

        ' From here on, any runtime error skips to the next statement, including one thrown inside
        ' a called helper. A failed assignment leaves its variable at its last value, often 0 or
        ' empty. The function still returns True unless the contract INSERT expression cannot be
        ' built.
        On Error Resume Next


        ' The sender's own IDs arrive under Internal* element names and are matched here against
        ' the External* columns of tdLeadBusinessLinks. sExternalPartnerID is filled from the
        ' InternalPartnerID element for the same reason.
        lInternalAddressID = DataTypeFunctions.glCInt(oContractBLNode.selectSingleNode("InternalAddressID").text)
        lInternalLeadID = DataTypeFunctions.glCInt(oContractBLNode.selectSingleNode("InternalLeadID").text)
        sExternalPartnerID = oContractBLNode.selectSingleNode("InternalPartnerID").text
        ' The local partner is the tdPartners row whose PartnerNumber equals the caller number.
        ' The value is empty when no partner matches, and it is later stored as SenderPartnerID
        ' and PartnerID.
        sInternalPartnerID = DataMethods.gsGetDBValue(oClientInfo, "PartnerID", _
                                                "tdPartners", _
                                                "PartnerNumber=" & DataTools.gsStr2Sql(sCallerNumber), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

        ' First lookup of the local lead: a link row keyed by the sender's address, lead and
        ' partner IDs.
        lExistingLeadID = DataMethods.glGetDBValue(oClientInfo, "InternalLeadID", "tdLeadBusinessLinks", "ExternalAddressID=" & DataTools.gsStr2Sql(lInternalAddressID.ToString) & " AND ExternalLeadID=" & DataTools.gsStr2Sql(lInternalLeadID.ToString) & " AND ExternalPartnerID=" & DataTools.gsStr2Sql(sExternalPartnerID), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

        If lExistingLeadID = 0 Then
            ' Fallback when no link row exists: a lead whose own ERP ID and whose address's ERP ID
            ' equal the sender's IDs and which came from the same partner. The result is 0 when
            ' neither lookup finds a lead.
            lExistingLeadID = DataMethods.glGetDBValue(oClientInfo, "L.LeadID", "tdLeads L INNER JOIN tdAddresses A ON L.AddressID = A.AddressID", "A.AddressERPID=" & DataTools.gsStr2Sql(lInternalAddressID.ToString) & " AND L.LeadERPID=" & DataTools.gsStr2Sql(lInternalLeadID.ToString) & " AND SenderPartnerID=" & DataTools.gsStr2Sql(sInternalPartnerID), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        End If

        ' Read before oContractNode is reused, because the next statement points the variable at
        ' the sales-contract record.
        lExternalLeadID = DataTypeFunctions.glCInt(oContractNode.selectSingleNode("LeadID").text)

        ' From here on, oContractNode refers to RecordSalesContracts and supplies the contract
        ' columns, ContractTypeName and ContractID.
        oContractNode = oDoc.documentElement.selectSingleNode("//DlgParams/RecordSalesContracts/RECORD")
        Dim oContractCancelNode As XmlNode = oDoc.documentElement.selectSingleNode("//DlgParams/RecordSalesContractsCancel/RECORD")
        Dim oCustomerNode As XmlNode = oDoc.documentElement.selectSingleNode("//DlgParams/RecordCustomers/RECORD")


        ' lIntern holds the sender's address ID from the contract record. It is used as
        ' ExternalAddressID in the link update or insert below, and later it is reused for the
        ' contract-order ID.
        lIntern = CInt(oContractNode.selectSingleNode("AddressID").text)
        ' The sender's customer ID. In the branch where a linked address is found, it is matched
        ' against CustomerERPID.
        lCustomerID = CInt(oContractNode.selectSingleNode("CustomerID").text)

        ' Same key as the first lead lookup, but it returns the linked local address. A non-zero
        ' result means the address was transferred before, so only the customer is ensured.
        lAddressID = DataMethods.glGetDBValue(oClientInfo, "InternalAddressID", "tdLeadBusinessLinks", "ExternalAddressID=" & DataTools.gsStr2Sql(lInternalAddressID.ToString) & " AND ExternalLeadID=" & DataTools.gsStr2Sql(lInternalLeadID.ToString) & " AND ExternalPartnerID=" & DataTools.gsStr2Sql(sExternalPartnerID), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

        If lAddressID = 0 Then

            ' No linked address, so look for a duplicate of the XML address. sDouble receives the
            ' matching IDs separated by semicolons.
            sResult = msDoubleCheck(oClientInfo, oAddressNode, sDouble)

            If sResult = "DOUBLE" Then
                arr = StringFunctions.Split(sDouble, ";")
                ' The first matching ID becomes the local address, e.g. "412;518" gives 412. When
                ' the check returns OK instead, lAddressID stays 0 and the contact and customer
                ' steps below run with that value.
                lAddressID = DataTypeFunctions.glCInt(arr(0))
                ' A new lead is created only when no lead from this partner has the link record's
                ' lead ID as LeadERPID. The row inserted below stores the RecordLead LeadID as its
                ' LeadERPID.
                If Not DataMethods.gbDBExists(oClientInfo, "LeadID", "tdLeads", "LeadERPID=" & DataTools.gsStr2Sql(lInternalLeadID.ToString) & " AND SenderPartnerID=" & DataTools.gsStr2Sql(sInternalPartnerID), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) Then
                    ' LeadID comes from RecordID and LeadNumber from the Leads number format, so
                    ' both are generated locally and are not taken from the XML.
                    Dim lLeadID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdLeads")
                    Dim dt As Date = Date.Now
                    ' The protocol starts with the translated prefix and the transfer time. The
                    ' contact and attribute steps later append to LeadTransferProtocoll of the
                    ' leads at this address.
                    Dim sLeadDesc As String = Dictionary.gsTranslate(oClientInfo, "LeadTransfer am " & dt & ": ")
                    ' LeadDesc and FirstContactDate are added through the shared insert variables,
                    ' which are cleared again after the insert.
                    sInsertColumnList = "LeadDesc,FirstContactDate"
                    sInsertColumnValues = "'SaaS-Hosting Anmeldung'," & DataTools.gsDate2Sql(Date.Now)
                    Dim sNo As String = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "Leads")
                    ' PartnerID and SenderPartnerID both get the caller's partner. TransferDate
                    ' uses the date-time formatter, while CreationDate and FirstContactDate use
                    ' the date formatter.
                    sSQL = "INSERT INTO tdLeads(LeadID,LeadNumber,AddressID,LeadERPID,SenderPartnerID, PartnerID,TransferDate,CreationDate,LeadTransferProtocoll," & sInsertColumnList & ")" & _
                              "VALUES (" & DataTools.gsStr2Sql(lLeadID.ToString) & "," & DataTools.gsStr2Sql(sNo) & "," & _
                              DataTools.gsStr2Sql(lAddressID.ToString) & "," & DataTools.gsStr2Sql(lExternalLeadID.ToString) & "," & DataTools.gsStr2Sql(sInternalPartnerID) & "," & _
                              DataTools.gsStr2Sql(sInternalPartnerID) & "," & DataTools.gsDateTime2Sql(dt) & "," & DataTools.gsDate2Sql(Date.Now) & "," & DataTools.gsStr2Sql(sLeadDesc) & "," & _
                             sInsertColumnValues & ")"
                    DataMethods2.glDBExecute(oClientInfo, sSQL)
                    ' Points an existing link row at the new lead. The WHERE clause needs a row
                    ' with the sender's contract AddressID and the duplicate address; without such
                    ' a row nothing is updated.
                    sSQL = "ExternalLeadID=" & DataTools.gsStr2Sql(lExternalLeadID.ToString) & ",InternalLeadID= " & DataTools.gsStr2Sql(lLeadID.ToString) & ",ExternalPartnerID=" & DataTools.gsStr2Sql(sExternalPartnerID) & ",InternalPartnerID=" & DataTools.gsStr2Sql(sInternalPartnerID)
                    DataMethods2.glDBUpdate(oClientInfo, "tdLeadBusinessLinks", sSQL, "ExternalAddressID=" & DataTools.gsStr2Sql(lIntern.ToString) & " AND InternalAddressID=" & DataTools.gsStr2Sql(lAddressID.ToString))
                    ' Cleared so the lead columns cannot carry over into the contract INSERT,
                    ' which is built later from the same two variables.
                    sInsertColumnList = ""
                    sInsertColumnValues = ""
                Else
                    ' The lead already exists, so only a link row is ensured. The duplicate
                    ' address and lExistingLeadID go to the internal side, and the contract
                    ' AddressID and the RecordLead LeadID to the external side. The partner string
                    ' is converted to an integer for InternalPartnerID.
                    mbCheckLeadBusinessLink(oClientInfo, lAddressID, lIntern, lExistingLeadID, lExternalLeadID, DataTypeFunctions.glCInt(sInternalPartnerID), sExternalPartnerID)
                End If
            End If

            ' Contacts and customer are ensured only in this branch. In the linked-address branch
            ' only mbCreateCustomer runs, so contacts are not imported there.
            mbCheckContact(oClientInfo, oDoc, DataTypeFunctions.gsCStr(lAddressID))
            mbCheckCustomer(oClientInfo, oCustomerNode, lAddressID)
            ' Takes any customer of the address, whereas the linked branch also requires
            ' CustomerERPID to match.
            lInternalCustomerID = DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdCustomers", "AddressID=" & CStr(lAddressID), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        Else
            ' The address is already linked, so the customer is created only when none with this
            ' address and ERP customer ID exists.
            mbCreateCustomer(oClientInfo, oCustomerNode, lAddressID)
            lInternalCustomerID = DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdCustomers", "AddressID=" & CStr(lAddressID) & " AND CustomerERPID=" & CStr(lCustomerID), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        End If

        Dim oPackageNode As XmlNode
        ' The package record drives the order positions and, under DorraDorOnly, the text of the
        ' sales contact.
        oPackageNode = oDoc.documentElement.selectSingleNode("//DlgParams/Package/RECORD")
        Dim sTypeName As String

        sTypeName = DataTypeFunctions.gsCStr(oContractNode.selectSingleNode("ContractTypeName").text)

        Dim lContractERPID As Integer = DataTypeFunctions.glCInt(oContractNode.selectSingleNode("ContractID").text)

        ' Runs before the contract insert so the contract's type name exists in
        ' tdSalesOrderContractTypes.
        mbCheckTypeName(oClientInfo, sTypeName)
        ' Bank data goes to the customer resolved above. It is added on every run, with no check
        ' for an existing bank row.
        mbCheckBankData(oClientInfo, oBankdataNode, lInternalCustomerID)

        ' Ensures the cancellation terms named in the XML exist in tdSalesOrderContractCancel.
        lInternalCancelID = mlCheckCancelID(oClientInfo, oContractCancelNode)
        ' A contract that already exists for this customer and ERP contract ID prevents the
        ' contract insert, but the sales order below is still created on every run.
        lInternalContractID = DataMethods.glGetDBValue(oClientInfo, "ContractID", "tdSalesOrderContracts", "CustomerID=" & lInternalCustomerID & " AND ContractERPID=" & DataTools.gsStr2Sql(CStr(lContractERPID)), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        ' Creates and saves the sales order in its own transaction and returns 0 on failure.
        ' sContractNumber receives the order number, and bCreateContractOrders says whether
        ' contract orders are needed.
        lSalesOrderID = mlCreateSalesOrder(oClientInfo, lInternalCustomerID, oPackageNode, sContractNumber, bCreateContractOrders)
        'Damit datev Rechnungsnummern dann passen
        If StringFunctions.UCase(StringFunctions.Left(sContractNumber, 2)) = "WV" Then
            ' Mid from position 3 drops the two-letter prefix, which is compared in upper case:
            ' "wv10023" and "WV10023" both become "10023".
            sContractNumber = StringFunctions.Mid(sContractNumber, 3)
        End If

        If lInternalContractID = 0 Then

            ' The template file decides which XML fields become tdSalesOrderContracts columns and
            ' fills the column and value lists. On failure the error is registered, sResult gets
            ' the message and the function returns False. This is the only failure return after
            ' the XML load.
            If Not TableDefFunctions.gbBuildInsertExpression(oClientInfo, oContractNode.xml, oClientInfo.sAppPath & "/ie50/Transfer/contracts/tablecontracts.xml", sInsertColumnList, sInsertColumnValues, sMessage, False, -1) Then
                sMessage = Dictionary.gsTranslate(oClientInfo, "Fehler bei Generierung INSERT:") & sMessage
                oClientInfo.oErrors.bAdd(0, sMessage, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
                sResult = sMessage
                Exit Function
            End If

            If sInsertColumnList <> "" Then
                ' A substring test on the column list, so a column the template already supplies
                ' is not added a second time. The same applies to CreationUser and ContractERPID
                ' below.
                If StringFunctions.InStr(1, sInsertColumnList, "CreationDate", True) = 0 Then
                    sInsertColumnList = sInsertColumnList & ",CreationDate"

                    sInsertColumnValues = sInsertColumnValues & "," & DataTools.gsDateTime2Sql(Date.Now)
                End If

                If StringFunctions.InStr(1, sInsertColumnList, "CreationUser", True) = 0 Then
                    sInsertColumnList = sInsertColumnList & ",CreationUser"
                    sInsertColumnValues = sInsertColumnValues & "," & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser)
                End If
                If StringFunctions.InStr(1, sInsertColumnList, "ContractERPID", True) = 0 Then
                    sInsertColumnList = sInsertColumnList & ",ContractERPID"
                    ' The ERP contract ID is appended as a bare number, unlike the quoted user
                    ' name.
                    sInsertColumnValues = sInsertColumnValues & "," & CStr(lContractERPID)
                End If
            End If

            If sInsertColumnList <> "" Then
                ' ContractID, OrderID and CustomerID are always set here, from the new ID, the
                ' sales order and the resolved customer. OrderID is 0 when the sales order could
                ' not be saved.
                lInternalContractID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrderContracts")

                sSQL = "INSERT INTO tdSalesOrderContracts(ContractID,OrderID,CustomerID," & sInsertColumnList & ")" & _
                      "VALUES (" & CStr(lInternalContractID) & "," & CStr(lSalesOrderID) & "," & CStr(lInternalCustomerID) & "," & sInsertColumnValues & ")"


                DataMethods2.glDBExecute(oClientInfo, sSQL)

                ' Set in a second statement after the insert: the stripped order number becomes
                ' ContractNumber, and today's date goes into both DocumentsSent and
                ' DocumentsReceived.
                sSQL = "ContractNumber=" & DataTools.gsStr2Sql(sContractNumber) & ",DocumentsSent=" & DataTools.gsDate2Sql(Date.Today) & ",DocumentsReceived=" & DataTools.gsDate2Sql(Date.Today)

                DataMethods2.glDBUpdate(oClientInfo, "tdSalesOrderContracts", sSQL, "ContractID=" & CStr(lInternalContractID))
            End If
        End If

        ' Also runs when the contract already existed, in which case the contract order is
        ' attached to that existing ContractID.
        If bCreateContractOrders Then

            ' Fixed values for the single contract-order row: order type 6, batch print 1,
            ' contract term 1 and -1 for the due-date field.
            Dim lSoType As Integer = 6
            Dim lBatchPrint As Integer = 1
            Dim lTermID As Integer = 1
            Dim lDueDateFirst As Integer = -1
            Dim lLastChargeID As Integer = -1

            ' lIntern is reused as the new ContractOrderID. Its earlier value, the sender's
            ' address ID, is not needed after this point.
            lIntern = RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrderContractOrders")
            sSQL = "INSERT INTO tdSalesOrderContractOrders(ContractOrderID, ContractID, OrderType, PrintQuantity, ContractTermID, BatchPrint, DueDateFirst) VALUES(" & _
                    CStr(lIntern) & "," & CStr(lInternalContractID) & "," & CStr(lSoType) & "," & CStr(lBatchPrint) & "," & CStr(lTermID) & "," & CStr(lDueDateFirst) & "," & lLastChargeID & ")"
            DataMethods2.glDBExecute(oClientInfo, sSQL)


        End If

        lInternalContactID = 0
        ' After the loop, lInternalContactID holds only the ID found for the last contact node, or
        ' 0 if that contact is not stored. That single value goes to the event and to
        ' mbDorraDorOnly.
        For Each oContactNode In oContactsNode.childNodes
            ' Each contact is looked up by address and ERP ID. The result is 0 when no such
            ' contact is stored, for example when mbCheckContact skipped it because a person with
            ' the same name already existed.
            lExternalContactID = DataTypeFunctions.glCInt(oContactNode.selectSingleNode("RECORD/ContactID").text)
            lInternalContactID = DataMethods.glGetDBValue(oClientInfo, "ContactID", "tdContacts", "AddressID=" & CStr(lAddressID) & " AND ContactERPID=" & DataTools.gsStr2Sql(lExternalContactID.ToString), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

        Next

        ' Handlers of the TransferContracts Create event receive the resolved address, customer,
        ' partner and contact IDs and the raw XML through this object.
        Dim oDyn As DynamicObject = New DynamicObject

        oDyn.Prop("AddressID") = lAddressID
        oDyn.Prop("CustomerID") = lInternalCustomerID
        oDyn.Prop("PartnerID") = sInternalPartnerID
        oDyn.Prop("ContactID") = lInternalContactID
        oDyn.Prop("XML") = sXML

        ' Raised before the DorraDorOnly step, so handlers see the records before those defaults
        ' are applied.
        SysEvents.gbRaiseAfterEventObject(oClientInfo, "TransferContracts", "Create", "", oDyn)


        ' The same setting is read in mlCreateSalesOrder, where it sets DivisionNr 2 on the order.
        ' mbDorraDorOnly sets the same division on the address.
        Dim lDorraDorOnly As Boolean = DataMethods.gbGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='DorraDorOnly'", False, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

        If lDorraDorOnly Then
            ' Gets the single contact ID from the loop above; when it is 0, every contact of the
            ' address is assigned to the mail sequence instead.
            mbDorraDorOnly(oClientInfo, lAddressID, lInternalCustomerID, lInternalContactID, oPackageNode)
        End If


        ' Also reached after any swallowed error, so True means the run got past the INSERT build,
        ' not that every step wrote its rows.
        mbImportContract = True
    End Function

    ''' <summary>
    ''' Applies fixed account defaults when the DorraDorOnly setting is on. Customer fields are
    ''' filled only when empty, so values already set are kept. There is no handler here, so any
    ''' error ends this method at that point and the import continues in the caller.
    ''' </summary>
    Private Function mbDorraDorOnly(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lInternalAddressID As Integer, ByVal lInternalCustomerID As Integer, ByVal lInternalContactID As Integer, ByVal oNodePackage As XmlNode) As Boolean
        Dim lIntern As Integer
        Dim lUserCount As Integer
        Dim lUserCount1 As Integer
        Dim lUserCount3 As Integer
        Dim lUserCount5 As Integer
        Dim lUserCount10 As Integer
        Dim lTopicID As Integer
        Dim lTypeID As Integer
        Dim lResultID As Integer
        Dim lMailSequenceAssignID As Integer
        Dim lMailSequenceID As Integer
        Dim lAssignID As Integer
        Dim sIntern As String
        Dim sIntern2 As String
        Dim sContact As String
        Dim sConditions As String
        Dim sControllingArea As String
        Dim sFunctionalArea As String
        Dim sTaxation As String
        Dim sMailing As String
        Dim rs As Recordset

        ' Fixed defaults. Each goes to the column named in its update below, not to the one its
        ' variable name suggests: ReminderCondition 2, Taxation 1, GroupAccount 0, RevenueCode 91,
        ' CostCenter 226.
        sFunctionalArea = "2"
        sConditions = "1"
        sTaxation = "0"
        sMailing = "91"
        sControllingArea = "226"

        sIntern = ""
        DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", "DivisionNr=2", "AddressID=" & lInternalAddressID)
        sIntern = DataMethods.gsGetDBValue(oClientInfo, "MarketingAttribute", "tdAddresses", "AddressID=" & lInternalAddressID, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        ' An empty marketing attribute or 'Abo-I' becomes 'Abo-A'; any other value is kept.
        If sIntern = "" Or sIntern = "Abo-I" Then
            sIntern2 = "MarketingAttribute='Abo-A'"
            DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", sIntern2, "AddressID=" & lInternalAddressID)
        End If

        sIntern = DataMethods.gsGetDBValue(oClientInfo, "MemoText", "tdAddresses", "AddressID=" & lInternalAddressID, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        ' Appended with no separator, and again on every run. A memo "Call back." becomes "Call
        ' back.Kostenloser Support bis zum " followed by the long date 30 days ahead, formatted by
        ' the current culture.
        sIntern = sIntern & "Kostenloser Support bis zum " & Date.Now.AddDays(30).ToLongDateString
        sIntern2 = "MemoText=" & DataTools.gsStr2Sql(sIntern)
        DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", sIntern2, "AddressID=" & lInternalAddressID)


        ' Each customer field is read as a string and written only when empty. The values go into
        ' the SET clause unquoted.
        sIntern = DataMethods.gsGetDBValue(oClientInfo, "ReminderCondition", "tdCustomers", "CustomerID=" & lInternalCustomerID, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        If sIntern = "" Then
            sIntern2 = "ReminderCondition=" & sFunctionalArea
            DataMethods2.glDBUpdate(oClientInfo, "tdCustomers", sIntern2, "CustomerID=" & lInternalCustomerID)
        End If

        sIntern = DataMethods.gsGetDBValue(oClientInfo, "Taxation", "tdCustomers", "CustomerID=" & lInternalCustomerID, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        If sIntern = "" Then
            sIntern2 = "Taxation=" & sConditions
            DataMethods2.glDBUpdate(oClientInfo, "tdCustomers", sIntern2, "CustomerID=" & lInternalCustomerID)
        End If

        sIntern = DataMethods.gsGetDBValue(oClientInfo, "GroupAccount", "tdCustomers", "CustomerID=" & lInternalCustomerID, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        If sIntern = "" Then
            sIntern2 = "GroupAccount=" & sTaxation
            DataMethods2.glDBUpdate(oClientInfo, "tdCustomers", sIntern2, "CustomerID=" & lInternalCustomerID)
        End If

        sIntern = DataMethods.gsGetDBValue(oClientInfo, "RevenueCode", "tdCustomers", "CustomerID=" & lInternalCustomerID, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        If sIntern = "" Then
            sIntern2 = "RevenueCode=" & sMailing
            DataMethods2.glDBUpdate(oClientInfo, "tdCustomers", sIntern2, "CustomerID=" & lInternalCustomerID)
        End If

        sIntern = DataMethods.gsGetDBValue(oClientInfo, "CostCenter", "tdCustomers", "CustomerID=" & lInternalCustomerID, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        If sIntern = "" Then
            sIntern2 = "CostCenter=" & sControllingArea
            DataMethods2.glDBUpdate(oClientInfo, "tdCustomers", sIntern2, "CustomerID=" & lInternalCustomerID)
        End If

        ' PackageID and the tier counts are read with selectSingleNode, so a missing element
        ' raises an error. UserCount is read through gsGetXMLSubNodeText with an empty default, so
        ' it may be absent.
        lIntern = DataTypeFunctions.glCInt(oNodePackage.selectSingleNode("PackageID").text)
        lUserCount = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oNodePackage, "UserCount", ""))
        lUserCount1 = DataTypeFunctions.glCInt(oNodePackage.selectSingleNode("UserCount1").text)
        lUserCount3 = DataTypeFunctions.glCInt(oNodePackage.selectSingleNode("UserCount3").text)
        lUserCount5 = DataTypeFunctions.glCInt(oNodePackage.selectSingleNode("UserCount5").text)
        lUserCount10 = DataTypeFunctions.glCInt(oNodePackage.selectSingleNode("UserCount10").text)

        ' The sales contact ID is drawn before the description is built; exactly one sales contact
        ' is inserted per call.
        lAssignID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesContacts")

        ' Example: package 2 with UserCount 12 gives "dorrador.com Business.ON! mit 12 Benutzern",
        ' which is 42 characters. An unknown package ID gives an empty name.
        Dim sUseranzahl As String = "dorrador.com " & msGetPackageName(lIntern) & " mit " & CStr(mlCountUser(lUserCount1, lUserCount3, lUserCount5, lUserCount10, lUserCount)) & " Benutzern"
        ' Cut to 50 characters; the 42-character example above fits whole.
        Dim sContactDesc As String = StringFunctions.Left(sUseranzahl, 50)

        ' Topic, type and result are looked up by fixed descriptions and created when missing, so
        ' the first run on a new database adds these master rows.
        lTopicID = mlGetContactTopic(oClientInfo, "dorrador.com Vertragsabschluss")
        lTypeID = mlGetContactType(oClientInfo, "WebShop")
        lResultID = mlGetContactResult(oClientInfo, "Offen")

        ' ContactDate and CreationDate get the current time, and both UserName and CreationUser
        ' get the current user.
        sContact = "INSERT INTO tdSalesContacts(ContactID, AddressID, ContactDate, ContactDesc,ContactTopic,ContactType, ContactResult,UserName,CreationDate, CreationUser)" & _
                             "VALUES(" & CStr(lAssignID) & "," & CStr(lInternalAddressID) & "," & DataTools.gsDateTime2Sql(Date.Now) & "," & DataTools.gsStr2Sql(sContactDesc) & "," & _
                              CStr(lTopicID) & "," & CStr(lTypeID) & "," & CStr(lResultID) & "," & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & "," & _
                              DataTools.gsDateTime2Sql(Date.Now) & "," & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & ")"

        DataMethods2.glDBExecute(oClientInfo, sContact)

        ' Mail sequence 5 is assigned to the address's contacts, and sequence 7 entries are
        ' removed further down for the same address and contact.
        lMailSequenceID = 5
        lMailSequenceAssignID = RecordID.glGetNextRecordID(oClientInfo, "tdMailSequenceAddressAssignments")

        ' The import found no stored contact, so every contact of the address is assigned, each
        ' with its own new ID. A new ID is drawn after each insert, so one more ID is used up than
        ' rows are written.
        If lInternalContactID = 0 Then

            rs = DataMethods.grsGetDBRecordset(oClientInfo, "ContactID", "tdContacts", "AddressID=" & lInternalAddressID, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
            While Not rs.EOF
                sContact = "INSERT INTO tdMailSequenceAddressAssignments(MailSequenceAssignID, MailSequenceID, AddressID, ContactID, AssignDate) VALUES(" & _
                             CStr(lMailSequenceAssignID) & "," & CStr(lMailSequenceID) & "," & CStr(lInternalAddressID) & "," & _
                              CStr(rs.Item("ContactID").lValue) & "," & _
                              DataTools.gsDateTime2Sql(Date.Today) & ")"
                DataMethods2.glDBExecute(oClientInfo, sContact)
                lMailSequenceAssignID = RecordID.glGetNextRecordID(oClientInfo, "tdMailSequenceAddressAssignments")
                rs.MoveNext()
            End While
            rs.Close()

        Else

            ' Only the contact found by the import gets the assignment.
            sContact = "INSERT INTO tdMailSequenceAddressAssignments(MailSequenceAssignID, MailSequenceID, AddressID, ContactID, AssignDate) VALUES(" & _
                           CStr(lMailSequenceAssignID) & "," & CStr(lMailSequenceID) & "," & CStr(lInternalAddressID) & "," & _
                            CStr(lInternalContactID) & "," & _
                            DataTools.gsDateTime2Sql(Date.Today) & ")"
            DataMethods2.glDBExecute(oClientInfo, sContact)

        End If

        lMailSequenceID = 7
        ' Removes sequence 7 entries for this address and contact. With lInternalContactID 0 it
        ' matches only rows stored with ContactID 0, not the per-contact rows written above.
        DataMethods2.glDBDelete(oClientInfo, "tdMailSequenceAddressAssignments", "MailSequenceID=" & CStr(lMailSequenceID) & " AND AddressID=" & CStr(lInternalAddressID) & " AND ContactID=" & CStr(lInternalContactID))

        Return True
    End Function


    ''' <summary>
    ''' Total users for the contact text. A non-zero explicit count wins, e.g. 12 gives 12.
    ''' Otherwise the tiers are weighted, with the one-user tier also multiplied by 3. For example,
    ''' UserCount1 2, UserCount3 1, UserCount5 0 and UserCount10 1 give 6 + 3 + 0 + 10 = 19.
    ''' </summary>
    Private Function mlCountUser(ByVal lUserCount1 As Integer, ByVal lUserCount3 As Integer, _
                                 ByVal lUserCount5 As Integer, ByVal lUserCount10 As Integer, _
                                 ByVal lUserCount As Integer) As Integer

        If lUserCount <> 0 Then
            Return lUserCount
        Else
            Return lUserCount1 * 3 + lUserCount3 * 3 + lUserCount5 * 5 + lUserCount10 * 10
        End If
    End Function


    ''' <summary>
    ''' Maps the package ID to its product name for the contact text. IDs other than 1 to 4 and 10
    ''' give an empty string.
    ''' </summary>
    Private Function msGetPackageName(ByVal lPackageID As Integer) As String
        Dim sPack As String = ""

        Select Case lPackageID
            Case 1
                sPack = "Team.ON!"
            Case 2
                sPack = "Business.ON!"
            Case 3
                sPack = "Global.ON!"
            Case 4
                sPack = "Factory.ON!"
            Case 10
                sPack = "SaaS"

            Case Else
                sPack = ""
        End Select

        Return sPack
    End Function

    ''' <summary>
    ''' Lookup-or-create by description: returns the existing ResultID, or inserts a row under the
    ''' next RecordID and returns that ID. Contact types and topics below use the same pattern.
    ''' </summary>
    Private Function mlGetContactResult(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sResult As String) As Integer
        Dim lID As Integer
        If Not DataMethods.gbDBExists(oClientInfo, "ResultDesc", "tdSalesContactResults", "ResultDesc=" & DataTools.gsStr2Sql(sResult), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) Then
            lID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesContactResults")
            Dim sSQL As String = "INSERT tdSalesContactResults(ResultID, ResultDesc) VALUES(" & lID & "," & DataTools.gsStr2Sql(sResult) & ")"
            DataMethods2.glDBExecute(oClientInfo, sSQL)
        Else
            lID = DataMethods.glGetDBValue(oClientInfo, "ResultID", "tdSalesContactResults", "ResultDesc=" & DataTools.gsStr2Sql(sResult), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        End If
        Return lID
    End Function

    ''' <summary>
    ''' Same pattern for contact types, keyed on TypeDesc.
    ''' </summary>
    Private Function mlGetContactType(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sType As String) As Integer
        Dim lID As Integer
        If Not DataMethods.gbDBExists(oClientInfo, "TypeDesc", "tdSalesContactTypes", "TypeDesc=" & DataTools.gsStr2Sql(sType), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) Then
            lID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesContactTypes")
            ' A type created here gets 0 in all four flag columns.
            Dim sSQL As String = "INSERT tdSalesContactTypes(TypeID, TypeDesc, CRMEventInvitation, CRMEventRegistration, CRMEventConfirmation, IsVisit) VALUES(" & _
                                                               lID & "," & DataTools.gsStr2Sql(sType) & ",0,0,0,0)"
            DataMethods2.glDBExecute(oClientInfo, sSQL)
        Else
            lID = DataMethods.glGetDBValue(oClientInfo, "TypeID", "tdSalesContactTypes", "TypeDesc=" & DataTools.gsStr2Sql(sType), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        End If
        Return lID
    End Function

    ''' <summary>
    ''' Same pattern for contact topics, keyed on TopicDesc.
    ''' </summary>
    Private Function mlGetContactTopic(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sTopic As String) As Integer
        Dim lID As Integer
        If Not DataMethods.gbDBExists(oClientInfo, "TopicDesc", "tdSalesContactTopics", "TopicDesc=" & DataTools.gsStr2Sql(sTopic), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) Then
            lID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesContactTopics")
            Dim sSQL As String = "INSERT tdSalesContactTopics(TopicID, TopicDesc) VALUES(" & lID & "," & DataTools.gsStr2Sql(sTopic) & ")"
            DataMethods2.glDBExecute(oClientInfo, sSQL)
        Else
            lID = DataMethods.glGetDBValue(oClientInfo, "TopicID", "tdSalesContactTopics", "TopicDesc=" & DataTools.gsStr2Sql(sTopic), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        End If
        Return lID
    End Function


    ''' <summary>
    ''' Imports the XML contacts for an address passed as a string. A contact is created only when
    ''' no contact with the same first and last name exists at this address and no contact anywhere
    ''' has the same ContactERPID. Existing contacts are not updated. The Boolean result is never
    ''' set, and an INSERT build failure leaves the method, skipping the remaining contacts.
    ''' </summary>
    Private Function mbCheckContact(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal oXML As XmlDocument, ByVal lInternalAddressID As String) As Boolean

        Dim oContactNode As XmlNode
        Dim lInternalContactID As String = ""
        Dim lMainContact As Integer = 0
        Dim lMainContactCount As Integer
        Dim lCount As Integer
        Dim lExternalContactID As String
        Dim lIntern As Integer
        Dim oContactGroupNode As XmlNode
        Dim oContactTitleNode As XmlNode
        Dim oContactPositionNode As XmlNode
        Dim oContactDepartmentNode As XmlNode
        Dim oContactProfessionsNode As XmlNode
        Dim oContactAddrTitleNode As XmlNode
        Dim oContactNodeChild As XmlNode
        Dim oContactsNode As XmlNode = oXML.documentElement.selectSingleNode("//DlgParams/RecordContacts")
        Dim sContactNodeName As String
        Dim sContactGroup, sContactTitle, sContactPosition, sContactDepartment, sContactProfessions, sContactAddrTitle As String
        Dim sMatchcode, sFirstname, sLastname, sContactNumber, sCustomerNumber As String
        Dim sOut As String = ""
        Dim sInsertColumnValues As String = ""
        Dim sInsertColumnList As String = ""
        Dim lContactCount As Integer
        Dim sSQL As String = ""

        If Not oContactsNode Is Nothing Then
            For Each oContactNode In oContactsNode.childNodes
                sContactNodeName = oContactNode.nodeName
                ' Each child element's name selects its own RECORD and sub-records. If two
                ' children share a name, both iterations read the first one.
                oContactNodeChild = oContactsNode.selectSingleNode("" & sContactNodeName & "/RECORD")
                oContactGroupNode = oXML.documentElement.selectSingleNode("//DlgParams/RecordContacts/" & sContactNodeName & "/RecordContactGroups/RECORD")
                oContactTitleNode = oXML.documentElement.selectSingleNode("//DlgParams/RecordContacts/" & sContactNodeName & "/RecordContactTitles/RECORD")
                oContactPositionNode = oXML.documentElement.selectSingleNode("//DlgParams/RecordContacts/" & sContactNodeName & "/RecordContactPositions/RECORD")
                oContactDepartmentNode = oXML.documentElement.selectSingleNode("//DlgParams/RecordContacts/" & sContactNodeName & "/RecordContactDepartments/RECORD")
                oContactProfessionsNode = oXML.documentElement.selectSingleNode("//DlgParams/RecordContacts/" & sContactNodeName & "/RecordContactProfessions/RECORD")
                oContactAddrTitleNode = oXML.documentElement.selectSingleNode("//DlgParams/RecordContacts/" & sContactNodeName & "/RecordContactAddrTitles/RECORD")
                ' These reads have no handler here. A missing element raises an error that ends
                ' this method, and mbImportContract's Resume Next continues after the call.
                lExternalContactID = oContactNodeChild.selectSingleNode("ContactID").text
                sContactGroup = oContactNodeChild.selectSingleNode("ContactGroup").text
                sContactTitle = oContactNodeChild.selectSingleNode("ContactTitle").text
                sContactPosition = oContactNodeChild.selectSingleNode("Position").text
                sContactDepartment = oContactNodeChild.selectSingleNode("Department").text
                sContactProfessions = oContactNodeChild.selectSingleNode("Profession").text
                sContactAddrTitle = oContactNodeChild.selectSingleNode("AddrTitle").text
                ' MainContact arrives as a number; -1 marks a main contact, the same value the
                ' count query below looks for.
                lMainContact = CInt(oContactNodeChild.selectSingleNode("MainContact").text)
                sMatchcode = oContactNodeChild.selectSingleNode("Matchcode").text
                sFirstname = oContactNodeChild.selectSingleNode("FirstName").text
                sLastname = oContactNodeChild.selectSingleNode("LastName").text

                ' Without a first name the name check is skipped, so only the ERP ID lookup
                ' prevents a duplicate.
                If sFirstname <> "" Then
                    lContactCount = DataMethods.glGetDBCount(oClientInfo, "tdContacts", "AddressID=" & lInternalAddressID & " AND FirstName=" & DataTools.gsStr2Sql(sFirstname) & " AND LastName=" & DataTools.gsStr2Sql(sLastname), "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
                Else
                    lContactCount = 0
                End If

                ' Not limited to the address: a matching ContactERPID anywhere in tdContacts
                ' blocks the insert.
                lInternalContactID = DataMethods.gsGetDBValue(oClientInfo, "ContactID", "tdContacts", "ContactERPID=" & DataTools.gsStr2Sql(lExternalContactID), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

                If lContactCount = 0 Then
                    If lInternalContactID = "" Then
                        lIntern = RecordID.glGetNextRecordID(oClientInfo, "tdContacts")
                        ' The contact number is the address number, a dot and the count of
                        ' existing contacts plus one. For example, address "K1001" with two
                        ' contacts gives "K1001.3".
                        lCount = DataMethods.glGetDBCount(oClientInfo, "tdContacts", "AddressID=" & lInternalAddressID, "ContactID", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) + 1
                        sCustomerNumber = DataMethods.gsGetDBValue(oClientInfo, "AddressNumber", "tdAddresses", "AddressID=" & lInternalAddressID, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
                        sContactNumber = sCustomerNumber & "." & lCount

                        ' Maps the contact record to tdContacts columns through the lead template.
                        ' ContactID, AddressID, ContactNumber, ContactERPID and MainContact are
                        ' placed in front of the mapped columns.
                        If Not TableDefFunctions.gbBuildInsertExpression(oClientInfo, oContactNodeChild.xml, oClientInfo.sAppPath & "/ie50/crm/Partner/leads/leadmain/TemplateContacts.xml", sInsertColumnList, sInsertColumnValues, sOut, False, -1) Then
                            sOut = Dictionary.gsTranslate(oClientInfo, "Fehler bei Generierung INSERT:") & sOut
                            oClientInfo.oErrors.bAdd(0, sOut, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
                            Exit Function
                        End If
                        If sInsertColumnList <> "" Then

                            ' Keeps one main contact per address: when one with MainContact -1
                            ' already exists, the new contact is stored with 0.
                            lMainContactCount = DataMethods.glGetDBCount(oClientInfo, "tdContacts", "AddressID=" & lInternalAddressID & " AND MainContact=-1", "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
                            If lMainContactCount <> 0 Then
                                lMainContact = 0
                            End If
                            sSQL = "INSERT INTO tdContacts(ContactID,AddressID,ContactNumber,ContactERPID,MainContact," & sInsertColumnList & ")" & _
                            "VALUES (" & CStr(lIntern) & "," & DataTools.gsStr2Sql(lInternalAddressID) & "," & _
                            DataTools.gsStr2Sql(sContactNumber) & "," & DataTools.gsStr2Sql(lExternalContactID) & "," & CStr(lMainContact) & "," & sInsertColumnValues & ")"

                            DataMethods2.glDBExecute(oClientInfo, sSQL)

                        End If

                        ' Appends the translated "AP:" label, the matchcode and " ->" to the
                        ' protocol of every lead at the address. This also runs when no contact
                        ' row was inserted because the column list was empty.
                        Dim sProt As String = DataMethods.gsGetDBValue(oClientInfo, "LeadTransferProtocoll", "tdLeads", "AddressID=" & lInternalAddressID, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
                        Dim sProtAdd As String = Dictionary.gsTranslate(oClientInfo, "AP:") & sMatchcode & " ->"
                        sSQL = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(sProt & sProtAdd)
                        DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sSQL, "AddressID=" & lInternalAddressID)

                        ' The attribute helpers run only for non-empty values and receive the new
                        ' contact ID. Each writes either to that contact or, when the value is
                        ' unknown, to the lead protocol.
                        If sContactGroup <> "" Then
                            mbCheckContactGroup(oClientInfo, oContactGroupNode, sContactGroup, lInternalAddressID, lIntern)
                        End If
                        If sContactTitle <> "" Then
                            mbCheckContactTitle(oClientInfo, oContactTitleNode, sContactTitle, lInternalAddressID, lIntern)
                        End If
                        If sContactAddrTitle <> "" Then
                            mbCheckContactAddrTitle(oClientInfo, oContactAddrTitleNode, sContactAddrTitle, lInternalAddressID, lIntern)
                        End If
                        If sContactPosition <> "" Then
                            mbCheckContactPosition(oClientInfo, oContactPositionNode, sContactPosition, lInternalAddressID, lIntern)
                        End If
                        If sContactDepartment <> "" Then
                            mbCheckContactDepartment(oClientInfo, oContactDepartmentNode, sContactDepartment, lInternalAddressID, lIntern)
                        End If

                        If sContactProfessions <> "" Then
                            mbCheckContactProfession(oClientInfo, oContactProfessionsNode, sContactProfessions, lInternalAddressID, lIntern)
                        End If
                    End If
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Returns the price list whose description matches the customer record, inserting it with
    ''' currency EUR when missing.
    ''' </summary>
    Private Function mlCheckPriceListID(ByVal oClientInfo As ClientInfo, ByVal oNodeCustomer As XmlNode) As Integer

        mlCheckPriceListID = 0

        ' Preislisten ID setzen
        Dim sPriceListDesc As String
        sPriceListDesc = DataTypeFunctions.gsCStr(oNodeCustomer.selectSingleNode("PriceListDesc").text)
        If Not DataMethods.gbDBExists(oClientInfo, "PriceListDesc", "tdPriceLists", "PriceListDesc=" & DataTools.gsStr2Sql(sPriceListDesc), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) Then
            Dim lPLID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdPriceLists")
            Dim sSQL = "INSERT tdPriceLists(PriceListID, PriceListDesc,CurrUnit) VALUES(" & CStr(lPLID) & "," & DataTools.gsStr2Sql(sPriceListDesc) & ",'EUR')"
            DataMethods2.glDBExecute(oClientInfo, sSQL)
            mlCheckPriceListID = lPLID
        Else
            mlCheckPriceListID = DataMethods.glGetDBValue(oClientInfo, "PriceListID", "tdPriceLists", "PriceListDesc=" & DataTools.gsStr2Sql(sPriceListDesc), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        End If

    End Function
    ''' <summary>
    ''' Same pattern for payment conditions; a new condition gets CollectionType 'BEZ'.
    ''' </summary>
    Private Function mlCheckPaymentConditionID(ByVal oClientInfo As ClientInfo, ByVal oNodeCustomer As XmlNode) As Integer

        mlCheckPaymentConditionID = 0

        ' Zahlungsbedingungs ID setzen
        Dim sConditionDesc As String
        sConditionDesc = DataTypeFunctions.gsCStr(oNodeCustomer.selectSingleNode("ConditionDesc").text)
        If Not DataMethods.gbDBExists(oClientInfo, "ConditionID", "tdPaymentConditions", "ConditionDesc=" & DataTools.gsStr2Sql(sConditionDesc), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) Then
            Dim lCID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdPaymentConditions")
            Dim sSQL = "INSERT tdPaymentConditions(ConditionID, ConditionDesc,CollectionType) VALUES(" & CStr(lCID) & "," & DataTools.gsStr2Sql(sConditionDesc) & ",'BEZ')"
            DataMethods2.glDBExecute(oClientInfo, sSQL)
            mlCheckPaymentConditionID = lCID
        Else
            mlCheckPaymentConditionID = DataMethods.glGetDBValue(oClientInfo, "ConditionID", "tdPaymentConditions", "ConditionDesc=" & DataTools.gsStr2Sql(sConditionDesc), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        End If

        Exit Function

    End Function

    ''' <summary>
    ''' Ensures the contract type exists; an empty name is accepted without a write. Name and
    ''' description both get the type name through the $1$ placeholder, and no ID column is
    ''' supplied.
    ''' </summary>
    Private Function mbCheckTypeName(ByVal oClientInfo As ClientInfo, ByVal sContractTypeName As String) As Boolean

        Dim sSQL As String

        If sContractTypeName = "" Then
            mbCheckTypeName = True
            Exit Function
        End If

        If Not DataMethods.gbDBExists(oClientInfo, "ContractTypeName", "tdSalesOrderContractTypes", "ContractTypeName=" & DataTools.gsStr2Sql(sContractTypeName), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) Then
            sSQL = "INSERT tdSalesorderContractTypes(ContractTypeName,ContractTypeDesc) VALUES($1$,$1$)"
            sSQL = StringFunctions.Replace(sSQL, "$1$", DataTools.gsStr2Sql(sContractTypeName), True)
            DataMethods2.glDBExecute(oClientInfo, sSQL)
        End If

        mbCheckTypeName = True

        Exit Function

    End Function


    ''' <summary>
    ''' Returns the cancellation row ID for the description in the XML: 0 for an empty description,
    ''' the existing ID, or the ID of a new row built from the XML values.
    ''' </summary>
    Private Function mlCheckCancelID(ByVal oClientInfo As ClientInfo, ByVal oNodeCancelID As XmlNode) As Integer

        Dim sSQL As String
        Dim lID As Integer

        Dim sCancel As String = DataTypeFunctions.gsCStr(oNodeCancelID.selectSingleNode("CancelDesc").text)

        If sCancel = "" Then
            mlCheckCancelID = 0
            Exit Function
        End If

        If Not DataMethods.gbDBExists(oClientInfo, "CancelID", "tdSalesOrderContractCancel", "CancelDesc=" & DataTools.gsStr2Sql(sCancel), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) Then
            ' Placeholders are replaced in order from $1 to $5. The numeric values pass through
            ' glCInt and gsCStr, so only integers reach the SQL. The XML element CancelRangeType
            ' fills the column CancelRangeTyp.
            sSQL = "INSERT INTO tdSalesOrderContractCancel(CancelID,CancelDesc,CancelType,CancelIntervalls,CancelRangeTyp) VALUES($1,$2,$3,$4,$5)"
            lID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrderContractCancel")
            sSQL = StringFunctions.Replace(sSQL, "$1", DataTypeFunctions.gsCStr(lID), True)
            sSQL = StringFunctions.Replace(sSQL, "$2", DataTools.gsStr2Sql(sCancel), True)
            sSQL = StringFunctions.Replace(sSQL, "$3", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(oNodeCancelID.selectSingleNode("CancelType").text)), True)
            sSQL = StringFunctions.Replace(sSQL, "$4", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(oNodeCancelID.selectSingleNode("CancelIntervalls").text)), True)
            sSQL = StringFunctions.Replace(sSQL, "$5", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(oNodeCancelID.selectSingleNode("CancelRangeType").text)), True)
            DataMethods2.glDBExecute(oClientInfo, sSQL)
            mlCheckCancelID = lID
        Else
            mlCheckCancelID = DataMethods.glGetDBValue(oClientInfo, "CancelID", "tdSalesOrderContractCancel", "CancelDesc=" & DataTools.gsStr2Sql(sCancel), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        End If

    End Function


    ''' <summary>
    ''' Builds, recalculates, numbers and saves a sales order of type 13 for the customer, with one
    ''' position per non-zero user tier of the package. Returns the saved order ID, or 0 when an
    ''' order-level step fails. The transaction starts only after gbNew and gbInitOrderType, so
    ''' those two failures exit without a rollback.
    ''' </summary>
    Private Function mlCreateSalesOrder(ByVal oClientInfo As ClientInfo, ByVal lCustomerID As Integer, ByVal oNodePackage As XmlNode, ByRef sContractNumber As String, ByRef bCreateContractOrders As Boolean) As Integer

        Dim lPackageID As Integer
        Dim lUserCount1 As Integer
        Dim lUserCount3 As Integer
        Dim lUserCount5 As Integer
        Dim lUserCount10 As Integer
        Dim lPaymentConditions As Integer
        Dim lSalesOrderID As Integer
        Dim bSuccess As Boolean
        Dim oSO As SalesOrder = New SalesOrder
        Dim oOP As SalesOrderPos
        Dim lProductID As Integer
        Dim lOrderType As Integer = 13
        Dim eOpType As Sales.Orders.PublicEnums.wfEnumSalesPosTypes = Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct
        Dim sWhere As String
        Dim sMsg As String
        Dim sPos As String = ""
        Dim bDorraDorOnly As Boolean = False

        ' Reset at the start so the flag reflects only the tiers handled in this call. A later
        ' failure does not clear it again.
        bCreateContractOrders = False

        lPackageID = DataTypeFunctions.glCInt(oNodePackage.selectSingleNode("PackageID").text)
        lUserCount1 = DataTypeFunctions.glCInt(oNodePackage.selectSingleNode("UserCount1").text)
        lUserCount3 = DataTypeFunctions.glCInt(oNodePackage.selectSingleNode("UserCount3").text)
        lUserCount5 = DataTypeFunctions.glCInt(oNodePackage.selectSingleNode("UserCount5").text)
        lUserCount10 = DataTypeFunctions.glCInt(oNodePackage.selectSingleNode("UserCount10").text)

        bDorraDorOnly = DataMethods.gbGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='DorraDorOnly'", False, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

        If Not oSO.gbNew(oClientInfo) Then
            sMsg = "Fehler bei Beleginitialisierung"
            oClientInfo.LogSysEvent(sMsg)
            Exit Function
        End If
        If Not oSO.gbInitOrderType(oClientInfo, lOrderType) Then
            sMsg = "Fehler beim Belegart setzen"
            oClientInfo.LogSysEvent(sMsg)
            Exit Function
        End If
        oClientInfo.oDataConn.gbBeginTrans(oClientInfo)
        ' The order's taxation comes from the customer's delivery tax, with the country code "DE"
        ' passed in.
        oSO.oMember.Prop("Taxation") = Tax.glGetCustomerDeliveryTax(oClientInfo, lCustomerID, "DE")

        If bDorraDorOnly Then
            oSO.oMember.Prop("DivisionNr") = 2
        End If

        ' The customer's own payment condition ID is applied; it is 0 when the customer row has
        ' none or is not found.
        lPaymentConditions = DataMethods.glGetDBValue(oClientInfo, "PaymentConditions", "tdCustomers", "CustomerID= " & lCustomerID, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        If Not SalesOrderMethods.gbSetPayment(oClientInfo, oSO, lPaymentConditions) Then
            sMsg = "Fehler beim Setzen der Zahlungskondition des Beleges"
            oClientInfo.LogSysEvent(sMsg)
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            Exit Function
        End If

        If Not SalesOrderMethods.gbSetCustomer(oClientInfo, oSO, lCustomerID) Then
            sMsg = "Fehler beim Kunden setzen"
            oClientInfo.LogSysEvent(sMsg)
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            Exit Function
        End If

        If lUserCount1 > 0 Then

            ' The product for a tier is the tdHostingProducts row for this package and user count,
            ' and 0 when there is none.
            sWhere = "PackageID=" & lPackageID & " AND UserCount=1"
            lProductID = DataMethods.glGetDBValue(oClientInfo, "ProductID", "tdHostingProducts", sWhere, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

            ' Finds the position number to continue from. sPos ends as the number of the last
            ' non-deleted position, with ".0" appended when that position has PosType 7. With no
            ' positions it stays empty, or keeps the value from an earlier tier.
            For Each oOP In oSO.Positions
                If oOP.oMember.lProp("PosDeleted", 0) = 0 Then
                    sPos = oOP.oMember.sProp("PosNumber", "")
                    If sPos <> "" And oOP.oMember.lProp("PosType", 0) = 7 Then
                        sPos = sPos & ".0"
                    End If
                End If
            Next

            oOP = New SalesOrderPos
            ' Failures in position init and product setting are only logged; the position is still
            ' filled and added.
            If Not oOP.gbNew(oClientInfo, eOpType) Then
                sMsg = "Fehler bei Positionsinitialisierung"
                oClientInfo.LogSysEvent(sMsg)
            End If

            If Not SalesOrderPosMethods.gbSetProduct(oClientInfo, oSO, oOP, lProductID, True) Then
                sMsg = "Fehler beim Setzen des Artikels " & lProductID & " " & lPackageID
                oClientInfo.LogSysEvent(sMsg)
            End If
            oOP.oMember.Prop("Quantity") = lUserCount1
            oOP.oMember.Prop("PosNumber") = SalesOrderTools.gsGetNextPositionNumber(sPos)

            ' The one-user tier needs contract orders only when the product has a non-zero price
            ' and the package is neither 10 nor 11.
            If oOP.oMember.cProp("Price", 0) <> 0 And lPackageID <> 11 And lPackageID <> 10 Then
                bCreateContractOrders = True
            End If

            bSuccess = oSO.Positions.bAdd(oOP, -1)

        End If

        If lUserCount3 > 0 Then

            ' The three-user tier needs contract orders for any package other than 10 and 11,
            ' regardless of price. The five- and ten-user tiers below always need them.
            If lPackageID <> 11 And lPackageID <> 10 Then
                bCreateContractOrders = True
            End If

            sWhere = "PackageID=" & lPackageID & " AND UserCount=3"
            lProductID = DataMethods.glGetDBValue(oClientInfo, "ProductID", "tdHostingProducts", sWhere, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

            For Each oOP In oSO.Positions
                If oOP.oMember.lProp("PosDeleted", 0) = 0 Then
                    sPos = oOP.oMember.sProp("PosNumber", "")
                    If sPos <> "" And oOP.oMember.lProp("PosType", 0) = 7 Then
                        sPos = sPos & ".0"
                    End If
                End If
            Next

            oOP = New SalesOrderPos
            If Not oOP.gbNew(oClientInfo, eOpType) Then
                sMsg = "Fehler bei Positionsinitialisierung"
                oClientInfo.LogSysEvent(sMsg)
            End If

            If Not SalesOrderPosMethods.gbSetProduct(oClientInfo, oSO, oOP, lProductID, True) Then
                sMsg = "Fehler beim Setzen des Artikels2 " & lProductID & " " & lPackageID
                oClientInfo.LogSysEvent(sMsg)
            End If
            oOP.oMember.Prop("Quantity") = lUserCount3
            oOP.oMember.Prop("PosNumber") = SalesOrderTools.gsGetNextPositionNumber(sPos)

            bSuccess = oSO.Positions.bAdd(oOP, -1)

        End If

        If lUserCount5 > 0 Then

            bCreateContractOrders = True

            sWhere = "PackageID=" & lPackageID & " AND UserCount=5"
            lProductID = DataMethods.glGetDBValue(oClientInfo, "ProductID", "tdHostingProducts", sWhere, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

            For Each oOP In oSO.Positions
                If oOP.oMember.lProp("PosDeleted", 0) = 0 Then
                    sPos = oOP.oMember.sProp("PosNumber", "")
                    If sPos <> "" And oOP.oMember.lProp("PosType", 0) = 7 Then
                        sPos = sPos & ".0"
                    End If
                End If
            Next

            oOP = New SalesOrderPos
            If Not oOP.gbNew(oClientInfo, eOpType) Then
                sMsg = "Fehler bei Positionsinitialisierung"
                oClientInfo.LogSysEvent(sMsg)
            End If

            If Not SalesOrderPosMethods.gbSetProduct(oClientInfo, oSO, oOP, lProductID, True) Then
                sMsg = "Fehler beim Setzen des Artikels3 " & lProductID & " " & lPackageID
                oClientInfo.LogSysEvent(sMsg)
            End If
            oOP.oMember.Prop("Quantity") = lUserCount5
            oOP.oMember.Prop("PosNumber") = SalesOrderTools.gsGetNextPositionNumber(sPos)

            bSuccess = oSO.Positions.bAdd(oOP, -1)

        End If


        If lUserCount10 > 0 Then

            bCreateContractOrders = True

            sWhere = "PackageID=" & lPackageID & " AND UserCount=10"
            lProductID = DataMethods.glGetDBValue(oClientInfo, "ProductID", "tdHostingProducts", sWhere, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

            For Each oOP In oSO.Positions
                If oOP.oMember.lProp("PosDeleted", 0) = 0 Then
                    sPos = oOP.oMember.sProp("PosNumber", "")
                    If sPos <> "" And oOP.oMember.lProp("PosType", 0) = 7 Then
                        sPos = sPos & ".0"
                    End If
                End If
            Next

            oOP = New SalesOrderPos
            If Not oOP.gbNew(oClientInfo, eOpType) Then
                sMsg = "Fehler bei Positionsinitialisierung"
                oClientInfo.LogSysEvent(sMsg)
            End If

            If Not SalesOrderPosMethods.gbSetProduct(oClientInfo, oSO, oOP, lProductID, True) Then
                sMsg = "Fehler beim Setzen des Artikels4 " & lProductID & " " & lPackageID
                oClientInfo.LogSysEvent(sMsg)
            End If
            oOP.oMember.Prop("Quantity") = lUserCount10
            oOP.oMember.Prop("PosNumber") = SalesOrderTools.gsGetNextPositionNumber(sPos)

            bSuccess = oSO.Positions.bAdd(oOP, -1)

        End If

        ' Recalculation and renumbering run after all tiers; a failure in either rolls back and
        ' returns 0.
        If Not SalesOrderMethods.gbRecalcOrder(oClientInfo, oSO) Then
            sMsg = "Fehler beim Recalc des Beleges"
            oClientInfo.LogSysEvent(sMsg)
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            Exit Function
        End If

        'Belegpositionen resortieren
        If Not SalesOrderMethods.gbRenumberPos(oClientInfo, oSO) Then
            sMsg = "Fehler beim Nummerieren der Positionen"
            oClientInfo.LogSysEvent(sMsg)
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            Exit Function
        End If


        ' sContractNumber is taken from the order before the save result is checked, so a failed
        ' save still hands back whatever number the object holds.
        lSalesOrderID = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oSO, True)
        sContractNumber = oSO.oMember.sProp("OrderNumber", "")

        If lSalesOrderID = 0 Then
            sMsg = oSO.oMember.sProp("Message", "")
            sMsg = "Beleg konnte nicht gespeichert werden. Fehler:" & oSO.oMember.sProp("Message", "")
            oClientInfo.LogSysEvent(sMsg)
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            Exit Function
        End If

        ' Commits only after a non-zero order ID has been returned by the save.
        oClientInfo.oDataConn.gbCommitTrans(oClientInfo)

        Return lSalesOrderID

    End Function


    ''' <summary>
    ''' Ensures a customer for the address. Customer group, price list and payment condition are
    ''' ensured first and are created even when the customer already exists. An existing customer
    ''' only gets CustomerERPID filled when it is empty; otherwise a new customer is inserted from
    ''' the template.
    ''' </summary>
    Private Function mbCheckCustomer(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal oNodeCustomer As XmlNode, ByVal lInternalAddressID As Integer) As Boolean
        Dim sCustomerNumber As String = ""
        Dim lExternalCustomerID As Integer
        Dim lExternalAddressID As Integer
        Dim sCustomerGroup As String
        Dim lCustomerID As Integer

        Dim sSQL As String = ""
        Dim sInsertColumnList As String = ""
        Dim sInsertColumnValues As String = ""
        Dim sMessage As String = ""
        Dim lPriceListID As Integer
        Dim lPaymentConditionID As Integer
        Dim sIntern2 As String = ""

        lExternalCustomerID = DataTypeFunctions.glCInt(oNodeCustomer.selectSingleNode("CustomerID").text)
        lExternalAddressID = DataTypeFunctions.glCInt(oNodeCustomer.selectSingleNode("AddressID").text)

        sCustomerGroup = DataTypeFunctions.gsCStr(oNodeCustomer.selectSingleNode("CustomerGroup").text)

        mbCheckCustomerGroup(oClientInfo, sCustomerGroup)

        lPriceListID = mlCheckPriceListID(oClientInfo, oNodeCustomer)
        lPaymentConditionID = mlCheckPaymentConditionID(oClientInfo, oNodeCustomer)

        If DataMethods.gbDBExists(oClientInfo, "CustomerID", "tdCustomers", "AddressID=" & CStr(lInternalAddressID), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) Then
            lCustomerID = DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdCustomers", "AddressID=" & CStr(lInternalAddressID), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

            ' CustomerERPID is read into sCustomerNumber only to test whether it is empty.
            sCustomerNumber = DataMethods.gsGetDBValue(oClientInfo, "CustomerERPID", "tdCustomers", "CustomerID=" & CStr(lCustomerID), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
            If sCustomerNumber = "" Then
                sIntern2 = "CustomerERPID=" & CStr(lExternalCustomerID)
                DataMethods2.glDBUpdate(oClientInfo, "tdCustomers", sIntern2, "CustomerID=" & CStr(lCustomerID))
            End If
        Else
            ' An INSERT build failure is registered as an error and leaves no customer, so the
            ' caller's lookup then finds CustomerID 0.
            If Not TableDefFunctions.gbBuildInsertExpression(oClientInfo, oNodeCustomer.xml, oClientInfo.sAppPath & "/ie50/Transfer/Customers/tableCustomers.xml", sInsertColumnList, sInsertColumnValues, sMessage, False, -1) Then
                sMessage = Dictionary.gsTranslate(oClientInfo, "Fehler bei Generierung INSERT:") & sMessage
                oClientInfo.oErrors.bAdd(0, sMessage, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
            Else
                If sInsertColumnList <> "" Then
                    If StringFunctions.InStr(1, sInsertColumnList, "CreationDate", True) = 0 Then
                        sInsertColumnList = sInsertColumnList & ",CreationDate"
                        sInsertColumnValues = sInsertColumnValues & "," & DataTools.gsDateTime2Sql(Date.Now)
                    End If
                    If StringFunctions.InStr(1, sInsertColumnList, "CreationUser", True) = 0 Then
                        sInsertColumnList = sInsertColumnList & ",CreationUser"
                        sInsertColumnValues = sInsertColumnValues & "," & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser)
                    End If
                End If

                If sInsertColumnList <> "" Then
                    lCustomerID = RecordID.glGetNextRecordID(oClientInfo, "tdCustomers")
                    sCustomerNumber = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "Customers")
                    ' CustomerERPID is appended without checking the template's list, unlike
                    ' CreationDate and CreationUser.
                    sInsertColumnList = sInsertColumnList & ",CustomerERPID"
                    sInsertColumnValues = sInsertColumnValues & "," & CStr(lExternalCustomerID)

                    sSQL = "INSERT INTO tdCustomers(CustomerID,AddressID,PaymentConditions,PriceListID," & sInsertColumnList & ")" & _
                    "VALUES (" & CStr(lCustomerID) & "," & CStr(lInternalAddressID) & "," & CStr(lPaymentConditionID) & "," & _
                     CStr(lPriceListID) & "," & sInsertColumnValues & ")"


                    DataMethods2.glDBExecute(oClientInfo, sSQL)
                    ' The generated CustomerNumber and a NULL MatchcodeAdd are written in a second
                    ' statement after the insert.
                    sSQL = "UPDATE tdCustomers SET MatchcodeAdd=NULL,CustomerNumber=" & DataTools.gsStr2Sql(sCustomerNumber) & _
                            " WHERE CustomerID=" & CStr(lCustomerID)
                    DataMethods2.glDBExecute(oClientInfo, sSQL)

                End If
            End If
        End If
    End Function


    ''' <summary>
    ''' Creates the customer only when no row with this address and ERP customer ID exists, and
    ''' leaves an existing customer untouched. Master data is ensured first, as in mbCheckCustomer.
    ''' </summary>
    Private Function mbCreateCustomer(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal oNodeCustomer As XmlNode, ByVal lInternalAddressID As Integer) As Boolean
        Dim sCustomerNumber As String = ""
        Dim lExternalCustomerID As Integer
        Dim lExternalAddressID As Integer
        Dim sCustomerGroup As String
        Dim lCustomerID As Integer

        Dim sSQL As String = ""
        Dim sInsertColumnList As String = ""
        Dim sInsertColumnValues As String = ""
        Dim sMessage As String = ""
        Dim lPriceListID As Integer
        Dim lPaymentConditionID As Integer

        lExternalCustomerID = DataTypeFunctions.glCInt(oNodeCustomer.selectSingleNode("CustomerID").text)
        lExternalAddressID = DataTypeFunctions.glCInt(oNodeCustomer.selectSingleNode("AddressID").text)

        sCustomerGroup = DataTypeFunctions.gsCStr(oNodeCustomer.selectSingleNode("CustomerGroup").text)

        mbCheckCustomerGroup(oClientInfo, sCustomerGroup)

        lPriceListID = mlCheckPriceListID(oClientInfo, oNodeCustomer)
        lPaymentConditionID = mlCheckPaymentConditionID(oClientInfo, oNodeCustomer)

        ' Empty Then branch: a matching customer needs no action.
        If DataMethods.gbDBExists(oClientInfo, "CustomerID", "tdCustomers", "AddressID=" & CStr(lInternalAddressID) & " AND CustomerERPID=" & CStr(lExternalCustomerID), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) Then
        Else
            If Not TableDefFunctions.gbBuildInsertExpression(oClientInfo, oNodeCustomer.xml, oClientInfo.sAppPath & "/ie50/Transfer/Customers/tableCustomers.xml", sInsertColumnList, sInsertColumnValues, sMessage, False, -1) Then
                sMessage = Dictionary.gsTranslate(oClientInfo, "Fehler bei Generierung INSERT:") & sMessage
                oClientInfo.oErrors.bAdd(0, sMessage, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
            Else
                If sInsertColumnList <> "" Then
                    If StringFunctions.InStr(1, sInsertColumnList, "CreationDate", True) = 0 Then
                        sInsertColumnList = sInsertColumnList & ",CreationDate"
                        sInsertColumnValues = sInsertColumnValues & "," & DataTools.gsDateTime2Sql(Date.Now)
                    End If
                    If StringFunctions.InStr(1, sInsertColumnList, "CreationUser", True) = 0 Then
                        sInsertColumnList = sInsertColumnList & ",CreationUser"
                        sInsertColumnValues = sInsertColumnValues & "," & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser)
                    End If
                End If

                If sInsertColumnList <> "" Then
                    lCustomerID = RecordID.glGetNextRecordID(oClientInfo, "tdCustomers")
                    sCustomerNumber = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "Customers")
                    sInsertColumnList = sInsertColumnList & ",CustomerERPID"
                    sInsertColumnValues = sInsertColumnValues & "," & CStr(lExternalCustomerID)

                    sSQL = "INSERT INTO tdCustomers(CustomerID,AddressID,PaymentConditions,PriceListID," & sInsertColumnList & ")" & _
                    "VALUES (" & CStr(lCustomerID) & "," & CStr(lInternalAddressID) & "," & CStr(lPaymentConditionID) & "," & _
                     CStr(lPriceListID) & "," & sInsertColumnValues & ")"

                    DataMethods2.glDBExecute(oClientInfo, sSQL)

                    sSQL = "UPDATE tdCustomers SET MatchcodeAdd=NULL, CustomerNumber=" & DataTools.gsStr2Sql(sCustomerNumber) & _
                            " WHERE CustomerID=" & CStr(lCustomerID)
                    DataMethods2.glDBExecute(oClientInfo, sSQL)


                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Ensures the group exists, with name and description both set to the group name. An empty
    ''' name is accepted without a write.
    ''' </summary>
    Private Function mbCheckCustomerGroup(ByVal oClientInfo As ClientInfo, ByVal sCustomerGroupName As String) As Boolean

        Dim sSQL As String

        If sCustomerGroupName = "" Then
            mbCheckCustomerGroup = True
            Exit Function
        End If
        If Not DataMethods.gbDBExists(oClientInfo, "CustomerGroupName", "tdCustomerGroups", "CustomerGroupName=" & DataTools.gsStr2Sql(sCustomerGroupName), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) Then
            sSQL = "INSERT tdCustomerGroups(CustomerGroupName,CustomerGroupDesc) VALUES($1$,$1$)"
            sSQL = StringFunctions.Replace(sSQL, "$1$", DataTools.gsStr2Sql(sCustomerGroupName), True)
            DataMethods2.glDBExecute(oClientInfo, sSQL)
        End If
        mbCheckCustomerGroup = True

        Exit Function

    End Function

    ''' <summary>
    ''' Runs the duplicate check for entity 1000 on the address record. Returns "OK" when no check
    ''' fields are set up for the entity, when gbDoubleCheck returns False, or when no IDs come
    ''' back. Otherwise it returns "DOUBLE", with the IDs in sIDs.
    ''' </summary>
    Private Function msDoubleCheck(ByVal oClientInfo As ClientInfo, ByVal oNodeAddress As XmlNode, ByRef sIDs As String) As String
        Dim lEntityID As Integer = 1000
        If Not DataMethods.gbDBExists(oClientInfo, "EntityID", "tsDoubleCheckFields", "EntityID=" & lEntityID, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) Then

            msDoubleCheck = "OK"
            Exit Function
        End If
        Dim oDyn As New DynamicObject
        Dim nodeChild As XmlNode
        ' Only non-empty fields are passed, with element names used as property names, so empty
        ' XML values take no part in the match.
        For Each nodeChild In oNodeAddress.childNodes
            If nodeChild.text <> "" Then
                oDyn.Prop(nodeChild.nodeName) = nodeChild.text
            End If
        Next
        If Not DoubleCheck.gbDoubleCheck(oClientInfo, lEntityID, oDyn, sIDs) Then
            msDoubleCheck = "OK"
            Exit Function
        End If

        ' Wrapping in semicolons and then dropping the first and last character gives back the
        ' same string: "12;15" becomes ";12;15;" and then "12;15".
        sIDs = ";" & sIDs & ";"
        sIDs = StringFunctions.Mid(sIDs, 2)
        sIDs = StringFunctions.Left(sIDs, StringFunctions.Len(sIDs) - 1)

        If sIDs = "" Then
            msDoubleCheck = "OK"
        Else
            msDoubleCheck = "DOUBLE"
        End If

    End Function

    ''' <summary>
    ''' All attribute helpers follow this pattern. Skip when the contact value is empty; otherwise
    ''' read name and description from the sub-record and, when the name is not empty, look up the
    ''' contact value in the master table. An unknown value is appended to the lead protocol as the
    ''' translated label, name, " , ", description and "| "; a known one is written to the contact
    ''' as the sub-record name.
    ''' </summary>
    Private Function mbCheckContactProfession(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal oNodeContactProfessions As XmlNode, ByVal sContactProfessions As String, ByVal lInternalAddressID As String, ByVal lInternalContactID As Integer) As Boolean

        If sContactProfessions = "" Then
            mbCheckContactProfession = True
            Exit Function
        End If
        ' When the contact has no such sub-record the node is Nothing, and this read raises an
        ' error that ends both this method and the calling mbCheckContact.
        Dim sContactProfessionsName As String = oNodeContactProfessions.selectSingleNode("ContactProfessionName").text
        Dim sContactProfessionsDesc As String = oNodeContactProfessions.selectSingleNode("ContactProfessionDesc").text
        Dim sProtNew As String
        Dim sIntern As String
        Dim sSQL As String
        If sContactProfessionsName <> "" Then
            ' The existence test uses the value from the contact record, while the protocol text
            ' and the update use the name from the sub-record.
            If Not DataMethods.gbDBExists(oClientInfo, "ContactProfessionName", " tdContactProfessions", "ContactProfessionName=" & DataTools.gsStr2Sql(sContactProfessions), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) Then
                sIntern = DataMethods.gsGetDBValue(oClientInfo, "LeadTransferProtocoll", "tdLeads", "AddressID=" & lInternalAddressID, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
                sProtNew = Dictionary.gsTranslate(oClientInfo, "Akademischer Grad:") & sContactProfessionsName & " , " & sContactProfessionsDesc & "| "
                ' Appends to an existing protocol, e.g. "AP:Miller ->" followed by the translated
                ' label and "Dr. , Doktor| ".
                If sIntern <> "" Then
                    sSQL = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(sIntern & sProtNew)
                Else
                    sSQL = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(sProtNew)
                End If
                DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sSQL, "AddressID=" & lInternalAddressID)

            Else
                sSQL = "Profession=" & DataTools.gsStr2Sql(sContactProfessionsName)
                DataMethods2.glDBUpdate(oClientInfo, "tdContacts", sSQL, "ContactID=" & CStr(lInternalContactID))
            End If

        End If
        mbCheckContactProfession = True

        Exit Function
    End Function

    ''' <summary>
    ''' Same pattern as mbCheckContactProfession for departments, writing the Department column.
    ''' </summary>
    Private Function mbCheckContactDepartment(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal oNodeContactDepartment As XmlNode, ByVal sContactDepartment As String, ByVal lInternalAddressID As String, ByVal lInternalContactID As Integer) As Boolean

        If sContactDepartment = "" Then
            mbCheckContactDepartment = True
            Exit Function
        End If
        Dim sContactDepartmentName As String = oNodeContactDepartment.selectSingleNode("ContactDepartmentName").text
        Dim sContactDepartmentDesc As String = oNodeContactDepartment.selectSingleNode("ContactDepartmentDesc").text
        Dim sProtNew As String
        Dim sIntern As String
        Dim sSQL As String
        If sContactDepartmentName <> "" Then
            If Not DataMethods.gbDBExists(oClientInfo, "ContactDepartmentName", "tdContactDepartments", "ContactDepartmentName=" & DataTools.gsStr2Sql(sContactDepartment), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) Then

                sIntern = DataMethods.gsGetDBValue(oClientInfo, "LeadTransferProtocoll", "tdLeads", "AddressID=" & lInternalAddressID, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
                sProtNew = Dictionary.gsTranslate(oClientInfo, "Abteilung:") & sContactDepartmentName & " , " & sContactDepartmentDesc & "| "
                If sIntern <> "" Then
                    sSQL = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(sIntern & sProtNew)
                Else
                    sSQL = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(sProtNew)
                End If
                DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sSQL, "AddressID=" & lInternalAddressID)

            Else
                sSQL = "Department=" & DataTools.gsStr2Sql(sContactDepartmentName)
                DataMethods2.glDBUpdate(oClientInfo, "tdContacts", sSQL, "ContactID=" & CStr(lInternalContactID))
            End If

        End If
        mbCheckContactDepartment = True

        Exit Function
    End Function

    ''' <summary>
    ''' Same pattern for positions, writing the Position column.
    ''' </summary>
    Private Function mbCheckContactPosition(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal oNodeContactPosition As XmlNode, ByVal sContactPosition As String, ByVal lInternalAddressID As String, ByVal lInternalContactID As Integer) As Boolean

        If sContactPosition = "" Then
            mbCheckContactPosition = True
            Exit Function
        End If
        Dim sContactPositionName As String = oNodeContactPosition.selectSingleNode("ContactPositionName").text
        Dim sContactPositionDesc As String = oNodeContactPosition.selectSingleNode("ContactPositionDesc").text
        Dim sProtNew As String
        Dim sIntern As String
        Dim sSQL As String
        If sContactPositionName <> "" Then
            If Not DataMethods.gbDBExists(oClientInfo, "ContactPositionName", "tdContactPositions", "ContactPositionName=" & DataTools.gsStr2Sql(sContactPosition), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) Then

                sIntern = DataMethods.gsGetDBValue(oClientInfo, "LeadTransferProtocoll", "tdLeads", "AddressID=" & lInternalAddressID, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
                sProtNew = Dictionary.gsTranslate(oClientInfo, "Position:") & sContactPositionName & " , " & sContactPositionDesc & "| "
                If sIntern <> "" Then
                    sSQL = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(sIntern & sProtNew)
                Else
                    sSQL = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(sProtNew)
                End If
                DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sSQL, "AddressID=" & lInternalAddressID)

            Else
                sSQL = "Position=" & DataTools.gsStr2Sql(sContactPositionName)
                DataMethods2.glDBUpdate(oClientInfo, "tdContacts", sSQL, "ContactID=" & CStr(lInternalContactID))

            End If
        End If
        mbCheckContactPosition = True

        Exit Function
    End Function

    ''' <summary>
    ''' Same pattern for titles, writing the ContactTitle column.
    ''' </summary>
    Private Function mbCheckContactTitle(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal oNodeContactTitle As XmlNode, ByVal sContactTitle As String, ByVal lInternalAddressID As String, ByVal lInternalContactID As Integer) As Boolean

        If sContactTitle = "" Then
            mbCheckContactTitle = True
            Exit Function
        End If
        Dim sContactTitleName As String = oNodeContactTitle.selectSingleNode("ContactTitleName").text
        Dim sContactTitleDesc As String = oNodeContactTitle.selectSingleNode("ContactTitleDesc").text
        Dim sProtNew As String
        Dim sIntern As String
        Dim sSQL As String

        If sContactTitleName <> "" Then
            If Not DataMethods.gbDBExists(oClientInfo, "ContactTitleName", "tdContactTitles", "ContactTitleName=" & DataTools.gsStr2Sql(sContactTitle), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) Then

                sIntern = DataMethods.gsGetDBValue(oClientInfo, "LeadTransferProtocoll", "tdLeads", "AddressID=" & lInternalAddressID, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
                sProtNew = Dictionary.gsTranslate(oClientInfo, "Titel:") & sContactTitleName & " , " & sContactTitleDesc & "| "
                If sIntern <> "" Then
                    sSQL = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(sIntern & sProtNew)
                Else
                    sSQL = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(sProtNew)
                End If
                DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sSQL, "AddressID=" & lInternalAddressID)

            Else
                sSQL = "ContactTitle=" & DataTools.gsStr2Sql(sContactTitleName)
                DataMethods2.glDBUpdate(oClientInfo, "tdContacts", sSQL, "ContactID=" & CStr(lInternalContactID))

            End If
        End If
        mbCheckContactTitle = True

        Exit Function

    End Function

    ''' <summary>
    ''' Differs from the other helpers: the value is replaced by the sub-record's TitleID, which is
    ''' checked in tdAddressTitles and written to AddrTitle. Its protocol line has no description.
    ''' </summary>
    Private Function mbCheckContactAddrTitle(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal oNodeContactAddrTitle As XmlNode, ByVal sContactAddrTitle As String, ByVal lInternalAddressID As String, ByVal lInternalContactID As Integer) As Boolean

        If sContactAddrTitle = "" Then
            mbCheckContactAddrTitle = True
            Exit Function
        End If
        Dim sIntern As String
        Dim sProtNew As String
        Dim sSQL As String
        sContactAddrTitle = oNodeContactAddrTitle.selectSingleNode("TitleID").text
        If sContactAddrTitle <> "" Then
            If Not DataMethods.gbDBExists(oClientInfo, "TitleID", "tdAddressTitles", "TitleID=" & DataTools.gsStr2Sql(sContactAddrTitle), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) Then
                sIntern = DataMethods.gsGetDBValue(oClientInfo, "LeadTransferProtocoll", "tdLeads", "AddressID=" & lInternalAddressID, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
                sProtNew = Dictionary.gsTranslate(oClientInfo, "Anrede:") & sContactAddrTitle & "| "
                If sIntern <> "" Then
                    sSQL = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(sIntern & sProtNew)
                Else
                    sSQL = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(sProtNew)
                End If
                DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sSQL, "AddressID=" & lInternalAddressID)
            Else
                sSQL = "AddrTitle=" & DataTools.gsStr2Sql(sContactAddrTitle)
                DataMethods2.glDBUpdate(oClientInfo, "tdContacts", sSQL, "ContactID=" & CStr(lInternalContactID))
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Same pattern for contact groups, writing the ContactGroup column.
    ''' </summary>
    Private Function mbCheckContactGroup(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal oNodeContactGroup As XmlNode, ByVal sContactGroup As String, ByVal lInternalAddressID As String, ByVal lInternalContactID As Integer) As Boolean

        If sContactGroup = "" Then
            mbCheckContactGroup = True
            Exit Function
        End If

        Dim sContactGroupName As String = oNodeContactGroup.selectSingleNode("ContactGroupName").text
        Dim sContactGroupDesc As String = oNodeContactGroup.selectSingleNode("ContactGroupDesc").text
        Dim sProtNew As String
        Dim sIntern As String
        Dim sSQL As String
        If sContactGroupName <> "" Then
            If Not DataMethods.gbDBExists(oClientInfo, "ContactGroupName", "tdContactGroups", "ContactGroupName=" & DataTools.gsStr2Sql(sContactGroup), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) Then

                sIntern = DataMethods.gsGetDBValue(oClientInfo, "LeadTransferProtocoll", "tdLeads", "AddressID=" & lInternalAddressID, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
                sProtNew = Dictionary.gsTranslate(oClientInfo, "Kontaktgruppe:") & sContactGroupName & " , " & sContactGroupDesc & "| "
                If sIntern <> "" Then
                    sSQL = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(sIntern & sProtNew)
                Else
                    sSQL = "LeadTransferProtocoll=" & DataTools.gsStr2Sql(sProtNew)
                End If
                DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sSQL, "AddressID=" & lInternalAddressID)
            Else
                sSQL = "ContactGroup=" & DataTools.gsStr2Sql(sContactGroupName)
                DataMethods2.glDBUpdate(oClientInfo, "tdContacts", sSQL, "ContactID=" & CStr(lInternalContactID))

            End If
        End If
        mbCheckContactGroup = True

        Exit Function
    End Function
    ''' <summary>
    ''' Adds a bank row for the customer when the XML has bank data with at least one non-empty
    ''' field, and returns True whenever the node is present or absent.
    ''' </summary>
    Private Function mbCheckBankData(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal oNodeBankData As XmlNode, ByVal lCustomerID As Integer) As Boolean

        Dim lCount As Integer = 0
        Dim sBank As String = ""
        Dim sBankNumber As String = ""
        Dim sAccountOwner As String = ""
        Dim sAccountNumber As String = ""
        Dim sSQL As String
        Dim sInsertColumnList As String
        Dim sInsertColumnValues As String
        Dim sBankID As Integer

        If Not oNodeBankData Is Nothing Then

            ' A missing element throws and ends the reading. Fields read before it keep their
            ' values, and the rest stay empty.
            Try
                sBank = oNodeBankData.selectSingleNode("Bank").text
                sBankNumber = oNodeBankData.selectSingleNode("BankNumber").text
                sAccountOwner = oNodeBankData.selectSingleNode("BankAccountOwner").text
                sAccountNumber = oNodeBankData.selectSingleNode("BankAccountNumber").text
            Catch exp As Exception

            End Try
            ' Empty fields become a single space and are counted, and the row is written when
            ' fewer than all four are empty. For example, only Bank and BankAccountNumber given
            ' makes lCount 2, so a row is inserted with spaces for the other two.
            If sBank = "" Then
                sBank = " "
                lCount = lCount + 1
            End If
            If sBankNumber = "" Then
                sBankNumber = " "
                lCount = lCount + 1
            End If
            If sAccountNumber = "" Then
                sAccountNumber = " "
                lCount = lCount + 1
            End If
            If sAccountOwner = "" Then
                sAccountOwner = " "
                lCount = lCount + 1
            End If
            If lCount < 4 Then
                sBankID = RecordID.glGetNextRecordID(oClientInfo, "tdBankData")
                sInsertColumnList = "BankDataID,CustomerID,Bank,BankNumber,BankAccountNumber,BankAccountOwner,BankCollection"
                ' BankCollection is set to -1 for every row written here.
                sInsertColumnValues = DataTypeFunctions.gsCStr(sBankID) & "," & DataTypeFunctions.gsCStr(lCustomerID) & "," & DataTools.gsStr2Sql(sBank) & "," & DataTools.gsStr2Sql(sBankNumber) & "," & DataTools.gsStr2Sql(sAccountNumber) & "," & DataTools.gsStr2Sql(sAccountOwner) & ",-1"
                sSQL = "INSERT INTO tdBankData (" & sInsertColumnList & ") VALUES (" & sInsertColumnValues & ")"
                ' Insert errors are swallowed, so the method returns True whether the row was
                ' written or not.
                Try
                    DataMethods2.glDBExecute(oClientInfo, sSQL)
                Catch ex As Exception

                End Try
            End If

        End If
        Return True
    End Function
    ''' <summary>
    ''' Adds a link row unless one already matches the external address, lead and partner; a
    ''' matching row is left as it is. Insert errors are swallowed, and the method returns True once
    ''' it finishes.
    ''' </summary>
    Private Function mbCheckLeadBusinessLink(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lInternalAddressID As Integer, ByVal lExternalAddressID As Integer, ByVal lInternalLeadID As Integer, ByVal lExternalLeadID As Integer, ByVal lInternalPartnerID As Integer, ByVal sExternalPartnerID As String) As Boolean
        Dim lIDCheck As Integer = DataMethods.glGetDBValue(oClientInfo, "InternalAddressID", "tdLeadBusinessLinks", "ExternalAddressID=" & DataTools.gsStr2Sql(lExternalAddressID.ToString) & " AND ExternalLeadID=" & DataTools.gsStr2Sql(lExternalLeadID.ToString) & " AND ExternalPartnerID=" & DataTools.gsStr2Sql(sExternalPartnerID), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        If lIDCheck = 0 Then
            Dim sSQL As String
            sSQL = "INSERT INTO tdLeadBusinessLinks(InternalAddressID,ExternalAddressID,InternalLeadID,ExternalLeadID,InternalPartnerID,ExternalPartnerID) VALUES(" & DataTools.gsStr2Sql(lInternalAddressID.ToString) & "," & DataTools.gsStr2Sql(lExternalAddressID.ToString) & "," & DataTools.gsStr2Sql(lInternalLeadID.ToString) & "," & DataTools.gsStr2Sql(lExternalLeadID.ToString) & "," & DataTools.gsStr2Sql(lInternalPartnerID.ToString) & "," & DataTools.gsStr2Sql(sExternalPartnerID) & ")"
            Try
                DataMethods2.glDBExecute(oClientInfo, sSQL)
            Catch ex As Exception

            End Try
        End If
        Return True
    End Function
End Class
