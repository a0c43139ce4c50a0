' Holds one shopping cart position as named values in Members. It can be filled from an XML node's
' child elements, or from a recordset row whose CompletePosInfo column carries XML. sXML turns it
' back into a Position element, and gcGetPrice prices it from those values. Each gbLoad replaces
' Members, so values from an earlier load are dropped.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml

Public Class ShoppingCartPos
    Public Members As New DynamicObject

    Public Function gbLoad(ByVal oNode As XmlNode) As Boolean
        Dim oChildNode As XmlNode

        Members = New DynamicObject

        For Each oChildNode In oNode.childNodes
            Members.Prop(oChildNode.nodeName) = oChildNode.text
        Next

        Return True
    End Function
    Public Function gbLoad(ByVal rsShoppingCartPos As Recordset) As Boolean
        Dim sXMLPosInfo As String
        Dim oXMLShoppingCartPos As XmlDocument
        Dim oField As Field
        Dim oChildNode As XmlNode

        Members = New DynamicObject
        sXMLPosInfo = rsShoppingCartPos.Item("CompletePosInfo").sValue
        ' An empty CompletePosInfo skips XML parsing, and only the recordset columns fill Members.
        If sXMLPosInfo <> "" Then
            oXMLShoppingCartPos = New XmlDocument
            oXMLShoppingCartPos.loadXML(sXMLPosInfo)

            ' Position children are skipped. The XML values are set before the columns, so a
            ' column with the same name overwrites them.
            For Each oChildNode In oXMLShoppingCartPos.documentElement.childNodes
                If oChildNode.nodeName <> "Position" Then Members.Prop(oChildNode.nodeName) = oChildNode.text
            Next
        End If

        For Each oField In rsShoppingCartPos.Fields
            If oField.Name <> "CompletePosInfo" Then _
                Me.Members.Prop(oField.Name) = oField.sValue
        Next

        Return True
    End Function

    Public ReadOnly Property sXML() As String
        Get
            Dim oProperty As DynamicObjectProperty
            Dim sBuf As New FastString
            For Each oProperty In Me.Members
                sBuf.bAppend("<" & oProperty.sName & ">")
                ' Only the values are escaped; property names are written as they are, so they
                ' must already be valid element names.
                sBuf.bAppend(System.Security.SecurityElement.Escape(gsCStr(oProperty.vntValue)))
                sBuf.bAppend("</" & oProperty.sName & ">")
            Next
            Return "<Position>" & sBuf.sString & "</Position>"
        End Get
    End Property

    Public Function gcGetPrice(ByVal oClientinfo As ClientInfo, ByVal lCustomerID As Integer, ByVal bSinglePrice As Boolean) As Decimal
        Dim cQuantity As Decimal
        Dim lProductID As Integer
        Dim lVariantID As Integer
        Dim sUnit As String
        Dim cPrice As Decimal
        Dim cDiscount As Decimal
        Dim sCustomerCurrency As String

        cQuantity = Members.cProp("Quantity", 0)
        lProductID = Members.lProp("ProductID", 0)
        lVariantID = Members.lProp("VariantID", 0)
        sUnit = Members.sProp("Unit", "")

        ' A stored Price is used as it stands, with no discount. Otherwise the cached price is cut
        ' by a percentage discount: a price of 20 with a discount of 10 gives 18.
        If Members.bPropExists("Price") Then
            cPrice = Members.cProp("Price", 0)
        Else
            cPrice = Sales.Prices.PriceCache.gcGetProductPrice(oClientinfo, lCustomerID, lProductID, cQuantity, sUnit, lVariantID)
            cDiscount = Sales.Prices.PriceCache.gcGetProductDiscount(oClientinfo, lCustomerID, lProductID, cQuantity, sUnit, lVariantID)
            cPrice = (cPrice * (100 - cDiscount)) / 100
        End If

        ' Line total is the unit price times quantity, rounded in the customer's currency: 18
        ' times 3 gives 54 before rounding. With bSinglePrice the unrounded unit price is
        ' returned.
        If Not bSinglePrice Then
            sCustomerCurrency = gsGetDBValue(oClientinfo, "CurrencyUnit", "tdCustomers", "CustomerID=" & lCustomerID, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
            cPrice = Currencies.gcCurrRoundCash(oClientinfo, cPrice * cQuantity, sCustomerCurrency)
        End If

        Return cPrice
    End Function

End Class
Public Class ShoppingCartTax
    Public cAmount As Decimal
    Public lTaxKey As Integer
End Class
