' Ordered list of WorkProcessResCost items backed by a Sys.Tools.Collection, which is created on
' the first add or enumeration and released by bClear. Items are added at the end or at a
' position, read by index through the default property, removed by index and walked with For Each.
' An empty or cleared list enumerates nothing and counts 0.
Option Strict On
Option Explicit On

Imports dorrador.Sys.Tools

Public Class WorkProcessResCosts
    Implements IEnumerable

    Private mcolWorkProcessResCosts As Sys.Tools.Collection

    Default Public ReadOnly Property oItem(ByVal lIndex As Integer) As WorkProcessResCost
        Get
            oItem = CType(mcolWorkProcessResCosts(lIndex), WorkProcessResCost)
        End Get
    End Property

    Public Function lCount() As Integer
        If mcolWorkProcessResCosts Is Nothing Then
        Else
            lCount = mcolWorkProcessResCosts.Count()
        End If
    End Function


    ''' <summary>
    ''' A position below 0 or above the count appends; otherwise it is passed as the insert
    ''' position. With 3 items, lPos 5 appends and lPos 2 inserts at 2.
    ''' </summary>
    Public Function bAdd(ByVal oWorkProcessResCost As WorkProcessResCost, Optional ByVal lPos As Integer = -1) As Boolean

        If mcolWorkProcessResCosts Is Nothing Then
            mcolWorkProcessResCosts = New Sys.Tools.Collection
        End If

        If lPos < 0 Or lPos > mcolWorkProcessResCosts.Count Then
            mcolWorkProcessResCosts.Add(oWorkProcessResCost, "", -1, -1)
        Else
            mcolWorkProcessResCosts.Add(oWorkProcessResCost, "", lPos, -1)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Only an index above the count is rejected with False; any other index goes straight to
    ''' Remove.
    ''' </summary>
    Public Function bRemove(ByVal lIndex As Integer) As Boolean
        If mcolWorkProcessResCosts Is Nothing Then
        Else
            If lIndex > mcolWorkProcessResCosts.Count Then
                Exit Function
            End If
            mcolWorkProcessResCosts.Remove(lIndex)
            bRemove = True
        End If
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        If mcolWorkProcessResCosts Is Nothing Then
            mcolWorkProcessResCosts = New Sys.Tools.Collection
        End If
        Return CType(mcolWorkProcessResCosts.GetEnumerator(), System.Collections.IEnumerator)
    End Function

    ''' <summary>
    ''' Drops the collection instead of emptying it, so the next add or enumeration starts a new
    ''' one.
    ''' </summary>
    Public Function bClear() As Boolean
        mcolWorkProcessResCosts = Nothing
        Return True
    End Function

End Class
