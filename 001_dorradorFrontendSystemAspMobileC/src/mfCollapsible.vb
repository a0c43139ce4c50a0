' Opens a collapsible block on a mobile page. Render writes the opening div with its theme
' attributes and an h3 heading, then leaves the div open so that a later mfCollapsibleEnd control
' writes the matching closing tag. The heading text comes from sTranslatedText when it is set;
' otherwise it comes from sText, translated when client information is available.
Option Strict On
Option Explicit On

Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main

<System.Web.UI.ToolboxData("<{0}:mfCollapsible runat=""server""></{0}:mfCollapsible>")>
Public Class mfCollapsible
    Inherits AspControls.wfBaseControl

    Private msTranslatedText As String = ""
    Private msText As String = ""
    Private msDataTheme As String = "b"
    Private msDataThemeContent As String = "d"
    ''' <summary>
    ''' Defaults to False, which renders the block expanded.
    ''' </summary>
    Private mbCollapsed As Boolean

    Public Property sTranslatedText As String
        Get
            Return msTranslatedText
        End Get
        Set(value As String)
            msTranslatedText = value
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

    Public Property sDataTheme As String
        Get
            Return msDataTheme
        End Get
        Set(value As String)
            msDataTheme = value
        End Set
    End Property

    Public Property sDataThemeContent As String
        Get
            Return msDataThemeContent
        End Get
        Set(value As String)
            msDataThemeContent = value
        End Set
    End Property

    Public Property bCollapsed As Boolean
        Get
            Return mbCollapsed
        End Get
        Set(value As Boolean)
            mbCollapsed = value
        End Set
    End Property

    Protected Overrides Sub Render(oWriter As System.Web.UI.HtmlTextWriter)
        oWriter.Write("<div data-role=""collapsible"" data-theme=""" & msDataTheme & """ data-content-theme=""" & msDataThemeContent & """ ")
        ' Only the expanded case writes data-collapsed; when the flag is True nothing is written
        ' and the client-side default applies.
        If mbCollapsed = False Then
            oWriter.Write(" data-collapsed=""false"" ")
        End If
        oWriter.Write(" >" & vbCrLf())

        oWriter.Write("<h3>")
        Dim sText As String
        ' Pre-translated text wins and is written as given. Raw text goes through gsTranslate only
        ' when oClientInfo exists; otherwise it is written untranslated.
        If msTranslatedText <> "" Then
            sText = msTranslatedText
        ElseIf oClientInfo Is Nothing Then
            sText = msText
        Else
            sText = gsTranslate(oClientInfo, msText)
        End If
        oWriter.Write(sText)
        oWriter.Write("</h3>" & vbCrLf())

        DisposeControl()

    End Sub
End Class
