' Describes one column of a Recordset. Its name, size, data type and flags are set at construction
' or by code in this assembly, while the value itself is read and written through the owning
' recordset by column index, so it reflects the recordset's state at the time of the call. The
' typed getters turn DBNull into an empty default such as 0, False, "" or an empty array.
' Otherwise they rely on late-bound implicit conversion of the stored object, which throws if the
' value cannot be converted.
Imports System.Data.SqlClient
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions


Public Class Field
    Private mrs As Recordset
    Private mlIndex As Integer
    Private msName As String
    Private mlSize As Integer
    Private mlDataType As DataTypeFunctions.wfEnumDataTypes


    ''' <summary>
    ''' These can be set only from within the assembly; the Is* properties expose them read-only.
    ''' </summary>
    Friend mbLong As Boolean
    Friend mbNullable As Boolean
    Friend mbReadOnly As Boolean
    Friend mbAutoIncrement As Boolean


    ''' <summary>
    ''' Each read and write goes back to the recordset by index instead of to a copy held here.
    ''' </summary>
    Public Property Value() As Object
        Get
            Return mrs.vntGetValue(mlIndex)
        End Get
        Set(ByVal vntValue As Object)
            mrs.SetValue(mlIndex, vntValue)
        End Set
    End Property

    Public ReadOnly Property sValue() As String
        Get
            Dim sType As String
            Dim sReturn As String

            If IsDBNull(Value) Then
                Return ""
            Else
                sType = Value.GetType.FullName
                Select Case sType
                    Case "System.Decimal"
                        ' remove scientific notation
                        sReturn = CDbl(Value)
                        If InStr(1, sReturn, "E", False) > 0 Then sReturn = CDec(Value)
                        Return sReturn
                    Case "System.TimeSpan"
                        Return Value.ToString
                    Case "System.Guid"
                        Return Value.ToString
                    ' This yields the type name rather than the bytes; abyValue returns the bytes.
                    Case "System.Byte[]"
                        'no cast allowed, use "byValue"
                        Return Value.ToString
                    ' Any other type is converted to String implicitly.
                    Case Else
                        Return Value
                End Select
            End If
        End Get
    End Property

    Public ReadOnly Property lValue() As Integer
        Get
            Dim vntValue As Object = Value
            ' NULL reads as 0, so a NULL column and a stored 0 look the same here.
            If IsDBNull(vntValue) Then Return 0 Else Return Value
        End Get
    End Property


    Public ReadOnly Property qValue() As Long
        Get
            Dim vntValue As Object = Value
            If IsDBNull(vntValue) Then Return 0 Else Return Value
        End Get
    End Property

    Public ReadOnly Property nValue() As Short
        Get
            Dim vntValue As Object = Value
            If IsDBNull(vntValue) Then Return 0 Else Return Value
        End Get
    End Property

    Public ReadOnly Property cValue() As Decimal
        Get
            Dim vntValue As Object = Value
            If IsDBNull(vntValue) Then
                Return 0D
            Else
                Return Value
            End If
        End Get
    End Property

    Public ReadOnly Property dValue() As Double
        Get
            Dim vntValue As Object = Value
            If IsDBNull(vntValue) Then Return 0 Else Return Value
        End Get
    End Property


    Public ReadOnly Property bValue() As Boolean
        Get
            Dim vntValue As Object = Value

            If IsDBNull(vntValue) Then
                Return False
            ElseIf CInt(vntValue) = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property


    Public ReadOnly Property dtValue() As DateTime
        Get
            ' The Nothing returned here is DateTime.MinValue, since that is what Nothing means for
            ' a DateTime.
            If IsNull(Value) Then Return Nothing Else Return Value
        End Get
    End Property


    Public ReadOnly Property dtTimeValue() As DateTime
        Get
            Dim dtTime As DateTime = Nothing
            If IsNull(Value) Then
                Return Nothing
            Else
                dtTime = Value
                ' Keeps only the time of day on DateTime.MinValue's date, so a value at 14:30 on
                ' any day becomes 14:30 on that fixed date, and equal times from different days
                ' compare equal.
                Return DateTime.MinValue.Add(dtTime.TimeOfDay)
            End If
        End Get
    End Property


    Public ReadOnly Property abyValue() As Byte()
        Get
            Dim vntValue As Object = Value
            ' NULL yields an empty array, never Nothing, so callers can read Length directly.
            If IsDBNull(vntValue) Then Return New Byte() {} Else Return Value
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return msName
        End Get
    End Property

    Public ReadOnly Property Type() As DataTypeFunctions.wfEnumDataTypes
        Get
            Return mlDataType
        End Get
    End Property

    Public ReadOnly Property IsNullable() As Boolean
        Get
            Return mbNullable
        End Get
    End Property

    Public ReadOnly Property IsAutoIncrement() As Boolean
        Get
            Return mbAutoIncrement
        End Get
    End Property

    Public ReadOnly Property IsMemo() As Boolean
        Get
            Return mbLong
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean
        Get
            Return mbReadOnly
        End Get
    End Property

    Public ReadOnly Property Size() As Integer
        Get
            Return mlSize
        End Get
    End Property

    Public ReadOnly Property Index() As Integer
        Get
            Return mlIndex
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Gives the same text as sValue, so NULL prints as "".
        Return sValue
    End Function

    Public Sub New(ByVal rs As Recordset, ByVal lIndex As Integer, ByVal sName As String, ByVal lSize As Integer, ByVal lDataType As DataTypeFunctions.wfEnumDataTypes)
        ' An index of -1 places the field after the recordset's existing fields; for example, it
        ' gets index 3 when the recordset already has three fields.
        If lIndex = -1 Then lIndex = rs.Fields.Count()
        mrs = rs
        mlIndex = lIndex
        msName = sName
        mlSize = lSize
        mlDataType = lDataType
    End Sub
End Class
