' Browser-scriptable control that fills its window control conMain from two independent server
' requests: "GetDesc" sets the window title and "GetData" builds a wfShowPPSOrder as the content.
' Loading starts on the Loaded event and again whenever script calls gRefreshDiaolog, which first
' replaces the parameters in wfInfo. Any request or display failure replaces the content with a
' wfShowError view.
Imports System.Windows
Imports System.Windows.Ink
Imports System.Windows.Browser
Imports System.Windows.Controls

<ScriptableType()> _
Partial Public Class PagePPSOrder
    Inherits UserControl

    Private moInfo As wfInfo

    Public Sub New(ByVal oInfo As wfInfo)
        Me.moInfo = oInfo
        ' Initialization ausführen
        InitializeComponent()

        ' Loading waits for Loaded, so the ScvContent sizes that gShowData reads have been
        ' measured.
        AddHandler Me.Loaded, AddressOf WindowControl_Loaded

    End Sub

    Public Sub WindowControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        LayoutRoot.Visibility = Windows.Visibility.Visible
        Call Me.mRefreshDiaolog()

    End Sub

    <ScriptableMember()> _
    Public Sub gRefreshDiaolog(ByVal sParams As String)
        ' The Boolean result is ignored; the refresh runs with whatever parameters gbSetParams
        ' left in place.
        Call moInfo.gbSetParams(sParams)
        Call mRefreshDiaolog()
    End Sub

    Public Sub mRefreshDiaolog()
        Try
            ' Separate GetData instances run the two requests independently, so title and content
            ' can arrive in either order.
            Dim oData As New GetData
            AddHandler oData.gEvtGetDataError, AddressOf gShowError
            AddHandler oData.gEvtGetDataCompleted, AddressOf gShowDesc
            Call oData.gGetData(moInfo, _
                                "GetDesc", _
                                "&PPSOrderID=" & CStr(moInfo.oParams.lProp("txtPPSOrderID", 0)))

            Dim oDataDetail As New GetData
            AddHandler oDataDetail.gEvtGetDataError, AddressOf gShowError
            AddHandler oDataDetail.gEvtGetDataCompleted, AddressOf gShowData
            Call oDataDetail.gGetData(moInfo, _
                                "GetData", _
                                "&PPSOrderID=" & CStr(moInfo.oParams.lProp("txtPPSOrderID", 0)) & _
                                "&WithCollation=" & CStr(moInfo.oParams.lProp("chkWithCollation", 0)))
        Catch ex As Exception
            gShowError(ex.Message)
        End Try

    End Sub

    Public Event gEvtChangeSize As gChangeSize

    Public Sub gShowDesc(ByVal sDesc As String)
        Me.conMain.sWindowTitle = sDesc
    End Sub

    Public Sub gShowData(ByVal sXML As String)
        Try
            Dim cgesStorage As New wfShowPPSOrder(moInfo)
            Call cgesStorage.gbSetEntries(sXML)
            ' Sized to the scroll viewer's current area before it becomes the window content.
            Call cgesStorage.gChangeSize(Me.conMain.ScvContent.ActualHeight, _
                                         Me.conMain.ScvContent.ActualWidth)

            Me.conMain.WindowContent = cgesStorage
            Call cgesStorage.gShow()
        Catch ex As Exception
            gShowError(ex.Message & Chr(13) & Chr(10) & sXML)
        End Try
    End Sub

    Public Sub gShowError(ByVal sMessage As String)
        Dim oErr As New wfShowError
        ' The first line shows "error:" and the client ID, and the message follows on the next
        ' line.
        oErr.sErrMessage = "error:" & moInfo.sClientID & Chr(13) & Chr(10) & sMessage
        Me.conMain.WindowContent = oErr
    End Sub

    Public Sub gShowTranslation(ByVal asTerms As String())
        Dim oErr As New wfShowError
        For Each sTerm As String In asTerms
            ' Each term gets its own line after a line break, so the text begins with an empty
            ' line.
            oErr.sErrMessage &= Chr(13) & Chr(10) & "Text:" & sTerm
        Next
        Me.conMain.WindowContent = oErr
    End Sub

    Public Delegate Sub gChangeSize(ByVal sender As Object, ByVal e As EventArgs)
End Class
