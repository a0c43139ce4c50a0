Imports System.Web.UI

<ToolboxData("<{0}:mfNavBar runat=""server""></{0}:mfNavBar>")>
Public Class mfNavBar
    Inherits AspControls.wfBaseControl
    ''' <summary>
    ''' The default theme, handed to buttons that have none of their own.
    ''' </summary>
    Private msDataTheme As String = "b"
    Private mcolButtons As Sys.Tools.Collection
    Public Property sDataTheme As String
        Get
            Return (msDataTheme)
        End Get
        Set(value As String)
            msDataTheme = value
        End Set
    End Property

    Public ReadOnly Property Buttons As Sys.Tools.Collection
        Get
            If mcolButtons Is Nothing Then
                mcolButtons = New Sys.Tools.Collection
            End If
            Return (mcolButtons)
        End Get
    End Property

    ''' <summary>
    ''' The theme is copied when a button is added, so changing sDataTheme later does not reach
    ''' buttons already in the collection.
    ''' </summary>
    Public Function bAddButton(oButton As mfNavBarButton) As Boolean
        If oButton.sDataTheme = "" Then
            oButton.sDataTheme = sDataTheme
        End If
        Buttons.Add(oButton)
        Return True
    End Function
    ''' <summary>
    ''' Goes through bAddButton, so the bar's theme default applies here too.
    ''' </summary>
    Public Function oAddButton(sID As String, sLink As String, sText As String, sIcon As String) As mfNavBarButton
        Dim oButton As New mfNavBarButton
        oButton.sID = sID
        oButton.sText = sText
        oButton.sLink = sLink
        oButton.sIcon = sIcon
        Me.bAddButton(oButton)
        Return oButton
    End Function



    ''' <summary>
    ''' Writes a jQuery Mobile navbar div with one li per button in insertion order. The buttons are
    ''' first rendered into a buffer, which is then written in one piece between the ul tags.
    ''' </summary>
    Protected Overrides Sub Render(oWriter As HtmlTextWriter)
        Dim oButton As mfNavBarButton
        Dim osString As New Sys.Tools.FastString
        oWriter.Write("<div data-role=""navbar"" >" & Sys.Tools.StringFunctions.vbCrLf)
        oWriter.Write("<ul>" & Sys.Tools.StringFunctions.vbCrLf)
        For Each oButton In Buttons
            osString.bAppend("<li>")
            oButton.bRender(oClientInfo, osString)
            osString.bAppend("</li>" & Sys.Tools.StringFunctions.vbCrLf)
        Next
        oWriter.Write(osString.sString)
        oWriter.Write("</ul>" & Sys.Tools.StringFunctions.vbCrLf)
        oWriter.Write("</div>" & Sys.Tools.StringFunctions.vbCrLf)
        Me.DisposeControl()
    End Sub

End Class
