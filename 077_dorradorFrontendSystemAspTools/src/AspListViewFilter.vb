' Builds SQL condition fragments for list view filters, and keeps those filters in a keyed
' collection that can be written to and read back from a small XML string. Each AspListViewFilter
' holds a column ID, a raw value, a compare type and a filter method. sClause resolves the column
' through the parent list view, chooses the field expression and turns an empty value into a NULL
' or blank test. Otherwise it hands off to a compare, select or multi-select builder; these fill
' $1/$2 placeholders with typed SQL literals. AspListViewFilters creates filters bound to its own
' list view, keys them by ID and creates its inner collection lazily. It serialises filters as
' elements holding "comparetype;value" plus an optional ";--1" or ";--2" method marker, which
' gbInitFromXml parses back after clearing the current filters.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml

''' --------------------------------------------------------------------------------------------------------------
''' <summary>
''' Class to hold a ListviewFilter
''' </summary>
''' --------------------------------------------------------------------------------------------------------------
Public Class AspListViewFilter


    ''' <summary>
    ''' Parent list view, set by the constructor; sClause and the builders read from it the columns,
    ''' the hidden-column check, the client info for general properties, the database version and
    ''' entity lookups.
    ''' </summary>
    Public moListView As AspListView
    ''' <summary>
    ''' Key of the column in moListView.oCols, key of this filter in AspListViewFilters and the XML
    ''' element name in sXmlFilter, so it must also be a valid element name for the round trip.
    ''' </summary>
    Public sID As String
    ''' <summary>
    ''' Raw filter text: empty asks for a NULL or blank test, Between reads space-separated bounds,
    ''' MultiSelect reads ';'-separated items.
    ''' </summary>
    Public sValue As String
    Public lCompareType As wfEnumCompareTypes
    Public lFilterMethod As wfEnumFilterMethods

    ''' <summary>
    ''' function to get the String-clause for a filtered View
    ''' </summary>
    Public Function sClause(Optional ByVal sFieldName As String = "") As String
        ' Result is an empty string whenever no condition applies, so callers can skip the filter
        ' rather than handle an error.
        Dim oCol As AspListViewCol = Nothing
        Dim lType As wfEnumCompareTypes
        Dim sCmp As String
        Dim sVal As String

        lType = lCompareType
        ' An unknown ID either throws or yields Nothing; both end in the Nothing check below, so a
        ' filter on a missing column adds no condition.
        Try
            oCol = moListView.oCols(sID)
        Catch ex As Exception
        End Try

        If oCol Is Nothing Then Return ""
        ' Columns hidden by the list view settings never restrict the result.
        If moListView.gbSettingHidden(oCol) Then Return ""

        ' Field expression with a leading space; an explicit sFieldName wins, then the column's
        ' sFilterFieldName, then the ID itself.
        sCmp = " "
        If sFieldName <> "" Then
            sCmp = sCmp & sFieldName
        ElseIf oCol.sFilterFieldName <> "" Then
            sCmp = sCmp & oCol.sFilterFieldName
        Else
            sCmp = sCmp & sID
        End If

        sVal = sValue
        ' Empty value: equal-like compare types look for missing data, every other type looks for
        ' present data. A non-memo string column counts '' as missing, so Equal on field Name
        ' gives "( Name IS NULL OR  Name = '')".
        If sVal = "" Then
            If oCol.lDataType = wfEnumDataTypes.wfTypeString And Not oCol.bMemoText Then
                If lType = wfEnumCompareTypes.wfCompareTypeEqual OrElse _
                       lType = wfEnumCompareTypes.wfCompareTypeLike OrElse _
                       lType = wfEnumCompareTypes.wfCompareTypeEqualExact Then
                    sCmp = "(" & sCmp & " IS NULL OR " & sCmp & " = '')"
                Else
                    sCmp = "(" & sCmp & " IS NOT NULL AND " & sCmp & " <> '')"
                End If
            Else
                ' Other data types and memo text get only the NULL test, with no '' comparison.
                If lType = wfEnumCompareTypes.wfCompareTypeEqual OrElse _
                       lType = wfEnumCompareTypes.wfCompareTypeLike OrElse _
                       lType = wfEnumCompareTypes.wfCompareTypeEqualExact Then
                    sCmp = sCmp & " IS NULL "
                Else
                    sCmp = sCmp & " IS NOT NULL"
                End If
            End If
            Return sCmp
        Else

            ' sCmp, the field expression, is passed as each builder's last parameter and grows
            ' there into the full clause.
            If lFilterMethod = wfEnumFilterMethods.wfFilterMethodCompare Then
                Return msCompareClause(oCol, sVal, lType, sCmp)

            ElseIf lFilterMethod = wfEnumFilterMethods.wfFilterMethodSelect Then
                Return msSelectClause(oCol, sVal, sCmp)

            ElseIf lFilterMethod = wfEnumFilterMethods.wfFilterMethodMultiSelect Then
                Return msMultiSelectClause(oCol, sVal, sCmp)

            End If
        End If
        ' Reached only for a filter method none of the three branches handles.
        Return ""
    End Function

    ''' <summary>
    ''' Parameter names are crossed: sCmpVal is the user's value and sVal the field expression that
    ''' becomes the clause. A template with $1 (and $2 for Between) is built first, then the
    ''' placeholders are replaced with literals formatted for the data type.
    ''' </summary>
    Private Function msCompareClause(oCol As AspListViewCol, sCmpVal As String, _
                                     lCmpType As wfEnumCompareTypes, sVal As String) As String

        Dim lDataType As dorrador.Sys.Tools.DataTypeFunctions.wfEnumDataTypes
        Dim asVal() As String
        Dim sVal2 As String

        sVal2 = ""

        ' On string columns a '*' typed by the user becomes the SQL wildcard '%'. Equal becomes
        ' Like unless the general property ListViewFilterEqualNoPlaceholder is set; then it stays
        ' Equal when no '%' is present. EqualExact becomes Like only when a '%' is present. With
        ' the property unset, "Smith" turns into Like "Smith%" and also matches "Smithson".
        If oCol.lDataType = wfEnumDataTypes.wfTypeString Then
            sCmpVal = dorrador.Sys.Tools.StringFunctions.Replace(sCmpVal, "*", "%", True)
            If lCmpType = wfEnumCompareTypes.wfCompareTypeEqual Then
                If dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty( _
                   moListView.moClientInfo, "ListViewFilterEqualNoPlaceholder", False, 0, 0) Then
                    If StringFunctions.InStr(-1, sCmpVal, "%", True) > 0 Then
                        lCmpType = wfEnumCompareTypes.wfCompareTypeLike
                    End If
                Else
                    lCmpType = wfEnumCompareTypes.wfCompareTypeLike
                End If
            ElseIf lCmpType = wfEnumCompareTypes.wfCompareTypeEqualExact Then
                If StringFunctions.InStr(-1, sCmpVal, "%", True) > 0 Then
                    lCmpType = wfEnumCompareTypes.wfCompareTypeLike
                End If
            End If
        End If

        ' Local copy, so Between can switch to date-time literals without touching the column.
        lDataType = oCol.lDataType

        Select Case lCmpType
            Case wfEnumCompareTypes.wfCompareTypeEqual, wfEnumCompareTypes.wfCompareTypeEqualExact
                ' On database version values above 90, a date column is wrapped in CONVERT(date,
                ' ...), which makes the comparison look only at the date part of the stored value.
                If (oCol.lDataType = wfEnumDataTypes.wfTypeDate) AndAlso (moListView.moClientInfo.oClientProperties.lDatabaseVersion > 90) Then
                    sVal = "CONVERT(date," & sVal & ")"
                End If
                ' Memo text is compared with Like and no added wildcard, while the ordering
                ' comparisons below first convert it to nvarchar(max).
                If oCol.bMemoText Then
                    sVal = sVal & " Like $1"
                Else
                    sVal = sVal & " = $1"
                End If
            Case wfEnumCompareTypes.wfCompareTypeGreateEq
                If oCol.bMemoText Then
                    sVal = " CONVERT(nvarchar(max)," & sVal & ")"
                End If
                sVal = sVal & " >= $1"
            Case wfEnumCompareTypes.wfCompareTypeGreater
                If oCol.bMemoText Then
                    sVal = " CONVERT(nvarchar(max)," & sVal & ")"
                End If
                sVal = sVal & " > $1"
            Case wfEnumCompareTypes.wfCompareTypeLess
                If oCol.bMemoText Then
                    sVal = " CONVERT(nvarchar(max)," & sVal & ")"
                End If
                sVal = sVal & " < $1"
            Case wfEnumCompareTypes.wfCompareTypeLessEq
                If oCol.bMemoText Then
                    sVal = " CONVERT(nvarchar(max)," & sVal & ")"
                End If
                sVal = sVal & " <= $1"
            Case wfEnumCompareTypes.wfCompareTypeNotEqual
                If oCol.bMemoText Then
                    sVal = " CONVERT(nvarchar(max)," & sVal & ")"
                End If
                ' "<>" alone would drop rows whose field is NULL; the OR keeps them in the result.
                sVal = "(" & sVal & " IS NULL OR " & sVal & " <> $1)"
            ' The appended '%' makes this a prefix match. A non-string column yields no clause at
            ' all, even though the template was already built.
            Case wfEnumCompareTypes.wfCompareTypeLike
                sVal = sVal & " Like $1"
                sCmpVal = sCmpVal & "%"
                If oCol.lDataType <> wfEnumDataTypes.wfTypeString Then
                    Return ""
                End If
            Case wfEnumCompareTypes.wfCompareTypeNotLike
                ' As with NotEqual, NULL fields count as matching.
                sVal = "(" & sVal & " IS NULL OR " & sVal & " Not Like $1)"
                sCmpVal = sCmpVal & "%"
                If oCol.lDataType <> wfEnumDataTypes.wfTypeString Then
                    Return ""
                End If
            ' One value gives equal bounds: "10" on an integer column becomes "( F >= 10 AND  F <=
            ' 10)", and "10 20" gives 10 and 20.
            Case wfEnumCompareTypes.wfCompareTypeBetween
                asVal = dorrador.Sys.Tools.StringFunctions.Split(sCmpVal, " ")
                sCmpVal = asVal(0)
                If asVal.Length > 1 Then sVal2 = asVal(1)
                If sVal2 = "" Then sVal2 = sCmpVal
                If oCol.lDataType = wfEnumDataTypes.wfTypeDate OrElse _
                    oCol.lDataType = wfEnumDataTypes.wfTypeDateTime Then
                    ' Four parts on a date or date-time column are read as two date-time pairs:
                    ' parts 0 and 1 form the lower bound, parts 2 and 3 the upper, and the
                    ' literals switch to date-time format.
                    If asVal.Length = 4 Then
                        sCmpVal = asVal(0) & " " & asVal(1)
                        sVal2 = asVal(2) & " " & asVal(3)
                        lDataType = wfEnumDataTypes.wfTypeDateTime
                    End If
                End If
                If oCol.bMemoText Then
                    sVal = " CONVERT(nvarchar(max)," & sVal & ")"
                End If
                sVal = "(" & sVal & " >= $1 AND " & sVal & " <= $2)"
        End Select

        ' Replacing $2 leaves non-Between templates unchanged, because only Between puts $2 in the
        ' clause; sVal2 stays "" otherwise.
        Select Case lDataType
            Case wfEnumDataTypes.wfTypeDate
                sVal = StringFunctions.Replace(sVal, "$1", gsDate2Sql(sCmpVal), True)
                sVal = StringFunctions.Replace(sVal, "$2", gsDate2Sql(sVal2), True)
            Case wfEnumDataTypes.wfTypeInteger
                ' With Option Strict Off the integer from glCInt is converted implicitly to the
                ' replacement string.
                sVal = StringFunctions.Replace(sVal, "$1", glCInt(sCmpVal), True)
                sVal = StringFunctions.Replace(sVal, "$2", glCInt(sVal2), True)
            Case wfEnumDataTypes.wfTypeDouble
                sVal = StringFunctions.Replace(sVal, "$1", DataTypeFunctions.Str(gdCDbl(sCmpVal)), True)
                sVal = StringFunctions.Replace(sVal, "$2", DataTypeFunctions.Str(gdCDbl(sVal2)), True)
            Case wfEnumDataTypes.wfTypeString
                sVal = StringFunctions.Replace(sVal, "$1", gsStr2Sql(sCmpVal), True)
                sVal = StringFunctions.Replace(sVal, "$2", gsStr2Sql(sVal2), True)
            Case wfEnumDataTypes.wfTypeDateTime
                sVal = StringFunctions.Replace(sVal, "$1", gsDateTime2Sql(sCmpVal), True)
                sVal = StringFunctions.Replace(sVal, "$2", gsDateTime2Sql(sVal2), True)
        End Select

        Return sVal
    End Function
    ''' <summary>
    ''' Always an equality test on the field. In direct mode the value becomes a typed literal; in
    ''' entity mode it is first mapped through gsGetEntityDesc and then always quoted as a string.
    ''' </summary>
    Private Function msSelectClause(oCol As AspListViewCol, sCmpVal As String, sVal As String) As String
        Dim sEntity As String
        Dim lType As Integer

        sEntity = oCol.sFilterEntity
        lType = oCol.lFilterFieldSelectType

        sVal = sVal & " = $1"
        ' The mapping mode passed to gsGetEntityDesc is 1 for the EntityNumber select type and 2
        ' for every other non-direct type.
        If lType = wfEnumFilterFieldSelectTypes.wfEnumFilterFieldSelectTypeDirect Then
            Select Case oCol.lDataType
                Case wfEnumDataTypes.wfTypeDate
                    sVal = StringFunctions.Replace(sVal, "$1", gsDate2Sql(sCmpVal), True)
                Case wfEnumDataTypes.wfTypeInteger
                    sVal = StringFunctions.Replace(sVal, "$1", glCInt(sCmpVal), True)
                Case wfEnumDataTypes.wfTypeDouble
                    sVal = StringFunctions.Replace(sVal, "$1", DataTypeFunctions.Str(gdCDbl(sCmpVal)), True)
                Case wfEnumDataTypes.wfTypeString
                    sVal = StringFunctions.Replace(sVal, "$1", gsStr2Sql(sCmpVal), True)
                Case wfEnumDataTypes.wfTypeDateTime
                    sVal = StringFunctions.Replace(sVal, "$1", gsDateTime2Sql(sCmpVal), True)
            End Select
        Else
            If lType = wfEnumFilterFieldSelectTypes.wfEnumFilterFieldSelectTypeEntityNumber Then
                sCmpVal = dorrador.Sys.Main.Entities.gsGetEntityDesc(moListView.moClientInfo, sEntity, sCmpVal, 1)
            Else
                sCmpVal = dorrador.Sys.Main.Entities.gsGetEntityDesc(moListView.moClientInfo, sEntity, sCmpVal, 2)
            End If
            sVal = StringFunctions.Replace(sVal, "$1", gsStr2Sql(sCmpVal), True)
        End If

        Return sVal
    End Function

    ''' <summary>
    ''' Splits the value on ';', converts each item the same way msSelectClause does, and joins the
    ''' results into an IN list. Integer items "3;5" in direct mode give " F IN (3,5)".
    ''' </summary>
    Private Function msMultiSelectClause(oCol As AspListViewCol, sCmpVal As String, sVal As String) As String
        Dim sEntity As String
        Dim lType As Integer
        Dim i As Integer
        Dim sSingleValue As String
        Dim sMultiValues As String

        sEntity = oCol.sFilterEntity
        lType = oCol.lFilterFieldSelectType

        sMultiValues = ""
        Dim asVal() As String = dorrador.Sys.Tools.StringFunctions.Split(sCmpVal, ";")
        ' BasicFunctions.UBound gives the last index, so the loop covers every split item.
        For i = 0 To BasicFunctions.UBound(asVal)
            sSingleValue = asVal(i)

            If lType = wfEnumFilterFieldSelectTypes.wfEnumFilterFieldSelectTypeDirect Then
                Select Case oCol.lDataType
                    Case wfEnumDataTypes.wfTypeDate
                        sSingleValue = gsDate2Sql(sSingleValue)
                    Case wfEnumDataTypes.wfTypeInteger
                        sSingleValue = glCInt(sSingleValue).ToString()
                    Case wfEnumDataTypes.wfTypeDouble
                        sSingleValue = DataTypeFunctions.Str(gdCDbl(sSingleValue))
                    Case wfEnumDataTypes.wfTypeString
                        sSingleValue = gsStr2Sql(sSingleValue)
                    Case wfEnumDataTypes.wfTypeDateTime
                        sSingleValue = gsDateTime2Sql(sSingleValue)
                End Select
            Else
                If lType = wfEnumFilterFieldSelectTypes.wfEnumFilterFieldSelectTypeEntityNumber Then
                    sSingleValue = dorrador.Sys.Main.Entities.gsGetEntityDesc(moListView.moClientInfo, sEntity, sSingleValue, 1)
                Else
                    sSingleValue = dorrador.Sys.Main.Entities.gsGetEntityDesc(moListView.moClientInfo, sEntity, sSingleValue, 2)
                End If
                sSingleValue = gsStr2Sql(sSingleValue)
            End If

            ' Adds a comma only before the second and later items, so the list never starts with a
            ' separator.
            If sMultiValues <> "" Then sMultiValues = sMultiValues & ","
            sMultiValues = sMultiValues & sSingleValue
        Next i

        sVal = sVal & " IN (" & sMultiValues & ")"
        Return sVal
    End Function

    ''' <summary>
    ''' Every filter needs its list view before sClause runs, because sClause dereferences
    ''' moListView without a check.
    ''' </summary>
    Public Sub New(ByVal oAspListView As AspListView)
        moListView = oAspListView
    End Sub
End Class

''' --------------------------------------------------------------------------------------------------------------
''' <summary>
''' Collection Class for ListView Filters
''' </summary>
''' --------------------------------------------------------------------------------------------------------------
Public Class AspListViewFilters
    Implements IEnumerable

    ''' <summary>
    ''' Passed to every filter the collection creates itself.
    ''' </summary>
    Private moListView As AspListView
    ''' <summary>
    ''' Created lazily and set back to Nothing by ClearFilters, which is why every accessor checks
    ''' it before use.
    ''' </summary>
    Private mcolFilters As dorrador.Sys.Tools.Collection

    ''' --------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' number of fields in the collection
    ''' </summary>
    ''' <returns>integer</returns>
    ''' --------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property lCount() As Integer
        Get
            ' An uncreated collection is created here, so the count is 0 rather than an error.
            If mcolFilters Is Nothing Then
                mcolFilters = New dorrador.Sys.Tools.Collection
            End If
            Return mcolFilters.Count()
        End Get
    End Property

    ''' --------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Default Property to get a Filter 
    ''' </summary>
    ''' <param name="lFilter">Index nummer of the filter</param>
    ''' <returns>a filter object</returns>
    ''' --------------------------------------------------------------------------------------------------------------
    Default Public ReadOnly Property oFilter(ByVal lFilter As Integer) As AspListViewFilter
        Get
            If mcolFilters Is Nothing Then
                mcolFilters = New dorrador.Sys.Tools.Collection
            End If
            ' Position lookup; its range and failure behaviour come from
            ' dorrador.Sys.Tools.Collection.
            Return mcolFilters.Item(lFilter)
        End Get
    End Property


    ''' --------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Default Property to get a Filter
    ''' </summary>
    ''' <param name="sFilterID">ID from the Filter</param>
    ''' <returns>a filter object</returns>
    ''' --------------------------------------------------------------------------------------------------------------
    Default Public ReadOnly Property oFilter(ByVal sFilterID As String) As AspListViewFilter
        Get
            If mcolFilters Is Nothing Then
                mcolFilters = New dorrador.Sys.Tools.Collection
            End If
            ' Lookup by the filter's sID, the key it was added under.
            Return mcolFilters.Item(sFilterID)
        End Get
    End Property


    ''' --------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' add a filter to the collection
    ''' </summary>
    ''' <param name="oFilter">a prepared fater object</param>
    ''' <returns>the added filter object</returns>
    ''' --------------------------------------------------------------------------------------------------------------
    Public Function oAddFilter(ByVal oFilter As AspListViewFilter) As AspListViewFilter

        If mcolFilters Is Nothing Then
            mcolFilters = New dorrador.Sys.Tools.Collection
        End If

        ' The filter keeps the list view it was built with; adding it here does not rebind it to
        ' this collection's list view.
        mcolFilters.Add(oFilter, oFilter.sID, -1, -1)

        Return oFilter
    End Function


    ''' --------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' create and add a filter to the collection
    ''' </summary>
    ''' <param name="sID">ID of the filtered field</param>
    ''' <param name="sValue">Filtervalue</param>
    ''' <param name="lCompareType">Type to compare the value</param>
    ''' <returns>the added filter object</returns>
    ''' --------------------------------------------------------------------------------------------------------------
    Public Function oAddFilter(ByVal sID As String, ByVal sValue As String, _
                               ByVal lCompareType As wfEnumCompareTypes) As AspListViewFilter
        ' Filters added through this overload always use the Compare method.
        Return oAddFilter(sID, sValue, lCompareType, wfEnumFilterMethods.wfFilterMethodCompare)
    End Function

    Public Function oAddFilter(ByVal sID As String, ByVal sValue As String, _
                               ByVal lCompareType As wfEnumCompareTypes, _
                               ByVal lFilterMethod As wfEnumFilterMethods) As AspListViewFilter

        ' Bound to this collection's list view, so its sClause resolves columns there.
        Dim oFilter As New AspListViewFilter(moListView)

        oFilter.sID = sID
        oFilter.sValue = sValue
        oFilter.lCompareType = lCompareType
        oFilter.lFilterMethod = lFilterMethod

        If mcolFilters Is Nothing Then
            mcolFilters = New dorrador.Sys.Tools.Collection
        End If

        mcolFilters.Add(oFilter, oFilter.sID, -1, -1)

        Return oFilter
    End Function

    ''' --------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Remove a Filter from the collection
    ''' </summary>
    ''' <param name="sID">FilterID to remove</param>
    ''' --------------------------------------------------------------------------------------------------------------
    Public Sub RemoveFilter(ByVal sID As String)
        ' With no collection there is nothing to remove, so no lookup is attempted.
        If mcolFilters Is Nothing Then
            Exit Sub
        End If
        mcolFilters.Remove(sID)
    End Sub


    ''' --------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Remove a Filter from the collection
    ''' </summary>
    ''' <param name="lFilter">Filter index to remove</param>
    ''' --------------------------------------------------------------------------------------------------------------
    Public Sub RemoveFilter(ByVal lFilter As Integer)
        If mcolFilters Is Nothing Then
            Exit Sub
        End If
        mcolFilters.Remove(lFilter)
    End Sub


    ''' --------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' clear all filters
    ''' </summary>
    ''' --------------------------------------------------------------------------------------------------------------
    Public Sub ClearFilters()
        ' Drops every filter at once; the next access creates a new empty collection.
        mcolFilters = Nothing
    End Sub


    ''' --------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' get the filter collection as serialised String in XML format
    ''' </summary>
    ''' <returns>a string</returns>
    ''' --------------------------------------------------------------------------------------------------------------
    Public Function sXmlFilter() As String
        Dim oFilter As AspListViewFilter
        Dim sFilter As String

        ' No collection yields "", while a created but empty collection yields
        ' "<Filter></Filter>".
        If mcolFilters Is Nothing Then
            Return ""
        End If
        If mcolFilters.Count() < 0 Then
            Return ""
        End If

        sFilter = "<Filter>"
        For Each oFilter In mcolFilters
            ' Each filter becomes <ID>type;value</ID>, with the compare type written as its number
            ' and only the value XML-encoded. Select adds ";--1" and MultiSelect ";--2"; Compare
            ' adds no marker.
            sFilter = sFilter & "<" & oFilter.sID & ">"
            sFilter = sFilter & oFilter.lCompareType & ";" & gsXMLEncode(oFilter.sValue)
            If oFilter.lFilterMethod = wfEnumFilterMethods.wfFilterMethodSelect Then
                sFilter = sFilter & ";--1"
            ElseIf oFilter.lFilterMethod = wfEnumFilterMethods.wfFilterMethodMultiSelect Then
                sFilter = sFilter & ";--2"
            End If
            sFilter = sFilter & "</" & oFilter.sID & ">"
        Next oFilter
        sFilter = sFilter & "</Filter>"

        Return sFilter
    End Function


    ''' --------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' deserialise a filterstring in XML format to set all filters
    ''' </summary>
    ''' <param name="sXmlFilter">string</param>
    ''' <returns>boolean success</returns>
    ''' --------------------------------------------------------------------------------------------------------------
    Public Function gbInitFromXml(sXmlFilter As String) As Boolean

        Dim oXml As New dorrador.Sys.Xml.XmlDocument
        Dim oNodeFilter As XmlNode
        Dim oNodeF As XmlNode
        Dim sValue As String
        Dim lComparetype As wfEnumCompareTypes
        Dim lFilterMethod As wfEnumFilterMethods

        ' An unparsable string or a missing root returns False before ClearFilters, so the current
        ' filters stay in place.
        If Not oXml.loadXML(sXmlFilter) Then
            Return False
        End If
        oNodeFilter = oXml.documentElement
        If oNodeFilter Is Nothing Then
            Return False
        End If

        ClearFilters()
        For Each oNodeF In oNodeFilter.childNodes()

            ' Reads the compare type from the first character and the value from the third onward,
            ' the layout sXmlFilter writes for single-digit type numbers; the XML parser has
            ' already undone gsXMLEncode in the node text.
            sValue = StringFunctions.Mid(oNodeF.text, 3)
            lComparetype = DataTypeFunctions.glCInt(StringFunctions.Mid(oNodeF.text, 1, 1))
            lFilterMethod = wfEnumFilterMethods.wfFilterMethodCompare
            ' A trailing method marker is cut off the value and sets the method; without a marker
            ' the filter uses Compare.
            If StringFunctions.Right(sValue, 4) = ";--1" Then
                sValue = StringFunctions.Left(sValue, StringFunctions.Len(sValue) - 4)
                lFilterMethod = wfEnumFilterMethods.wfFilterMethodSelect
            ElseIf StringFunctions.Right(sValue, 4) = ";--2" Then
                sValue = StringFunctions.Left(sValue, StringFunctions.Len(sValue) - 4)
                lFilterMethod = wfEnumFilterMethods.wfFilterMethodMultiSelect
            End If

            ' The element name becomes the filter ID, and the new filter is bound to this
            ' collection's list view.
            oAddFilter(oNodeF.nodeName, sValue, lComparetype, lFilterMethod)

        Next oNodeF

        Return True
    End Function

    ''' --------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Iterator
    ''' </summary>
    ''' <returns>IEnumerator</returns>
    ''' --------------------------------------------------------------------------------------------------------------
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Enumeration is possible before any filter is added and then yields nothing.
        If mcolFilters Is Nothing Then
            mcolFilters = New dorrador.Sys.Tools.Collection
        End If
        Return mcolFilters.GetEnumerator
    End Function

    ''' --------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' create a new collection object
    ''' </summary>
    ''' <param name="oAspListView">Parent listview object</param>
    ''' --------------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal oAspListView As AspListView)
        ' Every filter created by the oAddFilter overloads and gbInitFromXml receives this list
        ' view.
        moListView = oAspListView
    End Sub

End Class
