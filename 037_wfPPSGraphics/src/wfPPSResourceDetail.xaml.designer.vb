Option Strict On
Option Explicit On


Partial Public Class wfPPSResourceDetail
    Inherits System.Windows.Controls.UserControl

    Friend WithEvents LayoutRoot As System.Windows.Controls.Grid
    Friend WithEvents txtPPSOrderNumber As System.Windows.Controls.TextBlock
    Friend WithEvents txtPPSOrderPos As System.Windows.Controls.TextBlock
    Friend WithEvents txtTimeType As System.Windows.Controls.TextBlock
    Friend WithEvents txtStart As System.Windows.Controls.TextBlock
    Friend WithEvents txtEnd As System.Windows.Controls.TextBlock
    Friend WithEvents txtDuration As System.Windows.Controls.TextBlock

    Private _contentLoaded As Boolean

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        System.Windows.Application.LoadComponent(Me, New System.Uri("/wfPPSGraphics;component/Controls/wfPPSResourceDetail.xaml", System.UriKind.Relative))
        Me.LayoutRoot = CType(Me.FindName("LayoutRoot"), System.Windows.Controls.Grid)
        Me.txtPPSOrderNumber = CType(Me.FindName("txtPPSOrderNumber"), System.Windows.Controls.TextBlock)
        Me.txtPPSOrderPos = CType(Me.FindName("txtPPSOrderPos"), System.Windows.Controls.TextBlock)
        Me.txtTimeType = CType(Me.FindName("txtTimeType"), System.Windows.Controls.TextBlock)
        Me.txtStart = CType(Me.FindName("txtStart"), System.Windows.Controls.TextBlock)
        Me.txtEnd = CType(Me.FindName("txtEnd"), System.Windows.Controls.TextBlock)
        Me.txtDuration = CType(Me.FindName("txtDuration"), System.Windows.Controls.TextBlock)
    End Sub
End Class
