' Builds and resolves product variants from their dimension values. It produces readable variant
' texts, finds variant IDs from value combinations or from mandatory dimensions, and validates
' free-entry dimension values. All members are shared functions that take the ClientInfo and reach
' the database through the imported data helpers, joining tdDimensionCombinations, tdDimensions,
' tdProductDimensions and tdDimensionValues, with dimension order taken from
' tdProductDimensions.OrderIndex. The description functions prefer the stored VariantDesc of
' tdProductVariants and rebuild it from the combination rows only when forced or when none comes
' back. Errors are logged through ClientInfo.LogSysEvent; gsGetDynamicValue then rethrows, while
' the other Try-guarded functions return a fallback such as an empty string, 0 or -1.
Imports dorrador.Sys
Imports dorrador.BusinessTasks
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.RecordID
Imports dorrador.Sys.Main.GeneralProperties
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.WebFunctions
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Xml.XSLFunctions
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Xml

Partial Public Class StockVariant

    ''' <summary>
    ''' Returns the variant description for the requested language, with sChargeText prefixed only
    ''' to charge numbers. With bSingleTranslate the text is rebuilt and each dimension value is
    ''' translated on its own. Otherwise a stored description is translated as a whole, and a
    ''' rebuilt one is returned untranslated. After logging any exception it returns "".
    ''' </summary>
    Public Shared Function gsGetVariantDesc(ByVal oClientInfo As ClientInfo, _
                                            ByVal lVariantID As Integer, _
                                            ByVal lProductID As Integer, _
                                            ByVal sLanguage As String, _
                                            ByVal bForceNew As Boolean, _
                                            ByVal bSingleTranslate As Boolean,
                                            Optional ByVal sChargeText As String = "") As String

        Dim sRetVal As String = ""

        'Threading waere sinnvoll---siehe VariantKontrolle Serverseitig

        Try

            ' single or full translation
            If bSingleTranslate AndAlso sLanguage = "" Then
                ' Without a target language there is nothing to translate value by value, so the
                ' call falls back to whole-text translation.
                bSingleTranslate = False
            End If

            ' Per-value translation is also dropped when the target equals the internal language,
            ' so asking for the internal language takes the stored-description path.
            If bSingleTranslate Then
                Dim sInternalLanguage As String

                ' The internal language is read once per session from the general properties and
                ' then served from the session cache under Main/Dictionary/InternalLanguage, so
                ' later calls skip the property lookup.
                If oClientInfo.oSessionCache.gbExistsValue("Main", "Dictionary", "InternalLanguage") Then
                    sInternalLanguage = oClientInfo.oSessionCache.gsGetValue("Main", "Dictionary", "InternalLanguage", "")
                Else
                    sInternalLanguage = gsGetGeneralProperty(oClientInfo, "InternalLanguage", Nothing, 0, 0)
                    oClientInfo.oSessionCache.gbSetValue("Main", "Dictionary", "InternalLanguage", sInternalLanguage)
                End If

                If sInternalLanguage = sLanguage Then bSingleTranslate = False
            End If

            ' Per-value translation needs the individual values, so it forces a rebuild instead of
            ' using the stored VariantDesc.
            If bSingleTranslate Then bForceNew = True

            If Not bForceNew Then
                sRetVal = gsGetDBValue(oClientInfo, _
                                       "VariantDesc", _
                                       "tdProductVariants", _
                                       "VariantID=" & lVariantID & " AND ProductID=" & _
                                       lProductID)
            End If

            ' Reached when forced or when no stored description came back. Serial-number
            ' dimensions are excluded, and rows are ordered by the product's OrderIndex, so the
            ' parts follow the product's dimension order.
            If sRetVal = "" Then
                Dim oVariantRS As Recordset = grsGetDBRecordset(oClientInfo, _
                    "DimensionDesc,DimensionName,IsCharge,DimensionValueID", _
                    "tdDimensionCombinations  INNER JOIN tdDimensions on tdDimensionCombinations.DimensionID = tdDimensions.DimensionID " & _
                    " INNER JOIN tdProductDimensions on tdProductDimensions.DimensionID = tdDimensions.DimensionID AND tdProductDimensions.ProductID=" & _
                    lProductID & _
                    " INNER JOIN tdDimensionTypes ON tdDimensions.DimensionType = tdDimensionTypes.DimensionTypeID", _
                    "VariantID=" & lVariantID & " AND IsSerialNumber=0", , _
                     "tdProductDimensions.OrderIndex")

                Dim sValue As String

                ' Parts are joined with " / ", so Color=Red followed by Size=XL gives "Red / XL".
                ' A charge dimension (IsCharge = -1, the integer form of True) contributes
                ' sChargeText plus the ChargeNumber from tdCharges and is never translated. Any
                ' other dimension contributes its ValueDesc from tdDimensionValues.
                While Not oVariantRS.EOF
                    If sRetVal <> "" Then sRetVal &= " / "

                    If oVariantRS.Fields("IsCharge").lValue = -1 Then
                        sValue = sChargeText & gsGetDBValue(oClientInfo, "ChargeNumber", "tdCharges", "ChargeID=" & oVariantRS.Fields("DimensionValueID").lValue)
                    Else
                        sValue = gsGetDBValue(oClientInfo, "ValueDesc", "tdDimensionValues", "ValueID=" & oVariantRS.Fields("DimensionValueID").lValue)
                        If bSingleTranslate Then sValue = gsTranslateUserLanguage(oClientInfo, sValue, sLanguage)
                    End If

                    sRetVal &= sValue

                    oVariantRS.MoveNext()
                End While
            Else
                '-->17.06.10: Es wurde hier nach der 
                'Gespeicherten Variante übersetzt, also immer
                'Standardsprache; gewünscht die bislang nicht 
                'existente gSprache
                sRetVal = gsTranslate(oClientInfo, sRetVal, sLanguage) '------------------------<<<

            End If

            ' A stored description has been translated as a whole by this point. A rebuilt one
            ' carries translations only when bSingleTranslate stayed set.
            Return sRetVal

        Catch ex As Exception

            oClientInfo.LogSysEvent("wfStockVariants11.StockVariant.gsGetVariantDesc: " & ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Same lookup as gsGetVariantDesc, but it builds one "DimensionName:Value" line per dimension,
    ''' joined by CRLF, for example "Color:Red" then "Size:XL". Rebuilt lines are never translated
    ''' and charge numbers get no prefix. Only a stored VariantDesc is passed through gsTranslate
    ''' with sLanguage.
    ''' </summary>
    Public Shared Function gsGetVariantText(ByVal oClientInfo As ClientInfo, _
                                            ByVal lVariantID As Integer, _
                                            ByVal lProductID As Integer, _
                                            Optional ByVal sLanguage As String = "", _
                                            Optional ByVal bForceNew As Boolean = False) As String

        Dim sRetVal As String = ""

        Try

            ' Without bForceNew the stored VariantDesc wins, so the result is that single-string
            ' description translated, not the per-dimension lines.
            If Not bForceNew Then
                sRetVal = gsGetDBValue(oClientInfo, _
                                       "VariantDesc", _
                                       "tdProductVariants", _
                                       "VariantID=" & lVariantID & " AND ProductID=" & _
                                       lProductID)
            End If

            If sRetVal = "" Then
                Dim oVariantRS As Recordset = grsGetDBRecordset(oClientInfo, _
                 "DimensionDesc,DimensionName,IsCharge,DimensionValueID,tdDimensions.DimensionID", _
                 "tdDimensionCombinations  INNER JOIN tdDimensions on tdDimensionCombinations.DimensionID = tdDimensions.DimensionID " & _
                 " INNER JOIN tdProductDimensions on tdProductDimensions.DimensionID = tdDimensions.DimensionID AND tdProductDimensions.ProductID=" & _
                 lProductID & _
                 " INNER JOIN tdDimensionTypes ON tdDimensions.DimensionType = tdDimensionTypes.DimensionTypeID", _
                 "VariantID=" & lVariantID & " AND IsSerialNumber=0", , _
                 "tdProductDimensions.OrderIndex")


                Dim sValue As String

                While Not oVariantRS.EOF
                    If sRetVal <> "" Then sRetVal &= vbCrLf

                    ' Both branches prefix DimensionName and a colon. They differ only in where
                    ' the value text comes from: ChargeNumber from tdCharges for charge
                    ' dimensions, ValueDesc from tdDimensionValues otherwise.
                    If oVariantRS.Fields("IsCharge").lValue = -1 Then
                        sValue = oVariantRS.Item("DimensionName").sValue & ":" & gsGetDBValue(oClientInfo, _
                                                                                              "ChargeNumber", _
                                                                                              "tdCharges", _
                                                                                              "ChargeID=" & _
                                                                                              oVariantRS.Fields("DimensionValueID").lValue)
                    Else
                        sValue = oVariantRS.Item("DimensionName").sValue & ":" & gsGetDBValue(oClientInfo, _
                                                                                              "ValueDesc", _
                                                                                              "tdDimensionValues", _
                                                                                              "ValueID=" & _
                                                                                              oVariantRS.Fields("DimensionValueID").lValue)
                    End If
                    sRetVal &= sValue

                    oVariantRS.MoveNext()
                End While

            Else
                sRetVal = gsTranslate(oClientInfo, sRetVal, sLanguage)

            End If


            Return sRetVal

        Catch ex As Exception

            oClientInfo.LogSysEvent("wfStockVariants11.StockVariant.gsGetVariantText: " & ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Pass-through to glGetMainVariantID with the same arguments and result.
    ''' </summary>
    Public Shared Function glGetMainVariantID2(ByVal oClientInfo As ClientInfo, _
                                               ByVal lProductID As Integer, _
                                               ByVal lVariantID As Integer) As Integer

        Return glGetMainVariantID(oClientInfo, lProductID, lVariantID)

    End Function

    ''' <summary>
    ''' Finds the variant that the given variant maps to for this product, matched by its mandatory
    ''' dimension values. It returns 0 for variant 0, when the variant has no mandatory values on
    ''' this product's dimensions, or when gsXMLGetVariant yields nothing usable. It returns -1
    ''' after logging an exception.
    ''' </summary>
    Public Shared Function glGetMainVariantID(ByVal oClientInfo As ClientInfo, _
                                          ByVal lProductID As Integer, _
                                          ByVal lVariantID As Integer) As Integer
        'mit NormClone und Ableitung von Erzeugnissen
        'Liefert lVariantID wenn lVariantID';'lVariantID's nicht existiert
        'Liefert 0 wenn lVariantID';' die Eigenschaften des lVariantID für ProduktID enthält.

        Try


            If lVariantID = 0 Then
                Return 0
            End If

            Dim oRs As Recordset

            ' Only combination rows whose dimension is assigned to lProductID and flagged
            ' Mandetory=-1 count, taken in OrderIndex order, so optional dimensions never
            ' influence which variant is found.
            Dim sSQL As String = "SELECT tdDimensionCombinations.* FROM tdDimensionCombinations " & _
            " INNER JOIN tdDimensions ON tdDimensionCombinations.DimensionID=tdDimensions.DimensionID " & _
            " INNER JOIN tdProductDimensions on tdProductDimensions.DimensionID = tdDimensions.DimensionID AND tdProductDimensions.ProductID=" & lProductID & _
             " WHERE VariantID=" & lVariantID & " AND Mandetory=-1 ORDER BY tdProductDimensions.OrderIndex"

            oRs = grsGetDBRecordsetDirect(oClientInfo, sSQL)

            If oRs.EOF Then Return 0

            ' Builds the rules string for gsXMLGetVariant: a fixed leading "1$:$", then
            ' "DimensionID$,$DimensionValueID" pairs separated by "$;$", then "$:$0$:$". For
            ' example, pairs (3,12) and (5,40) give "1$:$3$,$12$;$5$,$40$:$0$:$". The separator is
            ' added only while more rows follow, so no trailing "$;$" appears.
            Dim sRules As String = "1$:$"

            While Not oRs.EOF
                sRules &= oRs.Fields("DimensionID").lValue & "$,$" & oRs.Fields("DimensionValueID").lValue
                oRs.MoveNext()
                If Not oRs.EOF Then
                    sRules &= "$;$"
                End If
            End While

            'Was bedeutet die Null für ableiten von Erzeugnissen?
            'Die MEhrfachzuordnung sollte vorrang vor dem Ableiten haben?
            'parent null_M_no
            sRules &= "$:$0"
            sRules &= "$:$"


            Dim sVariantXML As String = gsXMLGetVariant(oClientInfo, lProductID, sRules, "")


            If sVariantXML = "" Then Return 0

            Dim oDOMRule As New XmlDocument

            ' The first Variant/VariantID node anywhere in the returned XML supplies the result.
            ' XML that fails to load yields 0.
            If oDOMRule.loadXML(sVariantXML) Then
                Dim oNode As XmlNode = oDOMRule.selectSingleNode("//Variant/VariantID")
                Return CInt(oNode.text)
            Else
                Return 0
            End If

        Catch ex As Exception

            oClientInfo.LogSysEvent("wfStockVariants11.StockVariant.glGetMainVariantID: " & ex.Message)
            Return -1
        End Try


    End Function

    ''' <summary>
    ''' Resolves a variant ID from a combination string through mrsGetVariantRS, taking the first
    ''' column of the first row. No matching row gives -1, and when several rows match only the
    ''' first is used. If an exception is raised before the result is assigned, the function returns
    ''' the Integer default 0 after logging.
    ''' </summary>
    Public Shared Function glGetVariantID(ByVal oClientInfo As ClientInfo, _
                                          ByVal lProductID As Integer, _
                                          ByVal sCombinations As String) As Integer
        'glGetVariantID aus Kombinationstring (wfTablet://)
        'Vorsicht wenn mehrere Varianten soll NULL oder 0 liefern.
        Try


            Dim oRs As Recordset = mrsGetVariantRS(oClientInfo, "VariantID", lProductID, sCombinations)


            If oRs.EOF Then
                glGetVariantID = -1
            Else
                glGetVariantID = oRs.Fields(0).lValue
            End If

            ' If Close throws, the result assigned above is still returned after logging.
            oRs.Close()

        Catch ex As Exception

            oClientInfo.LogSysEvent("wfStockVariants11.StockVariant.glGetVariantID: " & ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Builds a " / "-joined description straight from a string of DimensionID-ValueID pairs
    ''' separated by underscores, without needing a product or variant. For example, "3-12_5-40"
    ''' gives the ValueDesc of value 12 in dimension 3, then " / ", then that of value 40 in
    ''' dimension 5. A pair without "-", including an empty input, leaves sCombItem(1) out of range;
    ''' the exception is caught and the function returns "".
    ''' </summary>
    Public Shared Function gsGetVariantDescCombination(ByVal oClientInfo As ClientInfo, ByVal sCombinations As String) As String
        Try

            Dim sTemp() As String, sDesc As String = "", sCombItem() As String, sSQL As String
            sTemp = Split(sCombinations, "_")

            Dim i As Integer

            For i = 0 To UBound(sTemp)
                sCombItem = Split(sTemp(i), "-")
                sSQL = "SELECT ValueDesc FROM tdDimensionValues WHERE DimensionID=" & gsStr2Sql(sCombItem(0)) & _
                " AND ValueID=" & gsStr2Sql(sCombItem(1))

                ' The separator is inserted only before the second and later parts. Parts are read
                ' from the wfDataSourceData source in the order they appear in the string.
                If sDesc <> "" Then
                    sDesc &= " / " & _
                    gsGetDBValue(oClientInfo, "ValueDesc", "tdDimensionValues", "DimensionID=" & gsStr2Sql(sCombItem(0)) & _
                            " AND ValueID=" & gsStr2Sql(sCombItem(1)), , wfEnumDataSources.wfDataSourceData)
                Else
                    sDesc = gsGetDBValue(oClientInfo, "ValueDesc", "tdDimensionValues", "DimensionID=" & gsStr2Sql(sCombItem(0)) & _
                            " AND ValueID=" & gsStr2Sql(sCombItem(1)), , wfEnumDataSources.wfDataSourceData)
                End If

            Next

            Return sDesc


        Catch ex As Exception
            oClientInfo.LogSysEvent("wfStockVariants11.StockVariant.gsGetVariantDescCombination : " & ex.Message)
            Return ""
        End Try
    End Function


    '...derzeit zu Testzwecken erstellt o.msinnvoll?
    Public Shared Function gsGetDynamicValue(ByVal oClientInfo As ClientInfo, _
                                             ByVal lDimensionID As Integer, _
                                             ByVal lProductID As Integer, _
      ByVal sValue As String, ByVal bCheckOnly As Boolean) As String

        ' Passing -1 keeps the ValueType stored on the product dimension, because the full
        ' overload overrides it only for other values.
        Return gsGetDynamicValue(oClientInfo, lDimensionID, lProductID, sValue, bCheckOnly, -1)

    End Function

    ''' <summary>
    ''' Validates a free-entry value for a dimension, normalizes it, and returns its ValueID,
    ''' inserting a new tdDimensionValues row when the value is unknown. The result has the form
    ''' "message;ValueID;value": for example ";57;12" on success, or a translated range message with
    ''' ID 0 and the value as far as it was normalized on failure. With bCheckOnly nothing is
    ''' inserted, and an unknown value reports ID 0. Exceptions are logged and rethrown.
    ''' </summary>
    Public Shared Function gsGetDynamicValue(ByVal oClientInfo As ClientInfo, _
                                     ByVal lDimensionID As Integer, _
                                     ByVal lProductID As Integer, _
      ByVal sValue As String, ByVal bCheckOnly As Boolean, ByVal lValueType As Integer) As String


        Dim bOK As Boolean = True
        Dim sMessage As String = ""


        Try

            Dim lValueID As Integer = 0
            Dim sSQL As String = "", bExpired As Boolean

            Dim iValue As Integer
            Dim cValue As Decimal
            Dim dtValue As DateTime

            Dim rs As Recordset

            ' Type and range checks run only when a product is given and that product has this
            ' dimension. Otherwise the value is looked up or inserted exactly as passed.
            If lProductID <> 0 Then
                'Wegen der Redundanz der Plagebelegungen (sind in mehreren Produkten 
                'erfasst unter Umständen auch für mehrere Produzierende Erzeugnisse.
                'Max und Min-Wert--Regelgleich.?
                rs = grsGetDBRecordset(oClientInfo, "*", "tdProductDimensions", _
                "DimensionID=" & lDimensionID & " AND ProductID=" & lProductID, , , _
                wfEnumDataSources.wfDataSourceData)

                If Not rs.EOF Then

                    'Di den ProduktionsauftragsrecordsetRohstoffZuordnung könnten vom Benutzer geändert werden.
                    If lValueType <> -1 Then
                        ' A caller-supplied type overrides the stored ValueType for the Select
                        ' below, so the same dimension can be validated as another type in this
                        ' call.
                        rs.Fields("ValueType").Value = lValueType
                    End If


                    ' Every type branch follows one pattern. An empty MinValue or MaxValue means
                    ' that bound is not checked, and both present means a range check. On a valid
                    ' value, every branch except text rewrites sValue to a canonical spelling, so
                    ' the later ValueDesc lookup matches one stored form.
                    Select Case rs.Fields("ValueType").lValue
                        Case wfValueTypes.TextValue

                            ' Text bounds are compared as strings, where character order decides
                            ' rather than numeric size. With Min "1" and Max "5", the input "10"
                            ' passes while "9" fails.
                            If rs.Fields("MinValue").sValue <> "" And rs.Fields("MaxValue").sValue <> "" Then
                                If sValue < rs.Fields("MinValue").sValue Or sValue > rs.Fields("MaxValue").sValue Then
                                    bOK = False
                                    sMessage = gsTranslate(oClientInfo, "Wert aushalb des Bereiches Min: ") & _
                                    rs.Fields("MinValue").sValue & " " & gsTranslate(oClientInfo, "und Max:") & _
                                                                           rs.Fields("MaxValue").sValue
                                End If
                            ElseIf rs.Fields("MinValue").sValue <> "" Then
                                If sValue < rs.Fields("MinValue").sValue Then
                                    bOK = False
                                    sMessage = gsTranslate(oClientInfo, "Wert kleiner als Min: ") & rs.Fields("MinValue").sValue
                                End If
                            ElseIf rs.Fields("MaxValue").sValue <> "" Then
                                If sValue > rs.Fields("MaxValue").sValue Then
                                    bOK = False
                                    sMessage = gsTranslate(oClientInfo, "Wert größer als Max: ") & rs.Fields("MaxValue").sValue
                                End If
                            End If

                        Case wfValueTypes.IntegerValue

                            ' "12.0" passes as the integer 12, while "12.5" or "abc" fails with
                            ' the integer message and leaves sValue unchanged.
                            If Not IsNumeric(sValue) OrElse CDec(sValue) <> Decimal.Truncate(CDec(sValue)) Then
                                bOK = False
                                sMessage = gsTranslate(oClientInfo, "Wert ist keine Ganzzahl")
                            Else
                                ' Values with a fractional part are rejected above, so CInt
                                ' does not round them. A
                                ' value outside the Integer range throws, and the Catch logs
                                ' and rethrows it.
                                iValue = CInt(sValue)

                                If rs.Fields("MinValue").sValue <> "" And rs.Fields("MaxValue").sValue <> "" Then
                                    ' Bounds are read with lValue, so they are compared as
                                    ' integers, while emptiness is tested on their string form.
                                    If iValue < rs.Fields("MinValue").lValue _
                                    Or iValue > rs.Fields("MaxValue").lValue Then
                                        bOK = False
                                        sMessage = gsTranslate(oClientInfo, "Wert aushalb des Bereiches Min: ") & _
                                        rs.Fields("MinValue").sValue & " " & _
                                        gsTranslate(oClientInfo, "und Max:") & _
                                        rs.Fields("MaxValue").sValue
                                    End If
                                ElseIf rs.Fields("MinValue").sValue <> "" Then
                                    If iValue < rs.Fields("MinValue").lValue Then
                                        bOK = False
                                        sMessage = gsTranslate(oClientInfo, "Wert kleiner als Min: ") & rs.Fields("MinValue").sValue
                                    End If
                                ElseIf rs.Fields("MaxValue").sValue <> "" Then
                                    If iValue > rs.Fields("MaxValue").lValue Then
                                        bOK = False
                                        sMessage = gsTranslate(oClientInfo, "Wert größer als Max: ") & rs.Fields("MaxValue").sValue
                                    End If
                                End If

                                sValue = gsCStr(iValue)

                            End If

                        Case wfValueTypes.DecimalValue

                            If Not IsNumeric(sValue) Then
                                bOK = False
                                sMessage = "Wert ist keine Festkommazahl"
                            Else
                                ' The input is first formatted with ValueDecimals by
                                ' gsFormatNumber and converted back, so the bounds are checked
                                ' against the formatted number rather than the raw text.
                                cValue = CDec(gsFormatNumber(sValue, rs.Fields("ValueDecimals").lValue))

                                If (rs.Fields("MinValue").sValue <> "" And rs.Fields("MaxValue").sValue <> "") Then
                                    If cValue < rs.Fields("MinValue").cValue Or cValue > rs.Fields("MaxValue").cValue Then
                                        bOK = False
                                        sMessage = gsTranslate(oClientInfo, "Wert aushalb des Bereiches Min:") & rs.Fields("MinValue").sValue & " " & gsTranslate(oClientInfo, "und Max:") & _
                                        rs.Fields("MaxValue").sValue
                                    End If
                                ElseIf rs.Fields("MinValue").sValue <> "" Then
                                    If cValue < rs.Fields("MinValue").cValue Then
                                        bOK = False
                                        sMessage = gsTranslate(oClientInfo, "Wert kleiner als Min:") & rs.Fields("MinValue").sValue
                                    End If
                                ElseIf rs.Fields("MaxValue").sValue <> "" Then
                                    If cValue > rs.Fields("MaxValue").cValue Then
                                        bOK = False
                                        sMessage = gsTranslate(oClientInfo, "Wert größer als Max:") & rs.Fields("MaxValue").sValue
                                    End If
                                End If

                                ' The stored spelling has exactly ValueDecimals places, using the
                                ' current culture's decimal separator. With 2 decimals, 3.5
                                ' becomes "3.50", so "3.5" and "3.50" map to the same ValueDesc.
                                sValue = gsFormatPlanNumber(cValue, rs.Fields("ValueDecimals").lValue)

                            End If

                        Case wfValueTypes.DateValue

                            If Not IsDate(sValue) Then
                                bOK = False
                                sMessage = gsTranslate(oClientInfo, "Wert ist kein Datum")
                            Else
                                ' IsDate and CDate follow the current culture's date rules. The
                                ' value is kept as the short date string, so different spellings
                                ' of the same day share one ValueDesc and any time part is dropped
                                ' from the text.
                                dtValue = CDate(sValue)

                                If (rs.Fields("MinValue").sValue <> "" And rs.Fields("MaxValue").sValue <> "") Then
                                    ' Date bounds are read with dtValue and compared as dates, not
                                    ' as text.
                                    If dtValue < rs.Fields("MinValue").dtValue Or dtValue > rs.Fields("MaxValue").dtValue Then
                                        bOK = False
                                        sMessage = gsTranslate(oClientInfo, "Wert aushalb des Bereiches Min: ") & rs.Fields("MinValue").sValue & " " & gsTranslate(oClientInfo, "und Max:") & _
                                        rs.Fields("MaxValue").sValue
                                    End If
                                ElseIf rs.Fields("MinValue").sValue <> "" Then
                                    If dtValue < rs.Fields("MinValue").dtValue Then
                                        bOK = False
                                        sMessage = gsTranslate(oClientInfo, "Wert kleiner als Min: ") & rs.Fields("MinValue").sValue
                                    End If
                                ElseIf rs.Fields("MaxValue").sValue <> "" Then
                                    If dtValue > rs.Fields("MaxValue").dtValue Then
                                        bOK = False
                                        sMessage = gsTranslate(oClientInfo, "Wert größer als Max: ") & rs.Fields("MaxValue").sValue
                                    End If
                                End If

                                sValue = dtValue.ToShortDateString

                            End If

                    End Select

                End If
            End If

            If bOK Then


                ' Exact match on ValueDesc within the dimension; 0 is the default when no such
                ' value exists.
                lValueID = glGetDBValue(oClientInfo, "ValueID", "tdDimensionValues", _
                       "DimensionID=" & lDimensionID & " AND ValueDesc= " & gsStr2Sql(sValue), _
                        0, wfEnumDataSources.wfDataSourceData)

                ' A check-only call returns before any insert, after its own expired test. The
                ' ValueID is 0 when the value does not exist yet.
                If bCheckOnly Then
                    If lValueID <> 0 AndAlso gbGetDBValue(oClientInfo, "IsExpired", "tdDimensionValues", "ValueID=" & lValueID, False, wfEnumDataSources.wfDataSourceData) Then
                        sMessage = gsTranslate(oClientInfo, "Wert ist gesperrt")
                        lValueID = 0
                    End If
                    Return sMessage & ";" & lValueID & ";" & sValue
                End If

                ' A new value gets its ID from glGetNextRecordID and is stored with the normalized
                ' text, so a later call with the same value finds this row instead of inserting
                ' another.
                If lValueID = 0 Then
                    sSQL = "INSERT INTO tdDimensionValues(ValueID,DimensionID,ValueDesc) VALUES($1$,$2$,$3$)"
                    lValueID = glGetNextRecordID(oClientInfo, "tdDimensionValues")
                    sSQL = Replace(sSQL, "$1$", lValueID, True)
                    sSQL = Replace(sSQL, "$2$", lDimensionID, True)
                    sSQL = Replace(sSQL, "$3$", gsStr2Sql(sValue), True)
                    glDBExecute(oClientInfo, sSQL)
                End If

            End If

            ' Applies to found and newly inserted values alike: an expired value reports the
            ' locked message and ID 0, while sValue is still returned.
            bExpired = gbGetDBValue(oClientInfo, "IsExpired", "tdDimensionValues", "ValueID=" & lValueID, False, wfEnumDataSources.wfDataSourceData)

            If bExpired Then
                sMessage = gsTranslate(oClientInfo, "Wert ist gesperrt")
                lValueID = 0
            End If

            Return sMessage & ";" & lValueID & ";" & sValue

        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in wfStockVariants.StockVariant.gsGetDynamicValue:" & ex.Message)
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Formats a decimal with a fixed number of places, using the current culture's separator. With
    ''' 2 places the format is "0.00", so 3.5 becomes "3.50" and 3.456 becomes "3.46". Zero or a
    ''' negative count gives "0", so 3.4 becomes "3".
    ''' </summary>
    Private Shared Function gsFormatPlanNumber(ByVal cValue As Decimal, ByVal lDecimals As Integer) As String

        Dim sFormat As String

        If lDecimals > 0 Then
            sFormat = "0." & New String("0"c, lDecimals)
        Else
            sFormat = "0"
        End If

        Return cValue.ToString(sFormat)

    End Function

End Class
