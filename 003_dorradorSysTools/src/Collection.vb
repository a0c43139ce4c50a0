''' <summary>
''' Stores values in insertion order with optional keys, keeping two parallel ArrayLists, one of
''' lowercased keys and one of values, aligned index for index. Keys are therefore matched without
''' regard to case. Add, Remove and SetItem must change both lists at the same position so that a
''' key keeps pointing at its value. The lists are created only on the first Add, so every reader
''' checks for Nothing before using them. Enumeration walks the value list through the nested
''' enumerator.
''' </summary>
Public Class Collection
    Implements IEnumerable


    Private Class CollectionEnumerator
        Implements IEnumerator


        ''' <summary>
        ''' Holds the same ArrayList instance as the collection's value list, so items added or
        ''' removed during enumeration show up in the walk.
        ''' </summary>
        Private moList As ArrayList
        ''' <summary>
        ''' Starts at -1 so the first MoveNext moves onto index 0.
        ''' </summary>
        Private mlCurrent As Integer

        Public Sub New(ByVal oArray As ArrayList)
            moList = oArray
            mlCurrent = -1
        End Sub

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            ' A collection that was never added to has no value list, so enumerating it yields
            ' nothing.
            If moList Is Nothing Then Return False

            ' Moves ahead only while the next index exists: with 3 items it returns True three
            ' times, leaving mlCurrent at 2, then False.
            If moList.Count > mlCurrent + 1 Then
                mlCurrent += 1
                Return True
            Else
                Return False
            End If
        End Function

        ReadOnly Property Current() As Object Implements IEnumerator.Current
            Get
                Return moList(mlCurrent)
            End Get
        End Property

        Public Sub Reset() Implements IEnumerator.Reset
            mlCurrent = -1
        End Sub

    End Class

    Private moArrayKey As ArrayList
    Private moArrayVal As ArrayList

    ''' <summary>
    ''' An empty key stores the item without a name and skips the duplicate check.
    ''' </summary>
    Public Sub Add(ByVal oItem As Object, Optional ByVal sKey As String = "", Optional ByVal lBefore As Integer = -1, Optional ByVal lAfter As Integer = -1)
        Add(oItem, sKey, lBefore, lAfter, False)
    End Sub

    Public Sub Add(ByVal oItem As Object, ByVal sKey As String, ByVal lBefore As Integer, ByVal lAfter As Integer, ByVal bDontCheckDoubleKeys As Boolean)

        If moArrayKey Is Nothing Then
            moArrayKey = New ArrayList
            moArrayVal = New ArrayList
        End If

        ' Duplicate keys raise an error unless the caller opts out, in which case a later lookup
        ' finds only the first match.
        If bDontCheckDoubleKeys = False AndAlso sKey <> "" Then
            If mlGetItemIndex(sKey) > -1 Then
                Throw New wfSysException("Item already exists: " & sKey)
            End If
        End If

        ' lBefore wins when both positions are given; lAfter=2 inserts at index 3, right after the
        ' item at index 2.
        If lBefore = -1 Then
            If lAfter = -1 Then
                moArrayVal.Add(oItem)
                moArrayKey.Add(sKey.ToLower)
            Else
                moArrayVal.Insert(lAfter + 1, oItem)
                moArrayKey.Insert(lAfter + 1, sKey.ToLower)
            End If
        Else
            moArrayVal.Insert(lBefore, oItem)
            moArrayKey.Insert(lBefore, sKey.ToLower)
        End If
    End Sub


    Function Count() As Integer
        ' Reports 0 before the first Add rather than failing on the missing list.
        If moArrayKey Is Nothing Then Return 0
        Return moArrayKey.Count
    End Function

    Default Public ReadOnly Property Item(ByVal lIndex As Integer) As Object
        Get
            If moArrayVal Is Nothing OrElse moArrayVal.Count = 0 Then Throw New wfSysException("Collection is empty")

            ' Turns a bad index from ArrayList into a wfSysException that names the index.
            Try
                Return moArrayVal(lIndex)

            Catch ex As Exception
                Throw New wfSysException("lIndex '" & lIndex.ToString & "' is out of bounds of the Collection")
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Replaces the value only; the key at that index stays the same.
    ''' </summary>
    Public WriteOnly Property SetItem(ByVal lIndex As Integer) As Object
        Set(ByVal oObject As Object)

            If moArrayVal Is Nothing OrElse moArrayVal.Count = 0 Then Throw New wfSysException("Collection is empty")

            Try
                moArrayVal(lIndex) = oObject

            Catch ex As Exception
                Throw New wfSysException("lIndex '" & lIndex.ToString & "' is out of bounds of the Collection")
            End Try
        End Set
    End Property


    Default Public ReadOnly Property Item(ByVal sKey As String) As Object
        Get
            Return Item(sKey, True)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal sKey As String, ByVal bException As Boolean) As Object
        Get
            Dim lIndex As Integer

            lIndex = mlGetItemIndex(sKey)
            If lIndex = -1 Then
                ' With bException False a missing key returns Nothing, which cannot be told apart
                ' from a stored Nothing.
                If bException Then Throw New wfSysException("sKey '" & sKey & "' was not found in Field-Collection")
                Return Nothing
            End If

            Return Item(lIndex)
        End Get

    End Property

    Sub Remove(ByVal lIndex As Integer)
        ' Does nothing before the first Add; an index outside the range still raises the ArrayList
        ' error.
        If moArrayVal Is Nothing Then Exit Sub

        moArrayVal.RemoveAt(lIndex)
        moArrayKey.RemoveAt(lIndex)
    End Sub


    Sub Remove(ByVal sKey As String)
        Dim lIndex As Integer

        lIndex = mlGetItemIndex(sKey)
        ' A missing key is ignored silently, unlike the keyed Item lookup.
        If lIndex = -1 Then Exit Sub
        moArrayVal.RemoveAt(lIndex)
        moArrayKey.RemoveAt(lIndex)
    End Sub

    Public ReadOnly Property bItemExists(ByVal sKey As String) As Boolean
        Get
            Return Not (mlGetItemIndex(sKey) = -1)
        End Get
    End Property

    ' Not found = -1
    Private Function mlGetItemIndex(ByVal sKey As String) As Integer
        If moArrayKey Is Nothing Then Return -1

        Dim lCount As Integer
        lCount = moArrayKey.Count
        If lCount = 0 Then Return -1

        ' Lowercases the search key to match how Add stored it; IndexOf returns the first matching
        ' position.
        Return moArrayKey.IndexOf(sKey.ToLower)

    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return New CollectionEnumerator(moArrayVal)
    End Function

End Class
