' Exposes one column of a FastRecordset's current row, addressed by the recordset and a fixed
' column index. Value reads and writes straight through vntGetValue and SetValue, so it always
' reflects whatever row the recordset holds at that moment. The typed getters convert Value and
' turn a DB null into a neutral default: an empty string, zero, False, or an empty byte array.
Imports objDataTypeFunctions = dorrador.Sys.Tools.DataTypeFunctions

Public Class FastField

    Private mrs As FastRecordset
    Private mlIndex As Integer

    Public Property Value As Object
        Get
            Return mrs.vntGetValue(mlIndex)
        End Get
        Set(value As Object)
            mrs.SetValue(mlIndex, value)
        End Set
    End Property

    ReadOnly Property sValue As String
        Get
            Dim vnt = Value
            If objDataTypeFunctions.IsDBNull(vnt) Then
                Return ""
            ElseIf Value.GetType().FullName = "System.Decimal" Then
                Return CStr(CDbl(Value))
            Else
                Return CStr(Value)
            End If
        End Get
    End Property

    ReadOnly Property lValue As Integer
        Get
            Dim vnt = Value
            If objDataTypeFunctions.IsDBNull(vnt) Then
                Return 0
            Else
                Return CInt(Value)
            End If
        End Get
    End Property

    ReadOnly Property nValue As Short
        Get
            Dim vnt = Value
            If objDataTypeFunctions.IsDBNull(vnt) Then
                Return 0
            Else
                Return CShort(Value)
            End If
        End Get
    End Property

    ReadOnly Property cValue As Decimal
        Get
            Dim vnt = Value
            If objDataTypeFunctions.IsDBNull(vnt) Then
                Return 0
            Else
                Return CDec(Value)
            End If
        End Get
    End Property

    ReadOnly Property dValue As Double
        Get
            Dim vnt = Value
            If objDataTypeFunctions.IsDBNull(vnt) Then
                Return 0
            Else
                Return CDbl(Value)
            End If
        End Get
    End Property

    ReadOnly Property bValue As Boolean
        Get
            Dim vnt = Value
            If objDataTypeFunctions.IsDBNull(vnt) Then
                Return False
            ElseIf (CInt(vnt) = 0) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ReadOnly Property dtValue As DateTime
        Get
            ' Unlike the other getters, this one tests IsNull rather than IsDBNull. When a null is
            ' reported it returns Nothing, which is DateTime.MinValue.
            If objDataTypeFunctions.IsNull(Value) Then
                Return Nothing
            Else
                Return CDate(Value)
            End If
        End Get
    End Property

    ''' <summary>
    ''' The time (hh:mm:ss) part of the value. The date is set to 1/1/1. 
    ''' </summary>
    ReadOnly Property dtTimeValue As DateTime
        Get
            If objDataTypeFunctions.IsNull(Value) Then
                Return Nothing
            Else
                Dim dt As DateTime = CDate(Value)
                ' A Nothing DateTime is midnight of 1/1/0001, so adding only TimeOfDay discards
                ' the date. A value at 14:30:05 becomes 1/1/0001 14:30:05.
                Dim dtNew As DateTime = Nothing
                Return dtNew.Add(dt.TimeOfDay)
            End If
        End Get
    End Property

    ReadOnly Property abyValue As Byte()
        Get
            Dim vnt = Value
            If objDataTypeFunctions.IsDBNull(vnt) Then
                ' A null column yields a zero-length array instead of Nothing, so callers can read
                ' Length without a null check.
                Return New Byte() {}
            Else
                Return CType(Value, Byte())
            End If
        End Get
    End Property

    ReadOnly Property Index As Integer
        Get
            Return mlIndex
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return sValue
    End Function

    Public Sub New(rs As FastRecordset, lIndex As Integer)
        ' An index of -1 means the position just past the existing fields. With 3 fields, the
        ' field gets index 3.
        If (lIndex = -1) Then
            lIndex = rs.Fields.Count()
        End If
        mrs = rs
        mlIndex = lIndex
    End Sub

End Class
