Imports System.Web.UI

<ToolboxData("<{0}:mfPageHeader runat=""server""></{0}:mfPageHeader>")>
Public Class mfPageHeader
    Inherits AspControls.wfPageHeader

    ''' <summary>
    ''' bNoScripts suppresses the jQuery files and mfPhone.js, and bNoStyles suppresses styles.css
    ''' and side-panel.css. Neither flag affects the manifest, icon and meta tags written at the
    ''' end.
    ''' </summary>
    Private mbNoScripts As Boolean = False
    Private mbNoStyles As Boolean = False

    Public Property bNoScripts As Boolean
        Get
            Return (mbNoScripts)
        End Get
        Set(value As Boolean)
            mbNoScripts = value
        End Set
    End Property

    Public Property bNoStyles As Boolean
        Get
            Return (mbNoStyles)
        End Get
        Set(value As Boolean)
            mbNoStyles = value
        End Set
    End Property

    ''' <summary>
    ''' The base header is rendered first, and the phone-specific tags are appended after it.
    ''' </summary>
    Protected Overrides Sub Render(oWriter As HtmlTextWriter)
        Dim sWebPageRoot As String = oClientInfo.sWebPageRoot
        ' The setting is read on every render, so a change takes effect on the next page.
        Dim sPhoneJQueryVersion As String = Sys.Main.Settings.gsGetSetting(oClientInfo, "PhoneJQueryVersion")
        MyBase.Render(oWriter)

        If mbNoScripts = False Then
            ' A value of "10" selects jQuery 1.6.4 with jQuery Mobile 1.0. Any other value,
            ' including an empty setting, selects jQuery 3.6.0, migrate 3.4.0 and jQuery Mobile
            ' 1.4.5. jQuery must come before migrate and mobile, since both build on it.
            If sPhoneJQueryVersion = "10" Then
                oWriter.Write("<script src=""" & sWebPageRoot & "/phone/jquery/jquery-1.6.4.min.js""></script>" & Sys.Tools.StringFunctions.vbCrLf)
                oWriter.Write("<script src=""" & sWebPageRoot & "/phone/jquery/jquery.mobile-1.0.min.js""></script>" & Sys.Tools.StringFunctions.vbCrLf)
            Else
                oWriter.Write("<script src=""" & sWebPageRoot & "/phone/jquery/jquery-3.6.0.min.js""></script>" & Sys.Tools.StringFunctions.vbCrLf)
                oWriter.Write("<script src=""" & sWebPageRoot & "/phone/jquery/jquery-migrate-3.4.0.min.js""></script>" & Sys.Tools.StringFunctions.vbCrLf)
                oWriter.Write("<script src=""" & sWebPageRoot & "/phone/jquery/jquery.mobile-1.4.5.min.js""></script>" & Sys.Tools.StringFunctions.vbCrLf)
            End If

            ' The defer attribute makes mfPhone.js run after the document is parsed, and so after
            ' the synchronous jQuery scripts above.
            oWriter.Write("<script defer src=""" & sWebPageRoot & "/phone/js/mfPhone.js""></script>" & Sys.Tools.StringFunctions.vbCrLf)
        End If

        If mbNoStyles = False Then
            oWriter.Write("<link href=""" & sWebPageRoot & "/phone/css/styles.css"" rel=""stylesheet"" type=""text/css"" />" & Sys.Tools.StringFunctions.vbCrLf)
            ' With scripts enabled, side-panel.css is preloaded and turned into a stylesheet by an
            ' inline onload handler, which clears itself so it fires only once. When scripts are
            ' suppressed, the file is linked as a plain stylesheet instead.
            If mbNoScripts = False Then
                oWriter.Write("<link rel=""preload"" href=""" & sWebPageRoot & "/phone/css/side-panel.css"" as=""style"" onload=""this.onload=null;this.rel='stylesheet'"" />" & Sys.Tools.StringFunctions.vbCrLf)
            Else
                oWriter.Write("<link href=""" & sWebPageRoot & "/phone/css/side-panel.css"" rel=""stylesheet"" type=""text/css"" />" & Sys.Tools.StringFunctions.vbCrLf)
            End If
        End If

        ' The manifest, icons and meta tags below are written whatever bNoScripts and bNoStyles
        ' are set to.
        oWriter.Write("<link rel=""manifest"" href=""" & sWebPageRoot & "/phone/manifest.json"">" & Sys.Tools.StringFunctions.vbCrLf)
        oWriter.Write("<link rel=""apple-touch-icon"" sizes=""57x57"" href=""" & sWebPageRoot & "/phone/icon/apple-icon-57x57.png"">")
        oWriter.Write("<link rel=""apple-touch-icon"" sizes=""60x60"" href=""" & sWebPageRoot & "/phone/icon/apple-icon-60x60.png"">")
        oWriter.Write("<link rel=""apple-touch-icon"" sizes=""72x72"" href=""" & sWebPageRoot & "/phone/icon/apple-icon-72x72.png"">")
        oWriter.Write("<link rel=""apple-touch-icon"" sizes=""76x76"" href=""" & sWebPageRoot & "/phone/icon/apple-icon-76x76.png"">")
        oWriter.Write("<link rel=""apple-touch-icon"" sizes=""114x114"" href=""" & sWebPageRoot & "/phone/icon/apple-icon-114x114.png"">")
        oWriter.Write("<link rel=""apple-touch-icon"" sizes=""120x120"" href=""" & sWebPageRoot & "/phone/icon/apple-icon-120x120.png"">")
        oWriter.Write("<link rel=""apple-touch-icon"" sizes=""144x144"" href=""" & sWebPageRoot & "/phone/icon/apple-icon-144x144.png"">")
        oWriter.Write("<link rel=""apple-touch-icon"" sizes=""152x152"" href=""" & sWebPageRoot & "/phone/icon/apple-icon-152x152.png"">")
        oWriter.Write("<link rel=""apple-touch-icon"" sizes=""180x180"" href=""" & sWebPageRoot & "/phone/icon/apple-icon-180x180.png"">")
        oWriter.Write("<link rel=""icon"" type=""image/png"" sizes=""192x192"" href=""" & sWebPageRoot & "/phone/icon/android-icon-192x192.png"">")
        oWriter.Write("<link rel=""icon"" type=""image/png"" sizes=""32x32"" href=""" & sWebPageRoot & "/phone/icon/favicon-32x32.png"">")
        oWriter.Write("<link rel=""icon"" type=""image/png"" sizes=""96x96"" href=""" & sWebPageRoot & "/phone/icon/favicon-96x96.png"">")
        oWriter.Write("<link rel=""icon"" type=""image/png"" sizes=""16x16"" href=""" & sWebPageRoot & "/phone/icon/favicon-16x16.png"">")
        oWriter.Write("<meta name=""msapplication-TileColor"" content=""#0000Ffff"">")
        oWriter.Write("<meta name=""msapplication-TileImage"" content=""" & sWebPageRoot & "/phone/icon/ms-icon-144x144.png"">")
        oWriter.Write("<meta name=""theme-color"" content=""#009EE0"">")
        oWriter.Write("<meta name=""apple-mobile-web-app-capable"" content=""yes"">" & Sys.Tools.StringFunctions.vbCrLf)
        oWriter.Write("<meta name=""format-detection"" content=""telephone=yes"">" & Sys.Tools.StringFunctions.vbCrLf)
        ' The viewport fixes the scale at 1 with equal minimum and maximum, so the page cannot be
        ' zoomed.
        oWriter.Write("<meta name=""viewport"" content=""width=device-width, initial-scale=1, minimum-scale=1, maximum-scale=1"">" & Sys.Tools.StringFunctions.vbCrLf)

    End Sub
End Class
