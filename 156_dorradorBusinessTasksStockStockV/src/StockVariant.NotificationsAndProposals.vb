' Keeps a product's variant data in step with the dialogs and tables that use it: it stores stock
' notification thresholds per variant, rebuilds stored variant descriptions and texts, generates
' every combination of a product's mandatory dimension values, and flags variants as expired when
' a dimension value is excluded. For purchase proposals it converts both ways:
' gsGetStockVariantXml builds a Params/Configs string for the variant dialog from dialog fields or
' from stored tdPurchaseProposalVariants rows, and gbSavePurchaseProposalVariants writes the
' dialog's Configs back and updates the proposal totals. All database work goes through the shared
' DataMethods helpers with SQL built by concatenation, and the methods wrapped in Try log failures
' through oClientInfo.LogSysEvent and then return False or an empty string.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data.ClientValues
Imports dorrador.Sys.Data.ClientStrings
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.FastRecordset
Imports dorrador.Sys.Data.SessionContext
Imports dorrador.Sys.Data.Extensions
Imports dorrador.Sys.Camt29.Camt29Functions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Xml.XmlFunctions
Imports System.Threading

Partial Public Class StockVariant

#Region "PartialXmls"
#Region "VariantStockNotification"

    ''' <summary>
    ''' Division 0 means the value is written straight onto the tdProductVariants row instead of a
    ''' per-division row.
    ''' </summary>
    Public Shared Function gbSaveVariantStockNotification(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal oXML As XmlDocument) As Boolean
        Return gbSaveVariantStockNotification(oClientInfo, lProductID, oXML, 0)
    End Function

    ''' <summary>
    ''' Type 0 selects the StockNotification column rather than StockNotificationMax.
    ''' </summary>
    Public Shared Function gbSaveVariantStockNotification(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, _
                                                          ByVal oXML As XmlDocument, ByVal lDivisionNr As Integer) As Boolean
        Return gbSaveVariantStockNotification(oClientInfo, lProductID, oXML, lDivisionNr, 0)
    End Function

    ''' <summary>
    ''' Each child of DlgParams stands for one variant: the node name minus "txt" is the variant key
    ''' passed to glGetVariantID, and the node text is the value. For example
    ''' &lt;txtA&gt;5&lt;/txtA&gt; gives key "A" and value 5. Non-numeric text counts as 0. The
    ''' result is True only when the whole loop finishes; any exception leaves it False.
    ''' </summary>
    Public Shared Function gbSaveVariantStockNotification(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal oXML As XmlDocument, _
                                                          ByVal lDivisionNr As Integer, ByVal lType As Integer) As Boolean
        Try
            Dim sVariantField As String
            ' Any nonzero lType writes StockNotificationMax, so callers only distinguish 0 from
            ' everything else.
            If lType = 0 Then
                sVariantField = "StockNotification"
            Else
                sVariantField = "StockNotificationMax"
            End If
            ' The dialog XML is expected to contain a DlgParams node; its children are the only
            ' fields read.
            Dim oDlgParam As XmlNode = oXML.selectSingleNode("//DlgParams")
            Dim sTxtFieldName As String = ""
            For Each oField As XmlNode In oDlgParam.childNodes()
                ' InStr with CompareMethod.Text is case-insensitive, so any node whose name
                ' contains "All", "all" or "ALL" is skipped entirely.
                If InStr(1, oField.nodeName, "All", CompareMethod.Text) = 0 Then
                    ' Replace removes every occurrence of lowercase "txt" in the name, not just a
                    ' leading one.
                    sTxtFieldName = Replace(oField.nodeName, "txt", "")
                    Dim dValue As Decimal
                    If IsNumeric(oField.text) Then
                        dValue = gcCCur(oField.text)
                    Else
                        dValue = 0
                    End If
                    Dim lVariantID As Integer = glGetVariantID(oClientInfo, lProductID, sTxtFieldName)
                    ' A variant that already exists is always written, so a value can be reset to
                    ' 0. A variant is only created when the value is nonzero, so zero fields for
                    ' unknown keys create nothing.
                    If lVariantID > 0 Or dValue <> 0 Then
                        If lVariantID <= 0 Then
                            lVariantID = glSetVariantID(oClientInfo, lProductID, sTxtFieldName)
                        End If
                        If lVariantID > 0 Then
                            If lDivisionNr = 0 Then
                                ' Str formats with a period as decimal separator whatever the
                                ' culture, so 2.5 becomes " 2.5" in the SQL.
                                glDBUpdate(oClientInfo, "tdProductVariants", sVariantField & "=" & Str(dValue), "ProductID=" & lProductID & " AND VariantID=" & lVariantID)
                            Else
                                Dim sListValuesWhere As String = "VariantID=" & lVariantID & " AND ProductID=" & lProductID & _
                                                    " AND DivisionNr=" & lDivisionNr
                                ' A placeholder row with 0 is inserted only for a nonzero value
                                ' when no row exists; the update below then sets the real value.
                                ' With a zero value and no row, the update matches nothing and no
                                ' row appears.
                                If dValue <> 0 And Not gbDBExists(oClientInfo, "ProductID", "tdProductStockNotifications", _
                                                   sListValuesWhere) Then
                                    Dim sSQL As String = "INSERT INTO tdProductStockNotifications(ProductID,VariantID,DivisionNr,StockNotification) " & _
                                        " VALUES (" & lProductID & "," & lVariantID & "," & lDivisionNr & ",0)"
                                    glDBExecute(oClientInfo, sSQL)
                                End If
                                glDBUpdate(oClientInfo, "tdProductStockNotifications", sVariantField & "=" & Str(dValue), sListValuesWhere)
                            End If
                        End If
                    End If
                End If
            Next
            gbSaveVariantStockNotification = True
        Catch oExcept As Exception
            oClientInfo.LogSysEvent("wfStockVariants11.StockVariant.gbSaveVariantStockNotification : " & oExcept.Message)
        End Try
    End Function

#End Region

#End Region

    ''' <summary>
    ''' For every variant that contains dimension value lDimensionValueID, this rebuilds VariantDesc
    ''' from the variant's own dimension values. Unlike the other methods here it is an instance
    ''' method.
    ''' </summary>
    Public Function gbUpdateProductVariantDescriptions(ByVal oClientInfo As ClientInfo, ByVal lDimensionValueID As Integer) As Boolean
        Try
            Dim oSrcRs As Recordset = grsGetDBRecordset(oClientInfo, "dc.VariantID,dc.DimensionID,dc.DimensionValueID,d.DimensionType", _
                   "tdDimensionCombinations dc INNER JOIN tdDimensions d ON dc.DimensionID=d.DimensionID", _
                   "DimensionValueID=" & lDimensionValueID, "", "VariantID")
            Dim oSelectionRs As Recordset
            Dim sDimensionValueText As String
            Dim lProductID As Integer
            Dim sVariantDescriptions As String
            While Not oSrcRs.EOF
                ' The product is looked up from the variant, because the dimension order used
                ' below is per product.
                lProductID = glGetDBValue(oClientInfo, "ProductID", "tdProductVariants", _
                                            "VariantID=" & oSrcRs("VariantID").lValue)
                ' Joining tdProductDimensions keeps only dimensions assigned to this product and
                ' orders them by pd.OrderIndex. dt.IsCharge decides which table supplies each
                ' value's text.
                oSelectionRs = grsGetDBRecordset(oClientInfo, "dc.DimensionID,dc.DimensionValueID,dt.IsCharge", "tdDimensionCombinations dc " & _
                " INNER JOIN tdDimensions d ON dc.DimensionID=d.DimensionID" & _
                " INNER JOIN tdProductDimensions pd ON pd.DimensionID=d.DimensionID AND pd.ProductID=" & lProductID & _
                " INNER JOIN tdDimensionTypes dt ON d.DimensionType = dt.DimensionTypeID", _
                "VariantID=" & oSrcRs.Fields("VariantID").lValue, "", "pd.OrderIndex")
                sVariantDescriptions = ""
                While Not oSelectionRs.EOF
                    ' For charge dimensions DimensionValueID holds a ChargeID and the text is the
                    ' ChargeNumber. Other dimensions use ValueDesc from tdDimensionValues.
                    If oSelectionRs("IsCharge").bValue Then
                        sDimensionValueText = gsGetDBValue(oClientInfo, "ChargeNumber", "tdCharges", _
                                               "DimensionID=" & oSelectionRs.Fields("DimensionID").lValue & _
                                               " AND ChargeID=" & oSelectionRs.Fields("DimensionValueID").lValue)
                    Else
                        sDimensionValueText = gsGetDBValue(oClientInfo, "ValueDesc", "tdDimensionValues", _
                                                           "DimensionID=" & oSelectionRs.Fields("DimensionID").lValue & _
                                                           " AND ValueID=" & oSelectionRs.Fields("DimensionValueID").lValue)
                    End If
                    ' Values are joined with " / ", so "Red" then "XL" gives "Red / XL".
                    If sVariantDescriptions <> "" Then sVariantDescriptions &= " / "
                    sVariantDescriptions &= sDimensionValueText
                    oSelectionRs.MoveNext()
                End While
                ' Descriptions longer than 100 characters are cut to 100; shorter ones are
                ' unchanged.
                sVariantDescriptions = Left(sVariantDescriptions, 100)
                glDBUpdate(oClientInfo, "tdProductVariants", "VariantDesc=" & gs2Sql(sVariantDescriptions), _
                    "VariantID=" & oSrcRs.Fields("VariantID").lValue)
                oSrcRs.MoveNext()
            End While
            gbUpdateProductVariantDescriptions = True
        Catch oException As Exception
            oClientInfo.LogSysEvent("wfStockVariants11.StockVariant.gbUpdateProductVariantDescriptions : " & oException.Message)
        End Try
    End Function

    ''' <summary>
    ''' The returned string has a header describing the product, unit and display flags, taken from
    ''' the dialog fields, followed by a Configs block. Configs comes from the dialog's txtVariants
    ''' when present, otherwise from the proposal's stored variant rows. On any exception it returns
    ''' "".
    ''' </summary>
    Public Shared Function gsGetStockVariantXml(ByVal oClientInfo As ClientInfo, ByVal lProposalID As Integer, ByVal sXMLDialog As String) As String
        Try
            Dim oXML As New XmlDocument
            Dim sReturnValue As String = "<Params>"
            Dim lProductID As Integer
            Dim dQuantity As Decimal
            If oXML.loadXML(sXMLDialog) Then
                Dim oTempNode As XmlNode = oXML.selectSingleNode("//txtProduct")
                If Not oTempNode Is Nothing Then
                    ' The text is converted implicitly to Integer, so a non-numeric product field
                    ' throws and the method returns "".
                    lProductID = oTempNode.text
                    sReturnValue &= "<ProductID>" & lProductID & "</ProductID>"
                    Dim sMatchcode As String = gsGetDBValue(oClientInfo, "Matchcode", _
                                "tdProducts", "ProductID=" & lProductID)
                    ' Matchcode, product number, unit and variant descriptions are XML-encoded
                    ' because they are concatenated into markup. Quantities and IDs are inserted
                    ' as they are.
                    sMatchcode = gsXMLEncode(sMatchcode)
                    sReturnValue &= "<Matchcode>" & sMatchcode & "</Matchcode>"
                    oTempNode = oXML.selectSingleNode("//txtProductExt")
                    If Not oTempNode Is Nothing Then
                        sReturnValue &= "<ProductNumber>" & gsXMLEncode(oTempNode.text) & "</ProductNumber>"
                    End If
                    oTempNode = oXML.selectSingleNode("//txtQuantity")
                    If Not oTempNode Is Nothing Then
                        sReturnValue &= "<Quantity>" & oTempNode.text & "</Quantity>"
                        dQuantity = oTempNode.text
                    End If
                    oTempNode = oXML.selectSingleNode("//txtUnit")
                    If Not oTempNode Is Nothing Then
                        sReturnValue &= "<Unit>" & gsXMLEncode(oTempNode.text) & "</Unit>"
                        Dim lUnitDecimals As Integer
                        ' When the chosen unit differs from the product's BaseUnit, decimals come
                        ' from tdProductUnits. For example, BaseUnit "pcs" with txtUnit "box"
                        ' reads UnitDecimals, while txtUnit "pcs" reads BaseDecimals from
                        ' tdProducts.
                        If gsGetDBValue(oClientInfo, "BaseUnit", "tdProducts", _
                                         "ProductID=" & lProductID) <> oTempNode.text Then
                            lUnitDecimals = glGetDBValue(oClientInfo, "UnitDecimals", "tdProductUnits", _
                                                                "ProductID=" & lProductID)
                        Else
                            lUnitDecimals = glGetDBValue(oClientInfo, "BaseDecimals", "tdProducts", _
                                                        "ProductID=" & lProductID)
                        End If
                        sReturnValue &= "<UnitDecimals>" & lUnitDecimals & "</UnitDecimals>"
                    End If
                    ' These flags are fixed. -1 is the VB value of True and 0 is False, the same
                    ' convention CInt(bShowSingle) produces below.
                    sReturnValue &= "<HasVariants>-1</HasVariants>"
                    sReturnValue &= "<HasSerialNumbers>0</HasSerialNumbers>"
                    sReturnValue &= "<DisableSerialNumbers>-1</DisableSerialNumbers>"
                    sReturnValue &= "<AddQuantity>-1</AddQuantity>"
                    Dim bShowSingle As Boolean = glGetDBValue(oClientInfo, "VariantPrices", "tdProducts", _
                                        "ProductID=" & lProductID)
                    sReturnValue &= "<ShowSingle>" & CInt(bShowSingle) & "</ShowSingle>"
                End If
            End If
            sReturnValue &= "<Configs>"
            Dim oCfgs As XmlNode
            Dim oTestNumeric As XmlNode
            Dim oVariant As XmlNode
            Dim lDividingExpected As Integer
            ' oXML is reloaded with the txtVariants content just below, which replaces the dialog
            ' document. Every dialog field must therefore be read before this point.
            oCfgs = oXML.selectSingleNode("//txtVariants")
            If Not oCfgs Is Nothing Then
                If oXML.loadXML(oCfgs.text) Then
                    oVariant = oXML.selectSingleNode("//Configs")
                    ' "//DividingExpected" is an absolute path, so it searches the whole loaded
                    ' document, not just under Configs. If the node is missing, the value stays 0.
                    oTestNumeric = oVariant.selectSingleNode("//DividingExpected")
                    If Not oTestNumeric Is Nothing Then
                        If IsNumeric(oTestNumeric.text) Then
                            lDividingExpected = oTestNumeric.text
                        Else
                            lDividingExpected = 0
                        End If
                    End If
                    sReturnValue &= "<DividingExpected>" & lDividingExpected & "</DividingExpected>"
                    ' If QuantitySelected is absent, dQuantity keeps the txtQuantity value read
                    ' above, or 0 when there was none.
                    oTestNumeric = oVariant.selectSingleNode("//QuantitySelected")
                    If Not oTestNumeric Is Nothing Then
                        If IsNumeric(oTestNumeric.text) Then
                            dQuantity = CInt(oTestNumeric.text)
                        Else
                            dQuantity = 0
                        End If
                    End If
                    sReturnValue &= "<QuantitySelected>" & dQuantity & "</QuantitySelected>"
                    ' Each Variant element is copied into the output verbatim, so the dialog gets
                    ' back exactly the configuration it sent.
                    For Each oTempNode As XmlNode In oVariant.selectNodes("//Variant")
                        sReturnValue &= oTempNode.xml
                    Next
                End If
            Else
                ' Without a txtVariants field, the stored rows of the proposal are used. Proposal
                ' 0 yields an empty configuration with both values 0.
                If lProposalID <> 0 Then
                    Dim oVariantRs As Recordset
                    oVariantRs = grsGetDBRecordset(oClientInfo, "*", "tdPurchaseProposalVariants", _
                                                   "ProposalID=" & lProposalID)
                    Dim lVariantCount As Integer = oVariantRs.RecordCount
                    ' More than one stored row marks the configuration as divided. For example, 3
                    ' rows give -1 and 1 row gives 0.
                    If lVariantCount > 1 Then
                        sReturnValue &= "<DividingExpected>-1</DividingExpected>"
                    Else
                        sReturnValue &= "<DividingExpected>0</DividingExpected>"
                    End If
                    dQuantity = 0
                    While Not oVariantRs.EOF
                        sReturnValue &= "<Variant>"
                        sReturnValue &= "<Quantity>" & oVariantRs.Fields("Quantity").cValue & "</Quantity>"
                        sReturnValue &= "<VariantID>" & oVariantRs.Fields("VariantID").lValue & "</VariantID>"
                        ' The description is looked up with the lProductID read from txtProduct
                        ' plus the stored VariantID.
                        Dim sVariantDesc As String = gsGetDBValue(oClientInfo, "VariantDesc", "tdProductVariants", _
                                  "ProductID=" & lProductID & " AND VariantID=" & oVariantRs.Fields("VariantID").lValue)
                        sVariantDesc = gsXMLEncode(sVariantDesc)
                        sReturnValue &= "<VariantDesc>" & sVariantDesc & "</VariantDesc>"
                        sReturnValue &= "<IdentGroups></IdentGroups>"
                        sReturnValue &= "</Variant>"
                        ' QuantitySelected is the sum of the stored row quantities, so rows of 2
                        ' and 3 give 5.
                        dQuantity += oVariantRs.Fields("Quantity").cValue
                        oVariantRs.MoveNext()
                        lVariantCount += 1
                    End While
                    sReturnValue &= "<QuantitySelected>" & dQuantity & "</QuantitySelected>"
                Else
                    sReturnValue &= "<DividingExpected>0</DividingExpected>"
                    sReturnValue &= "<QuantitySelected>0</QuantitySelected>"
                End If
            End If
            sReturnValue &= "<ReadOnly>0</ReadOnly>"
            sReturnValue &= "<ShowAllVariants>0</ShowAllVariants>"
            sReturnValue &= "</Configs>"
            sReturnValue &= "</Params>"
            gsGetStockVariantXml = sReturnValue
        Catch oException As Exception
            oClientInfo.LogSysEvent("wfStockVariants11.StockVariant.gsGetStockVariantXml : " & oException.Message)
            gsGetStockVariantXml = ""
        End Try
    End Function

    ''' <summary>
    ''' Replaces all variant rows of the proposal with the Variant elements in the dialog's
    ''' txtVariants XML. It marks the proposal HasVariants=-1 and sets BaseQuantity and Quantity to
    ''' the summed quantity. It returns False when the dialog does not load or a Quantity or
    ''' VariantID is not numeric; rows already written by then stay written.
    ''' </summary>
    Public Shared Function gbSavePurchaseProposalVariants(ByVal oClientInfo As ClientInfo, ByVal lProposalID As Integer, _
                                                          ByVal sXMLDialog As String) As Boolean
        Try
            Dim dBaseQuantity As Decimal
            Dim dQuantity As Decimal
            Dim dSummedQuantity As Decimal = 0
            Dim lVariantID As Integer
            Dim oXML As New XmlDocument
            If oXML.loadXML(sXMLDialog) Then
                Dim oCfg As XmlNode = oXML.selectSingleNode("//txtVariants")
                Dim oVariantsXml As New XmlDocument
                If oVariantsXml.loadXML(oCfg.text) Then
                    ' Existing rows are deleted only after the variants XML loads, so text that
                    ' cannot be parsed leaves the stored rows untouched.
                    glDBDelete(oClientInfo, "tdPurchaseProposalVariants", "ProposalID=" & lProposalID)
                    oCfg = oVariantsXml.selectSingleNode("//Configs")
                    Dim oCheck As XmlNode
                    ' "//Variant" is absolute, so every Variant element in the document is taken,
                    ' wherever it sits.
                    For Each oVariant As XmlNode In oCfg.selectNodes("//Variant")
                        oCheck = oVariant.selectSingleNode("Quantity")
                        If Not oCheck Is Nothing Then
                            If IsNumeric(oCheck.text) Then
                                dBaseQuantity = oCheck.text
                                dQuantity = oCheck.text
                                dSummedQuantity += dBaseQuantity
                            Else
                                gbSavePurchaseProposalVariants = False
                                Exit Function
                            End If
                        End If
                        oCheck = oVariant.selectSingleNode("VariantID")
                        If Not oCheck Is Nothing Then
                            If IsNumeric(oCheck.text) Then
                                lVariantID = CInt(oCheck.text)
                            Else
                                gbSavePurchaseProposalVariants = False
                                Exit Function
                            End If
                        End If
                        Dim sSQL As String = "INSERT INTO tdPurchaseProposalVariants(ProposalID,BaseQuantity,Quantity,VariantID) " & _
                            " VALUES(" & lProposalID & "," & Str(dQuantity) & "," & Str(dBaseQuantity) & "," & lVariantID & ")"
                        glDBExecute(oClientInfo, sSQL)
                        ' The proposal is updated after every insert with the running total. With
                        ' quantities 2 and 3 it is set to 2, then to 5, so the last write holds
                        ' the full sum.
                        glDBUpdate(oClientInfo, "tdPurchaseProposals", "HasVariants=-1,BaseQuantity=" & Str(dSummedQuantity) & ",Quantity=" & _
                              Str(dSummedQuantity), "ProposalID=" & lProposalID)
                        ' True is set only inside the loop. With no Variant elements the result
                        ' stays False, even though the old rows were deleted.
                        gbSavePurchaseProposalVariants = True
                    Next
                End If
            Else
                gbSavePurchaseProposalVariants = False
            End If
        Catch oException As Exception
            oClientInfo.LogSysEvent("wfStockVariants11.StockVariant.gbSavePurchaseProposalVariants : " & oException.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds every combination of non-expired values across the product's mandatory dimensions and
    ''' passes each as a key to glSetVariantID. Keys are "DimensionID-ValueID" pairs joined by "_".
    ''' Dimensions are read in descending OrderIndex and each new one is prepended, so keys list
    ''' them in ascending order. For example, dimension 1 (order 1, values 10 and 11) and dimension
    ''' 2 (order 2, value 20) give "1-10_2-20" and "1-11_2-20".
    ''' </summary>
    Public Shared Function gbCreateMainVariants(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer) As Boolean
        Try
            Dim colVariants As New Collection
            Dim lVarCounter As Integer
            Dim colNewVariants As Collection
            Dim bFirst As Boolean
            Dim sVarDimension As String
            Dim oDimensions As Recordset = grsGetDBRecordset(oClientInfo, "tdProductDimensions.DimensionID", _
                "tdProductDimensions inner join tdDimensions on tdDimensions.DimensionID = tdProductDimensions.DimensionID", _
                "Mandetory = -1 and ProductID=" & lProductID, "", "tdProductDimensions.OrderIndex DESC")
            ' The first dimension seeds the list with single pairs; each later one multiplies it
            ' by its own value count.
            bFirst = True
            While Not oDimensions.EOF
                colNewVariants = New Collection
                Dim oDimensionValues As Recordset = grsGetDBRecordset(oClientInfo, "ValueID", "tdDimensionValues", _
                                                        "DimensionID = " & oDimensions.fields("DimensionID").sValue & " and IsExpired=0")
                While Not oDimensionValues.EOF
                    ' A dimension with no non-expired values leaves an empty list, so no variants
                    ' are created. With no mandatory dimensions the list is also empty and the
                    ' method still returns True.
                    If bFirst Then
                        colNewVariants.Add(oDimensions.fields("DimensionID").sValue & "-" & oDimensionValues.fields("ValueID").sValue)
                    Else
                        For Each sVarDimension In colVariants
                            colNewVariants.Add(oDimensions.fields("DimensionID").sValue & "-" & oDimensionValues.fields("ValueID").sValue & "_" & sVarDimension)
                        Next
                    End If
                    oDimensionValues.MoveNext()
                End While
                colVariants = colNewVariants
                bFirst = False
                colNewVariants = Nothing
                oDimensions.MoveNext()
            End While
            Dim lVariantCount As Integer = colVariants.Count()
            Dim lCreatedCount As Integer = 0
            lVarCounter = 0
            Dim sVariant As String
            For Each sVariant In colVariants
                glSetVariantID(oClientInfo, lProductID, sVariant)
                lVarCounter += 1
                lCreatedCount += 1
                ' Every 100 variants, progress is published as "created/total" in the client value
                ' ProductDimensionsCreateCounter, followed by a 500 ms pause. With 250 variants it
                ' reports 100/250 and 200/250; the last 50 are not reported.
                If lVarCounter >= 100 Then
                    gbSetClientValue(oClientInfo, "ProductDimensionsCreateCounter", lCreatedCount & "/" & lVariantCount)
                    Thread.Sleep(500)
                    lVarCounter = 0
                End If
            Next
            gbCreateMainVariants = True
        Catch oException As Exception
            gbCreateMainVariants = False
            oClientInfo.LogSysEvent("wfStockVariants.StockVariant.gbCreateMainVariants : " & oException.Message)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the stored description of every variant of the product, one variant at a time.
    ''' </summary>
    Public Shared Function gbUpdateVariantDesc(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer) As Boolean
        Dim oRs As FastRecordset = gfrsGetFastRecordset(oClientInfo, "VariantID", "tdProductVariants", "ProductID=" & lProductID)
        While Not oRs.EOF
            gbUpdateVariantDesc(oClientInfo, lProductID, oRs(0).lValue)
            oRs.MoveNext()
        End While
        gbUpdateVariantDesc = True
    End Function

    Public Shared Function gbUpdateVariantDesc(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal lVariantID As Integer) As Boolean
        ' An empty result from gsGetVariantDesc leaves the stored description unchanged. A
        ' non-empty one is cut to 100 characters before it is saved.
        Dim sVariantDesc As String = gsGetVariantDesc(oClientInfo, lVariantID, lProductID, "", True)
        If sVariantDesc <> "" Then
            sVariantDesc = Left(sVariantDesc, 100)
            glDBUpdate(oClientInfo, "tdProductVariants", "VariantDesc=" & gsStr2Sql(sVariantDesc), "VariantID=" & lVariantID)
        End If
        gbUpdateVariantDesc = True
    End Function

    ''' <summary>
    ''' Works like gbUpdateVariantDesc but for the VariantText column, with the same empty-text skip
    ''' and 100-character limit.
    ''' </summary>
    Public Shared Function gbUpdateVariantText(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal lVariantID As Integer) As Boolean
        Dim sVariantText As String = gsGetVariantText(oClientInfo, lVariantID, lProductID, "", True)
        If sVariantText <> "" Then
            sVariantText = Left(sVariantText, 100)
            glDBUpdate(oClientInfo, "tdProductVariants", "VariantText=" & gsStr2Sql(sVariantText), "VariantID=" & lVariantID)
        End If
        gbUpdateVariantText = True
    End Function

    ''' <summary>
    ''' Defaults bNewDimensionValue to False; it is passed on unchanged to glSetVariantID.
    ''' </summary>
    Public Shared Function gbExcludeDimensionValue(ByVal oClientInfo As ClientInfo, ByVal lDimensionID As Integer, _
                                                   ByVal lDimensionValueID As Integer) As Boolean
        Return gbExcludeDimensionValue(oClientInfo, lDimensionID, lDimensionValueID, False)
    End Function
    ''' <summary>
    ''' For each product that uses the dimension, gsGetVariantCombination is called with the pair
    ''' "DimensionID-ValueID" and a filter excluding that dimension. Its ";"-separated result is
    ''' split into keys, and each key is resolved through glSetVariantID and flagged IsExpired=-1.
    ''' </summary>
    Public Shared Function gbExcludeDimensionValue(ByVal oClientInfo As ClientInfo, ByVal lDimensionID As Integer, _
                                                   ByVal lDimensionValueID As Integer, ByVal bNewDimensionValue As Boolean) As Boolean
        Dim oProductRs As Recordset = grsGetDBRecordset(oClientInfo, "ProductID", "tdProductDimensions", "DimensionID=" & lDimensionID)
        While Not oProductRs.EOF
            Dim lProductID As Integer = oProductRs("ProductID").lValue
            Dim sValues As String() = Split(gsGetVariantCombination(oClientInfo, lProductID, "", " and tdProductDimensions.DimensionID<>" & lDimensionID, _
                                                   lDimensionID & "-" & lDimensionValueID, True), ";")
            For Each sVariant As String In sValues
                ' Empty segments, such as the one after a trailing ";", are skipped so no empty
                ' key reaches glSetVariantID.
                If sVariant <> "" Then
                    Dim lVariantID As Integer = glSetVariantID(oClientInfo, lProductID, sVariant, False, bNewDimensionValue)
                    glDBUpdate(oClientInfo, "tdProductVariants", _
                               "IsExpired=-1", "ProductID=" & lProductID & " And VariantID=" & lVariantID)
                End If
            Next
            oProductRs.MoveNext()
        End While
        gbExcludeDimensionValue = True
    End Function

End Class
