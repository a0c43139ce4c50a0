Imports System.Web.UI

<ToolboxData("<{0}:mfListView runat=""server""></{0}:mfListView>")>
Public Class mfListView
    Inherits AspControls.wfBaseControl

#Region "Members"
    ''' <summary>
    ''' Created on first access through Items, so callers never see Nothing.
    ''' </summary>
    Private mColItems As Sys.Tools.Collection
    ''' <summary>
    ''' The page number is 1-based. The page size of 20 caps how many items RenderInnerHTML writes.
    ''' </summary>
    Private mlPage As Integer = 1
    Private mlPageSize As Integer = 20
    ''' <summary>
    ''' Theme letters for the list body, the count bubbles and the divider rows, written as jQuery
    ''' Mobile data attributes.
    ''' </summary>
    Private msDataTheme As String = "c"
    Private msItemNumberTheme As String = "b"
    Private msDividerTheme As String = "b"
    Private mbInset As Boolean
    Private msCaption As String
    Private msTranslatedCaption As String
    Private msUserData As String
    Private msDataPage As String
    ''' <summary>
    ''' The total number of matching records, set by whoever fills the list rather than counted from
    ''' Items. It drives the count text and decides whether the footer is added.
    ''' </summary>
    Private mlRecordCountTotal As Integer
#End Region

#Region "properties"
    Public ReadOnly Property Items As Sys.Tools.Collection
        Get
            If mColItems Is Nothing Then
                mColItems = New Sys.Tools.Collection
            End If
            Return mColItems
        End Get
    End Property

    Public Property lPage As Integer
        Get
            Return (mlPage)
        End Get
        Set(value As Integer)
            mlPage = value
        End Set
    End Property

    Public Property lPageSize As Integer
        Get
            Return (mlPageSize)
        End Get
        Set(value As Integer)
            mlPageSize = value
        End Set
    End Property

    Public Property bInset As Boolean
        Get
            Return (mbInset)
        End Get
        Set(value As Boolean)
            mbInset = value
        End Set
    End Property

    Public Property sCaption As String
        Get
            Return (msCaption)
        End Get
        Set(value As String)
            msCaption = value
        End Set
    End Property

    Public Property sTranslatedCaption As String
        Get
            Return (msTranslatedCaption)
        End Get
        Set(value As String)
            msTranslatedCaption = value
        End Set
    End Property

    Public Property sUserData As String
        Get
            Return (msUserData)
        End Get
        Set(value As String)
            msUserData = value
        End Set
    End Property

    Public Property sDataPage As String
        Get
            Return (msDataPage)
        End Get
        Set(value As String)
            msDataPage = value
        End Set
    End Property

    Public Property lRecordCountTotal As Integer
        Get
            Return (mlRecordCountTotal)
        End Get
        Set(value As Integer)
            mlRecordCountTotal = value
        End Set
    End Property

#End Region

#Region "methods"
    Public Function bAddItem(oItem As mfListViewItem) As Boolean
        Items.Add(oItem)
        Return True
    End Function
    ''' <summary>
    ''' The item takes the list's ID as it is at call time, so set ID before adding items this way.
    ''' </summary>
    Public Function oAddItem(sID As String) As mfListViewItem
        Dim oItem As New mfListViewItem
        oItem.sID = sID
        oItem.sListView = Me.ID
        Items.Add(oItem)
        Return oItem
    End Function

#End Region

#Region "ItemCount"


    Private mbShowItemCount As Boolean = False

    ''' <summary>
    ''' set to true if you want to show a textblock on top of the listview that tells how many records match the query
    ''' </summary>
    Public Property bShowItemCount() As Boolean
        Get
            Return mbShowItemCount
        End Get
        Set(value As Boolean)
            mbShowItemCount = value
        End Set
    End Property

#End Region

#Region "render"



    ''' <summary>
    ''' In data-page mode (sDataPage non-empty), the list is wrapped in a div whose id is "divLV_"
    ''' plus the list ID. Its attributes carry the data page, the current page and the user data.
    ''' </summary>
    Protected Overrides Sub Render(oWriter As HtmlTextWriter)
        Dim osString As New Sys.Tools.FastString
        Dim bDataPage As Boolean
        ' VB string comparison treats Nothing as equal to "", so an unset data page also means
        ' plain mode.
        If msDataPage <> "" Then
            bDataPage = True
        End If
        If bDataPage Then
            oWriter.Write("<div id=""divLV_" & System.Web.HttpUtility.HtmlAttributeEncode(Me.ID) & """ ")
            oWriter.Write(" wfListViewDataPage=""" & System.Web.HttpUtility.HtmlAttributeEncode(sDataPage) & """ ")
            oWriter.Write(" wfPage=""" & lPage & """ ")
            oWriter.Write(" wfUserData=""" & System.Web.HttpUtility.HtmlAttributeEncode(sUserData) & """ ")
            oWriter.Write(" >")
        End If

        RenderInnerHTML(osString, bDataPage)
        oWriter.Write(osString.sString)
        If bDataPage Then
            oWriter.Write("</div>")
        End If
        Me.DisposeControl()
    End Sub

    Public Sub RenderInnerHTML(osString As Sys.Tools.FastString, bDataPage As Boolean)
        Dim oItem As mfListViewItem
        Dim lCount As Integer
        Dim sHeaderCaption As String

        ' The count block is written only in data-page mode with bShowItemCount set. It uses
        ' "Ergebnis" for exactly one record and "Ergebnisse" otherwise, including zero.
        If bDataPage And bShowItemCount Then
            osString.bAppend("<div class=""dataPageItemCount"">")
            osString.bAppend(lRecordCountTotal & " ")

            If lRecordCountTotal = 1 Then
                osString.bAppend(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Ergebnis"))
            Else
                osString.bAppend(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Ergebnisse"))

            End If

            osString.bAppend("</div>")
        End If


        osString.bAppend("<ul data-role=""listview"" ")
        osString.bAppend(" id=""" & System.Web.HttpUtility.HtmlAttributeEncode(Me.ID) & """ ")
        osString.bAppend(" data-theme=""" & msDataTheme & """ ")
        osString.bAppend(" data-count-theme=""" & msItemNumberTheme & """ ")


        osString.bAppend(" data-dividertheme=""" & msDividerTheme & """ ")


        If mbInset Then
            osString.bAppend(" data-inset=""true"" ")
        End If
        osString.bAppend(">")
        ' A preset translated caption is used as it stands; otherwise sCaption goes through the
        ' dictionary. The divider row is written only when the result is non-empty.
        sHeaderCaption = sTranslatedCaption
        If sHeaderCaption = "" Then
            sHeaderCaption = Sys.Main.Dictionary.gsTranslate(oClientInfo, sCaption)
        End If
        If sHeaderCaption <> "" Then
            osString.bAppend("<li data-role=""list-divider"" ><span>" & sHeaderCaption & "</span></li>")
        End If
        ' At most mlPageSize items are written, so with a page size of 20 and 35 items only the
        ' first 20 appear. A page size of 0 or less still writes the first item, because the check
        ' comes after the render.
        lCount = 0
        For Each oItem In Items
            oItem.bRender(oClientInfo, osString)
            lCount += 1
            If lCount >= mlPageSize Then Exit For
        Next

        osString.bAppend("</ul>")
        ' The footer is added only in data-page mode when there are more records than fit one
        ' page, for example a total of 45 with a page size of 20.
        If bDataPage And lRecordCountTotal > lPageSize Then
            osString.bAppend(msGetFooterHTML())
        End If
    End Sub

    ''' <summary>
    ''' Counts every item in the collection, ignoring the page size that limits rendering.
    ''' </summary>
    Public Function lLineCount() As Integer
        Dim oItem As mfListViewItem
        Dim lCount As Integer
        For Each oItem In Items
            lCount += 1
        Next
        Return lCount
    End Function

    Private Function msGetFooterHTML() As String
        Dim lFirst, lLast As Integer
        Dim osString As New Sys.Tools.FastString

        ' Example: page 3 with size 20 gives lFirst 41 and lLast 60, cut to 55 when the total is
        ' 55. A page past the total resets lFirst to 1, and a page of 1 or less also writes lPage
        ' back to 1.
        lFirst = 1
        If lPage > 1 Then
            lFirst = ((lPage - 1) * lPageSize) + 1
            If lFirst > lRecordCountTotal Then lFirst = 1
        Else
            lPage = 1
        End If
        lLast = lFirst + lPageSize - 1
        If lLast > lRecordCountTotal Then lLast = lRecordCountTotal

        Dim msRecordCount As String
        msRecordCount = lFirst & " - " & lLast & " " & Sys.Main.Dictionary.gsTranslate(oClientInfo, "von", "", "of") & " " & lRecordCountTotal

        Return osString.sString
    End Function


#End Region

End Class
