' Holds the link, text, icon and side of one header button and turns them into an anchor tag.
' Callers fill the fields through the properties or SetValues and can check bValid before
' rendering. They then call sHTML with client information, which completes the link and translates
' the text.
Option Strict On
Option Explicit On

Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main

Public Class mfHeaderButton

    Private msLink As String
    Private msText As String
    Private msIcon As String
    Private mbLeft As Boolean

    Public Property sLink As String
        Get
            Return msLink
        End Get
        Set(value As String)
            msLink = value
        End Set
    End Property

    Public Property sText As String
        Get
            Return msText
        End Get
        Set(value As String)
            msText = value
        End Set
    End Property

    Public Property sIcon As String
        Get
            Return msIcon
        End Get
        Set(value As String)
            msIcon = value
        End Set
    End Property

    Public Property bLeft As Boolean
        Get
            Return mbLeft
        End Get
        Set(value As Boolean)
            mbLeft = value
        End Set
    End Property

    Public Function bValid() As Boolean
        'Button ist gültig, wenn Link an ein Ziel zeigt,
        'und wenn es einen Text oder ein Icon gibt
        If msLink = "" Then
            Return False
        ElseIf msText = "" And msIcon = "" Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Sub SetValues(oClientInfo As ClientInfo, ByVal sLink As String, ByVal sText As String, ByVal sIcon As String)
        msLink = sLink
        msText = sText
        msIcon = sIcon
    End Sub

    ''' <summary>
    ''' Builds the anchor with FastString. Root-relative links get the web page root prefixed,
    ''' javascript: links are left as they are, and all other links get the current ClientID
    ''' appended as a query parameter. data-ajax is always written as false.
    ''' </summary>
    Public Function sHTML(oClientInfo As ClientInfo) As String
        Dim oFS As New FastString
        Dim sCurLink As String = msLink
        If Left(sCurLink, 1) = "/" Then
            sCurLink = oClientInfo.sWebPageRoot & sCurLink
        End If
        If LCase(sCurLink).StartsWith("javascript:") Then
            'Nothing
        Else
            If InStr(-1, sCurLink, "?", True) > 0 Then
                sCurLink &= "&"
            Else
                sCurLink &= "?"
            End If
            sCurLink &= "ClientID=" & oClientInfo.sClientID
        End If
        oFS.bAppend("<a href=""" & sCurLink & """ data-ajax=""false"" ")

        ' An empty icon writes no data-icon attribute, which gives a text-only button.
        If Not msIcon = "" Then
            oFS.bAppend(" data-icon=""" & msIcon & """ ")
        End If

        ' bLeft picks the header side class for the button; False places it on the right.
        If bLeft Then
            oFS.bAppend(" class=""ui-btn-left"" ")
        Else
            oFS.bAppend(" class=""ui-btn-right"" ")
        End If

        oFS.bAppend(" >")
        ' Text is translated on each call; empty text leaves an icon-only anchor with no content.
        If msText <> "" Then
            oFS.bAppend(gsTranslate(oClientInfo, msText))
        End If

        oFS.bAppend("</a>" & vbCrLf())
        Return oFS.sString
    End Function

End Class
