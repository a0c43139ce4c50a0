''' <summary>
''' Keeps objects in insertion order or a chosen order, each with an optional case-insensitive
''' string key. Keys and values sit in two parallel lists at matching indexes. Both lists are
''' created on the first Add, so before that Count returns 0 and key lookups find nothing. For Each
''' walks the values through a private enumerator that reads the live value list.
''' </summary>
Public Class Collection
    Implements System.Collections.IEnumerable   ' Required to support for each iteration.

    'Done this way because for some reason the list object just hangs on the context menu
    Private moArrayKey As System.Collections.Generic.List(Of Object)
    ''' <summary>
    ''' Holds the values; value i belongs to the lowercased key at index i of moArrayKey, and items
    ''' added without a key are stored under an empty key.
    ''' </summary>
    Private moArrayVal As System.Collections.Generic.List(Of Object)

#Region " Collection Functions  "

    ''' <summary>
    ''' A non-empty key that is already present, compared lowercased, throws wfSysException, but
    ''' unkeyed items can repeat. lBefore takes precedence over lAfter: lBefore=0 puts the item
    ''' first, lAfter=0 inserts it at index 1, and giving neither appends it. A position past the
    ''' end of the list fails inside List.Insert.
    ''' </summary>
    Public Sub Add(ByVal oItem As Object, Optional ByVal sKey As String = "", Optional ByVal lBefore As Integer = -1, Optional ByVal lAfter As Integer = -1)

        ' Both lists are created together, so a Nothing check on either one stands for both.
        If moArrayKey Is Nothing Then
            moArrayKey = New System.Collections.Generic.List(Of Object)
            moArrayVal = New System.Collections.Generic.List(Of Object)
        End If

        If sKey <> "" Then
            If mlGetItemIndex(sKey) > -1 Then
                Throw New wfSysException("Item already exists: " & sKey)
            End If
        End If

        If lBefore = -1 Then
            If lAfter = -1 Then
                moArrayVal.Add(oItem)
                moArrayKey.Add(sKey.ToLower)
            Else
                ' Inserting after index n means inserting at n+1; with 3 items and lAfter=2 the
                ' item lands at index 3, which is the same as appending.
                moArrayVal.Insert(lAfter + 1, oItem)
                moArrayKey.Insert(lAfter + 1, sKey.ToLower)
            End If
        Else
            moArrayVal.Insert(lBefore, oItem)
            moArrayKey.Insert(lBefore, sKey.ToLower)
        End If

    End Sub

    Public Function Count() As Integer
        ' Returns 0 instead of failing before the first Add.
        If moArrayKey Is Nothing Then Return 0
        Return moArrayKey.Count
    End Function

    ''' <summary>
    ''' Looks up by position; before any Add this throws wfSysException, and after that a bad index
    ''' fails in List.Item.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal lIndex As Integer) As Object
        Get
            If moArrayVal Is Nothing Then
                Throw New wfSysException("No such item")
            Else
                Return moArrayVal.Item(lIndex)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Lookup ignores case because both stored and searched keys are lowercased; a missing key
    ''' throws wfSysException instead of returning Nothing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal sKey As String) As Object
        Get
            Dim lIndex As Integer = mlGetItemIndex(sKey)
            If lIndex = -1 Then
                Throw New wfSysException("No such item: " & sKey)
            End If
            Return Item(lIndex)
        End Get
    End Property

    ''' <summary>
    ''' Does nothing before the first Add; after that an out-of-range index throws from
    ''' List.RemoveAt.
    ''' </summary>
    Public Sub Remove(ByVal lIndex As Integer)
        If moArrayVal Is Nothing Then Exit Sub
        moArrayVal.RemoveAt(lIndex)
        moArrayKey.RemoveAt(lIndex)
    End Sub

    ''' <summary>
    ''' A missing key is ignored silently, unlike the keyed Item property, which throws.
    ''' </summary>
    Public Sub Remove(ByVal sKey As String)
        Dim lIndex As Integer = mlGetItemIndex(sKey)
        If lIndex = -1 Then Exit Sub
        moArrayVal.RemoveAt(lIndex)
        moArrayKey.RemoveAt(lIndex)
    End Sub

    ''' <summary>
    ''' Lets callers test for a key before calling the throwing Item(String) getter.
    ''' </summary>
    Public ReadOnly Property bItemExists(ByVal sKey As String) As Boolean
        Get
            Dim lIndex As Integer = mlGetItemIndex(sKey)
            If lIndex = -1 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the position of the lowercased key, or -1 when the lists don't exist yet, are empty,
    ''' or don't contain the key.
    ''' </summary>
    Private Function mlGetItemIndex(ByVal sKey As String) As Integer
        If moArrayKey Is Nothing Then
            Return -1
        Else
            Dim lItemCount As Integer = moArrayKey.Count
            If lItemCount = 0 Then
                Return -1
            Else
                Return moArrayKey.IndexOf(sKey.ToLower)
            End If
        End If
    End Function

#End Region

#Region " IEnumerable Implementation "

    '
    ' This method is required to support the for each iteration.
    '
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Passes the live value list, so changes made during a For Each are seen by the
        ' enumerator; before any Add the list is Nothing and the loop runs zero times.
        Return New CollectionEnumerator(moArrayVal)
    End Function

    Private Class CollectionEnumerator
        Implements System.Collections.IEnumerator

        Private moList As System.Collections.Generic.List(Of Object)
        ''' <summary>
        ''' Position of the current item; -1 means before the first item, and Reset puts it back
        ''' there.
        ''' </summary>
        Private mlCurrent As Integer

        Public Sub New(ByVal oArray As System.Collections.Generic.List(Of Object))
            moList = oArray
            mlCurrent = -1
        End Sub

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            If moList Is Nothing Then Return False

            ' Advances only while another item exists after mlCurrent; with 2 items the calls
            ' return True, True, then False.
            If moList.Count > (mlCurrent + 1) Then
                mlCurrent = mlCurrent + 1
                Return True
            Else
                Return False
            End If
        End Function

        Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                ' Valid only after MoveNext has returned True; at -1 the list indexer throws.
                Return moList.Item(mlCurrent)
            End Get
        End Property

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            mlCurrent = -1
        End Sub
    End Class

#End Region

End Class
