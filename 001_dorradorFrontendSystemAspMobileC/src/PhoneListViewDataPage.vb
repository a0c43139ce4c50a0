Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.DataTypeFunctions

Public Class PhoneListViewDataPage
    Inherits AspSystem.ProcessPage

    ''' <summary>
    ''' Builds the HTML for one page of a list view from query-string values (ListView, Page,
    ''' UserData, PageSize) and returns it as the response text. Before and after events are raised
    ''' around the fill so that handlers can adjust or replace the list data.
    ''' </summary>
    Public Overrides Function sResponseText(oClientInfo As dorrador.Sys.Data.ClientInfo, sClientID As String, ByRef lContentType As FrontendSystem.AspSystem.wfEnumContentTypes) As String
        Dim sContext As String = ""
        Dim sOverrideDataPath As String
        ' The full name of the page type's base class is passed to the event handlers to identify
        ' which page is asking.
        sOverrideDataPath = Me.Page.GetType.BaseType.FullName
        Dim sTableData As String = ""
        Dim osString As New Sys.Tools.FastString
        Dim oResult As mfListView
        oResult = New mfListView
        oResult.InitControl(oClientInfo, Me.Request)
        oResult.ID = Me.Request.QueryString.Item("ListView")
        oResult.lPage = glCInt(Me.Request.QueryString.Item("Page"))
        oResult.sUserData = Me.Request.QueryString.Item("UserData")
        oResult.lPageSize = glCInt(Me.Request.QueryString.Item("PageSize"))
        ' Any page number below 1 is raised to 1. PageSize gets no such clamp and goes to the list
        ' as converted.
        If oResult.lPage < 1 Then
            oResult.lPage = 1
        End If
        If oResult.sUserData = "$LONGXML$" Then
            'Lange Daten keep in session, here we are now not in the session
            'Therefor keep them in the clientstore and delete once read
            oResult.sUserData = Sys.Data.ClientValues.gsGetClientValue(oClientInfo, "mfListViewUserData_" & oResult.ID)

        End If
        ' If a before-event handler leaves sContext as "NOFILL", bFillListView is skipped, and the
        ' list keeps only what the handlers put in it.
        Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "PhoneListViewDataPage", sOverrideDataPath, "", oResult, sContext)
        If sContext <> "NOFILL" Then
            bFillListView(oClientInfo, oResult)
        End If
        Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "PhoneListViewDataPage", sOverrideDataPath, "", oResult)
        ' Rendered in data-page mode, so the item count block and footer can appear, but without
        ' the wrapping div that mfListView.Render adds around the list.
        oResult.RenderInnerHTML(osString, True)
        sTableData = osString.sString
        Return (sTableData)
    End Function


    ''' <summary>
    ''' Hook for derived pages to add items to the list before rendering. The base version adds
    ''' nothing and returns True.
    ''' </summary>
    Public Overridable Function bFillListView(oClientInfo As Sys.Data.ClientInfo, oListView As mfListView) As Boolean
        Return (True)
    End Function

End Class
