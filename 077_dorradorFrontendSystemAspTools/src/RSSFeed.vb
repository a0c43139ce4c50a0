' Downloads an RSS document from a URL as ISO-8859-1, parses it and copies the title, description
' and link of each item element into an RSSFeedItems collection. bInit collects item elements
' found directly under the root, then those under the first channel element. When the download is
' empty or parsing fails, bInit returns False and leaves no items. The oItems property then hands
' out a new empty collection instead of Nothing.
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Tools

Public Class RSSFeed

    Private moItems As RSSFeedItems

    Public Function bInit(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sServer As String) As Boolean

        Dim oXDoc As XmlDocument = New XmlDocument()
        Dim oNode As XmlNode
        Dim oNodeItem As XmlNode
        Dim oNodeParent As XmlNode
        Dim oItem As RSSFeedItem

        ' Clears the items from any earlier call, so a failed call leaves no stale items.
        moItems = Nothing

        Dim sRawXMLContents As String = BasicFunctions.gsWebRequest(sServer, 0, "", "ISO-8859-1")
        If sRawXMLContents = "" Then Return False

        If Not oXDoc.loadXML(sRawXMLContents) Then Return False

        moItems = New RSSFeedItems

        oNodeParent = oXDoc.documentElement

        '---First-Level-Items
        For Each oNode In oNodeParent.childNodes
            ' Picks up items that sit beside the channel element rather than inside it.
            If oNode.nodeName = "item" Then
                oItem = New RSSFeedItem
                For Each oNodeItem In oNode.childNodes
                    Select Case oNodeItem.nodeName
                        Case "title"
                            ' A missing title, description or link child leaves that field
                            ' Nothing.
                            oItem.sTitle = oNodeItem.text
                        Case "description"
                            oItem.sDesc = oNodeItem.text
                        Case "link"
                            oItem.sLink = oNodeItem.text
                    End Select
                Next oNodeItem
                moItems.bAddItem(oItem)
            End If
        Next oNode

        '---Second-Level-Items
        For Each oNode In oNodeParent.childNodes
            ' Only the first channel child is used.
            If oNode.nodeName = "channel" Then
                oNodeParent = oNode
                Exit For
            End If
        Next oNode

        For Each oNode In oNodeParent.childNodes
            ' Without a channel child, oNodeParent is still the root. This name check then stops
            ' the root's items from being added a second time.
            If oNode.nodeName = "item" AndAlso oNodeParent.nodeName = "channel" Then
                oItem = New RSSFeedItem
                For Each oNodeItem In oNode.childNodes
                    Select Case oNodeItem.nodeName
                        Case "title"
                            oItem.sTitle = oNodeItem.text
                        Case "description"
                            oItem.sDesc = oNodeItem.text
                        Case "link"
                            oItem.sLink = oNodeItem.text
                    End Select
                Next oNodeItem
                moItems.bAddItem(oItem)
            End If
        Next oNode

        Return True


    End Function


#Region "Properties"

    Public ReadOnly Property oItems() As RSSFeedItems
        Get
            ' Creates the collection lazily, so callers get an empty collection after a failed
            ' bInit.
            If moItems Is Nothing Then moItems = New RSSFeedItems
            Return moItems
        End Get
    End Property

#End Region

End Class

Public Class RSSFeedItem

    Public sTitle As String
    Public sDesc As String
    Public sLink As String

End Class

''' <summary>
''' Wraps a Visual Basic Collection, and each member creates that Collection on first use.
''' </summary>
Public Class RSSFeedItems
    Implements System.Collections.IEnumerable

    Private mcolItems As Collection

    Public ReadOnly Property lCount() As Integer
        Get
            If mcolItems Is Nothing Then mcolItems = New Collection()
            ' Returns 0 before any item is added.
            Return mcolItems.Count()
        End Get
    End Property

    Default Public ReadOnly Property oItem(ByVal lItem As Integer) As RSSFeedItem
        Get
            If mcolItems Is Nothing Then mcolItems = New Collection()
            ' The Visual Basic Collection is 1-based, so oItem(1) is the first item added.
            Return mcolItems.Item(lItem)
        End Get
    End Property

    Public Function bAddItem(ByVal oItem As RSSFeedItem) As Boolean

        If mcolItems Is Nothing Then mcolItems = New Collection()
        mcolItems.Add(oItem, "", -1, -1)

        Return True

    End Function

    '---Enumerable-Member
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        If mcolItems Is Nothing Then mcolItems = New Collection()
        ' Enumerates the items in the order they were added.
        Return mcolItems.GetEnumerator()
    End Function

End Class
