' Builds, for a shop item, a collection of attribute objects keyed by attribute name. The
' attributes come from the catalogs of each product in the product XML stored as a client value,
' from those catalogs' parent catalogs, and from the order attributes table. Values are then
' filled from the address XML, and for B2B logins from the stored attribute values of the
' customer's address. The default property builds the collection on first access and keeps it
' afterwards. Looking up a missing key in the collection raises an error, and every builder uses
' that error to mean "not yet added".
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data.ClientValues
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.BasicFunctions

Public Class ASPWebShopAttributes
    'Collection der Produktattribute
    Private mcolAttributes As Sys.Tools.Collection

    ''' <summary>
    ''' The item is used only on the first access. Later calls return the cached collection even
    ''' when a different item is passed.
    ''' </summary>
    Default Public ReadOnly Property colAttributes(ByVal oItem As ASPWebShopItem) As Sys.Tools.Collection
        Get
            If mcolAttributes Is Nothing Then bInit(oItem)
            colAttributes = mcolAttributes
        End Get
    End Property

    ''' <summary>
    ''' The order matters: product and parent-catalog attributes come first, then order attributes,
    ''' which flag entries that already exist, and values are filled only after all keys are
    ''' present.
    ''' </summary>
    Public Function bInit(ByVal oItem As ASPWebShopItem) As Boolean
        Dim sSplit() As String
        Dim lProductID As Integer
        Dim oAttribute As ASPWebShopAttrib
        Dim oNode As XmlNode
        Dim oDoc As XmlDocument
        Dim oContentNode As XmlNode

        oDoc = moLoadXML(oItem)
        oContentNode = oDoc.selectSingleNode("//" & oItem.wfClientValueProductsRoot)

        mcolAttributes = New Sys.Tools.Collection

        For Each oNode In oContentNode.selectNodes(oItem.wfClientValueProductsProduct)
            ' The product ID element may hold several parts separated by semicolons, and only the
            ' part before the first one is used. For example, "42;red" gives product 42.
            sSplit = Split(msGetText(oNode, oItem.wfClientValueProductsProductID), ";")
            lProductID = glCInt(sSplit(0))

            mbInitAttributes(oItem, lProductID)
        Next

        mbInitOrderAttributes(oItem)

        ' When the address root exists, the address loop below overwrites the values set here. The
        ' second B2B load then fills only the values left empty, because mbLoadAttributesB2B never
        ' replaces a non-empty value.
        If oItem.bIsB2BLogin Then
            mbLoadAttributesB2B(oItem)
        End If

        oDoc = moLoadXMLAddress(oItem)
        oContentNode = oDoc.selectSingleNode("//" & oItem.wfClientValueAddressRoot)

        ' Nothing when the loaded document has no address root element; the values are then left
        ' as the B2B load set them.
        If Not oContentNode Is Nothing Then
            For Each oAttribute In mcolAttributes
                ' Each value is read from the child element named by the address prefix followed
                ' by the key. msGetText returns "" when that element is missing, so a missing
                ' element clears the value.
                oAttribute.sValue = msGetText(oContentNode, oItem.wfClientValueAddressAttribute & oAttribute.sKey)
            Next
        End If

        If oItem.bIsB2BLogin Then
            mbLoadAttributesB2B(oItem)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Removes every order attribute row of this shop, so callers can rebuild the list with
    ''' gAddOrderAttribute.
    ''' </summary>
    Public Shared Sub gDeleteOrderAttribute(ByVal oItem As ASPWebShopItem)
        Call DataMethods2.glDBDelete(oItem.oClientInfo, "tdWebshopAttributes", "WebShopID=" & oItem.lShopID)
    End Sub

    Public Shared Sub gAddOrderAttribute(ByVal oItem As ASPWebShopItem, ByVal sAttributeName As String)
        Dim sCMD As String

        ' The placeholders are replaced as text. $1 becomes the shop ID and $2 the name as
        ' returned by gsStr2Sql.
        sCMD = "INSERT tdWebshopAttributes(WebShopID, AttributeName) Values($1,$2)"
        sCMD = Replace(sCMD, "$1", gsCStr(oItem.lShopID))
        sCMD = Replace(sCMD, "$2", gsStr2Sql(sAttributeName))

        Call DataMethods2.glDBExecute(oItem.oClientInfo, sCMD)
    End Sub

    ''' <summary>
    ''' Joins the shop's order attribute names with semicolons, for example "Size;Color". Returns ""
    ''' when the shop has none.
    ''' </summary>
    Public Shared Function gsGetOrderAttributes(ByVal oItem As ASPWebShopItem) As String
        Dim oRS As Recordset
        Dim sAttributes As String

        sAttributes = ""

        oRS = DataMethods.grsGetDBRecordset(oItem.oClientInfo, _
            "AttributeName", _
            "tdWebshopAttributes", _
            "WebShopID=" & oItem.lShopID, "", "", wfEnumDataSources.wfDataSourceData _
            )

        Do Until oRS.EOF
            If sAttributes <> "" Then
                sAttributes = sAttributes & ";"
            End If
            sAttributes = sAttributes & oRS.Fields("AttributeName").sValue
            oRS.MoveNext()
        Loop

        oRS = Nothing

        Return sAttributes

    End Function

    ''' <summary>
    ''' For every catalog that contains the product, adds that catalog's attributes, then the
    ''' attributes of its parent catalogs through mbInitCatalogParents.
    ''' </summary>
    Private Function mbInitAttributes(ByVal oItem As ASPWebShopItem, ByVal lProductID As Integer) As Boolean
        Dim sFrom As String
        Dim oRS As Recordset
        Dim oRSCatalog As Recordset
        Dim oAttribute As ASPWebShopAttrib

        sFrom = " tdProductCatalogs as pc "
        sFrom = sFrom & " inner join tdProductCatalogAttributes as pca on pc.CatalogID=pca.CatalogID"
        sFrom = sFrom & " inner join tdAttributes as a on pca.AttributeName=a.AttributeName"
        ' Joining the catalog products gives one row per product in the catalog. The same
        ' attribute therefore repeats, and the key check below adds it only once.
        sFrom = sFrom & " inner join tdProductCatalogProducts as pcp on pc.CatalogID=pcp.CatalogID"

        oRSCatalog = DataMethods.grsGetDBRecordset(oItem.oClientInfo, _
            "pc.CatalogID,CatalogTree", _
            "tdProductCatalogProducts as pcp inner join tdProductCatalogs as pc on pc.CatalogID=pcp.CatalogID", _
            "ProductID=" & lProductID, "", "", wfEnumDataSources.wfDataSourceData)

        Do While oRSCatalog.EOF = False
            oRS = DataMethods.grsGetDBRecordset(oItem.oClientInfo, _
                "pca.AttributeName,CatalogTree,AttributeDesc,AttributeType", _
                sFrom, _
                "pc.CatalogID=" & oRSCatalog.Fields("CatalogID").sValue, "", "", wfEnumDataSources.wfDataSourceData)

            Do While oRS.EOF = False
                oAttribute = Nothing

                Try
                    ' A missing key throws, and the catch branch creates the entry. The first row
                    ' seen for a name sets its description and type.
                    oAttribute = mcolAttributes(oRS.Fields("AttributeName").sValue)
                Catch ex As Exception
                    oAttribute = New ASPWebShopAttrib
                    With oAttribute
                        .sKey = oRS.Fields("AttributeName").sValue()
                        .sDesc = oRS.Fields("AttributeDesc").sValue
                        .lType = oRS.Fields("AttributeType").Value

                        mcolAttributes.Add(oAttribute, .sKey)
                    End With

                End Try

                oRS.MoveNext()
            Loop

            Call mbInitCatalogParents(oItem, oRSCatalog.Fields("CatalogTree").sValue)
            oRSCatalog.MoveNext()
        Loop

        Return True

    End Function

    ''' <summary>
    ''' Adds each attribute listed in tdWebshopAttributes with bOrderAttrib set. An attribute
    ''' already collected from the catalogs only gets the flag.
    ''' </summary>
    Private Function mbInitOrderAttributes(ByVal oItem As ASPWebShopItem) As Boolean
        Dim sFrom As String
        Dim oRS As Recordset
        Dim oAttribute As ASPWebShopAttrib

        sFrom = " tdWebshopAttributes as wa"
        sFrom = sFrom & " inner join tdAttributes as a on wa.AttributeName=a.AttributeName"

        oRS = DataMethods.grsGetDBRecordset(oItem.oClientInfo, _
            "wa.AttributeName,AttributeDesc,AttributeType", _
             sFrom, "", "", "", wfEnumDataSources.wfDataSourceData)

        Do Until oRS.EOF
            oAttribute = Nothing

            Try
                oAttribute = mcolAttributes(oRS.Fields("AttributeName").sValue)
                oAttribute.bOrderAttrib = True
            Catch ex As Exception

            End Try

            ' Still Nothing only when the lookup above threw, meaning the name was not yet in the
            ' collection.
            If oAttribute Is Nothing Then
                oAttribute = New ASPWebShopAttrib
                With oAttribute
                    .sKey = oRS.Fields("AttributeName").sValue()
                    .sDesc = oRS.Fields("AttributeDesc").sValue
                    .lType = oRS.Fields("AttributeType").Value
                    .bOrderAttrib = True
                    mcolAttributes.Add(oAttribute, .sKey)
                End With
            End If
            oRS.MoveNext()
        Loop

        Return True

    End Function

    ''' <summary>
    ''' Reads the attribute value row for the customer's address (EntityID 1000). Only its first row
    ''' is used, and only collection entries whose value is still empty are filled.
    ''' </summary>
    Private Function mbLoadAttributesB2B(ByVal oItem As ASPWebShopItem) As Boolean
        Dim lAddressID As Integer
        Dim oRS As Recordset
        Dim oAttr As ASPWebShopAttrib
        Dim oField As Field
        Dim sFieldName As String

        lAddressID = DataMethods.glGetDBValue(oItem.oClientInfo, "AddressID", "tdCustomers", "CustomerID=" & oItem.lCustomerID, , wfEnumDataSources.wfDataSourceData)

        oRS = DataMethods.grsGetDBRecordset(oItem.oClientInfo, _
           "*", _
           "tdAttributeValues", _
           "EntityID=1000 and RecordID=" & lAddressID, "", "", wfEnumDataSources.wfDataSourceData)

        If oRS.EOF = False Then
            For Each oField In oRS.Fields
                ' Column names are lowercased and the "attr_" prefix is stripped before lookup.
                ' For example, "ATTR_Color" looks up "color". Columns that match no collected
                ' attribute are skipped by the empty catch.
                sFieldName = LCase(oField.Name)
                If Left(sFieldName, 5) = "attr_" Then
                    sFieldName = Mid(sFieldName, 6)
                    oAttr = Nothing
                    Try
                        oAttr = mcolAttributes(sFieldName)
                        If oAttr.sValue = "" Then
                            oAttr.sValue = oField.sValue
                        End If
                    Catch ex As Exception

                    End Try
                End If
            Next
        End If

        Return True

    End Function

    ''' <summary>
    ''' Adds the attributes of the parent catalogs named in a dotted catalog tree path.
    ''' </summary>
    Private Function mbInitCatalogParents(ByVal oItem As ASPWebShopItem, ByVal sCatalogTree As String) As Boolean
        Dim sSplit() As String
        Dim lIdx As Integer
        Dim oAttribute As ASPWebShopAttrib
        Dim sWhere As String
        Dim oRS As Recordset
        Dim sFrom As String
        Dim sSubTree As String

        sWhere = ""
        sSubTree = ""
        sSplit = Split(sCatalogTree, ".")
        sFrom = " tdProductCatalogs as pc "
        sFrom = sFrom & " inner join tdProductCatalogAttributes as pca on pc.CatalogID=pca.CatalogID"
        sFrom = sFrom & " inner join tdAttributes as a on pca.AttributeName=a.AttributeName"

        ' Builds one OR condition per leading part of the path, leaving out the last part. For
        ' "1.5.9", UBound is 2, so the loop runs for indexes 0 and 1 and matches CatalogTree '1.'
        ' or '1.5.'. With a single part the condition stays empty.
        For lIdx = 0 To UBound(sSplit) - 1
            If sWhere <> "" Then sWhere = sWhere & " OR "
            sSubTree = sSubTree & sSplit(lIdx) & "."
            sWhere = sWhere & " CatalogTree='" & sSubTree & "' "
        Next

        oRS = DataMethods.grsGetDBRecordset(oItem.oClientInfo, _
            "a.AttributeName,AttributeDesc,AttributeType", _
            sFrom, _
            sWhere, "a.AttributeName,AttributeDesc,AttributeType", "", wfEnumDataSources.wfDataSourceData)

        Do While oRS.EOF = False
            oAttribute = Nothing
            ' A missing key raises an error here. Resume Next skips it, so oAttribute stays
            ' Nothing and the entry is created below.
            On Error Resume Next
            oAttribute = mcolAttributes(oRS.Fields("AttributeName").sValue)
            On Error GoTo 0

            If oAttribute Is Nothing Then
                oAttribute = New ASPWebShopAttrib
                With oAttribute
                    .sKey = oRS.Fields("AttributeName").sValue()
                    .sDesc = oRS.Fields("AttributeDesc").sValue
                    .lType = oRS.Fields("AttributeType").Value

                    mcolAttributes.Add(oAttribute, .sKey)
                End With
            End If

            oRS.MoveNext()
        Loop

        Return True

    End Function

    ''' <summary>
    ''' Parses the stored product XML. When no value is stored, it returns a document holding only
    ''' an empty products root, so the product loop in bInit finds no products.
    ''' </summary>
    Private Function moLoadXML(ByVal oItem As ASPWebShopItem) As XmlDocument
        Dim oDoc As New XmlDocument
        Dim sData As String

        sData = gsCStr(gvntGetClientValue(oItem.oClientInfo, oItem.wfClientValueProducts, ""))

        If sData <> "" Then
            oDoc.loadXML(sData)
            moLoadXML = oDoc
            oDoc = Nothing
        Else
            moLoadXML = moGetNewXML(oItem)
        End If

    End Function

    ''' <summary>
    ''' Parses the stored address XML. When no value is stored, it falls back to the same document
    ''' as moLoadXML.
    ''' </summary>
    Private Function moLoadXMLAddress(ByVal oItem As ASPWebShopItem) As XmlDocument
        Dim oDoc As New XmlDocument
        Dim sData As String

        sData = gsCStr(gvntGetClientValue(oItem.oClientInfo, oItem.wfClientValueAddress, ""))

        If sData <> "" Then
            oDoc.loadXML(sData)
            moLoadXMLAddress = oDoc
            oDoc = Nothing
        Else
            moLoadXMLAddress = moGetNewXML(oItem)
        End If

    End Function

    ''' <summary>
    ''' Returns the text of the first node matching sTag under oNode, or "" when there is none.
    ''' </summary>
    Private Function msGetText(ByVal oNode As XmlNode, ByVal sTag As String) As String
        Dim oLocalNode As XmlNode
        msGetText = ""
        oLocalNode = oNode.selectSingleNode(sTag)
        If Not oLocalNode Is Nothing Then
            msGetText = oLocalNode.text
        End If
        oLocalNode = Nothing
    End Function

    ''' <summary>
    ''' Creates a document whose only element is an empty products root, named by the item's client
    ''' value setting.
    ''' </summary>
    Private Function moGetNewXML(ByVal oItem As ASPWebShopItem) As XmlDocument
        Dim oDoc As New XmlDocument

        oDoc.loadXML("<" & oItem.wfClientValueProductsRoot & "></" & oItem.wfClientValueProductsRoot & ">")

        moGetNewXML = oDoc

        oDoc = Nothing
    End Function

    ''' <summary>
    ''' Creates a document whose only element is an empty address root.
    ''' </summary>
    Private Function moGetNewXMLAddress(ByVal oItem As ASPWebShopItem) As XmlDocument
        Dim oDoc As New XmlDocument

        oDoc.loadXML("<" & oItem.wfClientValueAddressRoot & "></" & oItem.wfClientValueAddressRoot & ">")

        moGetNewXMLAddress = oDoc

        oDoc = Nothing
    End Function

End Class
