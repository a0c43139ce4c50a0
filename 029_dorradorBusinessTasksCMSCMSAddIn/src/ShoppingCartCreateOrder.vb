Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Main.SysEvents
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Main.Tax
Imports dorrador.Sys.Main.BaseNumberFormat
Imports dorrador.Sys.Permissions.Editions
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.DynamicObjectTools
Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.FrontendApp.CMS.ASPCMS.ASPCMSFunctions
Imports dorrador.BusinessTasks.Sales.Orders
Imports dorrador.BusinessTasks.Sales.Orders.SalesOrderMethods
Imports dorrador.BusinessTasks.Base.General.CustomerServicesT

''' <summary>
''' CMS add-in that turns the visitor's shopping cart into a saved sales order when the cart's order
''' form is submitted. gbRunAction is the entry point the CMS calls, and mbCreateOrder and its
''' helper functions do the order work.
''' </summary>
Public Class ShoppingCartCreateOrder
  Implements wfICMSAddin.ICMSAddin
  ''' <summary>
  ''' Suffix used to build the form parameter key "FormSiteTypeClass20". That parameter carries the
  ''' layout ID from which the site type, and therefore the configuration row, is resolved.
  ''' </summary>
  Const wfMySiteTypeClassID As Int16 = 20

  ''' <summary>
  ''' The CMS calls this before the page with bAfter False and after it with bAfter True. Both
  ''' branches return True, so order-creation failures never stop the page. They are only written to
  ''' the system event log.
  ''' </summary>
  Public Function gbRunAction(oCMSInfo As Object, bAfter As Boolean) As Boolean Implements wfICMSAddin.ICMSAddin.gbRunAction
    Dim oInfo As ASPCMSInfo
    Dim lSiteTypeClassID As Integer, lSiteTypeID As Integer
    Dim bActionPerformed As Boolean
    Dim sErrMessage As String = ""
    Dim oParam As ASPCMSParameter


    oInfo = CType(oCMSInfo, ASPCMSInfo)
    Select Case bAfter
      Case True
        ' The after-phase clears the duplicate-customer message that mlGetCustomerID may store
        ' during the before-phase. Without this, the message would still be shown on the next
        ' request.
        oInfo.oCMSInfos.Prop("ShoppingCartCreateOrder_ErrorText") = ""
        Return True
      Case Else
        Try
          ' A missing parameter makes Item throw, and a non-numeric value makes CInt throw. Both
          ' cases fall back to layout ID 0.
          oParam = CType(oInfo.colFormParameter.Item("FormSiteTypeClass" & wfMySiteTypeClassID), ASPCMSParameter)
          lSiteTypeClassID = CInt(oParam.sFirstValue)
        Catch ex As Exception
          lSiteTypeClassID = 0
        End Try

        oParam = Nothing

        ' The layout ID from the form is mapped to its SiteTypeID. All configuration and event
        ' lookups below are keyed on that site type.
        lSiteTypeID = glGetDBValue(oInfo.oClientInfo, "SiteTypeID", "tdCMSLayouts", "LayoutID=" & lSiteTypeClassID)
        oInfo.lCurrentSiteTypeID = lSiteTypeID

        Try
          ' Only the presence of the submit key matters here, because its value is never read.
          ' Item throws when the key is absent, and that is how the missing button is detected.
          oParam = CType(oInfo.colFormParameter.Item("cmdShoppingCartCreateOrder"), ASPCMSParameter)
          bActionPerformed = True
        Catch ex As Exception
          bActionPerformed = False
        End Try

        oParam = Nothing

        If bActionPerformed = True Then
          ' mbCreateOrder also returns True on several deliberate stops: a missing configuration,
          ' a duplicate customer and a cancelled order. So only real failures reach this log line,
          ' together with whatever sErrMessage holds.
          If Not mbCreateOrder(oInfo, sErrMessage, lSiteTypeID) Then
            oInfo.oClientInfo.LogSysEvent("Fehler bei Belegerzeugung:" & sErrMessage)
          End If
        End If

        Return True
    End Select

  End Function


  ''' <summary>
  ''' Builds and saves one sales order from the cart inside a database transaction. The steps run in
  ''' this order: read the site type configuration, raise the before-event, resolve the customer or
  ''' prospect, set addresses, taxation and payment, copy the cart positions, apply form and cart
  ''' fields, recalculate, raise the save event, save, and commit. After that it records the order
  ''' ID, sends mail, deletes the cart and optionally redirects. sErrMessage is filled for the
  ''' caller. Paths that leave through Exit Function without setting the result return False.
  ''' </summary>
  Private Function mbCreateOrder(oInfo As ASPCMSInfo,
                                 ByRef sErrMessage As String,
                                 lSiteTypeID As Integer) As Boolean
    Dim oConfigRecord As Recordset
    Dim oOrder As SalesOrder
    Dim lOrderTypeID As Integer, lOrderStatusID As Integer, lAddressStatusID As Integer
    Dim bInsertContact As Boolean
    Dim lCheckAddressMode As Integer, sCheckAddressErrText As String
    Dim lCustomerID As Integer, lContactId As Integer
    Dim oShoppingCart As dorrador.BusinessTasks.CMS.CMSShoppingCart.ShoppingCart, oShoppingCartPosition As dorrador.BusinessTasks.CMS.CMSShoppingCart.ShoppingCartPos
    Dim oOrderPosition As SalesOrderPos
    Dim lProductID As Integer
    Dim lVariantID As Integer
    Dim oMemberProperty As dorrador.Sys.Tools.DynamicObjectProperty
    Dim curQuantity As Decimal
    Dim sShipmentCondition As String = ""
    Dim bDoNotSavePos As Boolean
    Dim lCartStatusId As Integer
    Dim lOrderId As Integer
    Dim sOrderedBy As String
    Dim sISXmlCartFields As String
    Dim sCreateDeliveryAddress As Boolean
    Dim lOrderTypeStatusID As Integer = 0
    Dim bSaveNotFinal As Boolean = False
    Dim lSAddressStatusID As Integer
    Dim lSAddressIDStatusID As Integer = 0
    Dim lPAddressStatusID As Integer
    Dim lPAddressIDStatusID As Integer = 0
    Dim lPaymentStatusID As Integer
    Dim lProspectStatusID As Integer = 0
    Dim lProspectID As Integer
    Dim sSACountry As String = String.Empty

    Dim sSmtp As String
    Dim sSubjectText As String
    Dim lMailSiteID As Integer
    Dim lMailSiteGroupID As Integer
    Dim bInsertContactByCMS As Boolean
    Dim lTargetCMSSiteID As Integer
    Dim lTargetCMSSiteGroupID As Integer
    Dim sContactDesc As String
    Dim sContactType As String
    Dim sContactTopic As String
    Dim sContactResult As String
    Dim lMasterCMSSiteID As Integer
    Dim lMasterCMSGroupID As Integer
    Dim sOrderMailAdress As String

    Dim oAP As New dorrador.Sys.Tools.DynamicObject

    Dim bNoEmptyShoppingPos As Boolean

    sOrderedBy = String.Empty
    lOrderTypeStatusID = 0
    bNoEmptyShoppingPos = False
    lAddressStatusID = 0
    lSAddressIDStatusID = 0
    sISXmlCartFields = String.Empty

    ' One configuration row exists per site type. Every column read below comes from this row.
    oConfigRecord = grsGetDBRecordset(oInfo.oClientInfo,
                                     "*",
                                     "tdCMSSiteTypeShoppingCartCreateOrder",
                                     "SiteTypeID=" & lSiteTypeID)

    ' Returning True means the caller does not log sErrMessage, so a missing configuration passes
    ' silently.
    If oConfigRecord.EOF Then
      sErrMessage = "Fehler beim auslesen der Konfiguration"
      Return True
    End If

    ' oAP is the shared argument bag for all add-in events in this method. Handlers of the
    ' before-event can replace "Config", which is why it is read back right after the event.
    oAP.Prop("Config") = oConfigRecord
    oAP.Prop("CMSInfo") = oInfo

    ' If a handler vetoes, the function leaves before any transaction is opened and returns False.
    If Not gbRaiseBeforeEventObject(oInfo.oClientInfo, "CMSAddin", "ShoppingCartCreateOrder", lSiteTypeID, oAP, sErrMessage) Then
      oInfo.oClientInfo.oErrors.bAdd(0, sErrMessage, "", 1, 0)
      oInfo.oClientInfo.LogSysEvent("CMS Addin Fehler gbRaiseBeforeEventObject ShoppingCartCreateOrder:" & sErrMessage)
      Exit Function
    End If

    ' The record is re-read because an event handler may have swapped in a different recordset.
    oConfigRecord = CType(oAP.vntProp("Config"), Recordset)

    lOrderTypeID = oConfigRecord.Item("OrderTypeID").lValue
    lOrderStatusID = oConfigRecord.Item("OrderStatusID").lValue
    lAddressStatusID = oConfigRecord.Item("AddressStatusID").lValue
    lSAddressStatusID = oConfigRecord.Item("SAddressStatusID").lValue
    lPAddressStatusID = oConfigRecord.Item("PAddressStatusID").lValue
    lPaymentStatusID = oConfigRecord.Item("PaymentStatusID").lValue
    sSmtp = oConfigRecord.Item("ShopOwner").sValue
    sSubjectText = oConfigRecord.Item("SubjectText").sValue
    lMailSiteID = oConfigRecord.Item("MailSiteID").lValue
    lMailSiteGroupID = oConfigRecord.Item("MailSiteGroupID").lValue
    bInsertContact = oConfigRecord.Item("InsertContact").bValue
    lTargetCMSSiteID = oConfigRecord.Fields.Item("TargetSubmitSiteID").lValue
    lTargetCMSSiteGroupID = oConfigRecord.Fields.Item("TargetSubmitSiteGroupID").lValue
    sContactDesc = oConfigRecord.Item("ContactDesc").sValue
    sContactType = oConfigRecord.Item("ContactType").sValue
    sContactTopic = oConfigRecord.Item("ContactTopic").sValue
    sContactResult = oConfigRecord.Item("ContactResult").sValue
    ' This holds the negation of the SaveNotFinal column, and that value is what glSaveSalesOrder
    ' receives. Changing either the column meaning or this line flips how the order is saved.
    bSaveNotFinal = Not oConfigRecord.Fields.Item("SaveNotFinal").bValue
    ' The cart ID is held in a status value, not in the configuration itself. The same ID selects
    ' which cart positions are copied and which cart is deleted at the end.
    lCartStatusId = glStatusGetValue(oInfo, oConfigRecord.Item("CartStatusID").lValue)
    sOrderedBy = oConfigRecord.Item("UserInitials").sValue
    lCheckAddressMode = oConfigRecord.Item("CheckAddressMode").lValue()
    sCheckAddressErrText = oConfigRecord.Item("CheckAddressErrText").sValue()
    bNoEmptyShoppingPos = oConfigRecord.Item("NoEmptyShoppingPos").bValue()
    sCreateDeliveryAddress = oConfigRecord.Fields.Item("CreateDeliveryAddress").bValue
    sISXmlCartFields = oConfigRecord.Fields.Item("CartFields").sValue
    lOrderTypeStatusID = oConfigRecord.Fields.Item("OrderTypeStatusID").lValue
    lSAddressIDStatusID = oConfigRecord.Fields.Item("SAddressIDStatusID").lValue
    lPAddressIDStatusID = oConfigRecord.Fields.Item("PAddressIDStatusID").lValue
    lProspectStatusID = oConfigRecord.Fields.Item("ProspectStatusID").lValue

    ' The variable is reused later for the e-mail address lookups. Every configuration column must
    ' therefore be read before this Close.
    oConfigRecord.Close()

    ' When a status ID is configured, the order type comes from that status and overrides the
    ' OrderTypeID column. Example: OrderTypeStatusID 12 with an empty or zero status value ends
    ' with lOrderTypeID 7. If OrderTypeStatusID is 0, the column value is kept.
    If lOrderTypeStatusID > 0 Then
      lOrderTypeID = glStatusGetValue(oInfo, lOrderTypeStatusID)

      If lOrderTypeID = 0 Then
        lOrderTypeID = 7
      End If
    End If

    ' The duplicate-customer text is translated up front, so it is already in the page language
    ' when mlGetCustomerID stores it for display.
    sCheckAddressErrText = gsTranslateUserLanguage(oInfo.oClientInfo, sCheckAddressErrText, oInfo.sLanguage,
                                      gsTranslationCategory(oInfo, 4, lSiteTypeID))

    ' The whole order block runs only for an original submit call. Otherwise execution falls
    ' straight through to the optional redirect and returns True.
    If gbOrigCallSubmit(oInfo) Then
      ' Everything from here up to gbCommitTrans, including the after-save event handlers, runs in
      ' this one transaction. gbRollbackTrans discards the partial order when a step fails.
      oInfo.oClientInfo.oDataConn.gbBeginTrans(oInfo.oClientInfo)
      oOrder = New SalesOrder
      If Not oOrder.gbNew(oInfo.oClientInfo) Then
        sErrMessage = "Fehler bei Beleginitialisierung"
        mbCreateOrder = False
        oInfo.oClientInfo.oDataConn.gbRollbackTrans(oInfo.oClientInfo)
        Exit Function
      End If

      ' The order type has to be set before the customer, addresses and positions are applied to
      ' the order.
      If Not oOrder.gbInitOrderType(oInfo.oClientInfo, lOrderTypeID) Then
        sErrMessage = "Fehler beim Belegart setzen"
        mbCreateOrder = False
        oInfo.oClientInfo.oDataConn.gbRollbackTrans(oInfo.oClientInfo)
        Exit Function
      End If

      ' A configured prospect status lets the visitor order as a prospect. A nonzero prospect
      ' makes mlGetCustomerID return 0 unless a customer is already logged in.
      If lProspectStatusID <> 0 Then
        lProspectID = glStatusGetValue(oInfo, lProspectStatusID)
      End If

      ' Possible results are: the logged-in customer's ID, 0 for the prospect path or after an
      ' exception, -1 when the duplicate check found a match, or the ID of a newly created
      ' customer.
      lCustomerID = mlGetCustomerID(oInfo, lAddressStatusID, bInsertContact, lCheckAddressMode, sCheckAddressErrText, lProspectID)

      ' A duplicate is not treated as an error. The message for the page is already stored in
      ' oCMSInfos, so the method rolls back and returns True to skip the caller's log entry.
      If lCustomerID = -1 Then
        mbCreateOrder = True
        oInfo.oClientInfo.oDataConn.gbRollbackTrans(oInfo.oClientInfo)
        Exit Function
      End If

      ' Both IDs being zero means there is neither a customer nor a prospect to attach. This
      ' happens, for example, when mlGetCustomerID caught an exception.
      If lCustomerID = 0 And lProspectID = 0 Then
        sErrMessage = "unerwarteter Fehler beim Kundenanlage"
        mbCreateOrder = False
        oInfo.oClientInfo.oDataConn.gbRollbackTrans(oInfo.oClientInfo)
        Exit Function
      End If

      ' Both IDs can only be nonzero when a logged-in customer also has a prospect status value.
      ' In that case the customer is set first, with the extra True argument, and then the
      ' prospect.
      If lCustomerID <> 0 Then
        If lProspectID <> 0 Then
          If Not gbSetCustomer(oInfo.oClientInfo, oOrder, lCustomerID, True) Then
            sErrMessage = "Fehler beim Kunden setzen (vor Interessenten)"
            mbCreateOrder = False
            oInfo.oClientInfo.oDataConn.gbRollbackTrans(oInfo.oClientInfo)
            Exit Function
          End If
          If Not gbSetProspect(oInfo.oClientInfo, oOrder, lProspectID) Then
            sErrMessage = "Fehler beim Interessenten setzen"
            mbCreateOrder = False
            oInfo.oClientInfo.oDataConn.gbRollbackTrans(oInfo.oClientInfo)
            Exit Function
          End If
        Else
          If Not gbSetCustomer(oInfo.oClientInfo, oOrder, lCustomerID) Then
            sErrMessage = "Fehler beim Kunden setzen"
            mbCreateOrder = False
            oInfo.oClientInfo.oDataConn.gbRollbackTrans(oInfo.oClientInfo)
            Exit Function
          End If
        End If
      Else
        If Not gbSetProspect(oInfo.oClientInfo, oOrder, lProspectID) Then
          sErrMessage = "Fehler beim Interessenten setzen"
          mbCreateOrder = False
          oInfo.oClientInfo.oDataConn.gbRollbackTrans(oInfo.oClientInfo)
          Exit Function
        End If
      End If

      ' The contact ID comes from the session info. gbSetContact's result is ignored, so a failed
      ' contact assignment does not stop the order.
      lContactId = oInfo.oCMSInfos.lProp("Global_ContactID", 0)
      If lContactId <> 0 Then
        Call gbSetContact(oInfo.oClientInfo, oOrder, lContactId, False)
      End If

      ' mbSetDeliveryAddress returns the delivery country through sSACountry. That country drives
      ' the template-customer lookup and the taxation below, so the address must be set before
      ' them.
      Call mbSetDeliveryAddress(oInfo, oOrder, lCustomerID, lSAddressStatusID, sCreateDeliveryAddress, lSAddressIDStatusID, sSACountry)
      Call mbSetInvoiceAddress(oInfo, oOrder, lPAddressStatusID, lPAddressIDStatusID)
      Dim lDTCustomer As Integer = 0
      ' The general property is compared with -1, the numeric form of True. A country-specific
      ' DefaultCustomer is looked up first, then its country group's DefaultCustomer as the
      ' fallback. Without a delivery country, no template customer is used.
      If glGetDBValue(oInfo.oClientInfo, "PropertyValue", "tdCMSGeneralProperties", "PropertyName=" & gsStr2Sql("UseDeliveryTemplateCustomer") & " AND CMSID=" & gsStr2Sql(oInfo.sCMSID)) = -1 Then
        If sSACountry.Length > 0 Then
          lDTCustomer = glGetDBValue(oInfo.oClientInfo, "DefaultCustomer", "tdCountries", "CountryID=" & gsStr2Sql(sSACountry))

          If lDTCustomer = 0 Then
            lDTCustomer = glGetDBValue(oInfo.oClientInfo, "cg.DefaultCustomer", "tdCountries c LEFT JOIN tdCountryGroups cg ON c.CountryGroup=cg.CountryGroupName", "c.CountryID=" & gsStr2Sql(sSACountry))
          End If
        End If
      End If
      ' With a template customer, taxation and price type are taken from that customer. Otherwise
      ' taxation comes from the order's customer together with the delivery country.
      If lDTCustomer > 0 Then
        oOrder.oMember.Prop("Taxation") = glGetCustomerDeliveryTax(oInfo.oClientInfo, lDTCustomer, String.Empty)
        Call gbChangePriceType(oInfo.oClientInfo, oOrder, glGetDBValue(oInfo.oClientInfo, "PriceType", "tdCustomers", "CustomerID=" & gsCStr(lDTCustomer)))
      Else
        oOrder.oMember.Prop("Taxation") = glGetCustomerDeliveryTax(oInfo.oClientInfo, lCustomerID, sSACountry)
      End If

      ' Payment handling runs only for customers. Prospect orders keep the payment settings from
      ' the order type. Any non-empty return value counts as failure.
      If lCustomerID <> 0 Then
        sErrMessage = msSetPaymentType(oInfo, lCustomerID, lPaymentStatusID, oOrder)
        If sErrMessage <> "" Then
          mbCreateOrder = False
          oInfo.oClientInfo.oDataConn.gbRollbackTrans(oInfo.oClientInfo)
          Exit Function
        End If
      End If

      oShoppingCart = New dorrador.BusinessTasks.CMS.CMSShoppingCart.ShoppingCart
      oShoppingCart.gbLoad(oInfo.oClientInfo)

      ' The template customer stands in as the order's CustomerID while positions are built,
      ' priced, recalculated and renumbered. The real customer is put back just before the
      ' division is set.
      If lDTCustomer > 0 Then
        oOrder.oMember.Prop("CustomerID") = lDTCustomer
      End If

      For Each oShoppingCartPosition In oShoppingCart.Positions
        ' Only positions whose CartID equals the configured cart status value are taken. Positions
        ' without a ProductID are skipped.
        If oShoppingCartPosition.Members.lProp("CartID", 0) = lCartStatusId Then

          lProductID = oShoppingCartPosition.Members.lProp("ProductID", 0)

          If lProductID <> 0 Then
            lVariantID = oShoppingCartPosition.Members.lProp("VariantID", 0)
            curQuantity = oShoppingCartPosition.Members.cProp("Quantity", 0)

            oOrderPosition = New SalesOrderPos
            ' A failure here or while setting the product rolls back and returns False, with the
            ' message naming the product where it applies.
            If Not oOrderPosition.gbNew(oInfo.oClientInfo, 1) Then
              sErrMessage = "Fehler bei Positionsinitialisierung"
              oInfo.oClientInfo.oDataConn.gbRollbackTrans(oInfo.oClientInfo)
              Exit Function
            End If

            If Not dorrador.BusinessTasks.Sales.Orders.SalesOrderPosMethods.gbSetProduct(oInfo.oClientInfo, oOrder, oOrderPosition, lProductID, True) Then
              sErrMessage = "Fehler bei Setzen des Produktes: " & lProductID
              oInfo.oClientInfo.oDataConn.gbRollbackTrans(oInfo.oClientInfo)
              Exit Function
            End If
            oOrderPosition.oMember.Prop("Quantity") = curQuantity

            ' A single variant entry "VariantID$,$Quantity" is built from the cart position.
            ' Example: variant 15 and quantity 2 become "15$,$2". A VariantID of 0 adds no
            ' variant.
            If Not mbSetVariants(oInfo, oOrder, oOrderPosition, lVariantID & "$,$" & curQuantity) Then
              sErrMessage = "Fehler beim Hinzufügen der Varianteninformationen"
              Exit Function
            End If

            ' The price is refreshed after the variants are attached, so variant information is
            ' present when the price is recomputed.
            dorrador.BusinessTasks.Sales.Orders.SalesOrderPosMethods.gbRefreshProductPrice(oInfo.oClientInfo, oOrder, oOrderPosition)

            ' Every cart member is copied onto the position after the product and price are set.
            ' Any member with the same name, such as Quantity or Price, therefore overrides the
            ' values gbSetProduct and the price refresh produced.
            For Each oMemberProperty In oShoppingCartPosition.Members

              oOrderPosition.oMember.Prop(oMemberProperty.sName) = oMemberProperty.vntValue

            Next

            ' When several positions carry Hidden_ShipmentCondition -1, the last one processed
            ' sets the order's shipment condition.
            If oShoppingCartPosition.Members.lProp("Hidden_ShipmentCondition", 0) = -1 Then
              sShipmentCondition = oShoppingCartPosition.Members.sProp("ShipmentCondition", "")
            End If

            ' A position is dropped only when all three hold: NoEmptyShoppingPos is on, the
            ' position is a hidden shipment-condition line, and its Price is 0. Example: a
            ' shipping line with Price 0 is not added, but its ShipmentCondition still reaches the
            ' order.
            If bNoEmptyShoppingPos And (oShoppingCartPosition.Members.lProp("Hidden_ShipmentCondition", 0) = -1) And (oShoppingCartPosition.Members.lProp("Price", 0) = 0) Then
              bDoNotSavePos = True
            Else
              bDoNotSavePos = False
            End If

            If Not bDoNotSavePos Then
              If Not oOrder.Positions.bAdd(oOrderPosition) Then
                sErrMessage = "Fehler beim Hinzufügen der Position: " & lProductID
                oInfo.oClientInfo.oDataConn.gbRollbackTrans(oInfo.oClientInfo)
                Exit Function
              End If
            End If
            oOrderPosition = Nothing
          End If
        End If
      Next

      If sOrderedBy <> "" Then
        oOrder.oMember.Prop("UserName") = sOrderedBy
      End If

      If sShipmentCondition <> "" Then
        oOrder.oMember.Prop("ShipmentCondition") = sShipmentCondition
      End If

      Dim oParam As dorrador.FrontendApp.CMS.ASPCMS.ASPCMSParameter = Nothing
      Dim oParammObject As Object = Nothing
      ' Any form parameter named "SalesOrder_X" writes member X on the order, so
      ' "SalesOrder_Remark" sets "Remark". Because this runs after the positions are built, it
      ' overrides order fields set earlier.
      For Each oParammObject In oInfo.colFormParameter
        oParam = CType(oParammObject, dorrador.FrontendApp.CMS.ASPCMS.ASPCMSParameter)
        If (StringFunctions.Left(oParam.sKey, "SalesOrder_".Length) = "SalesOrder_") Then
          If StringFunctions.UCase(oParam.sKey) <> "SALESORDER_DELIVERYDATE" Then
            ' Mid is 1-based, so the member name starts at character 12, right after the
            ' 11-character prefix.
            oOrder.oMember.Prop(StringFunctions.Mid(oParam.sKey, "SalesOrder_".Length + 1)) = oParam.sFirstValue
          Else
            ' An empty or non-date delivery date is ignored. A valid one is written to the order
            ' and pushed to every position already added.
            If oParam.sFirstValue.Length > 0 And DataTypeFunctions.IsDate(oParam.sFirstValue) Then
              oOrder.oMember.Prop("DeliveryDate") = oParam.sFirstValue
              Dim oPos As dorrador.BusinessTasks.Sales.Orders.SalesOrderPos
              For Each oPos In oOrder.Positions
                dorrador.BusinessTasks.Sales.Orders.SalesOrderPosMethods.gbSetDeliveryDate(oInfo.oClientInfo, oOrder, oPos, DataTypeFunctions.gdtCDate(oParam.sFirstValue))
              Next
            End If
          End If
        End If
      Next

      ' Configured cart fields are applied after the form parameters, so they override them for
      ' the same field. A broken configuration rolls back the whole order.
      If Not mbSetCartFields(oInfo, sISXmlCartFields, oOrder) Then
        sErrMessage = "Fehler beim Setzen der konfigurierten Warenkorbfelder"
        oInfo.oClientInfo.oDataConn.gbRollbackTrans(oInfo.oClientInfo)
        Exit Function
      End If

      ' Recalculation and renumbering come after all positions and header fields are final, so
      ' totals and position numbers cover everything added above.
      If Not dorrador.BusinessTasks.Sales.Orders.SalesOrderMethods.gbRecalcOrder(oInfo.oClientInfo, oOrder) Then
        sErrMessage = "Fehler beim Recalc des Beleges"
        oInfo.oClientInfo.oDataConn.gbRollbackTrans(oInfo.oClientInfo)
        Exit Function
      End If

      If Not dorrador.BusinessTasks.Sales.Orders.SalesOrderMethods.gbRenumberPos(oInfo.oClientInfo, oOrder) Then
        sErrMessage = "Fehler beim Nummerieren der Positionen"
        oInfo.oClientInfo.oDataConn.gbRollbackTrans(oInfo.oClientInfo)
        Exit Function
      End If

      ' The real customer replaces the template customer once pricing and recalculation are done.
      If lDTCustomer > 0 Then
        oOrder.oMember.Prop("CustomerID") = lCustomerID
      End If

      Dim lDivisionNr As Integer = glStatusGetValue(oInfo, oInfo.lDivisionStatusID)
      If lDivisionNr <> 0 Then
        oOrder.oMember.Prop("DivisionNr") = lDivisionNr
      End If

      'nach Aktuallisierung von Eigenschaften und Zugewiesenen Feldern Addin: 2: "ShoppingCartSaveOrder" aufrufen (damit man z.B. auch noch zuweisungen von Feldern am Beleg aspx machen kann)
      oAP.Prop("SalesOrder") = oOrder
      ' At this point oAP holds Config, CMSInfo and SalesOrder. Handlers of ShoppingCartSaveOrder
      ' may change the order or set CancelOrder.
      oAP.Prop("CMSInfo") = oInfo
      If Not gbRaiseBeforeEventObject(oInfo.oClientInfo, "CMSAddin", "ShoppingCartSaveOrder", lSiteTypeID, oAP, sErrMessage) Then
        oInfo.oClientInfo.oErrors.bAdd(0, sErrMessage, "", 1, 0)
        oInfo.oClientInfo.LogSysEvent("CMS Addin Fehler gbRaiseBeforeEventObject ShoppingCartSaveOrder:" & sErrMessage)
        Exit Function
      End If

      ' A cancel requested by a handler discards the transaction but returns True, so the caller
      ' logs nothing.
      If oAP.bProp("CancelOrder") = True Then
        oInfo.oClientInfo.oDataConn.gbRollbackTrans(oInfo.oClientInfo)
        mbCreateOrder = True
        Exit Function
      End If

      ' glSaveSalesOrder returns the new order ID, or 0 on failure. On failure, the order's
      ' Message member explains the reason.
      lOrderId = dorrador.BusinessTasks.Sales.Orders.SalesOrderMethodsT.glSaveSalesOrder(oInfo.oClientInfo, oOrder, bSaveNotFinal)
      If lOrderId = 0 Then
        sErrMessage = oOrder.oMember.sProp("Message")
        sErrMessage = "Beleg konnte nicht gespeichert werden. Fehler:" & oOrder.oMember.sProp("Message")
        oInfo.oClientInfo.oDataConn.gbRollbackTrans(oInfo.oClientInfo)
        Exit Function
      End If

      ' The after-save event still runs inside the transaction, so handler work there is committed
      ' or lost together with the order.
      If Not gbRaiseAfterEventObject(oInfo.oClientInfo, "CMSAddin", "ShoppingCartSaveOrder", lSiteTypeID, oAP, sErrMessage) Then
        oInfo.oClientInfo.oErrors.bAdd(0, sErrMessage, "", 1, 0)
        oInfo.oClientInfo.LogSysEvent("CMS Addin Fehler gbRaiseBeforeEventObject ShoppingCartSaveOrder:" & sErrMessage)
        Exit Function
      End If

      ' From here on the order is committed. Later failures, such as the after-create event, mail
      ' or cart deletion, no longer undo it.
      oInfo.oClientInfo.oDataConn.gbCommitTrans(oInfo.oClientInfo)

      If Not gbRaiseAfterEventObject(oInfo.oClientInfo, "CMSAddin", "ShoppingCartCreateOrder", lSiteTypeID, oAP, sErrMessage) Then
        oInfo.oClientInfo.oErrors.bAdd(0, sErrMessage, "", 1, 0)
        oInfo.oClientInfo.LogSysEvent("CMS Addin Fehler gbRaiseAfterEventObject ShoppingCartCreateOrder:" & sErrMessage)
        Exit Function
      End If

      ' The new order ID is stored in the configured status so later pages can read it.
      If lOrderStatusID <> 0 Then
        Call gbStatusSetValue(oInfo, lOrderStatusID, CStr(lOrderId))
      End If


      ' Mail errors are only logged. Cart deletion and the redirect still run afterwards.
      Try
        If lMailSiteID <> 0 Or lMailSiteGroupID <> 0 Then
          ' The current site and group are saved here and restored after mbSendMail renders the
          ' mail page.
          lMasterCMSSiteID = oInfo.lSiteID
          lMasterCMSGroupID = oInfo.lGroupID
          ' For AccountType 1050 the address comes from the logged-in contact (AccountSubID). If
          ' that contact has no e-mail, it falls back to the customer's main address. Prospect
          ' orders read the prospect's address instead.
          If oInfo.oCMSInfos.lProp("AccountType", 0) = 1050 Then
            bInsertContactByCMS = True
          Else
            bInsertContactByCMS = False
          End If
          If lCustomerID <> 0 Then
            If Not bInsertContactByCMS Then
              oConfigRecord = grsGetDBRecordset(oInfo.oClientInfo,
                                            "EMail,tdAddresses.AddressID",
                                            "tdAddresses inner join tdCustomers on tdAddresses.AddressID = tdCustomers.AddressID",
                                            "CustomerID=" & lCustomerID)
            Else
              Dim lAccountID As Integer = oInfo.oCMSInfos.lProp("AccountID", 0)
              Dim lSubAccountID As Integer = oInfo.oCMSInfos.lProp("AccountSubID", 0)

              oConfigRecord = grsGetDBRecordset(oInfo.oClientInfo, "EMail,AddressID", "tdContacts", "ContactID=" & lSubAccountID)

              If oConfigRecord.Item("EMail").sValue = "" Then
                oConfigRecord = grsGetDBRecordset(oInfo.oClientInfo,
                                            "EMail,tdAddresses.AddressID",
                                            "tdAddresses inner join tdCustomers on tdAddresses.AddressID = tdCustomers.AddressID",
                                             "CustomerID=" & lCustomerID)
              End If
            End If
          Else
            oConfigRecord = grsGetDBRecordset(oInfo.oClientInfo,
                                              "EMail,tdAddresses.AddressID",
                                              "tdAddresses inner join tdProspects on tdAddresses.AddressID = tdProspects.AddressID",
                                              "ProspectID=" & lProspectID)
          End If


          ' The recipient is passed on as the e-mail and the AddressID joined by "$,$".
          sOrderMailAdress = oConfigRecord.Item("EMail").sValue & "$,$" & oConfigRecord.Item("AddressID").sValue()

          If Not sOrderMailAdress = "" Then
            Call mbSendMail(oInfo, sSmtp, sOrderMailAdress, sSubjectText, lMailSiteID, lMailSiteGroupID, sContactDesc, sContactType, sContactTopic, sContactResult)
          End If
          oInfo.lSiteID = lMasterCMSSiteID
          oInfo.lGroupID = lMasterCMSGroupID
          oInfo.lCurrentSiteID = oInfo.lSiteID
          oInfo.lCurrentGroupID = oInfo.lGroupID
        End If
      Catch ex As Exception
        oInfo.oClientInfo.LogSysEvent("Fehler beim Erzeugen / Verschicken des Mails - OrderID:" & lOrderId)
      End Try

      ' The cart is deleted only after a successful save. A failure here returns False even though
      ' the order is already committed.
      If Not oShoppingCart.gbDelete(oInfo.oClientInfo, lCartStatusId) Then
        sErrMessage = "Fehler beim Löschen des Warenkorbes"
        Exit Function
      End If
    End If

    ' The redirect to the configured target site or group also runs when no submit happened.
    If lTargetCMSSiteID <> 0 Or lTargetCMSSiteGroupID <> 0 Then
      oInfo.lSiteID = lTargetCMSSiteID
      oInfo.lGroupID = lTargetCMSSiteGroupID
      oInfo.lCurrentSiteID = oInfo.lSiteID
      oInfo.lCurrentGroupID = oInfo.lGroupID
    End If

    mbCreateOrder = True
  End Function
  ''' <summary>
  ''' Resolves the customer for the order. A logged-in customer is returned as it is, and a prospect
  ''' order returns 0. Otherwise a new customer is built from the "Template_WebShopCustomer"
  ''' template, and its address and customer rows are updated from the address status value. A
  ''' contact row is optionally inserted as well. Any exception yields 0.
  ''' </summary>
  Private Shared Function mlGetCustomerID(oinfo As ASPCMSInfo,
                                          ByVal lAddressStatusID As Integer,
                                          ByVal bInsertContact As Boolean,
                                          ByVal lCheckAddressMode As Integer,
                                          ByVal sCheckAddressErrText As String,
                                          ByVal lProspectID As Integer) As Integer

    Dim lCustomerID As Integer
    Dim lAddressID As Integer
    Dim lContactID As Integer
    Dim oDynFKTPar As New dorrador.Sys.Tools.DynamicObject
    Dim bAddMatchcode As Boolean
    Dim sCountry As String = ""
    Dim sInsertField As String = ""
    Dim sNumber As String = ""
    Dim sSql_Insert1 As String = ""
    Dim sSql_Insert2 As String = ""
    Dim sDuplicatesCheckTest As String = ""
    Dim sStatusDescription As String
    Dim sDuplicates() As String
    Dim oRes1 As Recordset
    Dim oRes2 As Recordset

    Try
      Dim lAccCustomerID As Integer = oinfo.oCMSInfos.lProp("Global_CustomerID", 0)
      If lAccCustomerID <> 0 Then
        lCustomerID = lAccCustomerID
        Return lCustomerID
      End If

      If lProspectID <> 0 Then
        lCustomerID = 0
        Return lCustomerID
      End If

      ' The address status value is parsed into oDynFKTPar. If parsing throws, the object stays
      ' empty and the customer is created from template data only.
      sStatusDescription = gsStatusGetValue(oinfo, lAddressStatusID)
      Try
        oDynFKTPar.gbNew(sStatusDescription)
      Catch ex As Exception

      End Try
      ' Mode 0 skips checking. Mode 1 runs the duplicate check only when the CRM edition is
      ' available. The result is ";"-separated, and a nonzero first entry counts as a match, which
      ' yields -1 and stores the translated error text for the page.
      Select Case lCheckAddressMode
        Case 0
        Case 1 'Kundenprüfung
          If gbCheckDBEditions(oinfo.oClientInfo, "CRM") Then

            Call dorrador.BusinessTasks.Base.General.DoubleCheck.gbDoubleCheck(oinfo.oClientInfo, 1000, oDynFKTPar, sDuplicatesCheckTest)
            sDuplicates = Split(sDuplicatesCheckTest, ";")
            If glCInt(sDuplicates(0)) <> 0 Then
              mlGetCustomerID = -1
              oinfo.oCMSInfos.Prop("ShoppingCartCreateOrder_ErrorText") = sCheckAddressErrText
              Exit Function
            End If
          End If

      End Select

      ' The country comes from the submitted address first, then from the session's
      ' Global_CountryID. It is passed to the template copy.
      sCountry = oDynFKTPar.sProp("Country", "")
      If sCountry.Length = 0 Then
        sCountry = oinfo.oClientInfo.oSessionCache.gsGetValue("DataView", "Info", "Global_CountryID", "")
      End If

      ' A result of 0 skips all updates, and the function then returns its default of 0.
      lCustomerID = glCInt(glCopyCustomerTemplate2(oinfo.oClientInfo, "Template_WebShopCustomer", sCountry, True))

      If lCustomerID <> 0 Then
        lAddressID = glGetDBValue(oinfo.oClientInfo, "AddressID", "tdCustomers", "CustomerID=" & lCustomerID)

        oDynFKTPar.Prop("AddressID") = lAddressID

        ' An empty number is replaced with "*" before gsFormatBaseNumberNew formats it for the
        ' Addresses range. The same pattern is used for the customer number below.
        sNumber = oDynFKTPar.sProp("AddressNumber")
        If sNumber = "" Then sNumber = "*"
        sNumber = gsFormatBaseNumberNew(oinfo.oClientInfo, sNumber, "Addresses")
        oDynFKTPar.Prop("AddressNumber") = sNumber

        ' A missing matchcode is built from Name1 and City. Example: Name1 "A" and City "B" give
        ' "A,B". With only City "B", it is "B". The comma appears only when both parts are
        ' present.
        If oDynFKTPar.sProp("Matchcode") = "" Then
          bAddMatchcode = True
          oDynFKTPar.Prop("Matchcode") = oDynFKTPar.sProp("Name1")

          If (oDynFKTPar.sProp("Matchcode") <> "") And (oDynFKTPar.sProp("City") <> "") Then
            oDynFKTPar.Prop("Matchcode") = oDynFKTPar.sProp("Matchcode") & ","
          End If

          If oDynFKTPar.sProp("City") <> "" Then
            oDynFKTPar.Prop("Matchcode") = oDynFKTPar.sProp("Matchcode") & oDynFKTPar.sProp("City")
          End If
        End If

        sInsertField = ""
        oRes1 = grsGetDBRecordset(oinfo.oClientInfo, "*", "tdAddresses", "AddressID=" & lAddressID)

        ' The update is built against the template's freshly copied address row. An empty result
        ' means no matching fields, and then no UPDATE is run.
        Call DynamicObjectTools.gbBuildUpdateExpression(oinfo.oClientInfo, oDynFKTPar, oRes1, "AddressID", sInsertField)

        If sInsertField <> "" Then
          glDBUpdate(oinfo.oClientInfo, "tdAddresses", sInsertField, "AddressID=" & lAddressID)
        End If

        ' The generated address matchcode is cleared so it is not written to the customer row. It
        ' also lets the contact build its own matchcode from first and last name.
        If bAddMatchcode Then
          oDynFKTPar.Prop("Matchcode") = ""
        End If

        sNumber = oDynFKTPar.sProp("CustomerNumber")
        If sNumber = "" Then sNumber = "*"
        sNumber = gsFormatBaseNumberNew(oinfo.oClientInfo, sNumber, "Customers")
        oDynFKTPar.Prop("CustomerNumber") = sNumber

        sInsertField = ""
        oRes1 = grsGetDBRecordset(oinfo.oClientInfo, "*", "tdCustomers", "CustomerID=" & lCustomerID)
        Call DynamicObjectTools.gbBuildUpdateExpression(oinfo.oClientInfo, oDynFKTPar, oRes1, "CustomerID", sInsertField)

        If sInsertField <> "" Then
          glDBUpdate(oinfo.oClientInfo, "tdCustomers", sInsertField, "CustomerID=" & lCustomerID)
        End If

        sInsertField = ""


        ' The result is set before the contact insert. An exception during the contact step still
        ' ends in the Catch, though, which resets the result to 0.
        mlGetCustomerID = lCustomerID

        If bInsertContact Then
          ' A missing contact number becomes the customer number plus ".1". Example: "10001" gives
          ' "10001.1".
          lContactID = RecordID.glGetNextRecordID(oinfo.oClientInfo, "tdContacts")

          oDynFKTPar.Prop("ContactID") = lContactID
          sNumber = oDynFKTPar.sProp("ContactNumber")
          If sNumber = "" Then
            oDynFKTPar.Prop("ContactNumber") = oDynFKTPar.sProp("CustomerNumber") & ".1"
          End If

          If oDynFKTPar.sProp("Matchcode") = "" Then
            oDynFKTPar.Prop("Matchcode") = oDynFKTPar.sProp("FirstName")

            If (oDynFKTPar.sProp("Matchcode") <> "") And (oDynFKTPar.sProp("LastName") <> "") Then
              oDynFKTPar.Prop("Matchcode") = oDynFKTPar.sProp("Matchcode") & ","
            End If

            If oDynFKTPar.sProp("LastName") <> "" Then
              oDynFKTPar.Prop("Matchcode") = oDynFKTPar.sProp("Matchcode") & oDynFKTPar.sProp("LastName")
            End If
          End If

          ' The contact row is inserted only when a matchcode exists, meaning the data has a name,
          ' a first or last name, or a given matchcode.
          If oDynFKTPar.sProp("Matchcode") <> "" Then
            sInsertField = ""
            ' The "1=2" filter returns no rows, only the tdContacts column set the insert
            ' expression is matched against.
            oRes2 = grsGetDBRecordset(oinfo.oClientInfo, "*", "tdContacts", "1=2")

            Call DynamicObjectTools.gbBuildInsertExpression(oinfo.oClientInfo, oDynFKTPar, oRes2, "", sSql_Insert1, sInsertField)

            sSql_Insert2 = "INSERT tdContacts (" &
                            sSql_Insert1 &
                            ") VALUES (" &
                            sInsertField & ")"

            glDBExecute(oinfo.oClientInfo, sSql_Insert2)
            sInsertField = ""
          End If

        End If
      End If
    Catch ex As Exception
      mlGetCustomerID = 0
    End Try

  End Function
  ''' <summary>
  ''' Sets the order's payment condition and returns "" on success or an error text. The payment
  ''' type comes from the payment status value when present, otherwise from the customer's stored
  ''' condition. Bank data is inserted only in the status-value case. Credit card details are
  ''' written to the first payment entry when the collection type is a card.
  ''' </summary>
  Private Shared Function msSetPaymentType(oinfo As ASPCMSInfo,
                                          ByVal lCustomerID As Integer,
                                          ByVal lPaymentStatusID As Integer,
                                           oOrder As SalesOrder) As String
    Dim oDynFKTPar As New dorrador.Sys.Tools.DynamicObject
    Dim oRs As Recordset
    Dim lBankDataID As Integer
    Dim sSql_Insert1 As String = ""
    Dim sInsertValue As String = ""
    Dim sSql_Insert2 As String
    Dim bHasBankAccount As Boolean
    Dim bIsCreditCard As Boolean
    Dim lPaymentType As Integer
    Dim sStatusDescription As String
    Dim sCreditCartTyp As String
    Dim sCreditCartNumber As String
    Dim lCreditCartValidToMonth As String
    Dim lCreditCartValidToYear As String
    Dim lCreditCartValidTo As Integer
    Dim sCreditCardOwner As String
    Dim sCreditCardCheckNumber As String

    Try
      sStatusDescription = gsStatusGetValue(oinfo, lPaymentStatusID)
      Try
        ' A parse failure leaves oDynFKTPar empty, so lPaymentType becomes 0 and the customer's
        ' stored condition is used.
        oDynFKTPar.gbNew(sStatusDescription)
      Catch ex As Exception

      End Try

      lPaymentType = oDynFKTPar.lProp("PaymentType", 0)

      If lPaymentType <> 0 Then
        oRs = grsGetDBRecordset(oinfo.oClientInfo, "ct.HasBankAccount,ct.IsCreditCard",
                                "tdPaymentConditions as pc inner join tdCollectionTypes as ct on pc.CollectionType = ct.CollectionTypeID",
                                "pc.ConditionID = " & lPaymentType)
        bHasBankAccount = oRs.Fields.Item("HasBankAccount").bValue
        bIsCreditCard = oRs.Fields.Item("IsCreditCard").bValue

        ' A new tdBankData row is inserted from the submitted fields. Its BankDataID is reserved
        ' separately and put in front of the generated column list.
        If bHasBankAccount Then
          lBankDataID = RecordID.glGetNextRecordID(oinfo.oClientInfo, "tdBankData")
          oRs = grsGetDBRecordset(oinfo.oClientInfo, "*", "tdBankData", "1=2")

          ' When the submitted data names no CustomerID, the bank data is linked to the order's
          ' customer.
          If oDynFKTPar.lProp("CustomerID", 0) = 0 Then
            oDynFKTPar.Prop("CustomerID") = lCustomerID
          End If

          Call DynamicObjectTools.gbBuildInsertExpression(oinfo.oClientInfo, oDynFKTPar, oRs, "", sSql_Insert1, sInsertValue)
          sSql_Insert2 = "INSERT tdBankData (BankDataID," &
                          sSql_Insert1 &
                          ") VALUES (" & lBankDataID & "," &
                          sInsertValue & ")"

          glDBExecute(oinfo.oClientInfo, sSql_Insert2)
        End If

      Else
        ' When no payment type was submitted, only the card flag is read for the customer's own
        ' condition. No bank data row is created in this branch.
        lPaymentType = glGetDBValue(oinfo.oClientInfo, "PaymentConditions", "tdCustomers", "CustomerID= " & lCustomerID)

        oRs = grsGetDBRecordset(oinfo.oClientInfo, "ct.HasBankAccount,ct.IsCreditCard",
                       "tdPaymentConditions as pc inner join tdCollectionTypes as ct on pc.CollectionType = ct.CollectionTypeID",
                       "pc.ConditionID = " & lPaymentType)
        If Not oRs.EOF Then
          bIsCreditCard = oRs.Fields.Item("IsCreditCard").bValue
        End If
      End If

      If Not gbSetPayment(oinfo.oClientInfo, oOrder, lPaymentType) Then
        msSetPaymentType = "Fehler beim Setzen der Zahlungskondition des Beleges"
        Exit Function
      End If

      If bIsCreditCard Then
        sCreditCartTyp = oDynFKTPar.sProp("CreditCardTyp")
        sCreditCartNumber = oDynFKTPar.sProp("CreditCardNumber")
        lCreditCartValidToMonth = oDynFKTPar.sProp("CreditCardValidToMonth")
        lCreditCartValidToYear = oDynFKTPar.sProp("CreditCardValidToYear")
        sCreditCardOwner = oDynFKTPar.sProp("CreditCardOwner")
        sCreditCardCheckNumber = oDynFKTPar.sProp("CreditCardCheckNumber")

        ' A two-digit year YY and a month M are packed as (20YY × 1000) + M, so the month occupies
        ' the lowest three digits.
        lCreditCartValidTo = glCInt("20" & lCreditCartValidToYear) * 1000 + glCInt(lCreditCartValidToMonth)

        ' Card data goes onto the first payment entry, the one gbSetPayment has just set up.
        oOrder.Payments.oItem(0).gbSetCreditCard(oinfo.oClientInfo,
                                                sCreditCartTyp,
                                                sCreditCartNumber,
                                                lCreditCartValidTo,
                                                "",
                                                sCreditCardOwner,
                                                sCreditCardCheckNumber)
      End If

    Catch ex As Exception
      msSetPaymentType = "unerwarteter Fehler beim Setzen der Zahlungskondition"
      Exit Function
    End Try

    msSetPaymentType = ""
  End Function
  ''' <summary>
  ''' Renders the configured mail page as HTML and raises ShoppingCartCreateOrderMail so a handler
  ''' can take over. Unless the handler sets Return to True, two mails are stored through gbSaveMail
  ''' with the two addresses swapped, so one is stored for each direction. Only the first call
  ''' carries the contact description fields. The caller ignores the result.
  ''' </summary>
  Private Function mbSendMail(oinfo As ASPCMSInfo,
                              sShopOwner As String,
                              sTo As String,
                              sSubjectText As String,
                              lMailSiteID As Integer,
                              lMailSiteGroupID As Integer,
                              sContactDesc As String,
                              sContactType As String,
                              sContactTopic As String,
                              sContactResult As String) As Boolean
    Dim oAP As New dorrador.Sys.Tools.DynamicObject
    Dim sErrMessage As String = ""
    Dim oCMSMain As New dorrador.FrontendApp.CMS.ASPCMS.ASPCMSMain
    Dim bContinue As Boolean = True
    Dim lMailNr As Integer
    Dim lReturn As Integer

    Dim hmtl_mailtext As String = oCMSMain.gsGetCMSDirekt(oinfo, lMailSiteID, lMailSiteGroupID, True)
    ' The line break added here is kept inside the HTML body that is stored as the mail text.
    hmtl_mailtext = Replace(hmtl_mailtext, "</TR>", "</TR>" & vbCrLf) 'Ohne CRLF landet im Firefox alles in 1 Zeile
    hmtl_mailtext = Replace(hmtl_mailtext, "}.CMSFormat", "}" & vbCrLf & ".CMSFormat") 'Ohne CRLF landet der IE nicht mit dem CMSFormat um 1 hoch

    oAP.Prop("ShopOwner") = sShopOwner
    oAP.Prop("To") = sTo
    oAP.Prop("SubjectText") = sSubjectText
    oAP.Prop("HTML") = hmtl_mailtext
    oAP.Prop("ContactDesc") = sContactDesc
    oAP.Prop("ContactType") = sContactType
    oAP.Prop("ContactTopic") = sContactTopic
    oAP.Prop("ContactResult") = sContactResult
    oAP.Prop("CMSInfo") = oinfo

    ' The site type ID is passed as "" here, unlike the other events in this class.
    If Not gbRaiseBeforeEventObject(oinfo.oClientInfo, "CMSAddin", "ShoppingCartCreateOrderMail", "", oAP, sErrMessage) Then
      oinfo.oClientInfo.oErrors.bAdd(0, sErrMessage, "", 1, 0)
      oinfo.oClientInfo.LogSysEvent("CMS Addin Fehler gbRaiseBeforeEventObject ShoppingCartCreateOrderMail:" & sErrMessage)
      Exit Function
    End If

    ' Return True from a handler means it dealt with the mail itself, so nothing is stored here.
    bContinue = oAP.bProp("Return", False)

    If Not bContinue Then
      lMailNr = 0

      If Not dorrador.BusinessTasks.Base.MailTools.MailTools.gbSaveMail(oinfo.oClientInfo, lMailNr, lReturn, sShopOwner, sTo, "", "", sSubjectText, hmtl_mailtext, 0, True, sContactDesc, sContactType, sContactTopic, sContactResult, "") Then
        Return False
      End If

      lMailNr = 0

      If Not dorrador.BusinessTasks.Base.MailTools.MailTools.gbSaveMail(oinfo.oClientInfo, lMailNr, lReturn, sTo, sShopOwner, "", "", sSubjectText, hmtl_mailtext, 0, True) Then
        Return False
      End If
    End If

    Return True
  End Function
  ''' <summary>
  ''' Parses a variant list in which entries are separated by "$;$" and fields by "$,$" (VariantID,
  ''' Quantity). Example: "15$,$2$;$16$,$1" adds two variants. An entry with VariantID 0 or a
  ''' non-numeric one is skipped. An entry without a quantity throws, which is logged and returns
  ''' False.
  ''' </summary>
  Private Shared Function mbSetVariants(oInfo As ASPCMSInfo,
                                        oOrder As SalesOrder,
                                        oPos As SalesOrderPos,
                                        sVariants As String) As Boolean
    Dim sNewVariants() As String
    Dim lCount As Integer
    Dim oVariantParts() As String
    Dim oPosVar As dorrador.BusinessTasks.Sales.Orders.SalesOrderPosVar

    Try
      If sVariants <> "" Then
        sNewVariants = StringFunctions.Split(sVariants, "$;$")
        For lCount = 0 To BasicFunctions.UBound(sNewVariants)
          oVariantParts = StringFunctions.Split(sNewVariants(lCount), "$,$")
          If DataTypeFunctions.glCInt(oVariantParts(0)) <> 0 Then
            oPosVar = New dorrador.BusinessTasks.Sales.Orders.SalesOrderPosVar
            oPosVar.oMember.Prop("VariantID") = oVariantParts(0)
            oPosVar.oMember.Prop("Quantity") = oVariantParts(1)
            oPos.Variants.Add(oPosVar)
            oPosVar = Nothing
          End If
        Next
      End If
      Return True
    Catch ex As Exception
      oInfo.oClientInfo.LogSysEvent("unbekannter Fehler msSetVariants" & ex.Message)
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Applies the configured CartFields XML to the order. Each child node names a Field and may give
  ''' a DefaultValue, a StatusID and a Clear flag. A non-empty DefaultValue wins. Otherwise the
  ''' status value is used and optionally cleared. With neither, the field is set to "". Empty
  ''' configuration returns True, while a missing child element or a parse error returns False.
  ''' </summary>
  Private Function mbSetCartFields(oInfo As ASPCMSInfo, sXMLCartFields As String, oOrder As SalesOrder) As Boolean
    Dim oXML As Sys.Xml.XmlDocument
    Dim oCartFields As Sys.Xml.XmlNode
    Dim lStatusID As Integer
    Dim bClearField As Boolean
    Dim sValue As String = String.Empty

    If sXMLCartFields.Length = 0 Then
      Return True
    Else

      oXML = New Sys.Xml.XmlDocument
      If Not oXML.loadXML(sXMLCartFields) Then
        LogSysEvent("Fehler in CartFields: " & oXML.parseError.reason)
        Return False
      Else
        lStatusID = 0
        Try
          For Each oCartFields In oXML.documentElement.childNodes
            sValue = oCartFields.selectSingleNode("DefaultValue").text
            If sValue.Length = 0 Then
              lStatusID = DataTypeFunctions.glCInt(oCartFields.selectSingleNode("StatusID").text)
              If Not lStatusID = 0 Then
                sValue = gsStatusGetValue(oInfo, lStatusID)
                ' Clearing the status after reading it means the value is used for one order only.
                bClearField = DataTypeFunctions.gbCBool(oCartFields.selectSingleNode("Clear").text)
                If bClearField Then
                  gbStatusSetValue(oInfo, lStatusID, String.Empty)
                End If
              End If
            End If
            oOrder.oMember.Prop(oCartFields.selectSingleNode("Field").text) = sValue
          Next
        Catch ex As Exception
          LogSysEvent("Fehler in CartFields: " & ex.Message)
          Return False
        End Try
      End If
    End If
    Return True
  End Function

  ''' <summary>
  ''' Fills the order's SA* delivery fields and returns the delivery country through sSACountry. An
  ''' address status ID takes priority: its XML provides the SA nodes and can create a delivery
  ''' address linked to the customer. Otherwise an address-ID status selects an existing tdAddresses
  ''' row. Errors in the XML path are swallowed, and the function always returns True.
  ''' </summary>
  Private Function mbSetDeliveryAddress(ByVal oInfo As ASPCMSInfo, ByVal oOrder As SalesOrder, ByVal lCustomerID As Integer, ByVal lSAddressStatusID As Integer, ByVal bCreateDeliveryAddress As Boolean, ByVal lSAddressIDStatusID As Integer, ByRef sSACountry As String) As Boolean
    Dim oSADynFKTParams As New dorrador.Sys.Tools.DynamicObject
    Dim oXML As New Sys.Xml.XmlDocument
    Dim sXML As String = String.Empty
    Dim oSANode As Sys.Xml.XmlNode = Nothing
    Dim oNode As Sys.Xml.XmlNode = Nothing
    Dim lAddressID As Integer
    Dim oRs As Recordset
    Dim secondarAddress As Recordset
    Dim sInsertField As String
    Dim sValue As String
    Dim sSql_Key As String
    Dim oSoRs As Recordset
    Dim oSoFII As Field
    Dim sSql_Insert As String

    If Not lSAddressStatusID = 0 Then
      Try
        sXML = gsStatusGetValue(oInfo, lSAddressStatusID)
        If Not sXML = "" Then
          ' A parse failure is only logged. The loop below then finds no document element and sets
          ' nothing.
          If Not oXML.loadXML(sXML) Then
            LogSysEvent(oXML.parseError.reason)
          End If

          oSANode = oXML.documentElement
          If Not oSANode Is Nothing Then
            For Each oNode In oSANode.childNodes
              ' Example: a node "SAName1" sets "SAName1" on the order and "Name1" in the
              ' parameters for a possible new address. The AddressID node is kept only in the
              ' parameters.
              If UCase(Left(oNode.nodeName, 2)) = "SA" Then
                oOrder.oMember.Prop(oNode.nodeName) = oNode.text
                oSADynFKTParams.Prop(Mid(oNode.nodeName, 3)) = oNode.text
                If UCase(oNode.nodeName) = "SACOUNTRY" Then
                  sSACountry = oNode.text
                End If
              ElseIf UCase(oNode.nodeName) = "ADDRESSID" Then
                oSADynFKTParams.Prop("AddressID") = oNode.text
              End If
            Next
            ' Data without Name1 is discarded, so no new address is created. The SA fields already
            ' copied to the order remain.
            If oSADynFKTParams.lPropertyCount > 0 Then
              If oSADynFKTParams.sProp("Name1", "").Length = 0 Then
                oSADynFKTParams.gbClear()
              End If
            End If
          End If
          If bCreateDeliveryAddress Then
            If oSADynFKTParams.lPropertyCount > 0 Then
              ' A new address is created only when the XML gives no AddressID. An existing address
              ' ID means the delivery address is already stored.
              If oSADynFKTParams.lProp("AddressID", 0) = 0 Then
                lAddressID = glGetDBValue(oInfo.oClientInfo, "AddressID", "tdCustomers", "CustomerID=" & gsCStr(lCustomerID))
                oRs = grsGetDBRecordset(oInfo.oClientInfo, "*", "tdAddresses", "1=2")

                ' The new address gets a fresh ID, an address number generated from "*", and Name1
                ' as the matchcode unless a matchcode was supplied.
                oSADynFKTParams.Prop("AddressID") = RecordID.glGetNextRecordID(oInfo.oClientInfo, "tdAddresses")
                oSADynFKTParams.Prop("AddressNumber") = gsFormatBaseNumberNew(oInfo.oClientInfo, "*", "Addresses")
                If Not oSADynFKTParams.bPropExists("Matchcode") Then
                  oSADynFKTParams.Prop("Matchcode") = oSADynFKTParams.sProp("Name1")
                End If

                sInsertField = ""
                sValue = ""

                Call DynamicObjectTools.gbBuildInsertExpression(oInfo.oClientInfo, oSADynFKTParams, oRs, String.Empty, sInsertField, sValue)
                sSql_Insert = "INSERT tdAddresses(" & sInsertField & ")" & "VALUES(" & sValue & ")"
                Call glDBExecute(oInfo.oClientInfo, sSql_Insert)

                ' The link from the customer's main address to the new delivery address, with
                ' LinkType 0, is inserted only if it does not exist yet.
                If Not gbDBExists(oInfo.oClientInfo, "*", "tdDeliveryAddresses",
                    "AddressID=" & gsCStr(lAddressID) & " AND DeliveryAddressID=" & oSADynFKTParams.sProp("AddressID", "") & " AND LinkType=0") Then
                  sSql_Key = "INSERT tdDeliveryAddresses(AddressID,DeliveryAddressID,LinkType) VALUES($1$,$2$,0)"
                  sSql_Key = Replace(sSql_Key, "$1$", lAddressID)
                  sSql_Key = Replace(sSql_Key, "$2$", oSADynFKTParams.sProp("AddressID", ""))
                  Call glDBExecute(oInfo.oClientInfo, sSql_Key)
                End If
              End If
            End If
          End If
        End If
      Catch ex As Exception
      End Try
    Else
      If Not lSAddressIDStatusID = 0 Then
        ' Every "SA"-prefixed column of tdSalesOrderAddresses is filled from the address column
        ' with the same name minus the prefix. A missing address row blanks them all. Columns with
        ' no counterpart are left unchanged. The prefix test here is case-sensitive, unlike the
        ' XML branch.
        secondarAddress = grsGetDBRecordset(oInfo.oClientInfo, "*", "tdAddresses", "AddressID=" & glStatusGetValue(oInfo, lSAddressIDStatusID))
        oSoRs = grsGetDBRecordset(oInfo.oClientInfo, "*", "tdSalesOrderAddresses", "1=2")

        For Each oSoFII In oSoRs.Fields
          If Left(oSoFII.Name, 2) = "SA" Then
            If secondarAddress.EOF Then
              oOrder.oMember.Prop(oSoFII.Name) = ""
              If UCase(oSoFII.Name) = "SACOUNTRY" Then sSACountry = ""
            Else
              If secondarAddress.Fields.bItemExists(Mid(oSoFII.Name, 3)) Then
                oOrder.oMember.Prop(oSoFII.Name) = secondarAddress.Item(Mid(oSoFII.Name, 3)).sValue
                If UCase(oSoFII.Name) = "SACOUNTRY" Then sSACountry = secondarAddress.Item(Mid(oSoFII.Name, 3)).sValue
              End If
            End If
          End If
        Next
        oSoRs.Close()
        secondarAddress.Close()
      End If
    End If

    oSADynFKTParams.gbClear()
    oXML = Nothing
    Return True
  End Function
  ''' <summary>
  ''' Fills the order's PA* invoice fields, either from the XML in the invoice status value or from
  ''' an existing address whose ID is held in a second status. Unlike the delivery address, no
  ''' country is returned and no address is created. It always returns True.
  ''' </summary>
  Private Function mbSetInvoiceAddress(ByVal oInfo As ASPCMSInfo, ByVal oOrder As SalesOrder, ByVal lPAddressStatusID As Integer, ByVal lPAddressIDStatusID As Integer) As Boolean
    Dim oPANode As Sys.Xml.XmlNode = Nothing
    Dim oNode As Sys.Xml.XmlNode = Nothing
    Dim lPAddressID As Integer
    Dim oXML As Sys.Xml.XmlDocument
    Dim sXML As String
    Dim primarAddress As Recordset
    Dim poSoRs As Recordset
    Dim poSoFII As Field

    If Not lPAddressStatusID = 0 Then
      Try
        oXML = New Sys.Xml.XmlDocument
        sXML = gsStatusGetValue(oInfo, lPAddressStatusID)
        If Not sXML = "" Then
          ' The load result is not checked. Invalid XML leaves no document element, so no field is
          ' set.
          oXML.loadXML(sXML)
          oPANode = oXML.documentElement
          If Not oPANode Is Nothing Then
            For Each oNode In oPANode.childNodes
              If UCase(Left(oNode.nodeName, 2)) = "PA" Then
                oOrder.oMember.Prop(oNode.nodeName) = oNode.text
              End If
            Next

          End If
        End If

      Catch ex As Exception
      End Try
    Else
      If Not lPAddressIDStatusID = 0 Then
        lPAddressID = glStatusGetValue(oInfo, lPAddressIDStatusID)
        ' An address-ID status holding 0 leaves the invoice fields untouched.
        If lPAddressID = 0 Then
          Return True
        End If
        primarAddress = grsGetDBRecordset(oInfo.oClientInfo, "*", "tdAddresses", "AddressID=" & lPAddressID)
        poSoRs = grsGetDBRecordset(oInfo.oClientInfo, "*", "tdSalesOrderAddresses", "1=2")

        For Each poSoFII In poSoRs.Fields
          If Left(poSoFII.Name, 2) = "PA" Then
            ' A missing address row blanks every PA field. Otherwise only PA columns with a
            ' matching address column are copied, using the column name without its "PA" prefix.
            If primarAddress.EOF Then
              oOrder.oMember.Prop(poSoFII.Name) = ""
            ElseIf primarAddress.Fields.bItemExists(Mid(poSoFII.Name, 3)) Then
              oOrder.oMember.Prop(poSoFII.Name) = primarAddress.Item(Mid(poSoFII.Name, 3)).sValue
            End If
          End If
        Next
        poSoRs.Close()
        primarAddress.Close()
      End If
    End If

    oXML = Nothing
    Return True
  End Function

End Class
