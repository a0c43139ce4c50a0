' Stores named values as DynamicObjectProperty items in a keyed collection that the Prop setter
' creates on first write. Every typed reader goes through vntProp, which returns the stored value
' or, for a missing name, the supplied default. The reader then converts that value with
' DatatypeFunctions. The bCheckType overloads decide whether a value that fails conversion gives
' the caller's default or zero. Items can be read by name, by index from 0 to lPropertyCount - 1,
' or with For Each, which DynamicObjectTools uses to write XML.
Option Strict Off
Option Explicit On


''' <summary>
''' One entry; sName is also the key it is stored under.
''' </summary>
Public Class DynamicObjectProperty
    Public sName As String
    Public vntValue As Object
End Class

Public Class DynamicObject
    'A class version of a Property Bag object...

    Implements System.Collections.IEnumerable

    ''' <summary>
    ''' Stays Nothing until the first Prop write or enumeration; gbClear resets it to Nothing, and
    ''' every reader checks for that.
    ''' </summary>
    Private mcol As Collection

    Public Function bPropExists(ByVal sProperty As String) As Boolean
        If mcol Is Nothing Then
            Return False
        Else
            Return mcol.bItemExists(sProperty)
        End If
    End Function

    Default Public ReadOnly Property cProp(ByVal sProperty As String, Optional ByVal cDefault As Decimal = Nothing) As Decimal
        Get
            Return cProp(sProperty, cDefault, False)
        End Get
    End Property
    ''' <summary>
    ''' A missing name yields cDefault through vntProp even without bCheckType, so bCheckType only
    ''' matters for a present non-numeric value: "abc" with default 5 gives 5 when checked and 0
    ''' otherwise. A null stored value gives 0.
    ''' </summary>
    Default Public ReadOnly Property cProp(ByVal sProperty As String, ByVal cDefault As Decimal, ByVal bCheckType As Boolean) As Decimal
        Get
            Dim vValue As Object
            vValue = vntProp(sProperty, cDefault)
            If DatatypeFunctions.IsNull(vValue) Then
                Return 0
            Else
                If Not DatatypeFunctions.IsNumeric(vValue) Then
                    If bCheckType Then
                        Return cDefault
                    Else
                        Return 0
                    End If
                Else
                    Return CDec(vValue)
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property dProp(ByVal sProperty As String, Optional ByVal dDefault As Double = Nothing) As Double
        Get
            Return dProp(sProperty, dDefault, False)
        End Get
    End Property
    Public ReadOnly Property dProp(ByVal sProperty As String, ByVal dDefault As Double, ByVal bCheckType As Boolean) As Double
        Get
            Dim vValue As Object
            vValue = vntProp(sProperty, dDefault)
            If DatatypeFunctions.IsNull(vValue) Then
                Return 0
            Else
                If Not DatatypeFunctions.IsNumeric(vValue) Then
                    If bCheckType Then
                        Return dDefault
                    Else
                        Return 0
                    End If
                Else
                    Return CDbl(vValue)
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property dtProp(ByVal sProperty As String, Optional ByVal dtDefault As Date = Nothing) As Date
        Get
            Return dtProp(sProperty, dtDefault, False)
        End Get
    End Property
    ''' <summary>
    ''' A value that fails gbDate, including time-only text and dates before 1900, gives dtDefault
    ''' when checked and the default Date otherwise.
    ''' </summary>
    Public ReadOnly Property dtProp(ByVal sProperty As String, ByVal dtDefault As Date, ByVal bCheckType As Boolean) As Date
        Get
            Dim vValue As Object
            vValue = vntProp(sProperty, dtDefault)
            If Not DatatypeFunctions.gbDate(vValue) Then
                If bCheckType Then
                    Return dtDefault
                Else
                    Return Nothing
                End If
            Else
                Return CDate(vValue)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Keeps only the time of day on Date.MinValue, so 14:30 on any day returns 14:30 in year 1;
    ''' there is no date check, so a non-date value raises from CDate.
    ''' </summary>
    Public ReadOnly Property dtTimeProp(ByVal sProperty As String, Optional ByVal dtDefault As Date = Nothing) As Date
        Get
            Dim vValue As Object
            Dim dt As Date
            vValue = vntProp(sProperty, dtDefault)
            If DatatypeFunctions.IsNull(vValue) Then
                Return Nothing
            End If
            dt = CDate(vValue)
            Return Date.MinValue.Add(dt.TimeOfDay)
        End Get
    End Property

    Public ReadOnly Property lProp(ByVal sProperty As String, Optional ByVal lDefault As Integer = Nothing) As Integer
        Get
            Return lProp(sProperty, lDefault, False)
        End Get
    End Property

    Public ReadOnly Property lProp(ByVal sProperty As String, ByVal lDefault As Integer, ByVal bCheckType As Boolean) As Integer
        Get
            Dim vValue As Object
            vValue = vntProp(sProperty, lDefault)
            If DatatypeFunctions.IsNull(vValue) Then
                Return 0
            Else
                ' Boolean-like text returns True, which becomes -1 for this Integer result; "True"
                ' and "Wahr" must match exactly, while "on" is compared after
                ' StringFunctions.LCase.
                If CStr(vValue) = "True" Then
                    Return True
                ElseIf CStr(vValue) = "Wahr" Then
                    Return True
                ElseIf StringFunctions.LCase(CStr(vValue)) = "on" Then
                    Return True
                Else
                    If Not DatatypeFunctions.IsNumeric(vValue) Then
                        If bCheckType Then
                            Return lDefault
                        Else
                            Return 0
                        End If
                    Else
                        Return CInt(vValue)
                    End If
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property bProp(ByVal sProperty As String, Optional ByVal bDefault As Boolean = Nothing) As Boolean
        Get
            Dim vValue As Object
            vValue = vntProp(sProperty, bDefault)
            If DatatypeFunctions.IsNull(vValue) Then
                Return False
            Else
                ' Empty text gives False before the literal checks; other text goes to gbCBool,
                ' which accepts "on" in any case and CBool's formats such as "1", and gives False
                ' for text like "yes".
                If CStr(vValue) = "" Then
                    Return False
                ElseIf CStr(vValue) = "True" Then
                    Return True
                ElseIf CStr(vValue) = "Wahr" Then
                    Return True
                Else
                    Return DatatypeFunctions.gbCBool(vValue)
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property lPropertyCount() As Integer
        Get
            If mcol Is Nothing Then
                Return 0
            Else
                Return mcol.Count
            End If
        End Get
    End Property

    Public ReadOnly Property oProperty(ByVal lProperty As Integer) As DynamicObjectProperty
        Get
            If mcol Is Nothing Then
                Return Nothing
            End If
            ' An index the collection rejects is ignored, so the property returns Nothing; gbNew
            ' reads indexes 0 to the count minus 1.
            On Error Resume Next
            Return mcol(lProperty)
        End Get
    End Property

    'To add Items to the collection
    Public WriteOnly Property Prop(ByVal sProperty As String) As Object
        Set(ByVal Value As Object)
            Dim oProp As DynamicObjectProperty
            If mcol Is Nothing Then
                mcol = New Collection
            End If
            ' Writing to an existing name replaces the value on the same item; a new name is added
            ' with itself as key.
            If mcol.bItemExists(sProperty) Then
                oProp = mcol(sProperty)
                oProp.vntValue = Value
            Else
                oProp = New DynamicObjectProperty
                oProp.sName = sProperty
                oProp.vntValue = Value
                mcol.Add(oProp, sProperty, -1, -1)
            End If
        End Set
    End Property

    Public ReadOnly Property sProp(ByVal sProperty As String, Optional ByVal sDefault As String = "") As String
        Get
            Return sProp(sProperty, sDefault, False)
        End Get
    End Property

    Public ReadOnly Property sProp(ByVal sProperty As String, ByVal sDefault As String, ByVal bCheckType As Boolean) As String
        Get
            Dim vValue As Object
            Dim s As String
            vValue = vntProp(sProperty, sDefault)
            If DatatypeFunctions.IsNull(vValue) Then
                s = ""
            Else
                s = DatatypeFunctions.gsCStr(vValue)
            End If
            ' With bCheckType an empty or null value becomes sDefault; without it, only a missing
            ' name yields sDefault, through vntProp.
            If bCheckType And (s = "") Then
                s = sDefault
            End If
            Return s
        End Get
    End Property

    Public ReadOnly Property oProp(ByVal sProperty As String, Optional ByVal oDefault As Object = Nothing) As Object
        Get
            Dim oReturn As Object
            Dim oPropItem As DynamicObjectProperty
            oPropItem = Nothing
            If mcol IsNot Nothing Then
                On Error Resume Next
                oPropItem = mcol(sProperty)
                On Error GoTo 0
            End If
            If oPropItem Is Nothing Then
                If oDefault Is Nothing Then
                    Return Nothing
                Else
                    oReturn = oDefault
                    Return oReturn
                End If
            Else
                oReturn = oPropItem.vntValue
                Return oReturn
            End If
        End Get
    End Property

    Public ReadOnly Property vntProp(ByVal sProperty As String, Optional ByVal vntDefault As Object = Nothing) As Object
        Get
            Dim oReturn As Object
            Dim oProp As DynamicObjectProperty
            oProp = Nothing
            If mcol IsNot Nothing Then
                ' A failed lookup for a missing name is suppressed and leaves oProp as Nothing,
                ' which selects the default branch; oProp above follows the same steps.
                On Error Resume Next
                oProp = mcol(sProperty)
                On Error GoTo 0
            End If
            If oProp Is Nothing Then
                If vntDefault Is Nothing Then
                    Return Nothing
                Else
                    oReturn = vntDefault
                    Return oReturn
                End If
            Else
                oReturn = oProp.vntValue
                Return oReturn
            End If
        End Get
    End Property

    Public Function gbClear() As Boolean
        mcol = Nothing
        Return True
    End Function

    Public Function gbNew(ByVal oDyn As DynamicObject) As Boolean
        Dim lCount As Integer
        Dim lItem As Integer
        Dim oProp As DynamicObjectProperty
        ' The target is emptied first, then each source item is written through Prop, so the copy
        ' holds the same names in the same order.
        gbClear()
        If oDyn Is Nothing Then
            Return True
        Else
            lCount = oDyn.lPropertyCount - 1
            For lItem = 0 To lCount
                oProp = oDyn.oProperty(lItem)
                Prop(oProp.sName) = oProp.vntValue
            Next
        End If

        Return True
    End Function

    Public Function gbRemoveProperty(ByVal sProperty As String) As Boolean
        Dim bReturn As Boolean
        bReturn = True
        If mcol Is Nothing Then
            Return bReturn
        End If
        ' A name that is not present raises an error that is ignored, so True comes back whether
        ' or not anything was removed.
        On Error Resume Next
        mcol.Remove(sProperty)
        Return bReturn
    End Function

    Private Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' An empty collection lets For Each run over an object with no properties yet; items come
        ' back as DynamicObjectProperty.
        If mcol Is Nothing Then
            mcol = New Collection
        End If
        Return mcol.GetEnumerator
    End Function
End Class
