' Shows the details of one resource entry: order number with description, position name, time
' type, start, end and duration. The constructor only stores the client info and the entry and
' registers the Loaded handler, so the fields are filled once the control is loaded. Tagged
' TextBlocks are translated through a Dictionary, using the same
' gather-then-write-back-by-position scheme as the order detail. Any translation error swaps the
' content for an error view.
Imports System.Windows.Controls

Partial Public Class wfPPSResourceDetail
    Inherits UserControl

    Private moInfo As wfInfo
    Private moResourceDetail As wfResourceEntryDetail

    Public Sub New(ByVal oInfo As wfInfo, ByVal oDetail As wfResourceEntryDetail)
        MyBase.New()
        ' This call is required by the designer.
        InitializeComponent()
        Me.moInfo = oInfo
        Me.moResourceDetail = oDetail
        ' Add any initialization after the InitializeComponent() call.
        AddHandler MyBase.Loaded, AddressOf WindowControl_Loaded
    End Sub

    Public Sub WindowControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim oDictionary As New Dictionary
        AddHandler oDictionary.gEvtDictionaryCompleted, AddressOf gShowTranslation
        AddHandler oDictionary.gEvtDictionaryError, AddressOf gShowError
        ' Only TextBlocks that are direct children of LayoutRoot are collected, so TextBlocks
        ' nested inside other panels are not translated.
        Dim sTerms() As String = masGetTranslateArray()
        oDictionary.gTranslate(moInfo, sTerms)

        Me.txtPPSOrderNumber.Text = Me.moResourceDetail.sPPSOrderNumber & " " & moResourceDetail.sDescriptionText
        Me.txtPPSOrderPos.Text = Me.moResourceDetail.sName1
        Me.txtTimeType.Text = Me.moResourceDetail.sTimeDesc
        ' DateTime.ToString without a format uses the current culture, so the shown date layout
        ' follows the client's settings.
        Me.txtStart.Text = moResourceDetail.dtStart.ToString()
        Me.txtEnd.Text = moResourceDetail.dtEnd.ToString()
        Me.txtDuration.Text = moResourceDetail.sDurationTime
    End Sub
    Public Sub gShowError(ByVal sMessage As String)

        Dim oMsg As New wfShowError
        oMsg.sErrMessage = "error:" & moInfo.sClientID & vbNewLine & sMessage
        ' Replacing Content removes every field shown above, so the error text is all that stays
        ' visible.
        Me.Content = oMsg

    End Sub
    Public Sub gShowTranslation(ByVal asTerms() As String)
        mbSetTranslateArray(asTerms)
    End Sub

    Private Function masGetTranslateArray() As String()
        Dim asTerms(0) As String
        Dim i As Integer
        If Enumerable.Count(Enumerable.OfType(Of TextBlock)(Me.LayoutRoot.Children)) > 0 Then
            ' Slots are counted over every TextBlock child. Untagged ones leave trailing Nothing
            ' entries, which are still sent to gTranslate.
            ReDim asTerms(Enumerable.Count(Enumerable.OfType(Of TextBlock)(Me.LayoutRoot.Children)) - 1)
            For Each oLabel As TextBlock In Enumerable.OfType(Of TextBlock)(Me.LayoutRoot.Children)

                If DatatypeFunctions.gsCStr(oLabel.Tag) = "Translate" Then
                    asTerms(i) = oLabel.Text
                    i = i + 1
                End If
            Next
        End If
        Return asTerms
    End Function

    Private Function mbSetTranslateArray(ByVal asTerms() As String) As Boolean
        Dim i As Integer
        Try
            If Enumerable.Count(Enumerable.OfType(Of TextBlock)(Me.LayoutRoot.Children)) > 0 Then
                For Each oLabel As TextBlock In Enumerable.OfType(Of TextBlock)(Me.LayoutRoot.Children)
                    If DatatypeFunctions.gsCStr(oLabel.Tag) = "Translate" Then
                        ' i advances only on tagged labels, so term k lands on the k-th tagged
                        ' label in child order. An extra tagged label beyond the reply's end
                        ' raises the exception handled below.
                        oLabel.Text = asTerms(i)
                        i = i + 1
                    End If
                Next
            End If
        Catch ex As Exception
            ' The index reached and the reply length are appended so that a mismatch between
            ' labels and terms can be seen in the message.
            Me.gShowError(ex.Message & " " & i & " " & Enumerable.Count(asTerms))
        End Try
        Return True
    End Function


End Class
