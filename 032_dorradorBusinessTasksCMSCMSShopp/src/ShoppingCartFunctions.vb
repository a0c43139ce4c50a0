' Static helpers for a web-shop cart. Each changing call loads a ShoppingCart for a cart ID and
' raises a before event that can veto the change. It then edits positions, raises an after event
' and saves, and finally re-applies the cart's shipping condition and payment type so that their
' hidden positions match the new contents. Read-only helpers count positions, total prices and
' weights, and group taxes by tax key for the customer that glGetCustomerID resolves. Shipment
' costs come from country tables first and, if those give nothing, from country-group tables,
' using tiered scale prices and an exemption threshold; gbConvertAmount aligns each stored
' amount's price type with the customer's. No state is kept between calls and every method reloads
' the cart from storage, so a change must be saved before any helper that reloads can see it.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.BusinessTasks.Base
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods

''' <summary>
''' Klasse mit Funktionen zur Behandlung des Warenkorbs
''' </summary>
Public Class ShoppingCartFunctions

    ''' <summary>fügt dem Warenkorb eine Position hinzu</summary>
    ''' <param name="oClientInfo">Datenklasse</param>
    ''' <param name="lProductID">ID des Produktes das hinzugefügt werden soll</param>
    Public Shared Function gbAddProduct(ByVal oClientInfo As ClientInfo, _
                                        ByVal lProductID As Integer) As Boolean
        ' Shortest add overload. It fills in variant 0, quantity 1 and an empty unit, and through
        ' the five-argument overload also cart 0. Every add path ends in the six-argument version
        ' below.
        Return gbAddProduct(oClientInfo, lProductID, 0, 1, "")
    End Function
    ''' <summary>fügt dem Warenkorb eine Position hinzu</summary>
    ''' <param name="oClientInfo">Datenklasse</param>
    ''' <param name="lProductID">ID des Produktes das hinzugefügt werden soll</param>
    ''' <param name="lVariantID">ID der Variante die hinzugefügt werden soll</param>
    Public Shared Function gbAddProduct(ByVal oClientInfo As ClientInfo, _
                                        ByVal lProductID As Integer, _
                                        ByVal lVariantID As Integer) As Boolean
        ' Keeps the given variant and defaults to quantity 1, an empty unit and, further down the
        ' chain, cart 0.
        Return gbAddProduct(oClientInfo, lProductID, lVariantID, 1, "")
    End Function
    ''' <summary>fügt dem Warenkorb eine Position hinzu</summary>
    ''' <param name="oClientInfo">Datenklasse</param>
    ''' <param name="lProductID">ID des Produktes das hinzugefügt werden soll</param>
    ''' <param name="lVariantID">ID der Variante die hinzugefügt werden soll</param>
    ''' <param name="cQuantity">hinzuzufügende Menge</param>
    Public Shared Function gbAddProduct(ByVal oClientInfo As ClientInfo, _
                                        ByVal lProductID As Integer, _
                                        ByVal lVariantID As Integer, _
                                        ByVal cQuantity As Decimal) As Boolean
        ' Passes an empty unit, and cart 0 is added one level further down.
        Return gbAddProduct(oClientInfo, lProductID, lVariantID, cQuantity, "")
    End Function
    ''' <summary>fügt dem Warenkorb eine Position hinzu</summary>
    ''' <param name="oClientInfo">Datenklasse</param>
    ''' <param name="lProductID">ID des Produktes das hinzugefügt werden soll</param>
    ''' <param name="lVariantID">ID der Variante die hinzugefügt werden soll</param>
    ''' <param name="cQuantity">hinzuzufügende Menge</param>
    ''' <param name="sUnit">verwendete Mengeneinheit</param>
    Public Shared Function gbAddProduct(ByVal oClientInfo As ClientInfo, _
                                        ByVal lProductID As Integer, _
                                        ByVal lVariantID As Integer, _
                                        ByVal cQuantity As Decimal, _
                                        ByVal sUnit As String) As Boolean
        ' Last step of the overload chain: the cart ID defaults to 0 before the full add runs.
        Return gbAddProduct(oClientInfo, lProductID, lVariantID, cQuantity, sUnit, 0)
    End Function
    ''' <summary>fügt dem Warenkorb eine Position hinzu</summary>
    ''' <param name="oClientInfo">Datenklasse</param>
    ''' <param name="lProductID">ID des Produktes das hinzugefügt werden soll</param>
    ''' <param name="lVariantID">ID der Variante die hinzugefügt werden soll</param>
    ''' <param name="cQuantity">hinzuzufügende Menge</param>
    ''' <param name="sUnit">verwendete Mengeneinheit</param>
    Public Shared Function gbAddProduct(ByVal oClientInfo As ClientInfo, _
                                        ByVal lProductID As Integer, _
                                        ByVal lVariantID As Integer, _
                                        ByVal cQuantity As Decimal, _
                                        ByVal sUnit As String, _
                                        ByVal lCartID As Integer) As Boolean
        ' Steps run in a fixed order: load, before event, add position, after event, save. The
        ' result keeps the function's default of False on every Exit Try and on any exception,
        ' because the Catch is empty and only the final assignment sets True. Unlike the quantity,
        ' property and delete methods, this path does not re-apply the shipping condition or
        ' payment type after saving.
        Dim oShoppingCart As New ShoppingCart
        Try
            If Not oShoppingCart.gbLoad(oClientInfo, lCartID) Then
                oClientInfo.LogSysEvent("Portal:Fehler beim Laden des Warenkorbes")
                Exit Try
            End If
            Dim sError As String = String.Empty
            ' The before event gets the key string productID;variantID;cartID (for example
            ' "17;0;0") together with the loaded cart. If a handler refuses, nothing is added, yet
            ' the function still returns True and puts the handler's message into oErrors. Callers
            ' must check oErrors to tell a veto from a successful add.
            If Not Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShoppingCart", "AddProduct", lProductID & ";" & lVariantID & ";" & lCartID, oShoppingCart, sError) Then
                gbAddProduct = True
                oClientInfo.oErrors.bAdd(sError)
                Exit Try
            End If
            ' The cart object adds the position in memory. A failure is logged with the product ID
            ' and leaves the result False, and nothing is saved.
            If Not oShoppingCart.gbAddPosition(oClientInfo, lProductID, lVariantID, cQuantity, sUnit, lCartID) Then
                oClientInfo.LogSysEvent("Portal:Fehler beim Hinzufügen der Position - ProductID:" & lProductID)
                Exit Try
            End If
            ' If the after event refuses, the method returns False before gbSave. The added
            ' position then exists only in this in-memory cart and is discarded.
            If Not Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "ShoppingCart", "AddProduct", lProductID & ";" & lVariantID & ";" & lCartID, oShoppingCart) Then
                Return False
            End If
            ' Only this save writes the new position to storage. A failed save is logged and the
            ' function returns False.
            If Not oShoppingCart.gbSave(oClientInfo) Then
                oClientInfo.LogSysEvent("Portal:Fehler beim Speichern des Warenkorbes")
                Exit Try
            End If

            gbAddProduct = True
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>setzt die Menge einer Position</summary>
    ''' <param name="oClientInfo">Datenklasse</param>
    ''' <param name="lProductID">ID des Produktes</param>
    ''' <param name="lVariantID">ID der Variante</param>
    ''' <param name="lCartID">ID des Warenkorbes</param>
    ''' <param name="cQuantity">hinzuzufügende Menge</param>
    ''' <param name="sUnit">verwendete Mengeneinheit</param>
    Public Shared Function gbSetQuantity(ByVal oClientInfo As ClientInfo, _
                                        ByVal lProductID As Integer, _
                                        ByVal lVariantID As Integer, _
                                        ByVal cQuantity As Decimal, _
                                        ByVal sUnit As String, _
                                        ByVal lCartID As Integer) As Boolean
        ' Follows the same load, before-event, change, after-event, save order as gbAddProduct,
        ' then re-applies the shipping condition and the payment type. The result is False on any
        ' Exit Try, early Return False or swallowed exception. A before-event veto returns True
        ' and queues its message in oErrors.
        Dim oShoppingCart As New ShoppingCart
        Try
            If Not oShoppingCart.gbLoad(oClientInfo, lCartID) Then
                oClientInfo.LogSysEvent("Portal:Fehler beim Laden des Warenkorbes")
                Exit Try
            End If
            Dim sError As String = String.Empty
            ' The event key string has the same productID;variantID;cartID form as in the add
            ' path, so handlers can tell the position apart from the event name SetQuantity.
            If Not Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShoppingCart", "SetQuantity", lProductID & ";" & lVariantID & ";" & lCartID, oShoppingCart, sError) Then
                gbSetQuantity = True
                oClientInfo.oErrors.bAdd(sError)
                Exit Try
            End If
            ' Replaces the quantity of the matching position in memory. A failure is logged with
            ' the product ID and nothing is saved.
            If Not oShoppingCart.gbSetQuantity(oClientInfo, lProductID, lVariantID, cQuantity, sUnit, lCartID) Then
                oClientInfo.LogSysEvent("Portal:Fehler beim Setzen der Positionsmenge - ProductID:" & lProductID)
                Exit Try
            End If
            ' Returning here skips the save, so the new quantity is lost whenever the after event
            ' refuses.
            If Not Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "ShoppingCart", "SetQuantity", lProductID & ";" & lVariantID & ";" & lCartID, oShoppingCart) Then
                Return False
            End If
            If Not oShoppingCart.gbSave(oClientInfo) Then
                oClientInfo.LogSysEvent("Portal:Fehler beim Speichern des Warenkorbes")
                Exit Try
            End If
            ' Re-applying must come after the save above. gbSetShippingCondition and
            ' gbSetPaymentType each load the cart fresh from storage, so calling them earlier
            ' would compute costs from the old quantities. The names come from the hidden
            ' positions of this in-memory cart, and an empty string is passed on when no such
            ' position exists.
            Dim sShipConds As String = gsGetShipmentConditionName(oShoppingCart, lCartID)
            If Not gbSetShippingCondition(oClientInfo, sShipConds, lCartID) Then
                Return False
            End If
            ' Payment is re-applied only after shipping has been saved by its own call. Each call
            ' reloads and saves the cart, so the payment step sees the refreshed shipping
            ' position.
            Dim sPaymentType As String = gsGetPaymentTypeName(oShoppingCart, lCartID)
            If Not gbSetPaymentType(oClientInfo, sPaymentType, lCartID) Then
                Return False
            End If

            gbSetQuantity = True
        Catch ex As Exception

        End Try

    End Function
    ''' <summary>Setzt ein Produktproperty</summary>
    ''' <param name="oClientInfo">Datenklasse</param>
    ''' <param name="lProductID">ID des Produktes für das das Property gesetzt werden soll</param>
    ''' <param name="lVariantID">ID der Variante</param>
    ''' <param name="lCartID">ID des Warenkorbes</param>
    ''' <param name="sPropName">Name des Propertys</param>
    ''' <param name="sPropValue">Wert der gesetzt werden soll</param>
    Public Shared Function gbSetProperty(ByVal oClientInfo As ClientInfo, _
                                        ByVal lProductID As Integer, _
                                        ByVal lVariantID As Integer, _
                                        ByVal lCartID As Integer, _
                                        ByVal sPropName As String, _
                                        ByVal sPropValue As String) As Boolean
        ' Follows the same order as gbSetQuantity, but changes a free-form member of one position
        ' instead of calling a cart method. Any exception, including one raised on a position that
        ' cannot be found, leaves the result False.
        Dim oShoppingCart As New ShoppingCart
        Try
            If Not oShoppingCart.gbLoad(oClientInfo, lCartID) Then
                oClientInfo.LogSysEvent("Portal:Fehler beim Laden des Warenkorbes")
                Exit Try
            End If
            Dim oPosition As ShoppingCartPos = Nothing
            Dim sError As String = String.Empty
            ' A veto returns True without changing the property and adds the handler's message to
            ' oErrors.
            If Not Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShoppingCart", "SetProperty", lProductID & ";" & lVariantID & ";" & lCartID, oShoppingCart, sError) Then
                gbSetProperty = True
                oClientInfo.oErrors.bAdd(sError)
                Exit Try
            End If
            ' oPosition looks up the existing position by product, variant and cart ID. The value
            ' is written into its Members bag by name and reaches storage only through the gbSave
            ' below.
            oPosition = oShoppingCart.oPosition(oClientInfo, lProductID, lVariantID, lCartID)
            oPosition.Members.Prop(sPropName) = sPropValue
            ' If the after event refuses, the method returns before saving, so the property change
            ' is dropped.
            If Not Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "ShoppingCart", "SetProperty", lProductID & ";" & lVariantID & ";" & lCartID, oShoppingCart) Then
                Return False
            End If
            If Not oShoppingCart.gbSave(oClientInfo) Then
                oClientInfo.LogSysEvent("Portal:Fehler beim Speichern des Warenkorbes")
                Exit Try
            End If

            ' The shipping condition and payment type are re-applied after the save because both
            ' helpers reload the cart and would not see an unsaved property.
            Dim sShipConds As String = gsGetShipmentConditionName(oShoppingCart, lCartID)
            If Not gbSetShippingCondition(oClientInfo, sShipConds, lCartID) Then
                Return False
            End If
            Dim sPaymentType As String = gsGetPaymentTypeName(oShoppingCart, lCartID)
            If Not gbSetPaymentType(oClientInfo, sPaymentType, lCartID) Then
                Return False
            End If

            gbSetProperty = True
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>löscht eine Position aus einem Warenkorb</summary>
    ''' <param name="oClientInfo">Datenklasse</param>
    ''' <param name="lProductID">ID des zu löschenden Produktes</param>
    ''' <param name="lVariantID">ID der zu löschenden Variante</param>
    Public Shared Function gbDeleteProduct(ByVal oClientInfo As ClientInfo, _
                                        ByVal lProductID As Integer, _
                                        ByVal lVariantID As Integer) As Boolean
        ' Deletes from cart 0.
        Return gbDeleteProduct(oClientInfo, lProductID, lVariantID, 0)
    End Function
    ''' <summary>löscht eine Position aus einem Warenkorb</summary>
    ''' <param name="oClientInfo">Datenklasse</param>
    ''' <param name="lProductID">ID des zu löschenden Produktes</param>
    ''' <param name="lVariantID">ID der zu löschenden Variante</param>
    Public Shared Function gbDeleteProduct(ByVal oClientInfo As ClientInfo, _
                                    ByVal lProductID As Integer, _
                                    ByVal lVariantID As Integer, _
                                    ByVal lCartID As Integer) As Boolean
        ' Follows the same order as the other changing methods, with deletion as the change step,
        ' then saves and re-applies shipping and payment. Exceptions are swallowed and leave the
        ' result False.
        Dim oShoppingCart As New ShoppingCart
        Try
            If Not oShoppingCart.gbLoad(oClientInfo, lCartID) Then
                oClientInfo.LogSysEvent("Portal:Fehler beim Laden des Warenkorbes")
                Exit Try
            End If
            Dim sError As String = String.Empty
            ' A veto returns True, keeps the position and records the handler's message in
            ' oErrors.
            If Not Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShoppingCart", "DeleteProduct", lProductID & ";" & lVariantID & ";" & lCartID, oShoppingCart, sError) Then
                gbDeleteProduct = True
                oClientInfo.oErrors.bAdd(sError)
                Exit Try
            End If
            ' The result of gbDeletePosition is not checked. A position that is not found still
            ' lets the after event, the save and the re-application run, and the method can return
            ' True.
            oShoppingCart.gbDeletePosition(oClientInfo, lProductID, lVariantID, lCartID)
            If Not Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "ShoppingCart", "DeleteProduct", lProductID & ";" & lVariantID & ";" & lCartID, oShoppingCart) Then
                Return False
            End If
            ' The deletion is persisted here, before the re-application helpers reload the cart.
            If Not oShoppingCart.gbSave(oClientInfo) Then
                oClientInfo.LogSysEvent("Portal:Fehler beim Speichern des Warenkorbes")
                Exit Try
            End If

            ' If the removed position was the hidden shipping or payment position, its name is no
            ' longer found. The helpers are then called with an empty string.
            Dim sShipConds As String = gsGetShipmentConditionName(oShoppingCart, lCartID)
            If Not gbSetShippingCondition(oClientInfo, sShipConds, lCartID) Then
                Return False
            End If
            Dim sPaymentType As String = gsGetPaymentTypeName(oShoppingCart, lCartID)
            If Not gbSetPaymentType(oClientInfo, sPaymentType, lCartID) Then
                Return False
            End If

            gbDeleteProduct = True
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Setzt eine neue Versandart und aktualisiert die Versandkosten
    ''' </summary>
    ''' <param name="oClientInfo">Datenklasse</param>
    ''' <param name="sShippingCondition">Name der neuen Versandart</param>
    ''' <returns>True/False</returns>
    Public Shared Function gbSetShippingCondition(ByVal oClientInfo As ClientInfo, _
                                                  ByVal sShippingCondition As String) As Boolean
        ' Targets cart 0.
        Return gbSetShippingCondition(oClientInfo, sShippingCondition, 0)
    End Function
    ''' <summary>
    ''' Setzt eine neue Versandart und aktualisiert die Versandkosten
    ''' </summary>
    ''' <param name="oClientInfo">Datenklasse</param>
    ''' <param name="sShippingCondition">Name der neuen Versandart</param>
    ''' <returns>True/False</returns>
    Public Shared Function gbSetShippingCondition(ByVal oClientInfo As ClientInfo, _
                                                  ByVal sShippingCondition As String, _
                                                  ByVal lCartID As Integer) As Boolean
        ' No events are raised here. The cart is loaded on its own, so when the changing methods
        ' call this helper it sees only what they have already saved.
        Dim oShoppingCart As New ShoppingCart
        Try
            If Not oShoppingCart.gbLoad(oClientInfo, lCartID) Then
                oClientInfo.LogSysEvent("Portal:Fehler beim Laden des Warenkorbes")
                Exit Try
            End If

            ' The Boolean from gbCheckShipping is discarded. The cart is saved and True is
            ' returned even if the check reports failure, and only load, save or an exception lead
            ' to False.
            Call oShoppingCart.gbCheckShipping(oClientInfo, sShippingCondition, lCartID)
            If Not oShoppingCart.gbSave(oClientInfo) Then
                oClientInfo.LogSysEvent("Portal:Fehler beim Speichern des Warenkorbes")
                Exit Try
            End If

            ' True means only that the cart was loaded and saved.
            gbSetShippingCondition = True
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Setzt eine neue Zahlungsart und aktualisiert die Zahlungskosten
    ''' </summary>
    ''' <param name="oClientInfo">Datenklasse</param>
    ''' <param name="sPaymentType">Name der neuen Zahlungsart</param>
    ''' <returns>True/False</returns>
    Public Shared Function gbSetPaymentType(ByVal oClientInfo As ClientInfo, _
                                            ByVal sPaymentType As String) As Boolean
        ' Targets cart 0.
        Return gbSetPaymentType(oClientInfo, sPaymentType, 0)
    End Function
    ''' <summary>
    ''' Setzt eine neue Zahlungsart und aktualisiert die Zahlungskosten
    ''' </summary>
    ''' <param name="oClientInfo">Datenklasse</param>
    ''' <param name="sPaymentType">Name der neuen Zahlungsart</param>
    ''' <returns>True/False</returns>
    Public Shared Function gbSetPaymentType(ByVal oClientInfo As ClientInfo, _
                                            ByVal sPaymentType As String, _
                                            ByVal lCartID As Integer) As Boolean
        ' Mirrors gbSetShippingCondition: load a fresh copy, apply the payment type, save. No
        ' events are raised.
        Dim oShoppingCart As New ShoppingCart
        Try
            If Not oShoppingCart.gbLoad(oClientInfo, lCartID) Then
                oClientInfo.LogSysEvent("Portal:Fehler beim Laden des Warenkorbes")
                Exit Try
            End If

            ' As with shipping, the result of gbCheckPayment is ignored, and only a failed load or
            ' save or an exception makes the method return False.
            Call oShoppingCart.gbCheckPayment(oClientInfo, sPaymentType, lCartID)
            If Not oShoppingCart.gbSave(oClientInfo) Then
                oClientInfo.LogSysEvent("Portal:Fehler beim Speichern des Warenkorbes")
                Exit Try
            End If

            gbSetPaymentType = True
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Gibt die ID des aktuellen Portal-Shop-Kunden zurück
    ''' </summary>
    ''' <param name="oClientInfo">Datenklasse</param>
    ''' <returns>Primärschlüssel des Kunden. In Fehlerfall NULL</returns>
    Public Shared Function glGetCustomerID(ByVal oClientInfo As ClientInfo) As Integer
        ' Finds the customer through a chain of fallbacks in which 0 means "not found yet". In
        ' delivery-template mode (the CMS property UseDeliveryTemplateCustomer is -1 for CMSID 1),
        ' the session's Global_CountryID chooses tdCountries.DefaultCustomer, or else the default
        ' customer of that country's group. The chain then tries the session's Global_CustomerID,
        ' the default customer of the country marked Webshopdefault, that of the group so marked,
        ' and finally the general property Template_WebShopCustomer.
        Dim lResult As Integer = 0
        Dim sCountryID As String
        If glGetDBValue(oClientInfo, "PropertyValue", "tdCMSGeneralProperties", "PropertyName=" & gsStr2Sql("UseDeliveryTemplateCustomer") & " AND CMSID=1", 0, PublicEnums.wfEnumDataSources.wfDataSourceData) = -1 Then
            sCountryID = oClientInfo.oSessionCache.gsGetValue("DataView", "Info", "Global_CountryID", String.Empty)
            ' An empty session country skips both country lookups, so the chain goes on with the
            ' session customer.
            If sCountryID.Length > 0 Then
                lResult = glGetDBValue(oClientInfo, "DefaultCustomer", "tdCountries", "CountryID=" & gsStr2Sql(sCountryID), 0, PublicEnums.wfEnumDataSources.wfDataSourceData)
                If lResult = 0 Then
                    ' The join matches the country's CountryGroup column to CountryGroupName, so
                    ' this lookup runs only when the country row itself had no default customer.
                    lResult = glGetDBValue(oClientInfo, "cg.DefaultCustomer", "tdCountries c LEFT JOIN tdCountryGroups cg ON c.CountryGroup=cg.CountryGroupName", "c.CountryID=" & gsStr2Sql(sCountryID), 0, PublicEnums.wfEnumDataSources.wfDataSourceData)
                End If
            End If
        End If

        ' Example: with delivery-template mode off and a session holding Global_CustomerID 42, the
        ' result is 42. A guest session holding 0 continues to the default country of the web
        ' shop.
        If lResult = 0 Then
            lResult = oClientInfo.oSessionCache.glGetValue("DataView", "Info", "Global_CustomerID", 0)
        End If
        If lResult = 0 Then
            lResult = glGetDBValue(oClientInfo, "DefaultCustomer", "tdCountries", "Webshopdefault=-1", 0, PublicEnums.wfEnumDataSources.wfDataSourceData)
        End If
        If lResult = 0 Then
            lResult = glGetDBValue(oClientInfo, "DefaultCustomer", "tdCountryGroups", "WebshopDefault=-1", 0, PublicEnums.wfEnumDataSources.wfDataSourceData)
        End If
        ' Last resort. If this property also gives 0, the method returns 0, and callers then query
        ' customer tables with CustomerID=0.
        If lResult = 0 Then
            lResult = Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "Template_WebShopCustomer")
        End If

        Return lResult
    End Function
    ''' <summary>
    ''' Gibt die Steuern des Warenkorbs zurück
    ''' </summary>
    ''' <param name="oclientinfo">Datenklasse</param>
    ''' <returns>Collection von ShoppingCartTax</returns>
    Public Shared Function gcolTaxes(ByVal oclientinfo As ClientInfo) As Collection
        ' Taxes of cart 0.
        Return gcolTaxes(oclientinfo, 0)
    End Function
    ''' <summary>
    ''' Gibt die Steuern des Warenkorbs zurück
    ''' </summary>
    ''' <param name="oclientinfo">Datenklasse</param>
    ''' <param name="lCartID">Der Index des Warenkorbs</param>
    ''' <returns>Collection von ShoppingCartTax</returns>
    Public Shared Function gcolTaxes(ByVal oclientinfo As ClientInfo, ByVal lCartID As Integer) As Collection
        ' cTaxSum and lPriceType are local here, so the totals returned by reference from the full
        ' overload are dropped and only the collection is returned. If the cart fails to load, an
        ' empty collection is returned and the failure is logged.
        Dim cTaxSum As Decimal, lPriceType As Integer

        Dim oShoppingCart As New ShoppingCart
        If Not oShoppingCart.gbLoad(oclientinfo, lCartID) Then
            oclientinfo.LogSysEvent("Portal:Fehler beim Laden des Warenkorbes")
            Return New Collection
        End If

        ' No delivery country is passed, so the customer's own taxation rule applies.
        Return gcolTaxes(oclientinfo, oShoppingCart, cTaxSum, lPriceType, lCartID, String.Empty)
    End Function
    ''' <summary>
    ''' Gibt die Steuern des Warenkorbs zurück
    ''' </summary>
    ''' <param name="oclientinfo">Datenklasse</param>
    ''' <param name="oShoppingCart">Warenkorb</param>
    ''' <param name="cTaxSum">Summe über alle Steuern in Kundenpreisen (return)</param>
    ''' <param name="lPriceType">Preistyp 0=Brutto 1=Netto (return)</param>
    ''' <returns>Collection von ShoppingCartTax</returns>
    Public Shared Function gcolTaxes(ByVal oclientinfo As ClientInfo, ByVal oShoppingCart As ShoppingCart, ByRef cTaxSum As Decimal, ByRef lPriceType As Integer) As Collection
        ' The caller supplies an already loaded cart. Cart 0 is used and no delivery country is
        ' given, while the total and the price type are still returned by reference.
        Return gcolTaxes(oclientinfo, oShoppingCart, cTaxSum, lPriceType, 0, String.Empty)
    End Function
    ''' <summary>
    ''' Gibt die Steuern des Warenkorbs zurück
    ''' </summary>
    ''' <param name="oclientinfo">Datenklasse</param>
    ''' <param name="oShoppingCart">Warenkorb</param>
    ''' <param name="cTaxSum">Summe über alle Steuern in Kundenpreisen (return)</param>
    ''' <param name="lPriceType">Preistyp 0=Brutto 1=Netto (return)</param>
    ''' <returns>Collection von ShoppingCartTax</returns>
    Public Shared Function gcolTaxes(ByVal oclientinfo As ClientInfo, ByVal oShoppingCart As ShoppingCart, ByRef cTaxSum As Decimal, ByRef lPriceType As Integer, ByVal lCartID As Integer) As Collection
        ' Same as the full overload with an empty delivery country.
        Return gcolTaxes(oclientinfo, oShoppingCart, cTaxSum, lPriceType, lCartID, String.Empty)
    End Function
    ''' <summary>
    ''' Gibt die Steuern des Warenkorbs zurück
    ''' </summary>
    ''' <param name="oclientinfo">Datenklasse</param>
    ''' <param name="oShoppingCart">Warenkorb</param>
    ''' <param name="cTaxSum">Summe über alle Steuern in Kundenpreisen (return)</param>
    ''' <param name="lPriceType">Preistyp 0=Brutto 1=Netto (return)</param>
    ''' <returns>Collection von ShoppingCartTax</returns>
    Public Shared Function gcolTaxes(ByVal oclientinfo As ClientInfo, ByVal oShoppingCart As ShoppingCart, ByRef cTaxSum As Decimal, ByRef lPriceType As Integer, ByVal lCartID As Integer, ByVal sSACountry As String) As Collection
        ' Adds up tax for each position of one cart and groups the amounts into ShoppingCartTax
        ' entries keyed by tax key. It also returns the overall sum and the customer's price type
        ' by reference. The tax group and tax key depend on the product, the customer's taxation
        ' rule and the customer's TaxEUCountry, and keys are resolved for today's date.
        Dim cTax As Decimal, oPosition As ShoppingCartPos, oCartTax As ShoppingCartTax
        Dim lCustomerID As Integer, lProductID As Integer, cPrice As Decimal
        Dim lTaxGroupNo As Integer, lTaxKey As Integer, lTaxation As Integer
        Dim rs As Recordset, sCustomerEuCountry As String

        Dim c As New Collection

        Try
            ' cTaxSum is reset first, so the value returned by reference covers only this cart,
            ' even if the caller passes a variable that already holds a value.
            cTaxSum = 0

            ' The customer is resolved again here and not taken from the cart, so taxes follow
            ' whatever glGetCustomerID currently resolves.
            lCustomerID = glGetCustomerID(oclientinfo)

            rs = grsGetDBRecordset(oclientinfo, "TaxEUCountry,PriceType", "tdCustomers INNER JOIN tdAddresses on tdAddresses.AddressID = tdCustomers.AddressID", "CustomerID=" & lCustomerID)

            ' In delivery-template mode an empty string replaces the delivery country, so the
            ' taxation rule comes from the customer alone. Otherwise sSACountry is passed to
            ' glGetCustomerDeliveryTax.
            If glGetDBValue(oclientinfo, "PropertyValue", "tdCMSGeneralProperties", "PropertyName=" & gsStr2Sql("UseDeliveryTemplateCustomer") & " AND CMSID=1", 0, PublicEnums.wfEnumDataSources.wfDataSourceData) = -1 Then
                lTaxation = Sys.Main.Tax.glGetCustomerDeliveryTax(oclientinfo, lCustomerID, String.Empty)
            Else
                lTaxation = Sys.Main.Tax.glGetCustomerDeliveryTax(oclientinfo, lCustomerID, sSACountry)
            End If
            ' lPriceType goes back to the caller and also sets the tax mode below, where the
            ' comparison lPriceType = 0 becomes the flag passed to gcGetTaxValue2.
            lPriceType = rs.Fields("PriceType").lValue
            sCustomerEuCountry = rs.Fields("TaxEUCountry").sValue

            For Each oPosition In oShoppingCart.Positions
                ' Only positions of the requested cart contribute. Positions of other carts in the
                ' loaded set are skipped.
                If oPosition.Members.lProp("CartID") = lCartID Then
                    lProductID = oPosition.Members.lProp("ProductID")


                    ' Each position is priced for the resolved customer, and this price is the
                    ' base for the tax.
                    cPrice = oPosition.gcGetPrice(oclientinfo, lCustomerID, False)
                    lTaxGroupNo = Sys.Main.Tax.glGetTaxGroup(oclientinfo, True, lProductID, lTaxation, sCustomerEuCountry, -1)
                    lTaxKey = Sys.Main.Tax.glGetTaxKey(oclientinfo, lTaxGroupNo, sCustomerEuCountry, Date.Today)

                    ' A VB Collection throws when a key is missing, and this Catch creates the
                    ' missing entry. The first position with a given tax key adds a
                    ' ShoppingCartTax under "Tax" & key, and later positions reuse it. Example:
                    ' positions with keys 3, 3 and 5 produce two entries, Tax3 and Tax5.
                    Try
                        oCartTax = c.Item("Tax" & lTaxKey)
                    Catch ex As Exception
                        oCartTax = New ShoppingCartTax
                        oCartTax.lTaxKey = lTaxKey
                        c.Add(oCartTax, "Tax" & lTaxKey)
                    End Try

                    ' The comparison lPriceType = 0 tells gcGetTaxValue2 how to read cPrice, so
                    ' the same price can give a different tax for customers of different price
                    ' types.
                    cTax = Sys.Main.Tax.gcGetTaxValue2(oclientinfo, lTaxKey, cPrice, lPriceType = 0)

                    ' Each tax goes into both its key's entry and cTaxSum, so cTaxSum equals the
                    ' sum of all entries. Example: 1.90 and 0.70 under key 3 and 0.35 under key 5
                    ' give Tax3 = 2.60, Tax5 = 0.35 and cTaxSum = 2.95.
                    oCartTax.cAmount = oCartTax.cAmount + cTax
                    cTaxSum = cTaxSum + cTax
                End If
            Next

            Return c
        Catch ex As Exception
            ' Any exception returns an empty collection, while cTaxSum keeps whatever was added
            ' before the failure.
            Return New Collection
        End Try
    End Function
    ''' <summary>
    ''' Speichert die Stammdaten des bekannten Kunden
    ''' </summary>
    ''' <param name="oClientInfo">Datenklasse</param>
    ''' <param name="lAddressID">ID des Kunden</param>
    ''' <param name="lAddressSubID">ID der Ansprechpartners</param>
    ''' <param name="lSubType">Type des Ansprechpartners</param>
    Public Shared Function gbSetLoginInfo(ByVal oclientinfo As ClientInfo, _
                                          ByVal lAddressID As Integer, _
                                          ByVal lAddressSubID As Integer, _
                                          ByVal lSubType As Integer) As Boolean
        ' Runs for an address that has just logged in. It loads cart 0 using lAddressID, picks a
        ' shipping condition and a payment type, applies both to the in-memory cart and saves
        ' once. Each failed step is logged and returns False, and exceptions are not caught here.
        Dim sShipConds As String = ""
        Dim sPaymentType As String = ""
        Dim oShoppingCart As New ShoppingCart
        If Not oShoppingCart.gbLoad(oclientinfo, 0, lAddressID) Then
            oclientinfo.LogSysEvent("Portal:Fehler beim Laden des Warenkorbes")
            Exit Function
        End If

        ' If GetShipmentConditionOnLogIn is set, the ShipmentCondition stored for the customer
        ' takes precedence. If the property is unset or the stored value is empty, the condition
        ' already on the cart is used.
        If gbGetDBValue(oclientinfo, "PropertyValue", "tdCMSGeneralProperties", "PropertyName=" & gsStr2Sql("GetShipmentConditionOnLogIn"), False, PublicEnums.wfEnumDataSources.wfDataSourceData) Then
            sShipConds = gsGetDBValue(oclientinfo, "ShipmentCondition", "tdCustomers", "AddressID=" & lAddressID)
        End If
        If sShipConds.Length = 0 Then
            sShipConds = gsGetShipmentConditionName(oShoppingCart, 0)
        End If
        ' Applied to the in-memory cart, not through gbSetShippingCondition. If this step fails,
        ' nothing has been saved yet, so storage is left unchanged.
        If Not oShoppingCart.gbCheckShipping(oclientinfo, sShipConds, 0) Then
            oclientinfo.LogSysEvent("Portal:Fehler beim Aktualisieren der Versandkosten")
            Exit Function
        End If

        ' Works like the shipping choice. GetPaymentTypeOnLogIn lets the customer's stored
        ' PaymentConditions override the payment type already on the cart.
        If gbGetDBValue(oclientinfo, "PropertyValue", "tdCMSGeneralProperties", "PropertyName=" & gsStr2Sql("GetPaymentTypeOnLogIn"), False, PublicEnums.wfEnumDataSources.wfDataSourceData) Then
            sPaymentType = gsGetDBValue(oclientinfo, "PaymentConditions", "tdCustomers", "AddressID=" & lAddressID)
        End If
        If sPaymentType = "" Then
            sPaymentType = gsGetPaymentTypeName(oShoppingCart, 0)
        End If
        ' Payment is checked after shipping on the same in-memory cart, so both changes are saved
        ' together.
        If Not oShoppingCart.gbCheckPayment(oclientinfo, sPaymentType, 0) Then
            oclientinfo.LogSysEvent("Portal:Fehler beim Aktualisieren der Versandkosten")
            Exit Function
        End If

        ' The single save for the whole login update. Returning before it leaves the stored cart
        ' unchanged.
        If Not oShoppingCart.gbSave(oclientinfo) Then
            oclientinfo.LogSysEvent("Portal:Fehler beim Speichern des Warenkorbes")
            Exit Function
        End If

        gbSetLoginInfo = True
    End Function
    ''' <summary>gibt die Anzahl der Positionen im Warenkorb zurück</summary>
    ''' <param name="oclientinfo">Datenklasse</param>
    ''' <returns>Anzahl der Positionen</returns>
    Public Shared Function glGetPositions(ByVal oclientinfo As ClientInfo) As Integer
        ' Counts cart 0 with count type 0.
        Return glGetPositions(oclientinfo, 0)
    End Function
    ''' <summary>gibt die Anzahl der Positionen im Warenkorb zurück</summary>
    ''' <param name="oclientinfo">Datenklasse</param>
    ''' <returns>Anzahl der Positionen</returns>
    Public Shared Function glGetPositions(ByVal oclientinfo As ClientInfo, ByVal lCartID As Integer) As Integer
        ' Count type 0 is passed on; the full overload counts positions only when it equals
        ' eCountType.AllMembers or eCountType.OnlyNoSysArticles.
        Return glGetPositions(oclientinfo, lCartID, 0)
    End Function
    ''' <summary>gibt die Anzahl der Positionen im Warenkorb zurück</summary>
    ''' <param name="oClientInfo">Datenklasse</param>
    ''' <param name="lCountType">Art der Berechnung</param>
    ''' <returns>Anzahl der Positionen</returns>
    Public Shared Function glGetPositions(ByVal oClientInfo As ClientInfo, _
                                          ByVal lCartID As Integer, _
                                          ByVal lCountType As Integer) As Integer
        ' Counts every loaded position without filtering on CartID. AllMembers counts each
        ' position. OnlyNoSysArticles skips positions whose Hidden_Additional or
        ' Hidden_ShipmentCondition equals OnlyHidden. Any other count type gives 0, and so does a
        ' failed load, through Exit Function.
        Dim lResult As Integer
        Dim oPosition As ShoppingCartPos
        Dim oShoppingCart As New ShoppingCart
        If Not oShoppingCart.gbLoad(oClientInfo, lCartID) Then
            oClientInfo.LogSysEvent("Portal:Fehler beim Laden des Warenkorbes")
            Exit Function
        End If
        For Each oPosition In oShoppingCart.Positions
            Select Case lCountType
                Case eCountType.AllMembers
                    lResult = lResult + 1
                Case eCountType.OnlyNoSysArticles
                    ' Hidden_PaymentType is not tested, so a hidden payment position is still
                    ' counted. Example: two products plus a hidden shipping position give 3 with
                    ' AllMembers and 2 with OnlyNoSysArticles.
                    If Not oPosition.Members.lProp("Hidden_Additional") = eHiddenType.OnlyHidden And Not oPosition.Members.lProp("Hidden_ShipmentCondition") = eHiddenType.OnlyHidden Then
                        lResult = lResult + 1
                    End If
            End Select
        Next
        Return lResult
    End Function
    ''' <summary>gibt die Summe aller Positionen (inklusive Steuer) im Warenkorb zurück</summary>
    ''' <param name="oClientInfo">Datenklasse</param>
    ''' <returns>Summe der Positionen</returns>
    Public Shared Function gcGetShoppingCartSum(ByVal oClientInfo As ClientInfo, _
                                                ByVal lCartID As Integer, _
                                                ByVal bWithShipmentCosts As Boolean) As Decimal
        ' If the cart fails to load, 0 is returned without logging. Otherwise the customer is
        ' resolved through glGetCustomerID for pricing.
        Dim oShoppingCart As New ShoppingCart
        If Not oShoppingCart.gbLoad(oClientInfo, lCartID) Then
            Return 0
        End If
        Return gcGetShoppingCartSum(oClientInfo, oShoppingCart, lCartID, glGetCustomerID(oClientInfo), bWithShipmentCosts)
    End Function
    ''' <summary>gibt die Summe aller Positionen (inklusive Steuer) im Warenkorb zurück</summary>
    ''' <param name="oClientInfo">Datenklasse</param>
    ''' <param name="oShoppingCart">der Warenkorb</param>
    ''' <returns>Summe der Positionen</returns>
    Public Shared Function gcGetShoppingCartSum(ByVal oClientInfo As ClientInfo, _
                                                ByVal oShoppingCart As ShoppingCart, _
                                                ByVal lCartID As Integer, _
                                                ByVal lCustomerID As Integer, _
                                                ByVal bWithShipmentCosts As Boolean) As Decimal
        Dim oPos As ShoppingCartPos = Nothing
        ' Adds the customer price of each position of the given cart.
        Dim cSum As Decimal = 0
        For Each oPos In oShoppingCart.Positions
            If oPos.Members.lProp("CartID") = lCartID Then
                ' Both hidden flags must allow a position. A value of 0 is always included, -1
                ' only when bWithShipmentCosts is True, and any other value never. Example: items
                ' priced 20 and 30 plus a shipping position of 4.90 flagged -1 give 50 when the
                ' flag is False and 54.90 when it is True.
                If (oPos.Members.lProp("Hidden_ShipmentCondition") = 0 Or (oPos.Members.lProp("Hidden_ShipmentCondition") = -1 And bWithShipmentCosts)) And _
                   (oPos.Members.lProp("Hidden_PaymentType") = 0 Or (oPos.Members.lProp("Hidden_PaymentType") = -1 And bWithShipmentCosts)) Then
                    cSum = cSum + oPos.gcGetPrice(oClientInfo, lCustomerID, False)
                End If
            End If
        Next

        Return cSum
    End Function

    Public Shared Function gcGetShoppingCartWeight(ByVal oClientInfo As ClientInfo, _
                                                   ByVal oShoppingCart As ShoppingCart, _
                                                   ByVal lCartID As Integer) As Decimal
        ' Adds Quantity times the product weight converted to kilograms, for each position of the
        ' given cart. Hidden flags are not checked, so cost positions add their product's weight
        ' too.
        Dim oPos As ShoppingCartPos = Nothing
        Dim cSum As Decimal = 0
        Dim rs As Recordset = Nothing
        Dim cResult As Decimal = 0
        For Each oPos In oShoppingCart.Positions
            If oPos.Members.lProp("CartID") = lCartID Then
                ' One recordset query runs per position, and each is closed before the next
                ' iteration.
                rs = grsGetDBRecordset(oClientInfo, "ProductWeight,WeightUnit", "tdProducts", "ProductID=" & oPos.Members.lProp("ProductID"))
                ' Example: a quantity of 3 for a product whose stored weight and unit convert to
                ' 0.5 kg adds 1.5 to the result.
                cResult = cResult + oPos.Members.cProp("Quantity") * ProductUnits.WeightUnits.gcConvertToKg(oClientInfo, rs.Fields("ProductWeight").cValue, rs.Fields("WeightUnit").sValue)
                rs.Close()
            End If
        Next

        Return cResult
    End Function

    ''' <summary>
    ''' Berechnet die Versandkosten
    ''' </summary>
    ''' <param name="oClientInfo">Datenklasse</param>
    ''' <param name="sShipmentCondName">Name der Versandkostenart</param>
    ''' <param name="lCustomerID">ID des Kunden</param>
    ''' <param name="sCountryID">Land für das die Versandkosten bestimmt werden sollen</param>
    ''' <param name="lProductID">Produkt zu dem die Versandkosten ermittelt werden sollen</param>
    ''' <param name="cCalculationAmount">Betrag der Kalkulationsgrundlage</param>
    ''' <param name="lShipmentCalculationBase">Art der Kalkulattionsgrundlage</param>
    ''' <param name="oShipmentProp">Objekt in dem alle Informationen gespeichert sind</param>
    Public Shared Function gbGetShipmentCosts( _
        ByVal oClientInfo As ClientInfo, _
        ByVal sShipmentCondName As String, _
        ByVal lCustomerID As Integer, _
        ByVal sCountryID As String, _
        ByVal lProductID As Integer, _
        ByVal cCalculationAmount As Decimal, _
        ByVal lShipmentCalculationBase As Integer, _
        ByRef oShipmentProp As DynamicObject) As Boolean

        ' The inputs, including the object passed by reference for the result, are wrapped in a
        ' DynamicObject so the before event can read them. A veto returns False. A handler that
        ' sets CostSet makes the method return True at once and skip every table lookup, so
        ' oShipmentProp holds whatever the handler left in it.
        Dim bProcessed As Boolean = False
        Dim oEvent As New Sys.Tools.DynamicObject
        oEvent.Prop("ShipmentCondName") = sShipmentCondName
        oEvent.Prop("CustomerID") = lCustomerID
        oEvent.Prop("CountryID") = sCountryID
        oEvent.Prop("ProductID") = lProductID
        oEvent.Prop("CalculationAmount") = cCalculationAmount
        oEvent.Prop("ShipmentCalculationBase") = lShipmentCalculationBase
        oEvent.Prop("ShipmentProp") = oShipmentProp

        Dim sCountryGroup As String

        If Not Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShoppingCart", "GetShipmentCosts", "", oEvent) Then
            Return False
        End If

        If oEvent.bProp("CostSet", False) Then
            Return True
        End If

        ' Country prices are tried first. bProcessed tells whether they produced any positive
        ' amount, and a failure inside returns False.
        If Not gbGetShipmentCountryPrices(oClientInfo, sShipmentCondName, lCustomerID, sCountryID, lProductID, cCalculationAmount, lShipmentCalculationBase, oShipmentProp, bProcessed) Then
            Return False
        End If

        If Not bProcessed Then
            ' Country-group fallback. The group comes from the country's CountryGroup; if the
            ' country has no value, the group flagged Webshopdefault = -1 is passed in as the
            ' lookup's default.
            sCountryGroup = gsGetDBValue(oClientInfo, "CountryGroup", "tdCountries", "CountryID=" & gsStr2Sql(sCountryID), gsGetDBValue(oClientInfo, "CountryGroupName", "tdCountryGroups", "Webshopdefault=-1", "", PublicEnums.wfEnumDataSources.wfDataSourceData), PublicEnums.wfEnumDataSources.wfDataSourceData)
            If Not gbGetShipmentCountryGroupPrices(oClientInfo, sShipmentCondName, lCustomerID, sCountryID, sCountryGroup, lProductID, cCalculationAmount, lShipmentCalculationBase, oShipmentProp) Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Berechnet die Versandkosten für ein Land
    ''' </summary>
    ''' <param name="oClientInfo">Datenklasse</param>
    ''' <param name="sShipmentCondName">Name der Versandkostenart</param>
    ''' <param name="lCustomerID">ID des Kunden</param>
    ''' <param name="sCountryID">Land für das die Versandkosten bestimmt werden sollen</param>
    ''' <param name="lProductID">Produkt zu dem die Versandkosten ermittelt werden sollen</param>
    ''' <param name="cCalculationAmount">Betrag der Kalkulationsgrundlage</param>
    ''' <param name="lShipmentCalculationBase">Art der Kalkulattionsgrundlage</param>
    ''' <param name="oShipmentProp">Objekt in dem alle Informationen gespeichert sind</param>
    Private Shared Function gbGetShipmentCountryPrices( _
        ByVal oClientInfo As ClientInfo, _
        ByVal sShipmentCondName As String, _
        ByVal lCustomerID As Integer, _
        ByVal sCountryID As String, _
        ByVal lProductID As Integer, _
        ByVal cCalculationAmount As Decimal, _
        ByVal lShipmentCalculationBase As Integer, _
        ByRef oShipmentProp As DynamicObject, _
        ByRef bProcessed As Boolean) As Boolean

        Dim rs As Recordset, cSubTotal As Decimal, oField As Field

        ' Fills oShipmentProp with the country's base prices, converts them to the customer's
        ' price type, applies tiered scale prices and finally the exemption threshold. Every
        ' failed conversion throws, and the Catch turns that into a logged message and False.
        Try
            ' Versandkosten für das Land ermitteln
            rs = grsGetDBRecordset(oClientInfo, "sc.PriceType,sc.ExemptPriceType,sc.ExemptAmount,sp.Price,PurchaseAmount", "tdShipmentCountries sc LEFT JOIN tdShipmentCountryPrices sp ON sp.ShipmentCondName=sc.ShipmentCondName AND sp.CountryID=sc.CountryID", "sp.Quantity=0 AND sc.ShipmentCondName=" & gsStr2Sql(sShipmentCondName) & " AND sc.CountryID=" & gsStr2Sql(sCountryID))

            ' Each selected column is copied into oShipmentProp under its own name, except Price,
            ' which is renamed SalesAmount. With no matching row, values already in oShipmentProp
            ' stay and are converted below.
            If Not rs.EOF Then
                For Each oField In rs.Fields
                    If oField.Name = "Price" Then
                        oShipmentProp.Prop("SalesAmount") = oField.Value
                    Else
                        oShipmentProp.Prop(oField.Name) = oField.Value
                    End If
                Next
            End If
            rs.Close()

            ' Und optional auf Nettobetrag bzw. Bruttobetrag konvertieren
            cSubTotal = oShipmentProp.cProp("SalesAmount")

            ' Sales and purchase amounts are converted from the row's PriceType to the customer's
            ' price type. The same variable is used for input and output.
            If Not gbConvertAmount(oClientInfo, lCustomerID, sCountryID, lProductID, cSubTotal, oShipmentProp.lProp("PriceType"), cSubTotal) Then
                Throw New Exception("Werte konnte nicht konvertiert werden!")
            End If

            oShipmentProp.Prop("SalesAmount") = cSubTotal

            cSubTotal = oShipmentProp.cProp("PurchaseAmount")

            If Not gbConvertAmount(oClientInfo, lCustomerID, sCountryID, lProductID, cSubTotal, oShipmentProp.lProp("PriceType"), cSubTotal) Then
                Throw New Exception("Werte konnte nicht konvertiert werden!")
            End If

            oShipmentProp.Prop("PurchaseAmount") = cSubTotal

            ' The exemption threshold is converted only when the calculation base is the sales
            ' amount, and it uses its own ExemptPriceType. For other bases it is compared as
            ' stored.
            If lShipmentCalculationBase = eShipmentCalculationBase.SalesAmount Then
                cSubTotal = oShipmentProp.cProp("ExemptAmount")

                If Not gbConvertAmount(oClientInfo, lCustomerID, sCountryID, lProductID, cSubTotal, oShipmentProp.lProp("ExemptPriceType"), cSubTotal) Then
                    Throw New Exception("Werte konnte nicht konvertiert werden!")
                End If

                oShipmentProp.Prop("ExemptAmount") = cSubTotal
            End If

            ' Versandkostenstaffeln auf aktuelle Scalebasis abstimmen
            rs = grsGetDBRecordset(oClientInfo, "ScaleAmount,PurchaseAmount,SalesAmount", "tdShipmentCountryScalePrices", "ShipmentCondName=" & gsStr2Sql(sShipmentCondName) & " AND CountryID=" & gsStr2Sql(sCountryID), String.Empty, "ScaleAmount")

            ' Scale rows come sorted by ScaleAmount in ascending order. Every threshold at or
            ' below cCalculationAmount overwrites both prices, so the highest tier reached wins.
            ' The first threshold above jumps to the last row, and the following MoveNext reaches
            ' EOF and ends the loop. Example: tiers 0, 50 and 100 with an amount of 75 keep the
            ' prices of tier 50.
            While (Not rs.EOF)
                cSubTotal = rs.Fields("ScaleAmount").cValue

                ' Thresholds are converted only for the sales-amount base. The tier prices
                ' themselves are stored as read, without gbConvertAmount.
                If lShipmentCalculationBase = eShipmentCalculationBase.SalesAmount Then
                    If Not gbConvertAmount(oClientInfo, lCustomerID, sCountryID, lProductID, cSubTotal, oShipmentProp.lProp("PriceType"), cSubTotal) Then
                        Throw New Exception("Werte konnte nicht konvertiert werden!")
                    End If
                End If

                If cCalculationAmount >= cSubTotal Then
                    oShipmentProp.Prop("PurchaseAmount") = rs.Fields("PurchaseAmount").cValue
                    oShipmentProp.Prop("SalesAmount") = rs.Fields("SalesAmount").cValue
                Else
                    rs.MoveLast()
                End If

                rs.MoveNext()
            End While
            rs.Close()

            ' bProcessed is set only when some amount is positive. A country row with all zeros
            ' lets gbGetShipmentCosts fall back to the country group.
            If oShipmentProp.cProp("SalesAmount") > 0 Or oShipmentProp.cProp("PurchaseAmount") > 0 Or oShipmentProp.cProp("ExemptAmount") > 0 Then
                bProcessed = True
            End If

            ' Exemption from shipping cost: once a positive threshold is reached, for example
            ' ExemptAmount 150 and an amount of 200, SalesAmount becomes 0 while PurchaseAmount is
            ' kept.
            If oShipmentProp.cProp("ExemptAmount") > 0 And cCalculationAmount >= oShipmentProp.cProp("ExemptAmount") Then
                oShipmentProp.Prop("SalesAmount") = 0
            End If

            gbGetShipmentCountryPrices = True
        Catch ex As Exception
            ' Only the message is logged, and the caller sees False.
            oClientInfo.LogSysEvent(ex.Message)
            gbGetShipmentCountryPrices = False
        End Try
    End Function

    ''' <summary>
    ''' Berechnet die Versandkosten für eine Ländergruppe
    ''' </summary>
    ''' <param name="oClientInfo">Datenklasse</param>
    ''' <param name="sShipmentCondName">Name der Versandkostenart</param>
    ''' <param name="lCustomerID">ID des Kunden</param>
    ''' <param name="sCountryID">Land für das die Versandkosten bestimmt werden sollen</param>
    ''' <param name="sCountryGroup">Ländergruppe für die die Versandkosten bestimmt werden sollen</param>
    ''' <param name="lProductID">Produkt zu dem die Versandkosten ermittelt werden sollen</param>
    ''' <param name="cCalculationAmount">Betrag der Kalkulationsgrundlage</param>
    ''' <param name="lShipmentCalculationBase">Art der Kalkulattionsgrundlage</param>
    ''' <param name="oShipmentProp">Objekt in dem alle Informationen gespeichert sind</param>
    Private Shared Function gbGetShipmentCountryGroupPrices( _
        ByVal oClientInfo As ClientInfo, _
        ByVal sShipmentCondName As String, _
        ByVal lCustomerID As Integer, _
        ByVal sCountryID As String, _
        ByVal sCountryGroup As String, _
        ByVal lProductID As Integer, _
        ByVal cCalculationAmount As Decimal, _
        ByVal lShipmentCalculationBase As Integer, _
        ByRef oShipmentProp As DynamicObject) As Boolean

        Dim rs As Recordset, oField As Field
        Dim cSubTotal As Decimal

        ' Works like the country lookup but reads tdShipmentCountryGroups. That table's columns
        ' already use the SalesAmount name, so nothing is renamed. There is no processed flag, so
        ' whatever this produces, even zero, is the final result.
        Try
            rs = grsGetDBRecordset(oClientInfo, "ExemptPriceType,ExemptAmount,PurchaseAmount,SalesAmount,PriceType", "tdShipmentCountryGroups", "ShipmentCondName=" & gsStr2Sql(sShipmentCondName) & " AND CountryGroupName=" & gsStr2Sql(sCountryGroup), "", "")

            ' If the group has no row, oShipmentProp keeps its earlier values, including any left
            ' by the country step.
            If Not rs.EOF Then
                For Each oField In rs.Fields
                    oShipmentProp.Prop(oField.Name) = oField.Value
                Next
            End If
            rs.Close()

            ' Auf Nettobetrag bzw. Bruttobetrag konvertieren
            cSubTotal = oShipmentProp.cProp("SalesAmount")

            ' Amounts are converted from the group's PriceType to the customer's price type, and a
            ' failure throws into the Catch.
            If Not gbConvertAmount(oClientInfo, lCustomerID, sCountryID, lProductID, cSubTotal, oShipmentProp.lProp("PriceType"), cSubTotal) Then
                Throw New Exception("Werte konnte nicht konvertiert werden!")
            End If

            oShipmentProp.Prop("SalesAmount") = cSubTotal

            cSubTotal = oShipmentProp.cProp("PurchaseAmount")

            If Not gbConvertAmount(oClientInfo, lCustomerID, sCountryID, lProductID, cSubTotal, oShipmentProp.lProp("PriceType"), cSubTotal) Then
                Throw New Exception("Werte konnte nicht konvertiert werden!")
            End If

            oShipmentProp.Prop("PurchaseAmount") = cSubTotal

            ' As for countries, the exemption threshold is converted only for the sales-amount
            ' base, using ExemptPriceType.
            If lShipmentCalculationBase = eShipmentCalculationBase.SalesAmount Then
                cSubTotal = oShipmentProp.cProp("ExemptAmount")

                If Not gbConvertAmount(oClientInfo, lCustomerID, sCountryID, lProductID, cSubTotal, oShipmentProp.lProp("ExemptPriceType"), cSubTotal) Then
                    Throw New Exception("Werte konnte nicht konvertiert werden!")
                End If

                oShipmentProp.Prop("ExemptAmount") = cSubTotal
            End If

            ' Versandkostenstaffeln auf aktuelle Scalebasis abstimmen
            rs = grsGetDBRecordset(oClientInfo, "ScaleAmount,PurchaseAmount,SalesAmount", "tdShipmentCountryGroupPrices", "ShipmentCondName=" & gsStr2Sql(sShipmentCondName) & " AND CountryGroupName=" & gsStr2Sql(sCountryGroup), "", "ScaleAmount")

            ' The same tier walk over tdShipmentCountryGroupPrices: the highest threshold not
            ' above cCalculationAmount supplies both prices, and the first higher one ends the
            ' loop through MoveLast followed by MoveNext.
            While (Not rs.EOF)
                cSubTotal = rs.Fields("ScaleAmount").cValue

                If lShipmentCalculationBase = eShipmentCalculationBase.SalesAmount Then
                    If Not gbConvertAmount(oClientInfo, lCustomerID, sCountryID, lProductID, cSubTotal, oShipmentProp.lProp("PriceType"), cSubTotal) Then
                        Throw New Exception("Werte konnte nicht konvertiert werden!")
                    End If
                End If

                If cCalculationAmount >= cSubTotal Then
                    oShipmentProp.Prop("PurchaseAmount") = rs.Fields("PurchaseAmount").cValue
                    oShipmentProp.Prop("SalesAmount") = rs.Fields("SalesAmount").cValue
                Else
                    rs.MoveLast()
                End If

                rs.MoveNext()
            End While
            rs.Close()

            ' The exemption rule sets SalesAmount to 0 once a positive threshold is reached.
            ' PurchaseAmount is left as is.
            If oShipmentProp.cProp("ExemptAmount") > 0 And cCalculationAmount >= oShipmentProp.cProp("ExemptAmount") Then
                oShipmentProp.Prop("SalesAmount") = 0
            End If

            gbGetShipmentCountryGroupPrices = True
        Catch ex As Exception
            oClientInfo.LogSysEvent(ex.Message)
            gbGetShipmentCountryGroupPrices = False
        End Try
    End Function

    Public Shared Function gbConvertAmount(ByVal oClientInfo As ClientInfo, _
                                 ByVal lCustomerID As Integer, _
                                 ByVal sSACountry As String, _
                                 ByVal lProductID As Integer, _
                 ByVal cAmount As Decimal, _
                 ByVal lAmountPriceType As Integer, _
                 ByRef cConvertedAmount As Decimal) As Boolean

        ' Converts an amount between lAmountPriceType and the customer's price type. If the two
        ' match, the amount comes back unchanged and no tax is looked up. Otherwise the tax is
        ' found for the product's tax group and key (using the customer's TaxEUCountry and today's
        ' date) and is added when lAmountPriceType is -1 and subtracted for any other value.
        Dim cTax As Decimal

        ' Steuer ermitteln
        Dim lCustomerPriceType As Integer = 0
        Dim lTaxGroupNo As Integer, lTaxKey As Integer

        Dim sCountryID As String = String.Empty
        Dim sTaxEUCountry As String = String.Empty

        Dim lTaxation As Integer = 0

        Try
            ' A customer that cannot be found still counts as success, with price type 0, so
            ' amounts are converted whenever their type is not 0.
            If Not gbGetCustomerTaxInformation(oClientInfo, lCustomerID, sSACountry, sCountryID, lCustomerPriceType, sTaxEUCountry, lTaxation) Then
                Throw New Exception("Kunden Steuerinformationen konnten nicht ermittelt werden!")
            End If

            ' Brutto oder Nettobetrag umrechnen
            If lCustomerPriceType <> lAmountPriceType Then
                ' The tax group depends on the product and the customer's taxation rule, so the
                ' same amount can convert differently for different products.
                lTaxGroupNo = Sys.Main.Tax.glGetTaxGroup(oClientInfo, True, lProductID, lTaxation, sTaxEUCountry, -1)
                lTaxKey = Sys.Main.Tax.glGetTaxKey(oClientInfo, lTaxGroupNo, sTaxEUCountry, Date.Today)

                ' Example: customer type 0, amount type -1, amount 10.00 and a tax of 1.90 from
                ' gcGetTaxValue2 give 11.90. With amount type 0, customer type -1 and a tax of
                ' 1.60 on 10.00, the result is 8.40.
                cTax = Sys.Main.Tax.gcGetTaxValue2(oClientInfo, lTaxKey, cAmount, lAmountPriceType = -1)
                If lAmountPriceType = -1 Then
                    cAmount = cAmount + cTax
                Else
                    cAmount = cAmount - cTax
                End If
            End If

            ' cConvertedAmount is written only on success. Callers pass the same variable as input
            ' and output, so after a failure it still holds the unconverted value.
            cConvertedAmount = cAmount
            gbConvertAmount = True
        Catch ex As Exception
            oClientInfo.LogSysEvent(ex.Message)
            Return False
        End Try
    End Function

    Public Shared Function gbGetCustomerTaxInformation(ByVal oClientInfo As ClientInfo, ByVal lCustomerID As Integer, ByVal sSACountry As String, _
                                             ByRef sCountryID As String, ByRef lCustomerPriceType As Integer, ByRef sTaxEUCountry As String, ByRef lTaxation As Integer) As Boolean
        Try
            ' Reads country, price type and TaxEUCountry through a cached fast recordset, taking
            ' the fields by position in the order selected. An unknown customer is not an error:
            ' all outputs are reset to empty or 0 and True is returned. The taxation rule comes
            ' from glGetCustomerDeliveryTax, with sSACountry passed through.
            Dim rs As FastRecordset = gfrsGetFastRecordsetCache(oClientInfo, "Country,PriceType,TaxEUCountry", "tdCustomers inner join tdAddresses on tdCustomers.AddressID=tdAddresses.AddressID", "CustomerID=" & lCustomerID)
            If Not rs.EOF Then
                sCountryID = rs.Fields(0).sValue
                lCustomerPriceType = rs.Fields(1).lValue
                sTaxEUCountry = rs.Fields(2).sValue

                lTaxation = Sys.Main.Tax.glGetCustomerDeliveryTax(oClientInfo, lCustomerID, sSACountry)
            Else
                sCountryID = String.Empty
                lCustomerPriceType = 0
                sTaxEUCountry = String.Empty
                lTaxation = 0
            End If
            rs.Close()
            gbGetCustomerTaxInformation = True

        Catch ex As Exception
            oClientInfo.LogSysEvent(ex.Message)
            Return False
        End Try
    End Function

    Public Shared Function gsGetShipmentConditionName(ByVal oShoppingCart As ShoppingCart, ByVal lCartID As Integer) As String
        ' Walks the positions from last to first, so the latest matching position wins. Only
        ' positions of the given cart with Hidden_ShipmentCondition equal to OnlyHidden count. If
        ' none is found, an empty string is returned and callers pass it on to gbCheckShipping
        ' unchanged.
        Dim oPos As ShoppingCartPos = Nothing
        For lIndex As Integer = oShoppingCart.Positions.Count() - 1 To 0 Step -1
            oPos = CType(oShoppingCart.Positions(lIndex), ShoppingCartPos)
            If oPos.Members.lProp("CartID") = lCartID Then
                If oPos.Members.lProp("Hidden_ShipmentCondition") = eHiddenType.OnlyHidden Then
                    Return oPos.Members.sProp("ShipmentCondition", "")
                End If
            End If
        Next

        Return String.Empty
    End Function

    Public Shared Function gsGetPaymentTypeName(ByVal oShoppingCart As ShoppingCart, ByVal lCartID As Integer) As String
        Dim oPos As ShoppingCartPos = Nothing
        ' Same backward search for the hidden payment position of the cart, returning its
        ' PaymentType, or empty if none exists.
        For lIndex As Integer = oShoppingCart.Positions.Count() - 1 To 0 Step -1
            oPos = CType(oShoppingCart.Positions(lIndex), ShoppingCartPos)
            If oPos.Members.lProp("CartID") = lCartID Then
                If oPos.Members.lProp("Hidden_PaymentType") = eHiddenType.OnlyHidden Then
                    Return oPos.Members.sProp("PaymentType", "")
                End If
            End If
        Next

        Return String.Empty
    End Function

    Public Shared Function gsGetCustomerCountry(ByVal oClientInfo As ClientInfo) As String
        ' Order of preference: the session's Global_CountryID, then the address country of the
        ' resolved customer, and finally the literal "DE" with a logged event. An empty country is
        ' therefore not returned.
        Dim sCountryID As String = String.Empty

        sCountryID = oClientInfo.oSessionCache.gsGetValue("DataView", "Info", "Global_CountryID", String.Empty)
        If sCountryID.Length = 0 Then
            Dim lCustomerID As Integer = glGetCustomerID(oClientInfo)
            sCountryID = gsGetDBValue(oClientInfo, "Country", "tdCustomers c INNER JOIN tdAddresses a ON a.AddressID=c.AddressID", "c.CustomerID=" & gsCStr(lCustomerID))
            If sCountryID.Length = 0 Then
                oClientInfo.LogSysEvent("Es konnte kein Land durch den Portalkunden ermittelt werden!")
                sCountryID = "DE"
            End If
        End If

        Return sCountryID
    End Function
    ''' <summary>Aktualisiert die Preise der Positionen anhand des eingeloggten Kunden sowie Versand- und Zahlungsart</summary>
    ''' <param name="oClientInfo">Datenklasse</param>
    ''' <param name="lCartID">ID des Einkaufswagens der aktualisiert werden soll</param>
    ''' <returns>True, False im Fehlerfall</returns>
    Public Shared Function gbRefreshShoppingCart(ByVal oClientInfo As ClientInfo, ByVal lCartID As Integer) As Boolean
        ' Prices every loaded position for the current customer, runs the shipping and payment
        ' checks on the same in-memory cart and saves once. A failed check returns False without
        ' saving. A failed load or save, or any exception, also gives False.
        Dim oShoppingCart As New ShoppingCart()
        Dim oPosition As ShoppingCartPos
        Try
            If Not oShoppingCart.gbLoad(oClientInfo, lCartID) Then
                oClientInfo.LogSysEvent("Portal:Fehler beim Laden des Warenkorbes")
                Exit Try
            End If
            For Each oPosition In oShoppingCart.Positions
                ' glGetCustomerID runs again for each position and repeats all its lookups. The
                ' price returned is not used, and any state gcGetPrice leaves on the position is
                ' persisted by gbSave. Every loaded position is priced, not only those of lCartID.
                oPosition.gcGetPrice(oClientInfo, glGetCustomerID(oClientInfo), False)
            Next
            Dim sShipConds As String = gsGetShipmentConditionName(oShoppingCart, lCartID)
            Dim sPaymentType As String = gsGetPaymentTypeName(oShoppingCart, lCartID)

            ' These checks run on the in-memory cart rather than through gbSetShippingCondition,
            ' so they work against the positions just priced instead of a reload. Unlike in that
            ' helper, their failure is returned here.
            If Not oShoppingCart.gbCheckShipping(oClientInfo, sShipConds, lCartID) Then
                Return False
            End If
            If Not oShoppingCart.gbCheckPayment(oClientInfo, sPaymentType, lCartID) Then
                Return False
            End If
            If Not oShoppingCart.gbSave(oClientInfo) Then
                oClientInfo.LogSysEvent("Portal:Fehler beim Speichern des Warenkorbes")
                Exit Try
            End If

            gbRefreshShoppingCart = True
        Catch ex As Exception

        End Try

    End Function

End Class
