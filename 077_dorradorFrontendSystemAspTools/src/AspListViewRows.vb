' Keeps the rows of an AspListView in a keyed Collection and ties each row to the list view passed
' to the constructor. Rows are added one at a time by ID, with delimited values, or in bulk from a
' Recordset. They can be looked up by position or ID, enumerated or removed. Most members create
' the collection on first use, so reading before any add gives an empty result.
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data

Public Class AspListViewRows
	Implements System.Collections.IEnumerable

#Region "Properties"

	Private moListView As AspListView

	''' <summary>
	''' Created lazily; each row is stored under its sID as key.
	''' </summary>
	Private mcolRows As Collection

	Public ReadOnly Property lCount() As Integer
		Get
			If mcolRows Is Nothing Then mcolRows = New Collection
			Return mcolRows.Count
		End Get
	End Property

	''' <summary>
	''' Unlike the other readers, this does not create the collection.
	''' </summary>
	Public ReadOnly Property bItemExists(ByVal sKey As String) As Boolean
		Get
			If mcolRows Is Nothing Then Return False
			Return mcolRows.bItemExists(sKey)
		End Get
	End Property

	Default Public ReadOnly Property oRow(ByVal lRow As Integer) As AspListViewRow
		Get
			If mcolRows Is Nothing Then mcolRows = New Collection
			Return CType(mcolRows.Item(lRow), AspListViewRow)
		End Get
	End Property

	Default Public ReadOnly Property oRow(ByVal sRowID As String) As AspListViewRow
		Get
			If mcolRows Is Nothing Then mcolRows = New Collection
			Return CType(mcolRows.Item(sRowID), AspListViewRow)
		End Get
	End Property

#End Region

#Region "Methods"

	Public Function oAddRow(ByVal sID As String) As AspListViewRow
		Dim oRow As New AspListViewRow(moListView)
		oRow.sID = sID

		If mcolRows Is Nothing Then mcolRows = New Collection

		mcolRows.Add(oRow, sID)

		Return oRow
	End Function

	''' <summary>
	''' Stores the row first, then parses sData into its values using sDelimiter.
	''' </summary>
	Public Function oAddRowValues(ByVal sID As String, ByVal sData As String, Optional ByVal sDelimiter As String = ";") As AspListViewRow
		Dim oRow As New AspListViewRow(moListView)
		oRow.sID = sID

		If mcolRows Is Nothing Then mcolRows = New Collection

		mcolRows.Add(oRow, sID)

		oRow.SetValues(sData, False, sDelimiter)

		Return oRow
	End Function

	Public Sub SetRecordset(ByVal rs As Recordset, ByVal bIDColumn As Boolean)
		Dim oRow As AspListViewRow

		' Rewinds only when records exist, then reads every record until EOF.
		If rs.RecordCount > 0 Then rs.MoveFirst()
		Do While Not rs.EOF
			' With bIDColumn, the first column's value becomes the row ID and key; otherwise every
			' row gets an empty ID.
			If bIDColumn Then
				oRow = oAddRow(rs.Item(0).sValue)
			Else
				oRow = oAddRow("")
			End If
			oRow.SetRecord(rs, bIDColumn)
			rs.MoveNext()
		Loop

	End Sub

	Public Function GetEnumerator() As System.Collections.IEnumerator Implements _
	   System.Collections.IEnumerable.GetEnumerator
		If mcolRows Is Nothing Then mcolRows = New Collection
		Return mcolRows.GetEnumerator()
	End Function

	Public Sub Remove(ByVal sItemID As Integer)
		' Does nothing if the collection has not yet been created.
		If mcolRows Is Nothing Then Exit Sub
		mcolRows.Remove(sItemID)
	End Sub


#End Region

	Public Sub New(ByVal oAspListView As AspListView)
		moListView = oAspListView
	End Sub
End Class
