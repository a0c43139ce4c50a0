Imports System.Web.UI

<ToolboxData("<{0}:mfRouteHead runat=""server""></{0}:mfRouteHead>")>
Public Class mfRouteHead
    Inherits AspControls.wfBaseControl

#Region "Members"
    ''' <summary>
    ''' Translated text is shown verbatim, while msText is passed through the dictionary at render
    ''' time.
    ''' </summary>
    Private msTranslatedText As String = ""
    Private msText As String = ""
    Private msLink As String = ""
    ''' <summary>
    ''' Empty means the back button leads to the phone home page.
    ''' </summary>
    Private msBackButtonPath As String = ""
    Private msDataTheme As String = "b"

#End Region

#Region "Properties"
    Public Property sTranslatedText As String
        Get
            Return (msTranslatedText)
        End Get
        Set(value As String)
            msTranslatedText = value
        End Set
    End Property

    Public Property sText As String
        Get
            Return (msText)
        End Get
        Set(value As String)
            msText = value
        End Set
    End Property

    Public Property sLink As String
        Get
            Return (msLink)
        End Get
        Set(value As String)
            msLink = value
        End Set
    End Property

    Public Property sBackButtonPath As String
        Get
            Return (msBackButtonPath)
        End Get
        Set(value As String)
            msBackButtonPath = value
        End Set
    End Property

#End Region

#Region "properties"
    'Setting to control if the text is a link if you hit it from the start page
    Private mbCanHeaderTextClick As Boolean = False
    Private moLeftButton As mfHeaderButton
    Private moRightButton As mfHeaderButton

#End Region

#Region "render"
    ''' <summary>
    ''' Writes a route-head div holding a back link with a caret icon, followed by the heading text.
    ''' </summary>
    Protected Overrides Sub Render(oWriter As HtmlTextWriter)

        Dim sHeaderText As String
        Dim sWebPageRoot As String
        sWebPageRoot = oClientInfo.sWebPageRoot


        oWriter.Write("<div id=""route-head"">")


        ' Render rewrites the sBackButtonPath property itself, so afterwards it holds the full
        ' URL, including the root prefix and ClientID.
        If sBackButtonPath = "" Then
            sBackButtonPath = "/phone/Home/Home.aspx"
        End If



        ' Paths starting with "." stay relative; all others get the web page root prefixed. For
        ' example, the default "/phone/Home/Home.aspx" becomes the root followed by that path.
        If sBackButtonPath.Length > 0 And sBackButtonPath.StartsWith(".") Then

        Else
            sBackButtonPath = oClientInfo.sWebPageRoot & sBackButtonPath
        End If

        ' ClientID is joined with "&" when the path already has a query string, and with "?"
        ' otherwise.
        If sBackButtonPath.Contains("?") Then
            sBackButtonPath = sBackButtonPath & "&ClientID=" & oClientInfo.sClientID
        Else
            sBackButtonPath = sBackButtonPath & "?ClientID=" & oClientInfo.sClientID
        End If
        oWriter.Write("<a id=""route-head-button"" href=""" & sBackButtonPath & """ target=""_self"">")
        oWriter.Write(String.Concat("<img src=""", oClientInfo.sWebPageRoot, "/phone/assets/caret-ico.svg"" alt=""caret"">"))
        oWriter.Write("</a>")

        oWriter.Write("<h3 id=""route-head-text"">")
        ' The preset translated text wins. Without a client, the raw msText is shown; otherwise
        ' msText is translated.
        If msTranslatedText <> "" Then
            sHeaderText = msTranslatedText
        ElseIf oClientInfo Is Nothing Then
            sHeaderText = msText
        Else
            sHeaderText = Sys.Main.Dictionary.gsTranslate(oClientInfo, msText)
        End If

        oWriter.Write(sHeaderText)
        oWriter.Write("</h3>")
        oWriter.Write("</div>")
        Me.DisposeControl()
    End Sub

#End Region
End Class
