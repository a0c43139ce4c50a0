Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Public Class mfNavBarButton
    Public Property sID As String
    Public Property sText As String
    Public Property sLink As String
    Public Property sIcon As String
    Public Property sDataTheme As String
    Public Property sOnClick As String
    Public Property bHidden As Boolean

    ''' <summary>
    ''' Appends one anchor to osString. Any non-empty sLink becomes the href, while an empty link
    ''' gives href="#", leaving only onclick to act. Links starting with "/" get the web page root
    ''' prefixed. All links except those starting with "javascript:", "http" or "www" (tested
    ''' case-insensitively on the original sLink) get ClientID appended with "?" or "&amp;". For
    ''' example, "/phone/x.aspx?a=1" becomes the root plus "/phone/x.aspx?a=1&amp;ClientID=" and the
    ''' client ID.
    ''' </summary>
    Public Function bRender(oClientInfo As Sys.Data.ClientInfo, osString As Sys.Tools.FastString) As Boolean
        'ClientID mitgeben bei interner Seite
        Dim sLinkTemp As String = sLink
        Dim bInternal As Boolean
        If sLink <> "" Then
            If Left(sLinkTemp, 1) = "/" Then
                sLinkTemp = oClientInfo.sWebPageRoot & sLinkTemp
            End If
            If LCase(sLinkTemp).StartsWith("javascript:") Then
            ElseIf LCase(Left(sLink, 4)) <> "http" AndAlso LCase(Left(sLink, 3)) <> "www" Then
                If InStr(sLinkTemp, "?") > 0 Then
                    sLinkTemp = sLinkTemp & "&"
                Else
                    sLinkTemp = sLinkTemp & "?"
                End If
                sLinkTemp = sLinkTemp & "ClientID=" & oClientInfo.sClientID
            End If
            bInternal = True
        End If

        If bInternal Then
            osString.bAppend("<a href=""" & sLinkTemp & """  data-ajax=""false"" ")
        Else
            osString.bAppend("<a href=""#"" ")
        End If
        If sID <> "" Then osString.bAppend(" id=""" & sID & """ ")
        If sOnClick <> "" Then osString.bAppend(" onclick=""" & sOnClick & """ ")

        If sIcon <> "" Then osString.bAppend(" data-icon=""" & sIcon & """ ")
        If sDataTheme <> "" Then osString.bAppend(" data-theme=""" & sDataTheme & """  ")
        ' Hidden buttons are still written, only styled out of view.
        If bHidden Then osString.bAppend(" style=""display:none;"" ")

        osString.bAppend(">")


        ' The button text is looked up in the dictionary each time the button renders.
        osString.bAppend(Sys.Main.Dictionary.gsTranslate(oClientInfo, sText))
        If bInternal Then
            osString.bAppend("</a>")
        Else
            osString.bAppend("</a>")
        End If
        Return True
    End Function
End Class
