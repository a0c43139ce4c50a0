Imports System.Data.SqlClient
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions

''' <summary>
''' In-memory recordset: rows are Object arrays in moRecords, column metadata sits in moFields, and
''' one integer cursor selects the current row.
''' </summary>
Public Class FastRecordset

    'implements behaviour of recordset
    'collection of fields

    'defines cursor, point to a record
    Dim mlCurrentRecord As Integer = 0

    'recordset items
    'don't use property here because of performance
    Private moRecords As Collection = Nothing

    'information of the fields
    'don't use property here because of performance
    Private moFields As Collection = Nothing

    'true, if recordset is cached (not closed on release)
    Public bIsCached As Boolean
    'true, if recordset is locked (opos)
    Public bIsLocked As Boolean

    ''' <summary>
    ''' True when no rows were ever loaded or the cursor is past the last row; MoveNext on the last
    ''' row leaves the cursor equal to RecordCount.
    ''' </summary>
    Public ReadOnly Property EOF As Boolean
        Get
            If moRecords Is Nothing Then
                EOF = True
            ElseIf mlCurrentRecord >= moRecords.Count Then
                EOF = True
            End If
        End Get
    End Property
    ''' <summary>
    ''' True for an empty recordset or a cursor below zero; MovePrevious from the first row leaves
    ''' the cursor at -1.
    ''' </summary>
    Public ReadOnly Property BOF As Boolean
        Get
            If moRecords Is Nothing Then
                BOF = True
            ElseIf moRecords.Count() = 0 Then
                BOF = True
            ElseIf mlCurrentRecord < 0 Then
                BOF = True
            End If
        End Get
    End Property
    Public Sub MoveFirst()
        mlCurrentRecord = 0
    End Sub
    ''' <summary>
    ''' Throws on an empty recordset instead of setting the cursor to -1.
    ''' </summary>
    Public Sub MoveLast()
        If moRecords Is Nothing Then
            Throw New wfSysException("EOF/BOF reached")
        ElseIf moRecords.Count() = 0 Then
            Throw New wfSysException("EOF/BOF reached")
        Else
            mlCurrentRecord = moRecords.Count() - 1
        End If
    End Sub
    Public Sub MoveNext()
        If EOF Then
            Throw New wfSysException("EOF reached")
        Else
            mlCurrentRecord += 1
        End If
    End Sub
    Public Sub MovePrevious()
        If BOF Then
            Throw New wfSysException("BOF reached")
        Else
            mlCurrentRecord -= 1
        End If
    End Sub


    Public ReadOnly Property Fields() As Collection
        Get
            If moFields Is Nothing Then moFields = New Collection
            Return moFields
        End Get
    End Property


    Public ReadOnly Property Fields(ByVal lIndex As Integer) As FastField
        Get
            Return moFields(lIndex)
        End Get
    End Property


    Default Public ReadOnly Property Item(ByVal lIndex As Integer) As FastField
        Get
            Return moFields(lIndex)
        End Get
    End Property


    ''' <summary>
    ''' The array has one slot more than there are fields, e.g. 3 fields give 4 slots. The cursor
    ''' moves to the new row.
    ''' </summary>
    Public Sub AddNew()
        If moFields Is Nothing Then moFields = New Collection
        If moRecords Is Nothing Then moRecords = New Collection

        Dim vntValues(moFields.Count()) As Object

        moRecords.Add(vntValues, "", -1, -1)

        mlCurrentRecord = moRecords.Count() - 1
    End Sub


    Public Sub Delete()
        moRecords.Remove(mlCurrentRecord)
        ' Steps back so the cursor stays on a row; deleting at position 0 keeps it at 0.
        If mlCurrentRecord > 0 Then mlCurrentRecord -= 1
    End Sub


    Public Function vntGetValue(ByVal lField As Integer) As Object
        Dim vntValues() As Object

        vntValues = moRecords(mlCurrentRecord)
        vntGetValue = vntValues(lField)
    End Function


    Sub SetValue(ByVal lField As Integer, ByVal vntValue As Object)
        Dim vntValues() As Object

        vntValues = moRecords(mlCurrentRecord)
        vntValues(lField) = vntValue
    End Sub


    ''' <summary>
    ''' A cached recordset keeps its rows and cursor; the lock flag is cleared either way.
    ''' </summary>
    Sub Close()
        bIsLocked = False
        'only close, if not cached
        If Not bIsCached Then
            mlCurrentRecord = 0
            moRecords = Nothing
        End If
    End Sub
    Public ReadOnly Property RecordCount() As Integer
        Get
            If moRecords Is Nothing Then Return 0
            Return moRecords.Count
        End Get
    End Property
    Public ReadOnly Property AbsolutePosition() As Integer
        Get
            If moRecords Is Nothing Then
                Return -1
            ElseIf moRecords.Count() = 0 Then
                Return -1
            Else
                Return mlCurrentRecord
            End If
        End Get
    End Property
    Public Sub New()
        ' nothing 
    End Sub


    ''' <summary>
    ''' The reader is always closed and disposed here, so callers must not use it afterwards. Any
    ''' error ends loading and is passed on to the caller.
    ''' </summary>
    Public Sub New(ByVal oDr As IDataReader)
        Try
            Dim lFieldCount As Integer
            Dim lField As Integer
            Dim vntValues() As Object

            moRecords = New Collection
            moFields = New Collection
            lFieldCount = oDr.FieldCount
            For lField = 0 To lFieldCount - 1
                'define fields
                moFields.Add(New FastField(Me, lField), "", -1, -1)
            Next
            ' A new array is needed for each row because the collection keeps the reference;
            ' reusing one array would make every row show the last values read.
            Do While oDr.Read
                'create array of values
                ReDim vntValues(lFieldCount)
                'load values
                oDr.GetValues(vntValues)
                moRecords.Add(vntValues, "", -1, -1)
            Loop
        Catch
            ' db error
            Throw
        Finally
            ' close data reader
            oDr.Close()
            oDr.Dispose()
        End Try
    End Sub


End Class
