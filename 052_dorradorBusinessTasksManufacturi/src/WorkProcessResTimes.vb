' Keeps an ordered list of WorkProcessResTime objects in a Visual Basic Collection. bAdd or
' GetEnumerator creates the Collection when it is first needed, and bClear drops it, so lCount
' reports 0 until something is added. Positions follow the Collection's 1-based indexing.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Tools

Public Class WorkProcessResTimes
    Implements IEnumerable
    Private mcolWorkProcessResTimes As Collection

    Default Public ReadOnly Property oItem(ByVal lIndex As Integer) As WorkProcessResTime
        Get
            oItem = mcolWorkProcessResTimes.Item(lIndex)
        End Get
    End Property

    Public Function lCount() As Integer
        If mcolWorkProcessResTimes Is Nothing Then
            lCount = 0
        Else
            lCount = mcolWorkProcessResTimes.Count()
        End If
    End Function

    Public Function bAdd(ByVal oWorkProcessResTime As WorkProcessResTime, Optional ByVal lPos As Integer = -1) As Boolean
        If mcolWorkProcessResTimes Is Nothing Then
            mcolWorkProcessResTimes = New Collection
        End If
        ' A negative lPos, including the default -1, or one above the current count goes to the
        ' first call instead of being used as a position.
        If (lPos < 0) Or (lPos > mcolWorkProcessResTimes.Count()) Then
            mcolWorkProcessResTimes.Add((oWorkProcessResTime), , -1, -1)
        Else
            mcolWorkProcessResTimes.Add((oWorkProcessResTime), , lPos, -1)
        End If
        bAdd = True
    End Function

    Public Function bRemove(ByVal lIndex As Integer) As Boolean
        If mcolWorkProcessResTimes Is Nothing Then
            Exit Function
        End If
        ' Returns the default False when there is no collection or lIndex exceeds the count.
        If lIndex > mcolWorkProcessResTimes.Count() Then
            Exit Function
        End If
        mcolWorkProcessResTimes.Remove(lIndex)
        bRemove = True
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        ' Creating an empty collection here lets For Each run over a list that was never filled or
        ' was cleared.
        If mcolWorkProcessResTimes Is Nothing Then
            mcolWorkProcessResTimes = New Collection
        End If
        GetEnumerator = mcolWorkProcessResTimes.GetEnumerator
    End Function

    Public Function bClear() As Boolean
        mcolWorkProcessResTimes = Nothing
        bClear = True
    End Function
End Class
