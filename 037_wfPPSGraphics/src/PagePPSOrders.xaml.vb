' Shows one PPS order view. On load, or when browser script calls gRefreshDiaolog with new
' parameters, it issues two GetData requests built from moInfo's parameters. The "GetDesc" result
' becomes the window title through gShowDesc. The "GetData" XML is rendered by a wfShowPPSOrder
' placed in conMain. Failures end in gShowError, which swaps the content for a wfShowError showing
' the client ID.
Imports System.Windows.Browser

<ScriptableType()>
Partial Public Class PagePPSOrders
    Inherits UserControl

    Private moInfo As wfInfo

    Public Delegate Sub gChangeSize(ByVal sender As Object, ByVal e As System.EventArgs)

    Public Sub New(ByVal oInfo As wfInfo)
        ' Required to initialize variables
        moInfo = oInfo
        InitializeComponent()
        AddHandler Loaded, AddressOf WindowControl_Loaded
    End Sub

    Public Sub WindowControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        LayoutRoot.Visibility = Windows.Visibility.Visible
        mRefreshDiaolog()
    End Sub
    <ScriptableMember()>
    Public Sub gRefreshDiaolog(ByVal sParams As String)
        moInfo.gbSetParams(sParams)
        mRefreshDiaolog()
    End Sub
    Public Sub mRefreshDiaolog()
        Try
            Dim GetOrderResult As GetData
            Dim oGetDesc As New GetData
            AddHandler oGetDesc.gEvtGetDataError, AddressOf gShowError
            AddHandler oGetDesc.gEvtGetDataCompleted, AddressOf gShowDesc
            oGetDesc.gGetData(moInfo, "GetDesc", "&PPSOrderID=" & moInfo.oParams.lProp("txtPPSOrderID", 0))

            GetOrderResult = New GetData
            AddHandler GetOrderResult.gEvtGetDataError, AddressOf gShowError
            AddHandler GetOrderResult.gEvtGetDataCompleted, AddressOf gShowData
            GetOrderResult.gGetData(moInfo, "GetData", "&Start=" & moInfo.oParams.sProp("txtTerminatedDateFrom", "") & "&End=" & moInfo.oParams.sProp("txtTerminatedDateTo", ""))
        Catch e As Exception
            ' Only exceptions thrown while building or starting the requests land here; request
            ' failures arrive through gEvtGetDataError instead.
            gShowError(e.Message)
        End Try
    End Sub


    Public Event gEvtChangeSize As gChangeSize
    Public Sub gShowDesc(ByVal sDesc As String)
        conMain.sWindowTitle = sDesc
    End Sub

    Public Sub gShowData(ByVal sXML As String)
        Try
            Dim oShow As New wfShowPPSOrder(moInfo)
            oShow.gbSetEntries(sXML)
            oShow.gChangeSize(conMain.ScvContent.ActualHeight, conMain.ScvContent.ActualWidth)
            conMain.WindowContent = oShow
            oShow.gShow()
        Catch e As System.Exception
            ' The raw XML follows the exception text so the error view shows the input being
            ' processed.
            gShowError(e.Message + vbCrLf + sXML)
        End Try
    End Sub

    Public Sub gShowError(ByVal sMessage As String)
        Dim oShowError As New wfShowError
        ' For client ID "C7" and message "Timeout" the text reads "error:C7", a line break, then
        ' "Timeout".
        oShowError.sErrMessage = "error:" + moInfo.sClientID + vbCrLf + sMessage
        conMain.WindowContent = oShowError
    End Sub

    Public Sub gShowTranslation(ByVal asTerms() As String)
        Dim oShowError As New wfShowError
        For Each sMessage As String In asTerms
            ' Each term appends a new "Text:" line to whatever message the new wfShowError starts
            ' with, so an empty array adds nothing.
            oShowError.sErrMessage += vbCrLf & "Text:" & sMessage
        Next
        conMain.WindowContent = oShowError
    End Sub
End Class
