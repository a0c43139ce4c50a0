' Shows the fields of one order detail entry in a user control and translates its labels when it
' loads. Labels are TextBlocks in LayoutRoot tagged "Translate". Their texts are collected in
' child order and sent to a Dictionary, and the returned array is written back in that same order,
' so the callback relies on the terms coming back one-to-one. Dictionary errors and write-back
' errors replace the control's content with a wfShowError page. A button passes the resource ID
' and start time to the page script function gShowPPSResourceGrafics.
Imports System.Windows.Controls

Partial Public Class wfPPSOrderDetail
    Inherits UserControl

    Dim moInfo As wfInfo
    Dim moOrderDetail As wfOrderEntryDetail

    Public Sub New(ByVal oInfo As wfInfo, ByVal oDetail As wfOrderEntryDetail)
        InitializeComponent()
        moInfo = oInfo
        moOrderDetail = oDetail

        ' Labels and fields are filled on Loaded rather than here, since this handler needs
        ' LayoutRoot and the text boxes in place.
        AddHandler Me.Loaded, AddressOf WindowControl_Loaded
    End Sub

    Public Sub WindowControl_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim oDict As Dictionary
        Dim sTerms() As String

        oDict = New Dictionary()
        ' Both handlers are attached before gTranslate is called, so a completion or error raised
        ' by that call is not missed.
        AddHandler oDict.gEvtDictionaryCompleted, New Dictionary.gDictionaryComplete(AddressOf Me.gShowTranslation)
        AddHandler oDict.gEvtDictionaryError, New Dictionary.gDictionaryError(AddressOf Me.gShowError)
        sTerms = Me.masGetTranslateArray()
        oDict.gTranslate(moInfo, sTerms)

        ' The order number and description share one text box, separated by a space. Start and end
        ' use the default ToString format.
        txtPPSOrderNumber.Text = moOrderDetail.sPPSOrderNumber & " " & moOrderDetail.sDescriptionText
        txtPPSOrderPos.Text = moOrderDetail.sName1
        txtTimeType.Text = moOrderDetail.sTimeDesc
        txtStart.Text = moOrderDetail.dtStart.ToString
        txtEnd.Text = moOrderDetail.dtEnd.ToString
        txtDuration.Text = moOrderDetail.sDurationTime
        txtResource.Text = moOrderDetail.sResourceDesc
    End Sub

    Public Sub gShowError(ByVal sMessage As String)
        Dim oErrPage1 As New wfShowError

        ' The client ID is put before the message. Setting Content replaces the whole detail view
        ' with the error page.
        oErrPage1.sErrMessage = "error:" & moInfo.sClientID & vbNewLine & sMessage
        Me.Content = oErrPage1
    End Sub

    Public Sub gShowTranslation(ByVal asTerms() As String)
        Me.mbSetTranslateArray(asTerms)
    End Sub
    Private Function masGetTranslateArray() As String()
        Dim nIdx As Integer
        Dim sTerms() As String
        ReDim sTerms(0)

        ' The array is sized by all TextBlocks in LayoutRoot, but only tagged ones are stored,
        ' from index 0 upward in child order. For example, five TextBlocks with three tagged give
        ' a five-element array with entries 0 to 2 filled. With no TextBlocks it stays a
        ' one-element array.
        If LayoutRoot.Children.OfType(Of TextBlock)().Count > 0 Then
            ReDim sTerms(LayoutRoot.Children.OfType(Of TextBlock)().Count - 1)
            For Each t As TextBlock In LayoutRoot.Children.OfType(Of TextBlock)()
                If DatatypeFunctions.gsCStr(t.Tag) = "Translate" Then
                    sTerms(nIdx) = t.Text
                    nIdx += 1
                End If
            Next
        End If
        Return sTerms
    End Function
    Private Function mbSetTranslateArray(ByVal asTerms() As String) As Boolean
        Dim nIdx As Integer
        Try
            ' Terms are assigned by position in the same child order used when collecting, so
            ' asTerms must keep that order.
            If LayoutRoot.Children.OfType(Of TextBlock)().Count > 0 Then
                For Each t As TextBlock In LayoutRoot.Children.OfType(Of TextBlock)()
                    If DatatypeFunctions.gsCStr(t.Tag) = "Translate" Then
                        t.Text = asTerms(nIdx)
                        nIdx += 1
                    End If
                Next
            End If
        Catch ex As Exception
            ' If asTerms is shorter than the number of tagged TextBlocks, the index error lands
            ' here. The error page then shows the index reached and the array length.
            gShowError(ex.Message & " " & nIdx & " " & asTerms.Count)
        End Try
        ' Returns True even when an error was caught above.
        Return True
    End Function

    Private Sub cmdShowResourceGrafics_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ' Sends a single string, the resource ID and start time joined by a semicolon. Any
            ' failure while invoking the script function is ignored.
            System.Windows.Browser.HtmlPage.Window.Invoke("gShowPPSResourceGrafics", moOrderDetail.lResourceID.ToString + ";" + moOrderDetail.dtStart.ToString)
        Catch ex As Exception

        End Try
    End Sub
End Class
