' Models a server-side tree in which each AspTreeViewNode holds display text, images, data and
' state flags, and owns a lazily created AspTreeViewNodes collection of its children. Nodes join
' the tree only through the collection's Add. Add rejects an empty ID, and rejects an ID that
' moTreeview.oGetNode already finds unless the tree allows duplicates; each refusal is logged. Add
' also sets the node's parent and tree references, so a node must be added before its Nodes or
' bHasSuccessor can be used. Top-level nodes have no parent, and their siblings live in the tree's
' own Nodes collection.
Option Strict Off
Option Explicit On


Imports dorraDor.Sys.Tools

Public Class AspTreeViewNode

    Public sText As String
    Public sImage As String
    Public sExpandedImage As String
    Public sData As String

    Public bExpanded As Boolean
    Public bSelected As Boolean

    Public sContextMenu As String

    Friend msID As String
    Friend moParent As AspTreeViewNode
    Friend moTreeView As AspTreeView

    Friend mbCanHaveChilds As Boolean
    Private mbLoadDelayed As Boolean

    Private moNodes As AspTreeViewNodes

    Public ReadOnly Property sID() As String
        Get
            sID = msID
        End Get
    End Property



    Public ReadOnly Property oParent() As AspTreeViewNode
        Get
            oParent = moParent
        End Get
    End Property

    Public ReadOnly Property Nodes() As AspTreeViewNodes
        Get
            ' The collection is created on first access with this node as owner, so children added
            ' through it get this node as moParent.
            If moNodes Is Nothing Then
                moNodes = New AspTreeViewNodes(moTreeView, Me)
            End If
            Nodes = moNodes
        End Get
    End Property

    Public Property bCanHaveChilds() As Boolean
        Get
            bCanHaveChilds = mbCanHaveChilds
        End Get
        Set(Value As Boolean)
            mbCanHaveChilds = Value
        End Set
    End Property

    Public ReadOnly Property bLoadDelayed() As Boolean
        Get
            bLoadDelayed = mbLoadDelayed
        End Get
    End Property

    Public ReadOnly Property bHasSuccessor As Boolean
        Get
            Dim lIdx As Integer
            Dim oNodes As AspTreeViewNodes

            ' A top-level node has no parent, so its siblings come from the tree's collection.
            ' moTreeView stays Nothing until the node is added.
            If moParent Is Nothing Then
                oNodes = moTreeView.Nodes
            Else
                oNodes = moParent.Nodes
            End If
            ' Siblings are matched by ID, so when duplicates are allowed the first sibling with
            ' that ID decides. With three siblings and a match at lIdx 1, 1 < 2 gives True. With
            ' no match the result stays False.
            For lIdx = 0 To oNodes.lCount - 1
                If oNodes(lIdx).sID = sID Then
                    bHasSuccessor = (lIdx < oNodes.lCount - 1)
                    Exit For
                End If
            Next
        End Get
    End Property

    ''' <summary>
    ''' Parent and tree references are not set here; AspTreeViewNodes.Add assigns them.
    ''' </summary>
    Public Sub New(ByVal sID As String, ByVal sText As String, ByVal bCanHaveChilds As Boolean, Optional ByVal bLoadDelayed As Boolean = False)
        Me.msID = sID
        Me.sText = sText
        Me.mbCanHaveChilds = bCanHaveChilds
        Me.mbLoadDelayed = bLoadDelayed
    End Sub

End Class

Public Class AspTreeViewNodes
    Implements IEnumerable

    Private moParent As AspTreeViewNode
    Private moTreeview As AspTreeView
    Private mcolNodes As Collection

    Default Public ReadOnly Property oNode(ByVal lIndex As Integer) As AspTreeViewNode
        Get
            oNode = mcolNodes.Item((lIndex))
        End Get
    End Property

    Default Public ReadOnly Property oNode(ByVal sID As String) As AspTreeViewNode
        Get
            Dim oItem As AspTreeViewNode
            ' This is a linear scan of this level only, with no descent into children. It returns
            ' Nothing when no child matches.
            For Each oItem In mcolNodes
                If oItem.sID = sID Then
                    oNode = oItem
                    Exit Property
                End If
            Next
        End Get
    End Property

    Public ReadOnly Property lCount() As Integer
        Get
            ' mcolNodes stays Nothing until the first accepted Add or enumeration.
            If mcolNodes Is Nothing Then
                lCount = 0
            Else
                lCount = mcolNodes.Count
            End If
        End Get
    End Property

    Public Sub Add(ByVal oNode As AspTreeViewNode, Optional ByVal lPos As Integer = -1)

        If oNode.sID = "" Then
            moTreeview.moClientInfo.LogSysEvent("Illegal TreeView nodeID")
            Exit Sub
        End If
        If moTreeview.bInsertNotUniqueNodes = False Then
            If Not moTreeview.oGetNode(oNode.sID) Is Nothing Then
                moTreeview.moClientInfo.LogSysEvent("TreeView nodeID " & oNode.sID & " exists")
                Exit Sub
            End If
        End If
        If mcolNodes Is Nothing Then mcolNodes = New Collection
        ' The new node takes this collection's owner as parent, which is Nothing for the tree's
        ' root collection.
        oNode.moParent = Me.moParent
        oNode.moTreeView = Me.moTreeview
        ' A negative or too-large lPos appends; otherwise the node goes before the item at that
        ' 1-based position. With a count of 3, lPos 5 appends and lPos 2 inserts before the second
        ' item.
        If (lPos < 0) Or (lPos > mcolNodes.Count) Then
            mcolNodes.Add(oNode)
        Else
            mcolNodes.Add(oNode, , lPos)
        End If

    End Sub

    ''' <summary>
    ''' The created node is returned even when Add refused it, so the return value does not show
    ''' whether it was inserted.
    ''' </summary>
    Public Function Add(ByVal sID As String, ByVal sText As String, ByVal bCanHaveChilds As Boolean, Optional ByVal lPos As Integer = -1) As AspTreeViewNode

        Dim oNode As AspTreeViewNode
        oNode = New AspTreeViewNode(sID, sText, bCanHaveChilds, False)
        Add(oNode, lPos)
        Add = oNode

    End Function


    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' An empty collection is created so that For Each over a never-filled collection yields
        ' nothing instead of failing.
        If mcolNodes Is Nothing Then mcolNodes = New Collection
        GetEnumerator = mcolNodes.GetEnumerator
    End Function

    Public Sub New(ByVal oTreeView As AspTreeView, ByVal oParent As AspTreeViewNode)
        Me.moTreeview = oTreeView
        Me.moParent = oParent
    End Sub

End Class
