' Maintains an ordered, 1-based list of WorkProcessTime objects in a Visual Basic Collection. The
' Collection exists only after bAdd or GetEnumerator creates it, and bClear discards it.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Tools

Public Class WorkProcessTimes
    Implements IEnumerable
    Private mcolWorkProcessTimes As Collection

    Default Public ReadOnly Property oItem(ByVal lIndex As Integer) As WorkProcessTime
        Get
            ' lIndex is 1-based, following the Collection's Item.
            oItem = mcolWorkProcessTimes.Item(lIndex)
        End Get
    End Property

    ''' <summary>
    ''' Reports 0 both before the first add and after bClear.
    ''' </summary>
    Public Function lCount() As Integer
        If mcolWorkProcessTimes Is Nothing Then
            lCount = 0
        Else
            lCount = mcolWorkProcessTimes.Count()
        End If
    End Function

    Public Function bAdd(ByVal oWorkProcessTime As WorkProcessTime, Optional ByVal lPos As Integer = -1) As Boolean
        If mcolWorkProcessTimes Is Nothing Then
            mcolWorkProcessTimes = New Collection
        End If
        ' Negative positions, including the default -1, and positions above the current count take
        ' the first call; any other value is passed as the position.
        If (lPos < 0) Or (lPos > mcolWorkProcessTimes.Count()) Then
            mcolWorkProcessTimes.Add((oWorkProcessTime), , -1, -1)
        Else
            mcolWorkProcessTimes.Add((oWorkProcessTime), , lPos, -1)
        End If
        bAdd = True
    End Function

    Public Function bRemove(ByVal lIndex As Integer) As Boolean
        If mcolWorkProcessTimes Is Nothing Then
            Exit Function
        End If
        ' With no collection or an lIndex above the count, the function returns the default False
        ' without removing anything.
        If lIndex > mcolWorkProcessTimes.Count() Then
            Exit Function
        End If
        mcolWorkProcessTimes.Remove(lIndex)
        bRemove = True
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        If mcolWorkProcessTimes Is Nothing Then
            mcolWorkProcessTimes = New Collection
        End If
        GetEnumerator = mcolWorkProcessTimes.GetEnumerator
    End Function

    Public Function bClear() As Boolean
        mcolWorkProcessTimes = Nothing
        bClear = True
    End Function
End Class
