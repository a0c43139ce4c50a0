' Writes the closing div that ends a block opened by an earlier mfCollapsible control, then
' disposes itself.
Option Strict On
Option Explicit On

Imports dorrador.Sys.Tools

<System.Web.UI.ToolboxData("<{0}:mfCollapsibleEnd runat=""server""></{0}:mfCollapsibleEnd>")>
Public Class mfCollapsibleEnd
    Inherits AspControls.wfBaseControl

    Protected Overrides Sub Render(ByVal oWriter As System.Web.UI.HtmlTextWriter)
        oWriter.Write("</div>" & vbCrLf())
        DisposeControl()
    End Sub
End Class
