' Shows one resource entry's details and translates its own labels. On load it collects the text
' of TextBlocks tagged "Translate", hands it with moInfo to a Dictionary, and fills the value
' fields from moDetail. The completion event writes the returned terms back to those tagged
' TextBlocks in the same order. The error event replaces the whole content with a wfShowError
' view.
Imports System.Windows
Imports System.Windows.Controls

Public Class wfPPSResourcesDetail
    Inherits UserControl

    Private moInfo As wfInfo
    Private moDetail As wfResourcesEntryDetail

    Public Sub New(ByVal oInfo As wfInfo, ByVal oDetail As wfResourcesEntryDetail)
        ' Required to initialize variables
        InitializeComponent()

        moInfo = oInfo
        moDetail = oDetail

        AddHandler Me.Loaded, AddressOf WindowControl_Loaded
    End Sub

    Public Sub WindowControl_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim oCT As New Global.wfPPSGraphics.Dictionary
        AddHandler oCT.gEvtDictionaryCompleted, AddressOf gShowTranslation
        AddHandler oCT.gEvtDictionaryError, AddressOf gShowError
        Dim sTerms() As String = masGetTranslateArray()
        oCT.gTranslate(moInfo, sTerms)

        txtPPSOrderNumber.Text = moDetail.sPPSOrderNumber & " " & moDetail.sDescriptionText
        txtStart.Text = moDetail.dtStart.ToString
        txtEnd.Text = moDetail.dtEnd.ToString
        txtDuration.Text = moDetail.sDurationTime
        txtTimeType.Text = moDetail.sTimeDesc
        txtRessource.Text = moDetail.sResourceDesc
    End Sub

    Public Sub gShowError(ByVal sMessage As String)
        Dim oItem As New wfShowError
        oItem.sErrMessage = "error:" & moInfo.sClientID & vbNewLine & sMessage
        Me.Content = oItem
    End Sub

    Public Sub gShowTranslation(ByVal asTerms() As String)
        mbSetTranslateArray(asTerms)
    End Sub

    Private Function masGetTranslateArray() As String()

        ' With no TextBlocks at all, a one-element array holding Nothing is sent for translation.
        Dim sArray(0) As String
        Dim iPos As Integer

        If LayoutRoot.Children.OfType(Of TextBlock).Count > 0 Then

            ' The array is sized by all TextBlocks, not only tagged ones: with 5 TextBlocks and 3
            ' tagged, entries 3 and 4 stay Nothing.
            ReDim sArray(LayoutRoot.Children.OfType(Of TextBlock).Count - 1)


            For Each oControl As TextBlock In LayoutRoot.Children.OfType(Of TextBlock)
                If DatatypeFunctions.gsCStr(oControl.Tag) = "Translate" Then
                    sArray(iPos) = oControl.Text
                    iPos = iPos + 1
                End If
            Next
        End If
        Return sArray
    End Function

    Private Function mbSetTranslateArray(ByVal asTerms() As String) As Boolean
        Dim iPos As Integer
        Try
            If LayoutRoot.Children.OfType(Of TextBlock).Count > 0 Then

                ' This loop relies on the same enumeration order as masGetTranslateArray, so term
                ' i lands on the i-th tagged TextBlock.
                For Each oControl As TextBlock In LayoutRoot.Children.OfType(Of TextBlock)
                    If DatatypeFunctions.gsCStr(oControl.Tag) = "Translate" Then
                        oControl.Text = asTerms(iPos)
                        iPos = iPos + 1
                    End If
                Next
            End If


        Catch ex As Exception
            ' A terms array shorter than the tagged count fails here, and the message carries the
            ' position reached and the array length.
            gShowError(ex.Message & " " & iPos & " " & asTerms.Count)
        End Try
        Return True
    End Function


End Class
