' Keeps a web shop cart as a property bag of header values (Members) plus a collection of
' ShoppingCartPos entries, each keyed as ProductID_VariantID_CartID. Loading restores the cart
' from the cart tables or from a per-client XML value. It then makes sure a hidden shipping
' position and a hidden payment position exist. These are priced either from country price tables
' with a tax adjustment or, for shipping, from an extended cost calculation, and each check saves
' the cart. Quantities are stored both in the requested unit and in the product's sales unit by
' converting through the base unit. Saving picks its path from the SaveShoppingCart general
' property, with the session value Global_ShoppingCartID tying the session to a stored cart.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Xml
Imports dorrador.BusinessTasks.Base.ProductUnits.ProductUnit

''' <summary>
''' Warenkorb
''' </summary>
''' <remarks></remarks>
Public Class ShoppingCart
    ''' <summary>
    ''' Member name marking a position as hidden; the shipping and payment checks set it to -1, and
    ''' loading counts only positions where it reads 0 (or is absent) as visible products.
    ''' </summary>
    Public Const wfMemberHidden As String = "Hidden_Additional"
    ''' <summary>
    ''' Member name set to -1 on the position created by gbCheckShipping, so later checks find and
    ''' replace that position by this marker rather than by product ID.
    ''' </summary>
    Public Const wfMemberShipmentCondition As String = "Hidden_ShipmentCondition"
    ''' <summary>
    ''' Member name set to -1 on the position created by gbCheckPayment; it is used the same way as
    ''' the shipment marker to locate the payment position.
    ''' </summary>
    Public Const wfMemberPayment As String = "Hidden_PaymentType"

    ''' <summary>
    ''' Allgemeine Werte
    ''' </summary>
    ''' <remarks></remarks>
    Public Members As New DynamicObject

    ''' <summary>
    ''' Positionen
    ''' </summary>
    ''' <remarks></remarks>
    Public Positions As New Collection


#Region "Laden, Speichern, Löschen eines einzelnen Warenkorbs"

    ''' <summary>
    ''' Den Warenkorb laden
    ''' </summary>
    ''' <param name="oClientInfo">ClientInfo des Benutzers</param>
    ''' <returns>Erfolgskennzeichen</returns>
    ''' <remarks></remarks>
    Public Function gbLoad(ByVal oClientInfo As ClientInfo) As Boolean
        ' Cart ID 0 is the default cart; every overload in this class that takes no cart ID passes
        ' 0.
        Return gbLoad(oClientInfo, 0)
    End Function

    ''' <summary>
    ''' Einen Warenkorb laden
    ''' </summary>
    ''' <param name="oClientInfo">ClientInfo des Benutzers</param>
    ''' <param name="lCartID">Id des Warenkorbs</param>
    ''' <returns>Erfolgskennzeichen</returns>
    ''' <remarks></remarks>
    Public Function gbLoad(ByVal oClientInfo As ClientInfo, ByVal lCartID As Int32) As Boolean
        ' Address ID 0 means no address, so the cart ID is taken from the session instead of being
        ' looked up by address.
        Return gbLoad(oClientInfo, lCartID, 0)
    End Function

    ''' <summary>
    ''' Einen Warenkorb zu einer Adresse laden
    ''' </summary>
    ''' <param name="oClientInfo">ClientInfo des Benutzers</param>
    ''' <param name="lCartID">Id des Warenkorbs</param>
    ''' <param name="lAddressID">Angepasste AdressId</param>
    ''' <returns>Erfolgskennzeichen</returns>
    ''' <remarks></remarks>
    Public Function gbLoad(ByVal oClientInfo As ClientInfo, ByVal lCartID As Int32, ByVal lAddressID As Int32) As Boolean

        ' Members and Positions are replaced before loading, so this load never merges with what
        ' was in memory, unlike gbAddCart, which calls the loader without this reset.
        Members = New DynamicObject
        Positions = New Collection

        ' This must be set before loading: mbLoadShoppingCart uses a nonzero AddressID to find the
        ' stored cart, and mbSaveShoppingCart reads the SaveShoppingCart setting only when it is
        ' present.
        If lAddressID <> 0 Then Members.Prop("AddressID") = lAddressID

        ' The loader's result is not checked; it returns True on every path shown.
        Call mbLoadShoppingCart(oClientInfo)

        ' This is set after loading, so it overrides any Current_CartID restored from stored XML,
        ' and it becomes part of the XML that the following checks write when they save.
        Members.Prop("Current_CartID") = lCartID

        ' prüfen, ob die versandkosten erfasst sind, wenn nicht -> nachträglich einfügen
        If gbCheckShipping(oClientInfo, "", lCartID) = False Then
            ' A False shipping check (failed extended cost calculation or a logged exception)
            ' still counts as a successful load, but the payment check and the after-load event
            ' are then skipped.
            Return True
        End If

        ' nun erst die zahlung überprüfen
        If gbCheckPayment(oClientInfo, "", lCartID) = False Then
            ' Likewise, a False payment check ends the load as successful without raising the
            ' event.
            Return True
        End If

        ' Eventhandling
        If SysEvents.gbRaiseAfterEventObject(oClientInfo, "ShoppingCart", "Load", "", Me) = False Then
            ' Only a handler of the after-load event can make the load report failure; the cart
            ' data stays loaded either way.
            Return False
        End If

        Return True

    End Function
    ''' <summary>
    ''' Setzt den gespeicherten Warenkorb zurück und lädt ihn neu
    ''' </summary>
    ''' <param name="oClientInfo">ClientInfo des Benutzers</param>
    ''' <returns>Erfolgskennzeichen</returns>
    ''' <remarks></remarks>
    Public Function gbAddCart(ByVal oClientInfo As ClientInfo) As Boolean
        ' Clearing the client value first keeps the old session cart from being read back. Members
        ' and Positions are not reset here, so positions already in memory remain and a stored
        ' position under the same key is not added again.
        Call ClientValues.gbClearClientValue(oClientInfo, "Portal_ShoppingCart")
        Return mbLoadShoppingCart(oClientInfo)
    End Function


    ''' <summary>
    ''' Saving runs only when the before-save event allows it. True is returned whatever
    ''' mbSaveShoppingCart reports, so its False for a cart without stored positions does not reach
    ''' callers.
    ''' </summary>
    Public Function gbSave(ByVal oClientInfo As ClientInfo) As Boolean
        If SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShoppingCart", "Save", "", Me) = False Then
            Return False
        End If
        Call mbSaveShoppingCart(oClientInfo)
        Return True
    End Function

    Public Function gbDelete(ByVal oClientInfo As ClientInfo) As Boolean
        ' Deletes the default cart, ID 0.
        Return gbDelete(oClientInfo, 0)
    End Function

    ''' <summary>
    ''' Reloads the cart and removes every in-memory position of the given cart ID. When the
    ''' DeleteShoppingCartPos property is true, it also deletes stored position rows. The remainder
    ''' is saved, or the client value is cleared when nothing is left. The property is read before
    ''' the before-delete event, which can cancel the rest.
    ''' </summary>
    Public Function gbDelete(ByVal oClientInfo As ClientInfo, ByVal lcartid As Int32) As Boolean
        Dim bDeleteShoppingCartPos As Boolean = gbGetDBValue(oClientInfo, "PropertyValue", "tdCMSGeneralProperties", "PropertyName = 'DeleteShoppingCartPos'", False, wfEnumDataSources.wfDataSourceData)
        Dim lPositionIndex As Int32
        Dim lPositionCount As Int32
        Dim oPosition As ShoppingCartPos
        Dim sStmt As String

        If SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShoppingCart", "Delete", "", Me) = False Then
            Return False
        End If


        ' The reload resets Members and Positions and runs the shipping and payment checks, which
        ' may add and save hidden positions before they are removed below.
        Call gbLoad(oClientInfo, lcartid)

        lPositionCount = Positions.Count()

        ' Walking from the last index down keeps the indexes of positions not yet visited
        ' unchanged while entries are removed.
        For lPositionIndex = lPositionCount - 1 To 0 Step -1

            oPosition = Positions(lPositionIndex)

            If oPosition.Members.lProp("CartID", 0) = lcartid Then
                ' Removal uses the same key that oPosition and the loader add with; for example,
                ' product 17, variant 3, cart 0 gives 17_3_0.
                Positions.Remove(oPosition.Members.lProp("ProductID", 0) & "_" & oPosition.Members.lProp("VariantID", 0) & "_" & lcartid)
            End If

            If bDeleteShoppingCartPos Then
                ' The $01 to $03 placeholders are filled with the position's ProductID, VariantID
                ' and ShoppingCartID members, each read as 0 when missing.
                sStmt = "ProductID=$01 AND VariantID=$02 AND ShoppingCartID=$03"
                sStmt = Replace(sStmt, "$01", oPosition.Members.lProp("ProductID", 0), True)
                sStmt = Replace(sStmt, "$02", oPosition.Members.lProp("VariantID", 0), True)
                sStmt = Replace(sStmt, "$03", oPosition.Members.lProp("ShoppingCartID", 0), True)
                glDBDelete(oClientInfo, "tdCMSShoppingCartPos", sStmt)
            End If

        Next

        ' With positions left, gbSave rewrites the client value or the tables; with none, only the
        ' client value is cleared.
        If Positions.Count() > 0 Then
            Call gbSave(oClientInfo)
        Else
            Call ClientValues.gbClearClientValue(oClientInfo, "Portal_ShoppingCart")
        End If


        Return True

    End Function

#End Region


#Region "Einzelne Warenkorbposition löschen"

    Public Function gbDeletePosition(ByVal oClientInfo As ClientInfo, ByVal lProductID As Int32, ByVal lVariantID As Int32) As Boolean
        Return gbDeletePosition(oClientInfo, lProductID, lVariantID, 0)
    End Function

    ''' <summary>
    ''' Removal is by key only. An absent key throws inside the collection and is swallowed, so the
    ''' result is True whether or not anything was removed.
    ''' </summary>
    Public Function gbDeletePosition(ByVal oClientInfo As ClientInfo, ByVal lProductID As Int32, ByVal lVariantID As Int32, ByVal lCartID As Int32) As Boolean
        Try
            Positions.Remove(lProductID & "_" & lVariantID & "_" & lCartID)
        Catch ex As Exception
        End Try
        Return True
    End Function

#End Region

#Region "Positionen hinzufügen und Menge setzen"


    Public Function gbAddPosition(ByVal oClientInfo As ClientInfo, ByVal lProductID As Int32, ByVal lVariantID As Int32, _
                                     ByVal cQuantity As Decimal) As Boolean
        ' An empty unit means the product's sales unit is used.
        Return gbAddPosition(oClientInfo, lProductID, lVariantID, cQuantity, "")
    End Function


    Public Function gbAddPosition(ByVal oClientInfo As ClientInfo, ByVal lProductID As Int32, ByVal lVariantID As Int32, _
                                     ByVal cQuantity As Decimal, ByVal sUnit As String) As Boolean
        Return gbAddPosition(oClientInfo, lProductID, lVariantID, cQuantity, sUnit, 0)
    End Function

    ''' <summary>
    ''' Adds cQuantity in sUnit to the position for this product, variant and cart, creating the
    ''' position if needed. The stored and the new quantity are both brought to the product's base
    ''' unit and summed. The total is stored twice: in the requested unit (Quantity/Unit) and in the
    ''' sales unit (SalesQuantity/SalesUnit). For instance, if the stored quantity converts to 24
    ''' base units and the new one to 12, the total of 36 base units is converted back into each
    ''' unit.
    ''' </summary>
    Public Function gbAddPosition(ByVal oClientInfo As ClientInfo, ByVal lProductID As Int32, ByVal lVariantID As Int32, _
                                     ByVal cQuantity As Decimal, ByVal sUnit As String, ByVal lCartID As Int32) As Boolean

        Dim cTempQuantity As Decimal
        Dim cNewQuantity As Decimal
        Dim cNewQty As Decimal
        Dim cNewSalesQty As Decimal
        Dim oCartPos As ShoppingCartPos
        Dim rs As Recordset
        Dim sSalesUnit As String = ""

        Try
            ' When nothing matches, oPosition adds a new empty position to Positions, so the
            ' position exists even if a later step throws.
            oCartPos = oPosition(oClientInfo, lProductID, lVariantID, lCartID)

            ' die aktuelle Menge in Grundmengeneinheit
            If oCartPos.Members.cProp("Quantity", 0) <> 0 Then
                ' For a new position cNewQty stays 0, so the sum below is just the added quantity.
                Call gbConvertToBaseUnit(oClientInfo, oCartPos.Members.cProp("Quantity", 0), oCartPos.Members.sProp("Unit", ""), lProductID, cNewQty)
            End If

            ' The sales unit falls back to the base unit when the product's SalesUnit is empty;
            ' with no product row it stays an empty string.
            rs = grsGetDBRecordset(oClientInfo, "BaseUnit, SalesUnit", "tdProducts", "ProductID= " & lProductID, "", "", wfEnumDataSources.wfDataSourceData)
            If rs.EOF = False Then
                If rs.Item("SalesUnit").sValue = "" Then
                    sSalesUnit = rs.Item("BaseUnit").sValue
                Else
                    sSalesUnit = rs.Item("SalesUnit").sValue
                End If
            End If

            ' An empty unit argument means the quantity is given in the sales unit.
            If sUnit = "" Then sUnit = sSalesUnit

            ' die neue Menge in Grundmengeneinheit
            Call gbConvertToBaseUnit(oClientInfo, cQuantity, sUnit, lProductID, cTempQuantity)

            ' die gesamte Menge in Grundmengeneinheit
            cNewQuantity = cNewQty + cTempQuantity

            ' Menge in gewünschte Mengeneinheit umrechnen

            Call gbConvertToTargetUnit(oClientInfo, cNewQuantity, sUnit, lProductID, cNewSalesQty)
            ' Unit is overwritten with the requested unit, so a position's Unit reflects the last
            ' call, with the summed quantity re-expressed in it.
            oCartPos.Members.Prop("Unit") = sUnit
            oCartPos.Members.Prop("Quantity") = cNewSalesQty

            ' cTempQuantity is reused here to hold the total in the sales unit.
            Call gbConvertToTargetUnit(oClientInfo, cNewQuantity, sSalesUnit, lProductID, cTempQuantity)
            oCartPos.Members.Prop("SalesUnit") = sSalesUnit
            oCartPos.Members.Prop("SalesQuantity") = cTempQuantity

        Catch ex As Exception
            ' Errors are only logged; the method still returns True, so callers cannot detect a
            ' failed add.
            oClientInfo.LogSysEvent("unbekannter Warenkorbfehler - Position einfügen" & ex.Message)
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Uses the same unit handling as gbAddPosition, but the given quantity replaces the stored one
    ''' instead of being added to it, so the old quantity needs no conversion.
    ''' </summary>
    Public Function gbSetQuantity(ByVal oClientInfo As ClientInfo, ByVal lProductID As Int32, ByVal lVariantID As Int32, _
                                     ByVal cQuantity As Decimal, ByVal sUnit As String, ByVal lCartID As Int32) As Boolean

        Dim cTempQuantity As Decimal
        Dim cNewQuantity As Decimal
        Dim cNewSalesQty As Decimal
        Dim oCartPos As ShoppingCartPos
        Dim rs As Recordset
        Dim sSalesUnit As String = ""

        Try
            oCartPos = oPosition(oClientInfo, lProductID, lVariantID, lCartID)

            rs = grsGetDBRecordset(oClientInfo, "BaseUnit, SalesUnit", "tdProducts", "ProductID= " & lProductID, "", "", wfEnumDataSources.wfDataSourceData)
            If rs.EOF = False Then
                If rs.Item("SalesUnit").sValue = "" Then
                    sSalesUnit = rs.Item("BaseUnit").sValue
                Else
                    sSalesUnit = rs.Item("SalesUnit").sValue
                End If
            End If

            If sUnit = "" Then sUnit = sSalesUnit

            ' die neue Menge in Grundmengeneinheit
            Call gbConvertToBaseUnit(oClientInfo, cQuantity, sUnit, lProductID, cTempQuantity)

            ' die gesamte Menge in Grundmengeneinheit
            cNewQuantity = cTempQuantity

            ' Menge in gewünschte Mengeneinheit umrechnen

            Call gbConvertToTargetUnit(oClientInfo, cNewQuantity, sUnit, lProductID, cNewSalesQty)
            oCartPos.Members.Prop("Unit") = sUnit
            oCartPos.Members.Prop("Quantity") = cNewSalesQty

            ' The sales-unit figures are recomputed from the same base quantity, so both stored
            ' quantities describe the same amount.
            Call gbConvertToTargetUnit(oClientInfo, cNewQuantity, sSalesUnit, lProductID, cTempQuantity)
            oCartPos.Members.Prop("SalesUnit") = sSalesUnit
            oCartPos.Members.Prop("SalesQuantity") = cTempQuantity

        Catch ex As Exception
            ' Errors are logged only; the result is True in every case.
            oClientInfo.LogSysEvent("unbekannter Warenkorbfehler - Position setzen" & ex.Message)
        End Try

        Return True

    End Function

#End Region


    Public Function oPosition(ByVal oclientinfo As ClientInfo, ByVal lProductID As Int32, ByVal lVariantID As Int32) As ShoppingCartPos
        Return oPosition(oclientinfo, lProductID, lVariantID, 0)
    End Function

    ''' <summary>
    ''' Finds the position by a linear scan that compares the ProductID, VariantID and CartID
    ''' members. If none matches, it creates a position with just those three members and adds it
    ''' under the ProductID_VariantID_CartID key. Callers therefore always get a position that is
    ''' already in Positions.
    ''' </summary>
    Public Function oPosition(ByVal oclientinfo As ClientInfo, ByVal lProductID As Int32, ByVal lVariantID As Int32, ByVal lCartid As Int32) As ShoppingCartPos

        Dim oCartPos As ShoppingCartPos

        For Each oCartPos In Positions
            If oCartPos.Members.lProp("ProductID", 0) = lProductID And oCartPos.Members.lProp("VariantID", 0) = lVariantID And oCartPos.Members.lProp("CartID", 0) = lCartid Then
                Return oCartPos
            End If
        Next

        oCartPos = New ShoppingCartPos

        oCartPos.Members.Prop("ProductID") = lProductID
        oCartPos.Members.Prop("VariantID") = lVariantID
        oCartPos.Members.Prop("CartID") = lCartid
        ' This key must match the one that gbDeletePosition and gbDelete build, or later removals
        ' by key miss this entry.
        Positions.Add(oCartPos, lProductID & "_" & lVariantID & "_" & lCartid, -1, -1)

        Return oCartPos

    End Function

    Private ReadOnly Property msXML() As String
        Get
            ' Shorthand for the full XML including positions; it is used when the cart is stored
            ' as the client value.
            Return Me.msXML(True)
        End Get
    End Property
#Region "Xml-ausgabe und Validitätsprüfung/Korrektur des Warenkorbs"
    ''' <summary>
    ''' XML-Ausgabe
    ''' </summary>
    ''' <param name="bWithPositions">Kennzeichen, ob auch Positionen ausgegeben werden sollen</param>
    ''' <returns>Warenkorb als Xml-String</returns>
    ''' <remarks></remarks>
    Private ReadOnly Property msXML(ByVal bWithPositions As Boolean) As String
        Get
            ' Each Members property becomes an element named after the property, with its value
            ' XML-escaped. Positions, when requested, are appended via their own sXML, and
            ' everything is wrapped in a ShoppingCart root. mbLoadShoppingCart reads this shape
            ' back, treating child elements named Position as positions and all others as Members
            ' values.
            Dim oString As New FastString
            Dim oMem As DynamicObjectProperty

            If Members.lPropertyCount > 0 Then
                For Each oMem In Members
                    oString.bAppend("<" & oMem.sName & ">")
                    oString.bAppend(System.Security.SecurityElement.Escape(gsCStr(oMem.vntValue)))
                    oString.bAppend("</" & oMem.sName & ">")
                Next
            End If

            ' Without positions, the result is the header XML stored in the CompleteInfo column,
            ' since positions are kept in their own rows.
            If bWithPositions Then
                Dim oPosition As ShoppingCartPos
                For Each oPosition In Positions
                    oString.bAppend(oPosition.sXML)
                Next
            End If

            Return "<ShoppingCart>" & oString.sString & "</ShoppingCart>"
        End Get
    End Property

    ''' <summary>
    '''Prüft und erstellt ggf. die versandkostenposition
    '''</summary>
    '''<param name="oClientInfo">ClientInfo des mandanten</param>
    '''<param name="sShipmentCondName">die versandkostenbedingung</param>
    '''<returns>Erfolgskennzeichen</returns>
    '''<remarks>Berechnung Versand
    '''1. Sonderfall: keine versandkosten (UseShipmentCondition = 0)
    '''2. Sonderfall: keine Anpassung nötig, wenn keine neue versandkostenbedingung angegeben ist und eine Versandkostenposition vorhanden ist
    '''3. Reguläre Prüfung: versandkostenposition hinzufügen/ersetzen
    '''4. Bei UseShipmentCondition = 1 werden die Versandkosten erweitert berechnet;
    '''   schlägt diese Berechnung fehl, ist das Ergebnis false.</remarks>
    Public Function gbCheckShipping(ByVal oClientInfo As ClientInfo, ByVal sShipmentCondName As String) As Boolean
        Return gbCheckShipping(oClientInfo, sShipmentCondName, 0)
    End Function

    ''' <summary>
    ''' Makes sure the cart holds a hidden shipping position for lCartID. It returns True when
    ''' shipping is switched off, when no shipping product is configured, when an existing position
    ''' is kept, or after adding and saving the position. It returns False when the extended cost
    ''' calculation fails.
    ''' </summary>
    Public Function gbCheckShipping(ByVal oClientInfo As ClientInfo, ByVal sShipmentCondName As String, ByVal lCartID As Int32) As Boolean

        Dim cValuationPrice As Decimal = 0
        Dim cPrice As Decimal = 0
        Dim lProductID As Int32 = -1
        Dim lCustomerID As Int32
        Dim lActiveShippingType As Int32
        Dim oPos As ShoppingCartPos
        Dim sSACountry As String
        Dim lPositionCount As Int32
        Dim lPositionIndex As Int32
        Dim lCalculationBase As Int32
        Dim cCount As Decimal
        Dim cBaseValue As Decimal
        Dim oTmpObject As DynamicObject

        Try

            ' erst die art der versandkostenberechnung ermitteln
            lActiveShippingType = glGetDBValue(oClientInfo, "PropertyValue", "tdCMSGeneralProperties", "PropertyName=" & gsStr2Sql("UseShipmentCondition"), 0, wfEnumDataSources.wfDataSourceData)

            ' keine versandkosten
            If lActiveShippingType = 0 Then
                ' UseShipmentCondition 0 disables shipping positions entirely; nothing is checked
                ' or saved.
                Return True
            End If

            lPositionCount = Positions.Count()

            ' prüfen, ob eine Versandkostenposition vorhanden ist
            For lPositionIndex = lPositionCount - 1 To 0 Step -1
                oPos = Positions(lPositionIndex)
                If oPos.Members.lProp("CartID", 0) = lCartID Then
                    ' A position of this cart carrying the shipment marker is the one created
                    ' earlier by this method.
                    If oPos.Members.lProp(wfMemberShipmentCondition, 0) = -1 Then
                        ' ohne neue Versandkostenbedingung bleibt die vorhandene Position bestehen
                        If sShipmentCondName = String.Empty And oPos.Members.lProp("CartID", 0) = lCartID Then
                            ' An empty condition name keeps whatever shipping position exists; it
                            ' is not recalculated, so its stored price stays.
                            Return True
                        End If
                        ' sonst die vorhandene Versandkostenposition löschen
                        Call gbDeletePosition(oClientInfo, oPos.Members.lProp("ProductID", 0), oPos.Members.lProp("VariantID", 0), oPos.Members.lProp("CartID", 0))
                        ' Only the first marked position found from the end is removed before a
                        ' new one is built.
                        Exit For
                    End If
                End If
            Next

            ' The customer ID feeds both the price lookups and the extended cost calculation.
            lCustomerID = glGetCustomerID(oClientInfo)

            ' ohne Versandkostenbedingung die Webshop-Standardbedingung nehmen
            If sShipmentCondName = "" Then
                ' The table argument carries an ORDER BY on WebshopDefault, so the default name
                ' follows that column's ordering; with no rows the name stays empty.
                sShipmentCondName = gsGetDBValue(oClientInfo, "ShipmentCondName", "tdShipmentConditions order by WebshopDefault", "", "", wfEnumDataSources.wfDataSourceData)
            End If

            ' nun die Zuordnung zur Versandkostenposition
            If sShipmentCondName <> "" Then
                ' die richtige ProduktID zu einer Versandkostenbedingung suchen
                lProductID = glGetDBValue(oClientInfo, "ShipmentCondProductID", "tdShipmentConditions", "ShipmentCondName=" & gsStr2Sql(sShipmentCondName), -1, wfEnumDataSources.wfDataSourceData)
                ' A product ID of 0 on the condition is treated as not set, so the fallbacks below
                ' apply.
                If lProductID = 0 Then lProductID = -1
            End If

            If lProductID = -1 Then
                ' Fallback order: the condition's product, then the ProductShipmentCondition
                ' property, then the Sales_ManualPosProduct general property.
                lProductID = glGetDBValue(oClientInfo, "PropertyValue", "tdCMSGeneralProperties", "PropertyName = 'ProductShipmentCondition'", -1, wfEnumDataSources.wfDataSourceData)
            End If
            If lProductID = -1 Then
                lProductID = GeneralProperties.glGetGeneralProperty(oClientInfo, "Sales_ManualPosProduct", -1, 0, 0)
            End If

            If lProductID = -1 Then
                oClientInfo.LogSysEvent("Portal: Versandkostenposition nicht hinterlegt")
                ' Missing configuration is logged but not treated as an error; the cart then has
                ' no shipping position.
                Return True
            End If

            sSACountry = gsGetCustomerCountry(oClientInfo)

            ' erweiterte Berechnung der Versandkosten
            If lActiveShippingType = 1 Then
                ' CalculationBase 0 bases the cost on the cart sum, and any other value bases it
                ' on the cart weight.
                lCalculationBase = glGetDBValue(oClientInfo, "CalculationBase", "tdShipmentConditions", "ShipmentCondName=" & gsStr2Sql(sShipmentCondName), 0, wfEnumDataSources.wfDataSourceData)
                ' wenn CalculationBase=0 dann Positionssumme sonst Gewichtssumme
                cBaseValue = gcGetShoppingCartSum(oClientInfo, Me, lCartID, lCustomerID, False)
                ' The cart sum in cBaseValue is computed in both cases but is used as the count
                ' only when the base is 0.
                cCount = 0
                If lCalculationBase <> 0 Then
                    cCount = gcGetShoppingCartWeight(oClientInfo, Me, lCartID)
                Else
                    cCount = cBaseValue
                End If
                oTmpObject = New DynamicObject
                ' gbGetShipmentCosts fills the temporary object with SalesAmount and
                ' PurchaseAmount; missing values are read as 0.
                If gbGetShipmentCosts(oClientInfo, sShipmentCondName, lCustomerID, sSACountry, lProductID, cCount, lCalculationBase, oTmpObject) = False Then
                    ' Returning here leaves an old shipping position already removed (when a new
                    ' condition was given) and adds no new one.
                    Return False
                End If
                cPrice = oTmpObject.cProp("SalesAmount", 0)
                cValuationPrice = oTmpObject.cProp("PurchaseAmount", 0)
                oTmpObject.gbClear()
            End If

            ' Variant 0 is used, so the key is the shipping product ID, then _0_, then the cart ID
            ' (for example 500_0_0); oPosition returns an existing entry under that key or creates
            ' it.
            oPos = oPosition(oClientInfo, lProductID, 0, lCartID)
            ' Quantity 1 and both markers set to -1 make this a hidden single shipping line that
            ' later checks can find.
            oPos.Members.Prop("Quantity") = 1
            oPos.Members.Prop(wfMemberShipmentCondition) = -1
            oPos.Members.Prop(wfMemberHidden) = -1
            oPos.Members.Prop("ShipmentCondition") = sShipmentCondName
            oPos.Members.Prop("CartID") = lCartID
            ' Preis je nach Standard- oder erweiterter Versandkostenberechnung
            If lActiveShippingType = 1 Then
                ' The extended calculation supplies both sales and purchase amounts, while the
                ' standard path sets only Price, taken from the country price table.
                oPos.Members.Prop("Price") = cPrice
                oPos.Members.Prop("ValuationPrice") = cValuationPrice
            Else
                oPos.Members.Prop("Price") = mcGetShippingPrice(oClientInfo, sShipmentCondName, lCustomerID, lProductID, sSACountry)
            End If
            ' Saving here persists the new position at once, also when called from gbLoad.
            Call gbSave(oClientInfo)
            Return True

        Catch ex As Exception
            ' After logging, the function ends without a Return and therefore yields False.
            oClientInfo.LogSysEvent(ex.Message)
        End Try

    End Function

    '''<summary>
    '''Prüft und erstellt ggf. die zahlungsposition
    '''</summary>
    '''<param name="oClientInfo">ClientInfo des mandanten</param>
    '''<param name="sPayment">die zahlungsbedingung</param>
    '''<returns>Erfolgskennzeichen</returns>
    '''<remarks>
    ''' Berechnung Zahlungsposition
    ''' 1. Sonderfall: keine Zahlungsposition (UsePayment = 0)
    ''' 2. Sonderfall: keine Anpassung nötig, wenn keine neue Zahlungsbedingung angegeben ist und eine Zahlungsposition vorhanden ist
    ''' 3. Reguläre Prüfung: Zahlungsposition hinzufügen/ersetzen
    '''</remarks>
    Public Function gbCheckPayment(ByVal oClientInfo As ClientInfo, ByVal sPayment As String) As Boolean
        Return gbCheckPayment(oClientInfo, sPayment, 0)
    End Function

    ''' <summary>
    ''' Follows the same flow as gbCheckShipping for the payment position. UsePayment 0 switches it
    ''' off, and an existing marked position is kept when no payment condition is given. Otherwise a
    ''' hidden quantity-1 position is built and saved. There is no extended calculation; the price
    ''' always comes from mcGetPaymentPrice.
    ''' </summary>
    Public Function gbCheckPayment(ByVal oClientInfo As ClientInfo, ByVal sPayment As String, ByVal lCartID As Int32) As Boolean

        Dim cValuationPrice As Decimal = 0
        Dim cPrice As Decimal = 0
        Dim lProductID As Int32 = -1
        Dim lCustomerID As Int32
        Dim lActivePaymentType As Int32
        Dim oPos As ShoppingCartPos
        Dim sSACountry As String
        Dim lPositionCount As Int32
        Dim lPositionIndex As Int32

        Try
            ' erst die art der zahlungsberechnung ermitteln
            lActivePaymentType = glGetDBValue(oClientInfo, "PropertyValue", "tdCMSGeneralProperties", "PropertyName=" & gsStr2Sql("UsePayment"), 0, wfEnumDataSources.wfDataSourceData)

            ' keine zahlungsberechnung
            If lActivePaymentType = 0 Then
                ' Payment positions are disabled; nothing is checked or saved.
                Return True
            End If

            lPositionCount = Positions.Count()

            ' prüfen, ob eine Zahlungsposition vorhanden ist
            For lPositionIndex = lPositionCount - 1 To 0 Step -1
                oPos = Positions(lPositionIndex)
                If oPos.Members.lProp("CartID", 0) = lCartID Then
                    If oPos.Members.lProp(wfMemberPayment, 0) = -1 Then
                        ' ohne neue Zahlungsbedingung bleibt die vorhandene Position bestehen
                        If sPayment = String.Empty And oPos.Members.lProp("CartID", 0) = lCartID Then
                            ' With no new condition, the existing payment position and its stored
                            ' price are kept.
                            Return True
                        End If
                        ' sonst die vorhandene Zahlungsposition löschen
                        Call gbDeletePosition(oClientInfo, oPos.Members.lProp("ProductID", 0), oPos.Members.lProp("VariantID", 0), oPos.Members.lProp("CartID", 0))
                        Exit For
                    End If
                End If
            Next

            lCustomerID = glGetCustomerID(oClientInfo)

            ' ohne Zahlungsbedingung die Webshop-Standardbedingung nehmen
            If sPayment = "" Then
                ' The default is a ConditionID from tdPaymentConditions ordered by Webshopdefault,
                ' held as a string in sPayment.
                sPayment = gsGetDBValue(oClientInfo, "ConditionID", "tdPaymentConditions order by Webshopdefault", "", "", wfEnumDataSources.wfDataSourceData)
            End If

            ' nun die Zuordnung zur Zahlungsposition
            If sPayment <> "" Then
                ' die richtige ProduktID zu einer Zahlungsbedingung suchen
                lProductID = glGetDBValue(oClientInfo, "PaymentCondProductID", "tdPaymentConditions", "ConditionID=" & glCInt(sPayment), -1, wfEnumDataSources.wfDataSourceData)
                ' A product ID of 0 on the condition counts as not set.
                If lProductID = 0 Then lProductID = -1
            End If

            If lProductID = -1 Then
                ' Only one fallback exists here: the ProductPayment property.
                lProductID = glGetDBValue(oClientInfo, "PropertyValue", "tdCMSGeneralProperties", "PropertyName = 'ProductPayment'", -1, wfEnumDataSources.wfDataSourceData)
            End If

            If lProductID = -1 Then
                oClientInfo.LogSysEvent("Portal: Zahlungsposition nicht hinterlegt")
                ' Missing configuration is logged and treated as success, as for shipping.
                Return True
            End If

            sSACountry = gsGetCustomerCountry(oClientInfo)

            oPos = oPosition(oClientInfo, lProductID, 0, lCartID)
            oPos.Members.Prop("Quantity") = 1
            oPos.Members.Prop(wfMemberPayment) = -1
            oPos.Members.Prop(wfMemberHidden) = -1
            ' PaymentType keeps the condition ID string that the price below is computed from.
            oPos.Members.Prop("PaymentType") = sPayment
            oPos.Members.Prop("CartID") = lCartID
            oPos.Members.Prop("Price") = mcGetPaymentPrice(oClientInfo, sPayment, lCustomerID, lProductID, sSACountry)
            Call gbSave(oClientInfo)
            Return True

        Catch ex As Exception
            ' As in the shipping check, a logged exception ends in False.
            oClientInfo.LogSysEvent(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Versandkostenpreis ermitteln
    ''' </summary>
    ''' <param name="oClientInfo">ClientInfo des Benutzers</param>
    ''' <returns>Der Preis der Versandkostenposition</returns>
    ''' <remarks></remarks>
    Private Function mcGetShippingPrice(ByVal oClientInfo As ClientInfo, ByVal sShipmentType As String, ByVal lCustomerID As Int32, _
                                      ByVal lProductID As Int32, ByVal sSACountry As String) As Decimal

        ' Reads Price and PriceType for the condition and the customer's country from the shipment
        ' price tables, then adjusts the price by tax when the customer's tax mode differs from
        ' the price type. No matching row gives price 0 with type 0. For example, with price
        ' 10.00, type -1 and a customer mode of 0, a computed tax of 1.90 yields 11.90; with type
        ' 0 and mode -1, the same tax yields 8.10.
        Dim rs As Recordset = Nothing
        Dim cPrice As Decimal = 0
        Dim lPriceType As Int32 = 0
        Dim lProductTax As Int32 = 0
        Dim lTaxGroup As Int32 = 0
        Dim lTaxKey As Int32 = 0
        Dim cTaxValue As Decimal = 0
        Dim sCountryID As String = String.Empty
        Dim sVAT As String = String.Empty
        Dim lSAProductTax As Int32 = 0

        ' die Versandkostenposition ist Stellvertreter für die Steuerberechnung
        Call gbGetCustomerTaxInformation(oClientInfo, lCustomerID, sSACountry, sCountryID, lProductTax, sVAT, lSAProductTax)
        ' sonderfall, wenn beim anlegen der lieferadresse das Land überschrieben wurde
        If Not oClientInfo.oSessionCache.gsGetValue("DataView", "Info", "Global_CountryID", String.Empty).Length = 0 Then
            ' A country stored in the session under Global_CountryID overrides the country from
            ' the customer's tax information.
            sCountryID = oClientInfo.oSessionCache.gsGetValue("DataView", "Info", "Global_CountryID", String.Empty)
        End If

        ' The join keeps only prices whose condition and country pair also exists in
        ' tdShipmentCountries.
        rs = grsGetDBRecordset(oClientInfo, "PriceType,Price", "tdShipmentCountryPrices INNER JOIN tdShipmentCountries on " & vbTab & _
                               " tdShipmentCountries.ShipmentCondName = tdShipmentCountryPrices.ShipmentCondName" & vbTab & _
                               " AND " & vbTab & _
                               "tdShipmentCountries.CountryID = tdShipmentCountryPrices.CountryID", _
                                "tdShipmentCountryPrices.CountryID=" & _
                               gsStr2Sql(sCountryID) & " AND tdShipmentCountryPrices.ShipmentCondName=" & gsStr2Sql(sShipmentType), "", "", wfEnumDataSources.wfDataSourceData)

        If Not rs.EOF Then
            cPrice = rs.Item("Price").cValue
            lPriceType = rs.Item("PriceType").lValue
        End If


        ' nun die versandkostensteuer berechnen
        If lProductTax <> lPriceType Then

            ' The tax group and key are resolved for the shipping product and today's date, so the
            ' position carries that product's tax rate.
            lTaxGroup = Tax.glGetTaxGroup(oClientInfo, True, lProductID, lSAProductTax, sVAT, -1)
            lTaxKey = Tax.glGetTaxKey(oClientInfo, lTaxGroup, sVAT, Date.Today)

            ' MwSteuer aus Basis = cPrice (aus tdShipmentCountryPrices)
            cTaxValue = Tax.gcGetTaxValue2(oClientInfo, lTaxKey, cPrice, lPriceType = -1)
            ' Price type -1 adds the computed tax and any other type subtracts it; the last
            ' argument of the tax call tells it which of these two cases applies.
            If lPriceType = -1 Then
                cPrice = cPrice + cTaxValue
            Else
                cPrice = cPrice - cTaxValue
            End If
        End If

        Return cPrice

    End Function


    ''' <summary>
    ''' ZahlungsBedingungenpreis ermitteln
    ''' </summary>
    ''' <param name="oClientInfo">ClientInfo des Benutzers</param>
    ''' <returns>Der Preis der Zahlungsposition</returns>
    ''' <remarks>
    ''' </remarks>
    Private Function mcGetPaymentPrice(ByVal oClientInfo As ClientInfo, ByVal sPayment As String, ByVal lCustomerID As Int32, _
                                   ByVal lProductID As Int32, ByVal sSACountry As String) As Decimal

        ' Performs the same calculation as mcGetShippingPrice, reading Price and PriceType from
        ' tdPaymentConditionCountries for the country and the numeric condition ID.
        Dim rs As Recordset = Nothing
        Dim cPrice As Decimal = 0
        Dim lPriceType As Int32 = 0
        Dim lProductTax As Int32 = 0
        Dim lTaxGroup As Int32 = 0
        Dim lTaxKey As Int32 = 0
        Dim cTaxValue As Decimal = 0
        Dim sCountryID As String = String.Empty
        Dim sVAT As String = String.Empty
        Dim lSAProductTax As Int32 = 0

        ' die Zahlungsposition ist Stellvertreter für die Steuerberechnung
        Call gbGetCustomerTaxInformation(oClientInfo, lCustomerID, sSACountry, sCountryID, lProductTax, sVAT, lSAProductTax)
        ' sonderfall, wenn beim anlegen der lieferadresse das Land überschrieben wurde
        If Not oClientInfo.oSessionCache.gsGetValue("DataView", "Info", "Global_CountryID", String.Empty).Length = 0 Then
            ' The session country overrides the customer's country, as in the shipping price.
            sCountryID = oClientInfo.oSessionCache.gsGetValue("DataView", "Info", "Global_CountryID", String.Empty)
        End If

        rs = grsGetDBRecordset(oClientInfo, "*", "tdPaymentConditionCountries", "CountryID=" & gsStr2Sql(sCountryID) & " AND ConditionID=" & glCInt(sPayment), "", "", wfEnumDataSources.wfDataSourceData)

        If Not rs.EOF Then
            cPrice = rs.Item("Price").cValue
            lPriceType = rs.Item("PriceType").lValue
        End If

        ' nun die Zahlungssteuer berechnen
        If lProductTax <> lPriceType Then
            lTaxGroup = Tax.glGetTaxGroup(oClientInfo, True, lProductID, lSAProductTax, sVAT, -1)
            lTaxKey = Tax.glGetTaxKey(oClientInfo, lTaxGroup, sVAT, Date.Today)

            ' MwSteuer aus Basis = cPrice (aus tdPaymentConditionCountries)
            cTaxValue = Tax.gcGetTaxValue2(oClientInfo, lTaxKey, cPrice, lPriceType = -1)
            ' Uses the same rule as for shipping: add the tax for price type -1, otherwise
            ' subtract it.
            If lPriceType = -1 Then
                cPrice = cPrice + cTaxValue
            Else
                cPrice = cPrice - cTaxValue
            End If
        End If

        Return cPrice

    End Function

#End Region


#Region "Warenkorb laden und speichern"

    ''' <summary>
    ''' Fills Members and Positions from the stored cart tables and/or the client value without
    ''' clearing them first. Stored data is used only when a cart ID is known and SaveShoppingCart
    ''' is 1. The client value is read when storage is off or when no visible (non-hidden) position
    ''' was found.
    ''' </summary>
    Private Function mbLoadShoppingCart(ByVal oClientInfo As ClientInfo) As Boolean

        Dim bAnyProductEnabled As Boolean
        Dim lShoppingCartID As Int32
        Dim rs As Recordset
        Dim oField As Field
        Dim sXML As String
        Dim oNode As XmlNode
        Dim oPos As ShoppingCartPos
        Dim oXmlDoc As XmlDocument = New XmlDocument
        Dim rsNew As Recordset
        Dim sValue As String
        Dim lSaveShoppingCart As Int32
        Dim lSelect As Int32

        If Members.lProp("AddressID", 0) <> 0 Then
            ' With an address, its stored cart is looked up and written to the session so that
            ' saves target the same cart; 0 is written when the address has none.
            lShoppingCartID = glGetDBValue(oClientInfo, "ShoppingCartID", "tdCMSShoppingCarts", "AddressID=" & Members.lProp("AddressID", 0), 0, wfEnumDataSources.wfDataSourceData)
            Call oClientInfo.oSessionCache.gbSetValue("DataView", "Info", "Global_ShoppingCartID", lShoppingCartID)
        Else
            ' Without an address, the session's cart ID is used, or 0 when none was set.
            lShoppingCartID = oClientInfo.oSessionCache.glGetValue("DataView", "Info", "Global_ShoppingCartID", 0)
        End If

        If lShoppingCartID <> 0 Then
            ' lSaveShoppingCart stays 0 when there is no cart ID, which skips the database path
            ' below.
            lSaveShoppingCart = glGetDBValue(oClientInfo, "PropertyValue", "tdCMSGeneralProperties", "PropertyName = 'SaveShoppingCart'", 0, wfEnumDataSources.wfDataSourceData)
        End If

        lSelect = lSaveShoppingCart

        Select Case lSelect

            ' Only value 1 reads from the database; other values go straight to the client-value
            ' check.
            Case 1

                rs = grsGetDBRecordset(oClientInfo, "*", "tdCMSShoppingCarts", "ShoppingCartID=" & lShoppingCartID, "", "", wfEnumDataSources.wfDataSourceData)

                If rs.EOF = False Then
                    lShoppingCartID = rs.Item("ShoppingCartID").lValue

                    sXML = rs.Item("CompleteInfo").sValue

                    If sXML <> "" Then
                        oXmlDoc = New XmlDocument
                        oXmlDoc.loadXML(sXML)

                        For Each oNode In oXmlDoc.documentElement.childNodes()
                            ' Header values from the CompleteInfo XML go to Members; Position
                            ' nodes in it are ignored because positions come from their own rows.
                            If oNode.nodeName <> "Position" Then Members.Prop(oNode.nodeName) = oNode.text
                        Next

                    End If

                    For Each oField In rs.Fields()
                        ' Table columns are applied after the XML, so a column overrides an XML
                        ' value of the same name; CompleteInfo and CreationDate are left out.
                        If oField.Name <> "CompleteInfo" And oField.Name <> "CreationDate" Then Members.Prop(oField.Name) = oField.sValue
                    Next

                    rsNew = grsGetDBRecordset(oClientInfo, "*", "tdCMSShoppingCartPos", "ShoppingCartID=" & lShoppingCartID, "", "", wfEnumDataSources.wfDataSourceData)

                    While rsNew.EOF = False
                        oPos = New ShoppingCartPos

                        ' A row is added only when it loads and its key is not present yet, so
                        ' entries already in memory win over stored rows.
                        If oPos.gbLoad(rsNew) AndAlso Not Positions.bItemExists(oPos.Members.lProp("ProductID", 0) & "_" & oPos.Members.lProp("VariantID", 0) & "_" & oPos.Members.lProp("CartID", 0)) Then
                            Positions.Add(oPos, _
                            oPos.Members.lProp("ProductID", 0) & "_" & _
                            oPos.Members.lProp("VariantID", 0) & "_" & _
                            oPos.Members.lProp("CartID", 0), -1, -1)
                        End If
                        ' MoveNext also runs for skipped rows, so the loop always advances.
                        rsNew.MoveNext()

                    End While

                End If

        End Select

        ' Merker ob mindestens eine unversteckte Position gefunden wurde
        bAnyProductEnabled = False

        For Each oPos In Positions
            ' Positions without the hidden marker count as visible; the shipping and payment
            ' positions alone do not make the cart count as filled.
            If oPos.Members.lProp(wfMemberHidden, 0) = 0 Then bAnyProductEnabled = True
        Next

        ' ohne gespeicherten Warenkorb oder ohne sichtbare Position den Warenkorb aus den Clientwerten laden
        If (lSaveShoppingCart = 0 Or bAnyProductEnabled = False) Then
            ' The client value is used when storage is off or when the stored cart has only hidden
            ' positions.
            sValue = ClientValues.gsGetClientValue(oClientInfo, "Portal_ShoppingCart", "")
            If sValue <> "" Then
                oXmlDoc = New XmlDocument
                oXmlDoc.loadXML(sValue)

                For Each oNode In oXmlDoc.documentElement.childNodes()
                    If oNode.nodeName = "Position" Then
                        oPos = New ShoppingCartPos
                        If oPos.gbLoad(oNode) Then
                            ' A client-value position replaces any in-memory entry with the same
                            ' key, unlike the database path above, which keeps the existing entry.
                            Call gbDeletePosition(oClientInfo, oPos.Members.lProp("ProductID", 0), oPos.Members.lProp("VariantID", 0), oPos.Members.lProp("CartID", 0))
                            Positions.Add(oPos, _
                            oPos.Members.lProp("ProductID", 0) & "_" & _
                            oPos.Members.lProp("VariantID", 0) & "_" & _
                            oPos.Members.lProp("CartID", 0), -1, -1)
                        End If
                    Else
                        ' Other nodes overwrite Members values, including those just read from the
                        ' database.
                        Members.Prop(oNode.nodeName) = oNode.text
                    End If
                Next oNode
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Writes the cart either to the Portal_ShoppingCart client value (path 0) or to
    ''' tdCMSShoppingCarts and tdCMSShoppingCartPos (path 1). The path is read from SaveShoppingCart
    ''' only when Members has a nonzero AddressID, so carts without an address always use the client
    ''' value. It returns True only when path 1 wrote at least one position.
    ''' </summary>
    Private Function mbSaveShoppingCart(ByVal oClientInfo As ClientInfo) As Boolean

        Dim lShoppingCartID As Int32
        Dim lPosID As Int32
        Dim lFunc As Int32
        Dim oField As Field
        Dim lSavePath As Int32
        Dim oPos As ShoppingCartPos
        Dim rs As Recordset
        Dim sStmt As String
        Dim lShoppingCartExpire As Int32
        Dim bRes As Boolean

        If Members.lProp("AddressID", 0) <> 0 Then
            lSavePath = glGetDBValue(oClientInfo, "PropertyValue", "tdCMSGeneralProperties", "PropertyName = 'SaveShoppingCart'", 0, wfEnumDataSources.wfDataSourceData)
        End If

        Select Case lSavePath

            Case 0

                If Positions.Count() > 0 Then
                    ' The full XML, positions included, is stored as the client value; an empty
                    ' cart clears it instead.
                    Call ClientValues.gbSetClientValue(oClientInfo, "Portal_ShoppingCart", msXML)
                Else
                    Call ClientValues.gbClearClientValue(oClientInfo, "Portal_ShoppingCart")
                End If

                lShoppingCartID = oClientInfo.oSessionCache.glGetValue("DataView", "Info", "Global_ShoppingCartID", 0)
                ' The header and position rows for the session's cart ID are removed, leaving the
                ' client value as the cart's only copy.
                Call glDBDelete(oClientInfo, "tdCMSShoppingCarts", "ShoppingCartID=" & lShoppingCartID)
                Call glDBDelete(oClientInfo, "tdCMSShoppingCartPos", "ShoppingCartID=" & lShoppingCartID)

            Case 1

                'vor dem Speichern den alten Warenkorb löschen
                Call ClientValues.gbClearClientValue(oClientInfo, "Portal_ShoppingCart")
                ' Path 1 rewrites the cart from scratch: the client value and all rows for the
                ' session cart ID are deleted, then everything is inserted again under the same
                ' ID.
                lShoppingCartID = oClientInfo.oSessionCache.glGetValue("DataView", "Info", "Global_ShoppingCartID", 0)
                Call glDBDelete(oClientInfo, "tdCMSShoppingCarts", "ShoppingCartID=" & lShoppingCartID)
                Call glDBDelete(oClientInfo, "tdCMSShoppingCartPos", "ShoppingCartID=" & lShoppingCartID)


                If Positions.Count() > 0 Then

                    ' A new ID is needed only when the session has no cart yet, and expired carts
                    ' are purged only at that point.
                    If lShoppingCartID = 0 Then
                        ' abgelaufene Warenkörbe löschen
                        lShoppingCartExpire = glGetDBValue(oClientInfo, "PropertyValue", "tdCMSGeneralProperties", "PropertyName = 'SaveShoppingCartDays'", 0, wfEnumDataSources.wfDataSourceData)

                        ' SaveShoppingCartDays of 0 or less disables expiry. For 30 days,
                        ' positions and carts with a CreationDate before now minus 30 days are
                        ' deleted, positions first through a join to their cart.
                        If lShoppingCartExpire > 0 Then
                            Call glDBDelete(oClientInfo, "tdCMSShoppingCartPos " & _
                                                         " from tdCMSShoppingCartPos left join tdCMSShoppingCarts " & _
                                                         "   on tdCMSShoppingCartPos.ShoppingCartID = tdCMSShoppingCarts.ShoppingCartID", _
                                                         "CreationDate < " & gsDate2Sql(Date.Now.AddDays(-lShoppingCartExpire)))
                            Call glDBDelete(oClientInfo, "tdCMSShoppingCarts " & _
                                                         " from tdCMSShoppingCarts left join tdCMSShoppingCartPos " & _
                                                         "   on tdCMSShoppingCartPos.ShoppingCartID = tdCMSShoppingCarts.ShoppingCartID", _
                                                         "CreationDate < " & gsDate2Sql(Date.Now.AddDays(-lShoppingCartExpire)))
                        End If

                        ' The new ID is stored in the session so that later loads and saves
                        ' address this cart.
                        lShoppingCartID = RecordID.glGetNextRecordID(oClientInfo, "tdCMSShoppingCarts")

                        Call oClientInfo.oSessionCache.gbSetValue("DataView", "Info", "Global_ShoppingCartID", lShoppingCartID)
                    End If

                    ' Only the key and the creation date are inserted; the remaining columns are
                    ' filled by the update built below.
                    sStmt = "INSERT INTO tdCMSShoppingCarts(ShoppingCartID,CreationDate) VALUES($1$,$2$)"
                    sStmt = Replace(sStmt, "$1$", lShoppingCartID, True)
                    sStmt = Replace(sStmt, "$2$", gsDate2Sql(Date.Now), True)

                    Call glDBExecute(oClientInfo, sStmt)

                    sStmt = ""
                    ' The 1=2 filter returns no rows but yields the table's column list, so each
                    ' date, long, number and string column is written from the Members value of
                    ' the same name.
                    rs = grsGetDBRecordset(oClientInfo, "*", "tdCMSShoppingCarts", "1=2", "", "", wfEnumDataSources.wfDataSourceData)

                    For Each oField In rs.Fields()
                        If oField.Name <> "ShoppingCartID" And oField.Name <> "CreationDate" And oField.Name <> "CompleteInfo" Then
                            If sStmt <> "" Then sStmt &= ","
                            Select Case oField.Type
                                Case wfEnumDataTypes.wfDataTypeDate
                                    sStmt &= oField.Name & "=" & gsDate2Sql(Members.dtProp(oField.Name, Nothing))
                                Case wfEnumDataTypes.wfDataTypeLong
                                    sStmt &= oField.Name & "=" & Members.lProp(oField.Name, 0)
                                Case wfEnumDataTypes.wfDataTypeNumber
                                    ' Str always writes a period as decimal separator, independent
                                    ' of the current culture.
                                    sStmt &= oField.Name & "=" & Str(Members.cProp(oField.Name, 0))
                                Case wfEnumDataTypes.wfDataTypeString
                                    sStmt &= oField.Name & "=" & gsStr2Sql(Members.sProp(oField.Name, ""))
                            End Select
                        End If
                    Next

                    If sStmt <> "" Then
                        Call glDBUpdate(oClientInfo, "tdCMSShoppingCarts", sStmt, "ShoppingCartID=" & lShoppingCartID)
                    End If

                    ' CompleteInfo receives the header XML without positions, which the loader
                    ' reads back into Members.
                    Call gbUpdateMemo(oClientInfo, "tdCMSShoppingCarts", "CompleteInfo", msXML(False), "ShoppingCartID=" & lShoppingCartID)

                    For Each oPos In Positions
                        ' An existing PosID is reused; positions without one get the next record
                        ' ID.
                        lPosID = oPos.Members.lProp("PosID", 0)
                        If lPosID = 0 Then lPosID = RecordID.glGetNextRecordID(oClientInfo, "tdCMSShoppingCartPos")

                        sStmt = "INSERT INTO tdCMSShoppingCartPos(PosID,ShoppingCartID) VALUES($1$,$2$)"
                        sStmt = Replace(sStmt, "$1$", lPosID, True)
                        sStmt = Replace(sStmt, "$2$", lShoppingCartID, True)

                        glDBExecute(oClientInfo, sStmt)

                        sStmt = ""
                        rs = grsGetDBRecordset(oClientInfo, "*", "tdCMSShoppingCartPos", "1=2", "", "", wfEnumDataSources.wfDataSourceData)

                        For Each oField In rs.Fields()
                            ' ShoppingCartID, PosID and CompletePosInfo are excluded because the
                            ' insert and the memo update below set them.
                            If oField.Name <> "ShoppingCartID" And oField.Name <> "PosID" And oField.Name <> "CompletePosInfo" Then
                                If sStmt <> "" Then sStmt &= ","
                                Select Case oField.Type
                                    Case wfEnumDataTypes.wfDataTypeDate
                                        sStmt &= oField.Name & "=" & gsDate2Sql(oPos.Members.dtProp(oField.Name, Nothing))
                                    Case wfEnumDataTypes.wfDataTypeLong
                                        sStmt &= oField.Name & "=" & oPos.Members.lProp(oField.Name, 0)
                                    Case wfEnumDataTypes.wfDataTypeNumber
                                        sStmt &= oField.Name & "=" & Str(oPos.Members.cProp(oField.Name, 0))
                                    Case wfEnumDataTypes.wfDataTypeString
                                        sStmt &= oField.Name & "=" & gsStr2Sql(oPos.Members.sProp(oField.Name, ""))
                                End Select
                            End If
                        Next

                        If sStmt <> "" Then
                            Call glDBUpdate(oClientInfo, "tdCMSShoppingCartPos", sStmt, "PosID=" & lPosID)
                        End If

                        ' The full position XML goes into CompletePosInfo in addition to the
                        ' column values.
                        Call gbUpdateMemo(oClientInfo, "tdCMSShoppingCartPos", "CompletePosInfo", oPos.sXML, "PosID=" & lPosID)

                        ' bRes becomes True once any position is written; with no positions, and
                        ' on path 0, False is returned.
                        bRes = True

                    Next oPos

                End If
        End Select

        Return bRes

    End Function

#End Region

End Class
