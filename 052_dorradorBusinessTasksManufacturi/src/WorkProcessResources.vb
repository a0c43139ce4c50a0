' Ordered list of WorkProcessRes items backed by a Sys.Tools.Collection that is created lazily by
' bAdd or GetEnumerator. lCount reads 0 while no collection exists, and bClear discards it
' entirely.
Option Strict On
Option Explicit On

Imports dorrador.Sys.Tools

Public Class WorkProcessResources
    Implements IEnumerable

    Private mcolWorkProcessResources As Sys.Tools.Collection

    Default Public ReadOnly Property oItem(ByVal lIndex As Integer) As WorkProcessRes
        Get
            oItem = CType(mcolWorkProcessResources(lIndex), WorkProcessRes)
        End Get
    End Property

    Public Function lCount() As Integer
        If mcolWorkProcessResources Is Nothing Then
        Else
            lCount = mcolWorkProcessResources.Count()
        End If
    End Function


    ''' <summary>
    ''' A position below 0 or above the count appends; otherwise the item is inserted there. With 2
    ''' items, lPos -1 or 3 appends and lPos 1 inserts at 1.
    ''' </summary>
    Public Function bAdd(ByVal oWorkProcessRes As WorkProcessRes, Optional ByVal lPos As Integer = -1) As Boolean

        If mcolWorkProcessResources Is Nothing Then
            mcolWorkProcessResources = New Sys.Tools.Collection
        End If

        If lPos < 0 Or lPos > mcolWorkProcessResources.Count Then
            mcolWorkProcessResources.Add(oWorkProcessRes, "", -1, -1)
        Else
            mcolWorkProcessResources.Add(oWorkProcessRes, "", lPos, -1)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Returns False for a missing collection or an index above the count; any other index is
    ''' passed on to Remove.
    ''' </summary>
    Public Function bRemove(ByVal lIndex As Integer) As Boolean
        If mcolWorkProcessResources Is Nothing Then
        Else
            If lIndex > mcolWorkProcessResources.Count Then
                Exit Function
            End If
            mcolWorkProcessResources.Remove(lIndex)
            bRemove = True
        End If
    End Function

    ''' <summary>
    ''' Creates an empty collection when none exists, so For Each over a new or cleared list yields
    ''' nothing.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        If mcolWorkProcessResources Is Nothing Then
            mcolWorkProcessResources = New Sys.Tools.Collection
        End If
        Return CType(mcolWorkProcessResources.GetEnumerator(), System.Collections.IEnumerator)
    End Function

    ''' <summary>
    ''' Releases the collection; the next add or enumeration starts a fresh one.
    ''' </summary>
    Public Function bClear() As Boolean
        mcolWorkProcessResources = Nothing
        Return True
    End Function

End Class
