''' <summary>
''' Holds tabular data in memory as a cursor over a list of rows, with a keyed collection of Field
''' descriptors alongside it. Each row is an Object array whose slots are indexed by field position.
''' Rows come either from the IDataReader constructor, which builds the fields from the reader's
''' schema and copies every row, or from AddField followed by AddNew or Insert and then SetValue.
''' The current row index is shared state: the Move methods, EOF/BOF, AbsolutePosition, Delete and
''' the value accessors all read or change it. Fields must be defined before rows are added, because
''' AddField discards existing rows and AddFieldPreserve widens them.
''' </summary>
Public Class Recordset

    ''' <summary>
    ''' When set, Close keeps the rows and the cursor position, so the recordset can be read again.
    ''' </summary>
    Public bIsCached As Boolean


    ''' <summary>
    ''' Close clears this flag; nothing else here reads or sets it.
    ''' </summary>
    Public bIsLocked As Boolean

    ''' <summary>
    ''' Zero-based index of the current row; it can reach -1 or RecordCount, and BOF/EOF report
    ''' those positions as past the ends.
    ''' </summary>
    Private mlCurrentRecord As Integer
        ''' <summary>
        ''' Each item is an Object array that holds one row's values by field index.
        ''' </summary>
        Private moRecords As Sys.Tools.Collection
        Private moFields As Sys.Tools.Collection

        ''' <summary>
        ''' True when there is no row list or when the cursor is at or past the count; for example,
        ''' with 3 rows, index 3 gives EOF.
        ''' </summary>
        Public ReadOnly Property EOF() As Boolean
            Get
                If moRecords Is Nothing Then
                    EOF = True
                    Exit Property
                End If
                If mlCurrentRecord >= moRecords.Count Then
                    EOF = True
                    Exit Property
                End If
                EOF = False
            End Get
        End Property

        ''' <summary>
        ''' True when there are no rows or when the cursor has dropped below 0; index 0 is not BOF,
        ''' so MovePrevious on the first row moves to -1.
        ''' </summary>
        Public ReadOnly Property BOF() As Boolean
            Get
                If moRecords Is Nothing Then
                    BOF = True
                    Exit Property
                End If
                If moRecords.Count = 0 Then
                    BOF = True
                    Exit Property
                End If
                If mlCurrentRecord < 0 Then
                    BOF = True
                    Exit Property
                End If
                BOF = False
            End Get
        End Property

        ''' <summary>
        ''' Sets the index without checking the rows, so on an empty set EOF is true afterwards.
        ''' </summary>
        Public Sub MoveFirst()
            mlCurrentRecord = 0
        End Sub

        ''' <summary>
        ''' Throws when there are no rows, because Count - 1 would otherwise give -1.
        ''' </summary>
        Public Sub MoveLast()
            If moRecords Is Nothing Then
                Throw New Sys.Tools.wfSysException("EOF/BOF reached")
            End If

            If moRecords.Count = 0 Then
                Throw New Sys.Tools.wfSysException("EOF/BOF reached")
            End If

            mlCurrentRecord = moRecords.Count - 1
        End Sub

        ''' <summary>
        ''' Moving from the last row is allowed and lands on the EOF position; only the call after
        ''' that throws.
        ''' </summary>
        Public Sub MoveNext()
            If EOF Then
                Throw New Sys.Tools.wfSysException("EOF reached")
            End If
            mlCurrentRecord += 1
        End Sub

        ''' <summary>
        ''' As with MoveNext, one step past the first row is allowed (to -1), and only the following
        ''' call throws.
        ''' </summary>
        Public Sub MovePrevious()
            If BOF Then
                Throw New Sys.Tools.wfSysException("BOF reached")
            End If
            mlCurrentRecord -= 1
        End Sub


        ''' <summary>
        ''' Creates the field collection on first use, so this overload never returns Nothing.
        ''' </summary>
        Public ReadOnly Property Fields() As Sys.Tools.Collection
            Get
                If moFields Is Nothing Then moFields = New Sys.Tools.Collection
                Fields = moFields
            End Get
        End Property

        ''' <summary>
        ''' The indexed overloads do not create moFields, so fields must exist before they are
        ''' called.
        ''' </summary>
        Public ReadOnly Property Fields(ByVal sName As String) As Field
            Get
                Fields = moFields.Item(sName)
            End Get
        End Property

        Public ReadOnly Property Fields(ByVal lIndex As Integer) As Field
            Get
                Fields = moFields.Item(lIndex)
            End Get
        End Property

        ''' <summary>
        ''' Item and Column only forward to the matching Fields overload, by name or by position.
        ''' </summary>
        Public ReadOnly Property Item(ByVal sName As String) As Field
            Get
                Item = Fields(sName)
            End Get
        End Property

        Public ReadOnly Property Item(ByVal lIndex As Integer) As Field
            Get
                Item = Fields(lIndex)
            End Get
        End Property

        ' The default member: rs("Name") in VB, rs["Name"] in C#, where Item and Fields are called as
        ' get_Item / get_Fields and so can be neither.
        Default Public ReadOnly Property Column(ByVal sName As String) As Field
            Get
                Column = Fields(sName)
            End Get
        End Property

        Default Public ReadOnly Property Column(ByVal lIndex As Integer) As Field
            Get
                Column = Fields(lIndex)
            End Get
        End Property

        ''' <summary>
        ''' Appends an empty row and makes it current. The array's upper bound equals the field
        ''' count, so it has Count + 1 slots; with 3 fields the indexes run from 0 to 3.
        ''' </summary>
        Public Sub AddNew()
            If moFields Is Nothing Then moFields = New Sys.Tools.Collection
            If moRecords Is Nothing Then moRecords = New Sys.Tools.Collection

            Dim vntValue(moFields.Count) As Object
            moRecords.Add(vntValue, "", -1, -1)
            mlCurrentRecord = moRecords.Count - 1
        End Sub

        ''' <summary>
        ''' Places an empty row before position lBefore and makes that position, now the new row,
        ''' current.
        ''' </summary>
        Public Sub Insert(ByVal lBefore As Integer)
            If moFields Is Nothing Then moFields = New Sys.Tools.Collection
            If moRecords Is Nothing Then moRecords = New Sys.Tools.Collection

            Dim vntValue(moFields.Count) As Object
            moRecords.Add(vntValue, "", lBefore, -1)
            mlCurrentRecord = lBefore
        End Sub

        ''' <summary>
        ''' Removes the current row and steps back one unless already at 0, so deleting row 0 makes
        ''' the following row current.
        ''' </summary>
        Public Sub Delete()
            moRecords.Remove(mlCurrentRecord)
            If mlCurrentRecord > 0 Then mlCurrentRecord -= 1
        End Sub

        ''' <summary>
        ''' Removes the current row but leaves the index unchanged, so it then points at the row
        ''' that followed, or at EOF if the last row was removed.
        ''' </summary>
        Public Sub DeletePos()
            moRecords.Remove(mlCurrentRecord)
        End Sub

        ''' <summary>
        ''' The cursor must be on a row (not EOF/BOF), and lField must fall within that row's array.
        ''' </summary>
        Public Function vntGetValue(ByVal lField As Integer) As Object
            Dim vntRecord() As Object
            vntRecord = moRecords.Item(mlCurrentRecord)
            vntGetValue = vntRecord(lField)
        End Function

        Public Sub SetValue(ByVal lField As Integer, ByVal vntValue As Object)
            Dim vntRecord() As Object
            vntRecord = moRecords.Item(mlCurrentRecord)
            vntRecord.SetValue(vntValue, lField)
        End Sub

        ''' <summary>
        ''' Always clears the lock. A cached recordset keeps its rows and position; otherwise the
        ''' rows are dropped and the cursor reset, while the field definitions stay.
        ''' </summary>
        Public Sub Close()
            bIsLocked = False
            If bIsCached Then Exit Sub
            mlCurrentRecord = 0
            moRecords = Nothing
        End Sub

        ''' <summary>
        ''' Drops all rows before adding, since existing row arrays would be one slot short for the
        ''' new field. The field is keyed by its Name.
        ''' </summary>
        Public Sub AddField(ByVal oFld As Field)
            moRecords = Nothing
            If moFields Is Nothing Then moFields = New Sys.Tools.Collection
            moFields.Add(oFld, oFld.Name, -1, -1)
        End Sub

        ''' <summary>
        ''' Keeps the rows by growing each array to the new field count with ReDim Preserve. Each
        ''' array is stored back through SetItem, because ReDim Preserve yields a new array.
        ''' Existing values stay, and the new slot is Nothing.
        ''' </summary>
        Public Sub AddFieldPreserve(ByVal oFld As Field)
            If moFields Is Nothing Then moFields = New Sys.Tools.Collection
            moFields.Add(oFld, oFld.Name, -1, -1)
            If moRecords Is Nothing = False Then
                Dim lRec As Integer
                Dim lCount As Integer = moRecords.Count
                Dim vntRecord As Object
                For lRec = 0 To lCount - 1
                    vntRecord = moRecords.Item(lRec)
                    ReDim Preserve vntRecord(moFields.Count)
                    moRecords.SetItem(lRec) = vntRecord
                Next
            End If
        End Sub

        'Returns the Number of Records
        Public ReadOnly Property RecordCount() As Integer
            Get
                ' Gives 0 when no row list has been created yet.
                If moRecords Is Nothing Then
                    RecordCount = 0
                    Exit Property
                Else
                    RecordCount = moRecords.Count()
                End If
            End Get
        End Property

        ''' <summary>
        ''' Reads -1 when there are no rows. The setter ignores values above the count but accepts
        ''' the count itself (the EOF position) and negative values, which BOF then reports.
        ''' </summary>
        Public Property AbsolutePosition() As Integer
            Get
                If moRecords Is Nothing Then
                    AbsolutePosition = -1 'Invalid
                Else
                    If moRecords.Count() = 0 Then
                        AbsolutePosition = -1 'Invalid
                    Else
                        AbsolutePosition = mlCurrentRecord
                    End If
                End If
            End Get
            Set(ByVal lValue As Integer)
                If moRecords Is Nothing Then Exit Property
                If moRecords.Count() < lValue Then Exit Property
                mlCurrentRecord = lValue
            End Set
        End Property

        ''' <summary>
        ''' Starts with no fields and no rows, so EOF and BOF are both true.
        ''' </summary>
        Public Sub New()
            mlCurrentRecord = 0
            moRecords = Nothing
            moFields = Nothing
        End Sub

        ' #######################################
        ' ######## New with DataReader ##########
        ' #######################################
        Public Sub New(ByVal oDr As IDataReader)


        ' Builds the fields from the reader's schema table, then copies every row. The reader is
        ' closed and disposed in every case, and a failure is logged and passed to
        ' gThrowDBException.
        Try
            ' Records anlegen
            mlCurrentRecord = 0
            moRecords = New Sys.Tools.Collection()

            ' Fields anlegen
            moFields = New Sys.Tools.Collection()

            ' read schema -> table
            Dim dtSchema As DataTable
            dtSchema = oDr.GetSchemaTable()

            ' read schema from table
            Dim Rc, F As Integer
            Dim sCN As String
            Dim sDataType As String ' name of datatype
            Dim nDataType As Sys.Tools.DataTypeFunctions.wfEnumDataTypes

            Dim drSch As DataRow
            Dim oFld As Field

            Dim colBools As New List(Of Integer)

            ' Maps each schema row's .NET type name to a wfDataTypes value; any type not listed
            ' below becomes a string field.
            For Rc = 0 To dtSchema.Rows.Count - 1
                drSch = dtSchema.Rows(Rc)
                sCN = drSch("ColumnName")
                sDataType = CType(drSch("DataType"), Type).Name
                Select Case sDataType

                    ' #### ADO to wfDataTypes ####
                    Case "Byte", "Int16", "Int32"
                        nDataType = Sys.Tools.DataTypeFunctions.wfEnumDataTypes.wfDataTypeInt
                    Case "Decimal", "Double"
                        nDataType = Sys.Tools.DataTypeFunctions.wfEnumDataTypes.wfDataTypeNumber

                    Case "DateTime", "Date"
                        nDataType = Sys.Tools.DataTypeFunctions.wfEnumDataTypes.wfDataTypeDateTime
                    Case "Time", "TimeSpan"
                        nDataType = Sys.Tools.DataTypeFunctions.wfEnumDataTypes.wfDataTypeTime
                    ' Booleans are stored as integers, and their column positions are remembered
                    ' so the row loop can convert the values.
                    Case "Boolean"
                        nDataType = Sys.Tools.DataTypeFunctions.wfEnumDataTypes.wfDataTypeInt
                        colBools.Add(Rc)
                    Case "Byte[]" 'Blob
                        nDataType = Sys.Tools.DataTypeFunctions.wfEnumDataTypes.wfDataTypeSQLByteArray

                    Case "Int64"
                        nDataType = Sys.Tools.DataTypeFunctions.wfEnumDataTypes.wfDataTypeLong
                    Case Else '"String"
                        nDataType = Sys.Tools.DataTypeFunctions.wfEnumDataTypes.wfDataTypeString
                End Select

                ' Each field receives this recordset and its column position Rc, then copies its
                ' flags from the schema's IsLong, AllowDBNull, IsReadOnly and IsAutoIncrement
                ' columns.
                oFld = New Sys.Data.Field(Me, Rc, sCN, drSch("ColumnSize"), nDataType)

                oFld.mbLong = drSch("IsLong")
                oFld.mbNullable = drSch("AllowDBNull")
                oFld.mbReadOnly = drSch("IsReadOnly")
                oFld.mbAutoIncrement = drSch("IsAutoIncrement")

                ' If adding under the column name raises wfSysException, the field is added with
                ' an empty key instead, so the column still keeps its position.
                Try
                    moFields.Add(oFld, sCN, -1, -1)
                Catch ex As Sys.Tools.wfSysException
                    moFields.Add(oFld, "", -1, -1)
                End Try
            Next
            Dim bBoolColumns As Boolean = (colBools.Count > 0)
            F = oDr.FieldCount
            Dim vntValues() As Object
            While oDr.Read()
                ' Allocates F + 1 slots, one more than the column count, so the row has the same
                ' layout as AddNew; GetValues fills slots 0 to F - 1.
                ReDim vntValues(F)
                oDr.GetValues(vntValues)

                'Convert Boolean DBValues to -1/0
                If bBoolColumns Then
                    For Each iBool As Integer In colBools
                        ' DBNull and Nothing are left unchanged; other values become -1 for true
                        ' and 0 for false, which matches VB's integer value of True.
                        If TypeOf vntValues(iBool) Is DBNull Then Continue For
                        If vntValues(iBool) Is Nothing Then Continue For
                        If vntValues(iBool) Then
                            vntValues(iBool) = -1
                        Else
                            vntValues(iBool) = 0
                        End If
                    Next
                End If

                moRecords.Add(vntValues, "", -1, -1)
            End While

        Catch ex As Exception
            Sys.Tools.BasicFunctions.LogSysEvent("Exception in Recordset.New(): " + Sys.Tools.StringFunctions.vbCrLf() + ex.Message + Sys.Tools.StringFunctions.vbCrLf() + ex.StackTrace, "dorrador", Sys.Tools.wfEnumEventLogEntryTypes.Warning, 0)
            oDr.Close()
            oDr.Dispose()
            DataMethods.gThrowDBException(Nothing, ex)
        Finally
            oDr.Close()
            oDr.Dispose()
        End Try

    End Sub
End Class
