Imports dorrador.Sys.Data
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.BusinessTasks.Base.General


''' <summary>
''' Holds a checkout's payment choice and its card or bank details. Values are read either from the
''' posted form or from an XML string kept in client values. They are validated against the
''' collection type of the chosen payment condition and written back as XML. gReadCustomer and
''' gSavePayment share the layout made by moGetNewXML: one root element named by
''' wfClientValuePaymentRoot, with one child per field. When stored data is lacking, the customer's
''' own condition, or one inherited through the customer group tree, seeds sPaymentType.
''' </summary>
Public Class ASPWebShopPaymentInfo

    '******************************************************************************
    '* Members
    '******************************************************************************
    Public sPaymentType As String
    ''' <summary>
    ''' sPaymentType holds a payment condition ID as text. The card and bank fields matter only for
    ''' the collection type of that condition, and gbValidateInput checks only the ones that type
    ''' needs.
    ''' </summary>
    Public sCreditCardTyp As String
    Public sCreditCardNumber As String
    Public sCreditCardValidToMonth As String
    Public sCreditCardValidToYear As String
    Public sCreditCardOwner As String
    Public sCreditCardCheckNumber As String
    Public sBank As String
    Public sBankNumber As String
    Public sBankAccountNumber As String
    Public sBankAccountOwner As String
    ''' <summary>
    ''' Receives the translated message from the first failed check in gbValidateInput; a successful
    ''' call leaves it as it was.
    ''' </summary>
    Public sMsg As String



    '******************************************************************************
    '* Name:    lAddIn
    '* Date:    28.01.2002
    '* Purpose: Returns the payment system of the payment condition
    '******************************************************************************
    Default Public ReadOnly Property lAddIn(ByVal oItem As ASPWebShopItem) As Integer
        Get
            ' An empty payment type returns 0 without a query. Otherwise the condition ID is
            ' parsed with glCInt, and the PaymentSystem value of its collection type is returned
            ' through the join.
            If sPaymentType <> "" Then
                Return glGetDBValue(oItem.oClientInfo, "PaymentSystem", "tdPaymentConditions inner join tdCollectionTypes on CollectionTypeID=CollectionType ", "ConditionID=" & gsCStr(glCInt(sPaymentType)))
            Else
                Return 0
            End If
        End Get
    End Property


    '******************************************************************************
    '* Name:    gbCreditCard
    '* Date:    24.01.2002
    '* Purpose: Returns true if payment by CreditCard
    '******************************************************************************
    Public ReadOnly Property bCreditCard(ByVal oItem As ASPWebShopItem) As Boolean
        Get
            Dim sSQL As String
            Dim orstTmp As Recordset
            ' Joins the condition to its collection type and reads IsCreditCard. Only the value
            ' "-1" counts as true.
            sSQL = "Select ct.IsCreditCard FROM tdPaymentConditions as pc, tdCollectionTypes as ct WHERE pc.ConditionID = " & gsCStr(glCInt(sPaymentType)) & " AND pc.CollectionType = ct.CollectionTypeID"
            orstTmp = grsGetDBRecordsetDirect(oItem.oClientInfo, sSQL)
            Return orstTmp.fields("IsCreditCard").Value = "-1"
        End Get
    End Property

    '******************************************************************************
    '* Name:    gbHasBankAccount
    '* Date:    24.01.2002
    '* Purpose: Returns true if payment has Bank Account
    '******************************************************************************
    Public ReadOnly Property bHasBankAccount(ByVal oItem As ASPWebShopItem) As Boolean
        Get
            ' A query runs only when a payment type is set. As with the credit card flag, a stored
            ' -1 means true.
            If sPaymentType <> "" Then
                Dim sSQL As String
                Dim orstTmp As Recordset
                sSQL = "Select ct.HasBankAccount FROM tdPaymentConditions as pc, tdCollectionTypes as ct " & _
                       "WHERE pc.ConditionID = " & gsCStr(glCInt(sPaymentType)) & " AND pc.CollectionType = ct.CollectionTypeID"
                orstTmp = grsGetDBRecordsetDirect(oItem.oClientInfo, sSQL)
                Return orstTmp.fields("HasBankAccount").Value = "-1"
            End If
        End Get
    End Property

    '******************************************************************************
    '* Name:    gbIsPaymentSystem
    '* Date:    09.12.2002
    '* Purpose: Returns true if payment by a payment system
    '******************************************************************************
    Public ReadOnly Property bIsPaymentSystem(ByVal oItem As ASPWebShopItem) As Boolean
        Get
            If sPaymentType <> "" Then
                Dim sSQL As String
                Dim orstTmp As Recordset
                sSQL = "Select ct.PaymentSystem FROM tdPaymentConditions as pc, tdCollectionTypes as ct WHERE pc.ConditionID = " & gsCStr(glCInt(sPaymentType)) & " AND pc.CollectionType = ct.CollectionTypeID"
                orstTmp = grsGetDBRecordsetDirect(oItem.oClientInfo, sSQL)
                ' Any non-empty PaymentSystem value counts as an external payment system.
                Return orstTmp.fields("PaymentSystem").sValue <> ""
            End If
        End Get
    End Property

    '******************************************************************************
    '* Name:    gReadCustomer
    '* Date:    26.12.2001
    '* Purpose: Reads payment values from Client values
    '******************************************************************************
    Sub gReadCustomer(ByVal oItem As ASPWebShopItem)
        ' When no payment XML is stored, moLoadXML returns a document with just the empty root. In
        ' that case the root is found and every field reads as an empty string. The customer
        ' default in the Else branch applies only when stored XML lacks that root.
        Dim oXMLDocument As XmlDocument = moLoadXML(oItem)
        Dim oRootNode As XmlNode

        oRootNode = oXMLDocument.selectSingleNode("//" & oItem.wfClientValuePaymentRoot)
        If Not (oRootNode Is Nothing) Then
            ' Each field comes from a child element named by the item's client-value tag; a
            ' missing child yields an empty string.
            sPaymentType = msGetText(oRootNode, oItem.wfClientValuePaymentType)
            sCreditCardNumber = msGetText(oRootNode, oItem.wfClientValuePaymentCreditCardNumber)
            sCreditCardCheckNumber = msGetText(oRootNode, oItem.wfClientValuePaymentCreditCardCheckNumber)
            sCreditCardValidToMonth = msGetText(oRootNode, oItem.wfClientValuePaymentCreditCardValidToMonth)
            sCreditCardValidToYear = msGetText(oRootNode, oItem.wfClientValuePaymentCreditCardValidToYear)
            sCreditCardOwner = msGetText(oRootNode, oItem.wfClientValuePaymentCreditCardOwner)
            sCreditCardTyp = msGetText(oRootNode, oItem.wfClientValuePaymentCreditCardTyp)
            sBank = msGetText(oRootNode, oItem.wfClientValuePaymentBank)
            sBankNumber = msGetText(oRootNode, oItem.wfClientValuePaymentBankNumber)
            sBankAccountNumber = msGetText(oRootNode, oItem.wfClientValuePaymentBankAccountNumber)
            sBankAccountOwner = msGetText(oRootNode, oItem.wfClientValuePaymentBankAccountOwner)

        Else
            gSetCustomerPayment(oItem)
        End If
    End Sub

    '******************************************************************************
    '* Name:    gsetCustomerPayment
    '* Date:    26.03.2002
    '* Purpose: Init form with customer default value
    '******************************************************************************
    Function gSetCustomerPayment(ByVal oItem As ASPWebShopItem)
        Dim orst As Recordset
        ' Unlike gsGetCondition, no default value is passed when reading the customer ID here.
        oItem.lCustomerID = glGetClientValue(oItem.oClientInfo, oItem.wfClientValueCustomerID)
        orst = grsGetDBRecordset( _
                    oItem.oClientInfo, _
                    "CustomerGroup,PaymentConditions", _
                    "tdCustomers", _
                    "CustomerID=" & glCInt(oItem.lCustomerID))
        ' The customer's own PaymentConditions value wins. Only when it is empty is the customer
        ' group hierarchy searched through mlGetPaymentCondition.
        If Not orst.EOF Then
            sPaymentType = orst.fields("PaymentConditions").sValue
            If sPaymentType = "" Then
                sPaymentType = gsCstr(mlGetPaymentCondition(oItem.oClientInfo, gsCStr(orst.fields("CustomerGroup").Value)))
            End If
        End If
        ' Returns the chosen ID string as well as storing it in sPaymentType. If the customer row
        ' is missing, sPaymentType keeps whatever it held before.
        gSetCustomerPayment = sPaymentType
    End Function


    '******************************************************************************
    '* Name:    gbValidateInput
    '* Date:    26.12.2001
    '* Purpose: validates the user input
    '******************************************************************************
    Public Function gbValidateInput(ByVal oItem As ASPWebShopItem) As Boolean
        ' Index 0 is a template whose $1 is replaced by a field label from indexes 1 to 8. Indexes
        ' 9 to 13 are standalone messages. The whole array is translated in place into the user's
        ' language before any check runs.
        Dim asMsg() As String = {
                    "Das Feld '$1' muss ausgefüllt werden.",
                    "Kartentyp",
                    "Kartennummer",
                    "Gültig Bis (Monat)",
                    "Gültig Bis (Jahr)",
                    "Bank",
                    "Bankleitzahl",
                    "Kontonummer",
                    "Zahlungsart",
                    "Die Kreditkarte ist nicht mehr gültig.",
                    "Gültig Bis enthält keine gültige Angabe",
                   "Es wurde keine gültige Zahlungskondition gewählt.",
                   "Ihre Kreditkartennummer ist ungültig.",
                   "Es wurde keine Prüfziffer angegeben."}
        Dim oParam As ASPWebShopFormParam
        Dim lPaymentType As Integer
        Dim orstTmp As Recordset
        Dim sSQL As String
        Dim eCreditCardType As wfEnumCreditCardTypes

        gbTranslateUserLanguageArray(oItem.oClientInfo, asMsg, oItem.sLanguage)

        ' With Resume Next active, a missing form parameter leaves oParam as Nothing. Reading its
        ' sValue then fails, the assignment is skipped, and that field keeps its previous value
        ' instead of stopping the method.
        On Error Resume Next
        oParam = oItem.colFormParameter("optPayment")
        ' Without an optPayment choice in the post, values are taken from the stored client data
        ' instead of the form.
        If oParam Is Nothing Then
            ' Sichern eingegebener Daten nicht erlaubt 
            Call gReadCustomer(oItem)
        Else
            ' The chosen condition ID is the suffix of every field name, so each payment option on
            ' the page has its own inputs. For example, option 4 reads txtCardNumber4 and
            ' txtBank4.
            lPaymentType = CInt(oParam.sValue)
            oParam = Nothing

            On Error Resume Next
            oParam = oItem.colFormParameter("cboCreditCard" & lPaymentType)
            sCreditCardTyp = oParam.sValue

            oParam = Nothing
            oParam = oItem.colFormParameter("txtCardNumber" & lPaymentType)
            sCreditCardNumber = oParam.sValue

            oParam = Nothing
            oParam = oItem.colFormParameter("txtCardCheckNumber" & lPaymentType)
            sCreditCardCheckNumber = oParam.sValue

            oParam = Nothing
            oParam = oItem.colFormParameter("txtValidToMonth" & lPaymentType)
            sCreditCardValidToMonth = oParam.sValue

            oParam = Nothing
            oParam = oItem.colFormParameter("txtValidToYear" & lPaymentType)
            sCreditCardValidToYear = oParam.sValue

            oParam = Nothing
            oParam = oItem.colFormParameter("txtCardOwner" & lPaymentType)
            sCreditCardOwner = oParam.sValue

            oParam = Nothing
            oParam = oItem.colFormParameter("txtBank" & lPaymentType)
            sBank = oParam.sValue

            oParam = Nothing
            oParam = oItem.colFormParameter("txtBankNumber" & lPaymentType)
            sBankNumber = oParam.sValue

            oParam = Nothing
            oParam = oItem.colFormParameter("txtAccountNumber" & lPaymentType)
            sBankAccountNumber = oParam.sValue

            oParam = Nothing
            oParam = oItem.colFormParameter("txtAccountOwner" & lPaymentType)
            sBankAccountOwner = oParam.sValue

            oParam = Nothing
            oParam = oItem.colFormParameter("optPayment")
            ' sPaymentType is set from optPayment only after all the fields named by its suffix
            ' have been read.
            sPaymentType = oParam.sValue
            oParam = Nothing
        End If

        gbValidateInput = True
        ' Error trapping is switched off here, so database and conversion errors in the checks
        ' below reach the caller.
        On Error GoTo 0

        ' The condition ID is compared as a quoted string with single quotes doubled.
        sSQL = "Select pc.ConditionDesc, ct.IsCreditCard, ct.HasBankAccount, ct.PaymentSystem FROM tdPaymentConditions as pc, tdCollectionTypes as ct WHERE pc.ConditionID = '" & Replace(sPaymentType, "'", "''") & "' AND pc.CollectionType = ct.CollectionTypeID"
        orstTmp = grsGetDBRecordsetDirect(oItem.oClientInfo, sSQL)

        ' No matching row means the chosen ID is not a known condition with a collection type,
        ' which is reported with message 11.
        If orstTmp.EOF Then
            gbValidateInput = False
            sMsg = asMsg(11)
            Exit Function
        End If

        ' External Payment system
        If orstTmp.fields("PaymentSystem").sValue <> "" Then
            ' Conditions handled by an external payment system skip all card and bank checks.
            Return True
        End If


        ' Creditcard
        If orstTmp.fields("IsCreditCard").lValue = -1 Then
            ' Card checks run in a fixed order and stop at the first failure, so sMsg names only
            ' one problem. The order is card type, number validity, number presence, month, year,
            ' check number, month and year format, then expiry.
            If sCreditCardTyp = "" Then
                gbValidateInput = False
                sMsg = Replace(asMsg(0), "$1", asMsg(1))
                Exit Function
            End If
            ' CreditCardtype
            eCreditCardType = glGetDBValue(oItem.oClientInfo, "CheckType", "tdCreditCards", "CreditCardID='" & Replace(sCreditCardTyp, "'", "''") & "'")

            ' Check card number
            If Not gbCheckCreditCardNumber(oItem.oClientInfo, sCreditCardNumber, eCreditCardType) And _
                eCreditCardType <> wfEnumCreditCardTypes.none Then
                ' The number check is skipped for card types whose CheckType is none. The
                ' CheckType comes from tdCreditCards for the selected card type.
                gbValidateInput = False
                sMsg = asMsg(12)
                Exit Function
            End If

            If sCreditCardNumber = "" Then
                gbValidateInput = False
                sMsg = Replace(asMsg(0), "$1", asMsg(2))
                Exit Function
            End If


            If sCreditCardValidToMonth = "" Then
                gbValidateInput = False
                sMsg = Replace(asMsg(0), "$1", asMsg(3))
                Exit Function
            End If

            If sCreditCardValidToYear = "" Then
                gbValidateInput = False
                sMsg = Replace(asMsg(0), "$1", asMsg(4))
                Exit Function
            End If

            ' Check Credit Card Number only if necessary
            ' if no check number is mandatory (AOL has no check numbers...)
            ' and if check number is empty, we do not check for a valid 
            ' check number
            If sCreditCardCheckNumber = "" Then
                ' A missing check number is accepted only when the shop property
                ' CreditCardCheckNumberOptional returns "-1".
                If oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.CreditCardCheckNumberOptional, 0, False) <> "-1" Then
                    gbValidateInput = False
                    sMsg = asMsg(13)
                    Exit Function
                End If
            End If


            If Not IsNumeric(sCreditCardValidToMonth) Then
                gbValidateInput = False
                sMsg = asMsg(10)
                Exit Function

            Else
                ' The month must be numeric and from 1 to 12 inclusive; "0" or "13" gives message
                ' 10.
                If CDbl(sCreditCardValidToMonth) > 0 And _
                   CDbl(sCreditCardValidToMonth) < 13 Then
                Else
                    gbValidateInput = False
                    sMsg = asMsg(10)
                    Exit Function
                End If
            End If
            ' The year must be numeric, non-negative and below Date.MaxValue.Year. This keeps the
            ' DateSerial call below within the date range.
            If Not IsNumeric(sCreditCardValidToYear) OrElse CDbl(sCreditCardValidToYear) < 0 OrElse CDbl(sCreditCardValidToYear) >= Date.MaxValue.Year Then
                gbValidateInput = False
                sMsg = asMsg(10)
                Exit Function
            End If

            ' Check if card is expired
            If DateAdd("m", 1, DateSerial(CInt(sCreditCardValidToYear), CInt(sCreditCardValidToMonth), CInt("1"))) < Date.Today Then
                ' The card stays valid through its whole expiry month. Month 3 of year Y becomes
                ' the first day of month 4 of Y, which must not be earlier than today. So the card
                ' is rejected only from the second day of the following month.
                gbValidateInput = False
                sMsg = asMsg(9)
                Exit Function
            End If
        Else
            ' Bank Account
            If orstTmp.fields("HasBankAccount").Value = -1 Then
                ' For bank-account types, only bank, bank number and account number must be
                ' non-empty. The account owner is not required and the formats are not checked.
                If sBank = "" Then
                    gbValidateInput = False
                    sMsg = Replace(asMsg(0), "$1", asMsg(5))
                    Exit Function
                End If

                If sBankNumber = "" Then
                    gbValidateInput = False
                    sMsg = Replace(asMsg(0), "$1", asMsg(6))
                    Exit Function
                End If

                If sBankAccountNumber = "" Then
                    gbValidateInput = False
                    sMsg = Replace(asMsg(0), "$1", asMsg(7))
                    Exit Function
                End If
            End If
        End If

        ' Reached only when every check required by the condition's type has passed.
        gbValidateInput = True

    End Function

    '******************************************************************************
    '* Name:    gSavePayment
    '* Date:    26.12.2001
    '* Purpose: Stores the payment values in the Client values
    '******************************************************************************
    Public Sub gSavePayment(ByVal oItem As ASPWebShopItem)
        ' A fresh document is built on each call, so the stored XML is fully replaced rather than
        ' merged. Child order follows the calls below.
        Dim oXMLDocument As XmlDocument = moGetNewXML(oItem)

        Call mAddNode(oItem, oXMLDocument, oItem.wfClientValuePaymentType, sPaymentType)
        Call mAddNode(oItem, oXMLDocument, oItem.wfClientValuePaymentCreditCardTyp, sCreditCardTyp)
        Call mAddNode(oItem, oXMLDocument, oItem.wfClientValuePaymentCreditCardValidToMonth, sCreditCardValidToMonth)
        Call mAddNode(oItem, oXMLDocument, oItem.wfClientValuePaymentCreditCardValidToYear, sCreditCardValidToYear)
        Call mAddNode(oItem, oXMLDocument, oItem.wfClientValuePaymentCreditCardOwner, sCreditCardOwner)
        Call mAddNode(oItem, oXMLDocument, oItem.wfClientValuePaymentCreditCardNumber, sCreditCardNumber)
        Call mAddNode(oItem, oXMLDocument, oItem.wfClientValuePaymentCreditCardCheckNumber, sCreditCardCheckNumber)
        Call mAddNode(oItem, oXMLDocument, oItem.wfClientValuePaymentBank, sBank)
        Call mAddNode(oItem, oXMLDocument, oItem.wfClientValuePaymentBankNumber, sBankNumber)
        Call mAddNode(oItem, oXMLDocument, oItem.wfClientValuePaymentBankAccountNumber, sBankAccountNumber)
        Call mAddNode(oItem, oXMLDocument, oItem.wfClientValuePaymentBankAccountOwner, sBankAccountOwner)
        ' Written once, after all nodes are added, under the key that moLoadXML reads.
        Call mSaveDOM(oItem, oXMLDocument)

    End Sub

    '******************************************************************************
    '* Name:    mlGetPayment
    '* Date:    26.01.2002
    '* Purpose: Get Payment
    '******************************************************************************
    Private Function mlGetPaymentCondition(ByVal oClientInfo As ClientInfo, ByVal sCustomerGroup As String) As Integer
        ' Walks up the customer group tree until a group with a non-zero PaymentConditions is
        ' found. It returns 0 when the name is empty or no ancestor has a condition.
        Dim sTree As String
        While sCustomerGroup <> ""
            mlGetPaymentCondition = glGetDBValue(oClientInfo, "PaymentConditions", "tdCustomerGroups", "CustomerGroupName='" & Replace(sCustomerGroup, "'", "''") & "'")
            If mlGetPaymentCondition <> 0 Then
                Exit While
            Else
                sTree = gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName='" & Replace(sCustomerGroup, "'", "''") & "'", "")
                ' The tree path is handled as 5-character segments. A path shorter than 10
                ' characters has no parent. Otherwise, dropping the last 5 characters gives the
                ' parent's path, so a 15-character path leads to its 10-character parent.
                If Len(sTree) < 10 Then
                    Exit While
                Else
                    sTree = Left(sTree, Len(sTree) - 5)
                    ' If no group has the parent path, the name becomes empty and the loop ends
                    ' with the last lookup's result of 0.
                    sCustomerGroup = gsGetDBValue(oClientInfo, "CustomerGroupName", "tdCustomerGroups", "CustomerGroupTree='" & Replace(sTree, "'", "''") & "'", "")
                End If

            End If
        End While
    End Function


    '******************************************************************************
    '* Name:    msGetTex
    '* Date:    26.12.2001
    '* Purpose: Get text from node
    '******************************************************************************
    Private Function msGetText(ByVal oNode As XmlNode, ByVal sTag As String) As String
        Dim oNewNode As XmlNode
        Dim sValue As String = ""

        ' sTag is an XPath relative to the given node, so a plain tag name selects a direct child.
        oNewNode = oNode.selectSingleNode(sTag)
        If Not (oNewNode Is Nothing) Then
            sValue = oNewNode.text
        End If
        oNewNode = Nothing

        ' Ouput value
        msGetText = sValue
    End Function


    '******************************************************************************
    '* Name:    moGetNewXML
    '* Date:    26.12.2001
    '* Purpose: Creates a standart xml document for shop items
    '******************************************************************************
    Private Function moGetNewXML(ByVal oItem As ASPWebShopItem) As XmlDocument
        Dim oXMLDocument As New XmlDocument
        ' The root name comes from the item. It is the same name that gReadCustomer and mAddNode
        ' look up.
        oXMLDocument.loadXML("<" & oItem.wfClientValuePaymentRoot & "></" & oItem.wfClientValuePaymentRoot & ">")

        ' Add Root element
        moGetNewXML = oXMLDocument
        oXMLDocument = Nothing
    End Function

    '******************************************************************************
    '* Name:    moLoadXML
    '* Date:    26.12.2001
    '* Purpose: Loads XML from Client values
    '******************************************************************************
    Private Function moLoadXML(ByVal oItem As ASPWebShopItem) As XmlDocument
        Dim oXMLDocument As New XmlDocument
        Dim sTmp As String

        ' All payment values are kept as one XML string in a single client value. An empty value
        ' yields a new document with just the root.
        sTmp = gvntGetClientValue(oItem.oClientInfo, oItem.wfClientValuePayment, "")

        If sTmp <> "" Then
            oXMLDocument.loadXML(sTmp)
            moLoadXML = oXMLDocument
            oXMLDocument = Nothing
        Else
            moLoadXML = moGetNewXML(oItem)
        End If

    End Function

    '******************************************************************************
    '* Name:    mSaveDOM
    '* Date:    26.12.2001
    '* Purpose: Stores the XML in the client values
    '******************************************************************************
    Private Sub mSaveDOM(ByVal oItem As ASPWebShopItem, ByVal oXML As XmlDocument)
        ' Stores the serialized document as a string, replacing any earlier payment XML.
        gbSetClientValue(oItem.oClientInfo, oItem.wfClientValuePayment, oXML.xml)
    End Sub

    '******************************************************************************
    '* Name:    mAddNode
    '* Date:    26.12.2001
    '* Purpose: Adds a value node to the root element of the XML
    '******************************************************************************
    Private Sub mAddNode(ByVal oItem As ASPWebShopItem, ByVal oXML As XmlDocument, ByVal sTag As String, ByVal sValue As String)
        Dim oRootNode As XmlNode
        Dim oNewNode As XmlNode

        ' Finds the root on each call and appends a new child. Values are set as element text, so
        ' the XML library escapes special characters.
        oRootNode = oXML.selectSingleNode("//" & oItem.wfClientValuePaymentRoot)
        oNewNode = oXML.createElement(sTag)
        oNewNode.text = sValue
        oRootNode.appendChild(oNewNode)
    End Sub

End Class
