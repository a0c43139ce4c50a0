' Keeps an ordered list of WorkProcessCost objects in a VB Collection, which is created on first
' add or enumeration and dropped by bClear. Positions are 1-based as in Collection, so oItem,
' bRemove and the lPos argument of bAdd all count from 1. For Each works through GetEnumerator.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Xml


Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.Sys.Data.DataMethods

Public Class WorkProcessCosts
    Implements System.Collections.IEnumerable

#Region "       Dynamic-Properties"
    Private mcolWorkProcessCosts As Collection
    Public ReadOnly Default Property oItem(ByVal lIndex As Integer) As WorkProcessCost
        Get
            oItem = mcolWorkProcessCosts.Item(lIndex)
        End Get
    End Property
''' <summary>
''' Returns 0 when the collection has never been created or has been cleared.
''' </summary>
Public Function lCount() As Integer
If mcolWorkProcessCosts Is Nothing Then
Else
lCount = mcolWorkProcessCosts.Count()
End If
End Function
#End Region

#Region "       Public-Methodes"
Public Function bAdd(ByVal oWorkProcessCost As WorkProcessCost, Optional ByVal lPos As Integer = -1) As Boolean
If mcolWorkProcessCosts Is Nothing Then mcolWorkProcessCosts = New Collection
' A negative position or one beyond Count appends the item. Otherwise it is inserted before the
' item at lPos, so lPos 1 makes it the first element.
If lPos < 0 Or lPos > mcolWorkProcessCosts.Count Then
mcolWorkProcessCosts.Add(oWorkProcessCost)
Else
mcolWorkProcessCosts.Add(oWorkProcessCost,,lPos)
End If
Return True
End Function

Public Function bRemove(ByVal lIndex As Integer) As Boolean
' Returns False without removing anything when no collection exists or lIndex exceeds Count.
If mcolWorkProcessCosts Is Nothing Then
ElseIf lIndex > mcolWorkProcessCosts.Count() Then
Else
mcolWorkProcessCosts.Remove(lIndex)
bRemove = True
End If
End Function

Public Function GetEnumerator() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
If mcolWorkProcessCosts Is Nothing Then mcolWorkProcessCosts = New Collection
Return mcolWorkProcessCosts.GetEnumerator
End Function

Public Function bClear() As Boolean
' Dropping the collection means lCount returns 0 and the next bAdd or enumeration starts a new
' one.
mcolWorkProcessCosts = Nothing
Return True
End Function
#End Region

End Class
