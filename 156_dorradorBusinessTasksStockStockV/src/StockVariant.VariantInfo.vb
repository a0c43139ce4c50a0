' Shared stock-variant helpers sit beside two classes that hold a variant selection and convert it
' to and from XML. `VariantInfo` keeps free-form properties in a `DynamicObject` (`oMember`) and
' one `VariantInfoPos` per selected variant in `VariantPositions`. `bSetXml` fills both from XML
' and `sXML` writes them back. `glGetSerialNumberWarehouseID` reads the positions' `IdentGroups`
' and the `ProductID` in `oMember` to find the warehouses holding those serial numbers.
' `mrsGetVariantRS` finds a product variant from a dimension-combination string and caches the
' string on the variant row for faster later lookups.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Data
Imports System.Type
Imports System.String
Imports dorrador.Products
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Ftd
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DynamicFunctions
Imports dorrador.Sys.Tools.FileFunctions
Imports dorrador.Sys.Tools.VariantTypeFunctions
Imports dorrador.Sys.Tools.ErrorFunctions
Imports dorrador.BusinessTasks.Stock
Imports System.Math
Imports dorrador.Sys.Scripting
Imports dorrador.BusinessTasks.Accounting.Invoicing.AccountsReceivable
Imports dorrador.Organization

Partial Public Class StockVariant

    ''' <summary>
    ''' Returns True when `lValueTypeID` is zero or when no value passes the check below. It returns
    ''' False at the first value that fails, or on any error, which is also logged.
    ''' </summary>
    Public Shared Function gbCheckProductDimensionValueType(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal lDimensionID As Integer, ByVal lValueTypeID As Integer, ByVal bChangeValues As Boolean) As Boolean
        Dim oRs As Recordset = Nothing
        Try
            If lValueTypeID <> 0 Then
                'get product variant valuetype for this product
                oRs = grsGetDBRecordset(oClientInfo, _
                                                            "ValueID,ValueDesc", _
                                                            "tdProductDimensions INNER JOIN tdDimensionValues ON tdProductDimensions.DimensionID = tdDimensionValues.DimensionID INNER JOIN " & _
                                                    " tdDimensionCombinations ON tdProductDimensions.DimensionID = tdDimensionCombinations.DimensionID AND " & _
                                                    " tdDimensionValues.ValueID = tdDimensionCombinations.DimensionValueID INNER JOIN " & _
                                                    " tdProductVariants ON tdDimensionCombinations.VariantID = tdProductVariants.VariantID AND " & _
                                                    " tdProductDimensions.ProductID = tdProductVariants.ProductID", _
                                                            "tdProductDimensions.DimensionID = " & lDimensionID & " AND tdProductDimensions.ProductID = " & lProductID & " AND tdProductVariants.IsExpired=0", _
                                                            "ValueID,ValueDesc")

                Dim sDesc As String
                Dim arrdesc As String()
                While Not oRs.EOF
                    ' Each value description goes through `gsGetDynamicValue` with the dimension,
                    ' product, `bChangeValues` and value type. Only the text before the first ";"
                    ' is tested.
                    sDesc = gsGetDynamicValue(oClientInfo, lDimensionID, lProductID, oRs.Fields("ValueDesc").sValue, bChangeValues, lValueTypeID)
                    arrdesc = Microsoft.VisualBasic.Strings.Split(sDesc, ";")
                    ' A non-empty first segment ends the check with False. The recordset is closed
                    ' here because the `Return` skips the close after the loop.
                    If arrdesc(0) <> "" Then
                        oRs.Close()
                        Return False
                    End If
                    oRs.MoveNext()
                End While
                oRs.Close()
                Return True
            Else
                Return True

            End If

        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in wfStockVariants.StockVariant.gbCheckProductDimensionValueType:" & ex.Message)
            ' `oRs` is still Nothing when the query call itself threw, hence the check before
            ' closing.
            If oRs IsNot Nothing Then oRs.Close()
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns -1 when no ident group maps to a warehouse (including no positions), the single
    ''' shared warehouse ID when all found ones agree, and 0 as soon as two differ. For example,
    ''' groups found in warehouses 5, 5 and none give 5, while groups in 5 and 7 give 0.
    ''' </summary>
    Public Shared Function glGetSerialNumberWarehouseID(oClientInfo As ClientInfo, oVarInfo As VariantInfo) As Integer
        Dim lWarehouseID As Integer
        Dim lIdentGroup As Integer
        Dim lMainWarehouseID As Integer = -1

        For Each oPos As VariantInfoPos In oVarInfo.VariantPositions
            ' `IdentGroups` items are strings when filled by `bSetXml`, and each converts to
            ' Integer as the loop assigns it to `lIdentGroup`.
            For Each lIdentGroup In oPos.IdentGroups
                lWarehouseID = glGetDBValue(oClientInfo, "sw.WarehouseID", "tdStockSerialNumbers sn " & _
                                                  " INNER JOIN tdStockWarehouses sw ON sn.StockWarehouseID=sw.StockWarehouseID " & _
                                                  " INNER JOIN tdStockMain sm ON sw.StockMainID=sm.StockMainID ", _
                                                  "sn.IdentGroup=" & lIdentGroup & " AND sm.ProductID=" & oVarInfo.oMember.lProp("ProductID"))

                ' Integer-to-Boolean test, so a zero lookup result is ignored and does not count
                ' as a conflict.
                If lWarehouseID Then
                    If lMainWarehouseID = -1 Then
                        lMainWarehouseID = lWarehouseID
                    ElseIf lMainWarehouseID <> lWarehouseID Then
                        ' es können mehrere Seriennummern verschiedener Lager sein!
                        Return 0
                    End If
                End If
            Next
        Next

        Return lMainWarehouseID

    End Function

    ''' <summary>
    ''' Here -1 means every found warehouse is in the comma-separated `sWarehouses` list; it is not
    ''' a warehouse ID. 0 means a warehouse outside the list was found, or the list is exactly "0".
    ''' </summary>
    Public Shared Function glGetSerialNumberWarehouseID(oClientInfo As ClientInfo, _
                                                        oVarInfo As VariantInfo, _
                                                        sWarehouses As String) As Integer
        Dim lWarehouseID As Integer
        Dim lIdentGroup As Integer
        Dim lMainWarehouseID As Integer = -1

        ' Only the exact text "0" takes the early exit; an empty list goes through the loop, where
        ' any found warehouse fails the membership test.
        If sWarehouses <> "0" Then
            For Each oPos As VariantInfoPos In oVarInfo.VariantPositions
                For Each lIdentGroup In oPos.IdentGroups
                    lWarehouseID = glGetDBValue(oClientInfo, "sw.WarehouseID", "tdStockSerialNumbers sn " &
                                                      " INNER JOIN tdStockWarehouses sw ON sn.StockWarehouseID=sw.StockWarehouseID " &
                                                      " INNER JOIN tdStockMain sm ON sw.StockMainID=sm.StockMainID ",
                                                      "sn.IdentGroup=" & lIdentGroup & " AND sm.ProductID=" & oVarInfo.oMember.lProp("ProductID"))

                    If lWarehouseID <> 0 Then
                        ' Wrapping both sides in commas matches whole IDs only. For example,
                        ' warehouse 5 against list "3,15" searches ",5," in ",3,15," and finds
                        ' nothing, so 0 is returned.
                        If InStr(1, "," & sWarehouses & ",", "," & lWarehouseID & ",", CompareMethod.Text) = 0 Then
                            Return 0
                        End If
                    End If
                Next
            Next
            Return -1
        Else
            Return 0
        End If


    End Function

    '*********************************************************************************************
    ' XML helper functions
    '*********************************************************************************************
    Private Shared Function mbGetNodeValue(oClientInfo As ClientInfo, _
                                           oParentNode As XmlNode, _
                                           sName As String, _
                                           ByRef sValue As String) As Boolean

        ' `sValue` is cleared first so the caller gets "" for a missing node. The result is True
        ' only for a node with non-empty text; every other path falls through to the default
        ' False.
        sValue = ""
        Dim oNode As XmlNode = oParentNode.selectSingleNode(sName)

        If oNode Is Nothing Then
        Else
            sValue = oNode.text
            If sValue <> "" Then
                Return True         'OK: found
            End If
        End If

    End Function


    Private Shared Function msXMLDecode(sValue As String) As String
        Dim sRet As String = sValue

        If sRet <> "" Then
            ' `CompareMethod.Text` makes the entity match case-insensitive, so "&LT;" decodes too.
            sRet = Microsoft.VisualBasic.Strings.Replace(sRet, "&lt;", "<", CompareMethod.Text)
            sRet = Microsoft.VisualBasic.Strings.Replace(sRet, "&gt;", ">", CompareMethod.Text)
            sRet = Microsoft.VisualBasic.Strings.Replace(sRet, "&apos;", "'", CompareMethod.Text)
            sRet = Microsoft.VisualBasic.Strings.Replace(sRet, "&quot;", """", CompareMethod.Text)
            ' "&amp;" is replaced last so that "&amp;lt;" becomes the literal text "&lt;" and not
            ' "<".
            sRet = Microsoft.VisualBasic.Strings.Replace(sRet, "&amp;", "&", CompareMethod.Text)
        End If

        Return sRet
    End Function

    '************************************************************************************************
    ' Verwendet: DimensionCombinations der Varianten
    '************************************************************************************************
    Private Shared Function mrsGetVariantRS(oClientInfo As ClientInfo, _
                                    ByVal sFields As String, _
                                    ByVal lProductID As Integer, _
                                    ByVal sCombinations As String) As Recordset
        Dim sOn, sWhere As String
        sOn = ""
        sWhere = ""
        Dim oFStr As New FastString

        Try


            ' Fast path: strings shorter than 100 characters are first looked up in the cached
            ' `DimensionCombinations` column. On no match, the code falls through to the full
            ' query.
            If Len(sCombinations) < 100 Then
                Dim oRs As Recordset = grsGetDBRecordset(oClientInfo, sFields, "tdProductVariants", "ProductID=" & lProductID & " AND DimensionCombinations=" & gsStr2Sql(sCombinations))

                If Not oRs.EOF Then
                    ' found corresponding configuration
                    Return oRs
                End If
            End If

            'Query over dimension combinations is not useful (because of number and "DimensionID;DimensionValueID-..._..." format)
            oFStr.bAppend(" tdProductVariants As PV")
            oFStr.bAppend(" Where ProductID = " & lProductID & vbCrLf)
            ' Segments split on "_", then on "-", into dimension ID and value ID. For example,
            ' "3-12_4-7" means dimension 3 with value 12 and dimension 4 with value 7.
            Dim arrConf() As String = Microsoft.VisualBasic.Strings.Split(sCombinations, "_")
            Dim lMax As Integer = UBound(arrConf)
            Dim arrDCs() As String
            Dim i As Integer
            For i = 0 To lMax
                arrDCs = Microsoft.VisualBasic.Strings.Split(arrConf(i), "-")
                ' Segments without a "-" (such as an empty one from a trailing "_") add no
                ' condition and no exclusion.
                If UBound(arrDCs) > 0 Then
                    sOn = " dc.DimensionID=" & glCInt(arrDCs(0)) & " and dc.DimensionValueID=" & glCInt(arrDCs(1))
                    ' Each dimension used is collected so the `NOT EXISTS` below can reject
                    ' variants that have any other dimension.
                    sWhere = sWhere & " AND dc2.DimensionID<>" & glCInt(arrDCs(0))

                    oFStr.bAppend(" AND EXISTS(SELECT VariantID FROM tdDimensionCombinations dc ")
                    oFStr.bAppend("     WHERE dc.VariantID=PV.VariantID AND ")
                    oFStr.bAppend(sOn)
                    oFStr.bAppend(")" & vbCrLf)
                End If
            Next
            ' For "3-12_4-7", the query requires both pairs to exist and forbids any combination
            ' row whose dimension is neither 3 nor 4. If no segment was valid, only variants
            ' without any combination rows match.
            oFStr.bAppend(" AND NOT EXISTS( SELECT VariantID FROM tdDimensionCombinations dc2 WHERE dc2.VariantID = PV.VariantID " & sWhere & ")")


            ' After a full-query hit on a short string, the string is written to the first
            ' matching variant so the next call takes the fast path. `sFields` must include
            ' `VariantID` for this.
            If Len(sCombinations) < 100 Then
                ' store 'speed'-recordset
                Dim oRs As Recordset = grsGetDBRecordsetDirect(oClientInfo, "SELECT " & sFields & " FROM " & oFStr.sString)

                If Not oRs.EOF Then
                    glDBUpdate(oClientInfo, "tdProductVariants", "DimensionCombinations=" & gsStr2Sql(sCombinations), "VariantID=" & oRs("VariantID").lValue)
                End If

                Return oRs

            Else
                Return grsGetDBRecordsetDirect(oClientInfo, "SELECT " & sFields & " FROM " & oFStr.sString)

            End If

        Catch ex As Exception
            ' After a logged error the function returns Nothing, so callers must handle a missing
            ' recordset.
            oClientInfo.LogSysEvent("wfStockVariants.StockVariant.msGetVariantQry: " & ex.Message)

        End Try

    End Function

End Class

''' <summary>
''' Holds one variant selection: `oMember` carries named values such as `ProductID`, and
''' `VariantPositions` holds `VariantInfoPos` items. The pair round-trips through `sXML` and
''' `bSetXml`.
''' </summary>
Public Class VariantInfo
    Private moDynamic As DynamicObject
    Public ReadOnly Property oMember() As DynamicObject
        Get
            ' Created on first access so callers never see Nothing; `bSetXml` replaces this object
            ' outright.
            If moDynamic Is Nothing Then
                moDynamic = New DynamicObject
            End If
            Return moDynamic
        End Get
    End Property

    Private mcolPos As Collection
    Public ReadOnly Property VariantPositions() As Collection
        Get
            If mcolPos Is Nothing Then
                mcolPos = New Collection
            End If
            Return mcolPos
        End Get
    End Property

    ''' <summary>
    ''' Without `bOnlyConfigs`, every `oMember` property becomes a child of `&lt;Params&gt;`. The
    ''' `&lt;Configs&gt;` block is always written, with each position's XML, then
    ''' `DividingExpected`, `MainVariantID` (default -1) and the summed quantity.
    ''' </summary>
    Public Function sXML(Optional ByVal bOnlyConfigs As Boolean = False) As String

        Dim cQuantity As Decimal
        Dim lCount As Integer
        Dim oItemPos As VariantInfoPos
        Dim oFStr As New FastString

        If Not bOnlyConfigs Then
            oFStr.bAppend("<Params>" & vbCrLf)

            For Each oProp As DynamicObjectProperty In oMember
                ' These two are skipped here because they are written inside `<Configs>` below and
                ' would otherwise appear twice.
                If oProp.sName <> "DividingExpected" AndAlso oProp.sName <> "MainVariantID" Then
                    ' Property names become element names as they stand; only the values are
                    ' XML-encoded.
                    oFStr.bAppend("<" & oProp.sName & ">" & gsXMLEncode(oProp.vntValue) & "</" & oProp.sName & ">" & vbCrLf)
                End If
            Next
        End If

        oFStr.bAppend("<Configs>" & vbCrLf)
        For Each oItemPos In VariantPositions
            oFStr.bAppend(oItemPos.sXML)
            cQuantity += oItemPos.cQuantity
            lCount += 1
        Next
        ' With two or more positions, `DividingExpected` is set to -1 in `oMember` itself, so the
        ' change persists after this call. For example, positions of 2 and 3.5 give -1 and a
        ' `QuantitySelected` of 5.5.
        If lCount > 1 Then oMember.Prop("DividingExpected") = -1

        oFStr.bAppend("<DividingExpected>" & oMember.lProp("DividingExpected") & "</DividingExpected>")
        oFStr.bAppend("<MainVariantID>" & oMember.lProp("MainVariantID", -1) & "</MainVariantID>")
        oFStr.bAppend("<QuantitySelected>" & cQuantity & "</QuantitySelected>")
        oFStr.bAppend("</Configs>" & vbCrLf)

        If Not bOnlyConfigs Then oFStr.bAppend("</Params>" & vbCrLf)

        Return oFStr.sString
    End Function

    Public Function bSetXml(sXmlVar As String) As Boolean
        Return bSetXml(sXmlVar, False)
    End Function

    Public Function bSetXml(sXmlVar As String, bOnlyConfigs As Boolean) As Boolean
        ' Both containers are replaced first, so earlier content is gone even when parsing fails
        ' and False is returned.
        moDynamic = New DynamicObject
        mcolPos = New Collection
        Dim i As Integer
        Dim arrPos() As String
        Dim bOK As Boolean

        Dim xmlData As New XmlDocument
        bOK = xmlData.loadXML(sXmlVar)

        If Not bOK Then Return False
        Dim oNode As XmlNode = xmlData.documentElement

        ' Every direct child of the root except `Configs` becomes an `oMember` property holding
        ' its text. When the root is `Configs` itself, its `DividingExpected`, `MainVariantID` and
        ' `QuantitySelected` are picked up by this loop.
        For Each oSubNode As XmlNode In oNode.childNodes
            Dim sName As String = oSubNode.nodeName
            Dim sValue As String = oSubNode.text

            If sName <> "Configs" Then
                oMember.Prop(sName) = sValue
            End If
        Next

        ' The full form requires a `Configs` child, but root properties have already been stored
        ' by the time a missing one returns False. With `bOnlyConfigs`, `oNode` stays at the root,
        ' matching the output of `sXML(True)`.
        If Not bOnlyConfigs Then

            oNode = oNode.selectSingleNode("Configs")

            If oNode Is Nothing Then Return False

            Dim oSubNode As XmlNode = oNode.selectSingleNode("DividingExpected")
            If Not oSubNode Is Nothing Then
                oMember.Prop(oSubNode.nodeName) = oSubNode.text
            End If

            oSubNode = oNode.selectSingleNode("MainVariantID")
            If Not oSubNode Is Nothing Then
                oMember.Prop(oSubNode.nodeName) = oSubNode.text
            End If

        End If


        For Each oSubNode As XmlNode In oNode.selectNodes("Variant")
            Dim oVarPos As New VariantInfoPos
            Dim sIdentGr As String = ""
            ' A missing or non-numeric child leaves that field at its default (0 or Nothing), and
            ' `sIdentGr` stays "", instead of aborting the load.
            On Error Resume Next
            oVarPos.cQuantity = CDec(oSubNode.selectSingleNode("Quantity").text)
            oVarPos.lVariantID = CInt(oSubNode.selectSingleNode("VariantID").text)
            oVarPos.sVariantDesc = oSubNode.selectSingleNode("VariantDesc").text
            sIdentGr = oSubNode.selectSingleNode("IdentGroups").text
            On Error GoTo 0

            ' Ident groups arrive ";"-joined as written by `VariantInfoPos.sIdentGroups`. For
            ' example, "12;15" adds the strings "12" and "15".
            If sIdentGr <> "" Then
                arrPos = Microsoft.VisualBasic.Strings.Split(sIdentGr, ";")
                For i = 0 To UBound(arrPos)
                    oVarPos.IdentGroups.Add(arrPos(i))
                Next
            End If
            VariantPositions.Add(oVarPos)

        Next

        ' Returns True even when no `Variant` elements exist.
        Return True

    End Function
End Class

''' <summary>
''' One selected variant: quantity, variant ID, description and the serial-number ident groups
''' assigned to it.
''' </summary>
Public Class VariantInfoPos
    Public cQuantity As Decimal
    Public lVariantID As Integer
    Public sVariantDesc As String

    ''' <summary>
    ''' Ident groups are held either as a collection or as one complete ";"-joined string, and the
    ''' collection takes precedence when it exists.
    ''' </summary>
    Private msIdentGroupsComplete As String
    Private mcolIdentGroups As Collection
    Public ReadOnly Property IdentGroups() As Collection
        Get
            If mcolIdentGroups Is Nothing Then
                mcolIdentGroups = New Collection
            End If
            Return mcolIdentGroups
        End Get
    End Property

    ''' <summary>
    ''' The setter drops the collection so `sIdentGroups` returns the stored string. Reading
    ''' `IdentGroups` afterwards creates an empty collection, after which `sIdentGroups` returns ""
    ''' and no longer the stored string.
    ''' </summary>
    Public Property sIdentGroupsComplete() As String
        Get
            Return sIdentGroups
        End Get
        Set(ByVal value As String)
            msIdentGroupsComplete = value
            mcolIdentGroups = Nothing
        End Set
    End Property

    Public ReadOnly Property sIdentGroups() As String
        Get
            Dim sGroup As String
            Dim sGroups As String = ""

            ' For example, a collection holding "12" and "15" builds ";12;15", and `Mid` from
            ' position 2 gives "12;15". An empty collection gives "".
            If mcolIdentGroups Is Nothing Then
                Return msIdentGroupsComplete
            Else
                For Each sGroup In mcolIdentGroups
                    sGroups = sGroups & ";" & sGroup
                Next
                Return Mid(sGroups, 2)
            End If

        End Get
    End Property


    Public Function sXML() As String
        Dim oFStr As New FastString

        oFStr.bAppend("<Variant>" & vbCrLf)
        ' Decimal and Integer concatenate with current-culture formatting, which `bSetXml` parses
        ' back with `CDec`/`CInt` under the same culture.
        oFStr.bAppend("<Quantity>" & cQuantity & "</Quantity>" & vbCrLf)
        oFStr.bAppend("<VariantID>" & lVariantID & "</VariantID>" & vbCrLf)
        oFStr.bAppend("<VariantDesc>" & gsXMLEncode(sVariantDesc) & "</VariantDesc>" & vbCrLf)
        ' Only the description is XML-encoded; the ident groups are written as their joined text.
        oFStr.bAppend("<IdentGroups>" & sIdentGroups & "</IdentGroups>" & vbCrLf)
        oFStr.bAppend("</Variant>" & vbCrLf)

        Return oFStr.sString
    End Function

End Class
