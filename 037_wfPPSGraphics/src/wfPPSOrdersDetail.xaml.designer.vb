Option Strict On
Option Explicit On


Partial Public Class wfPPSOrdersDetail
    Inherits System.Windows.Controls.UserControl

    Friend WithEvents LayoutRoot As System.Windows.Controls.Grid
    Friend WithEvents txtPPSOrderNumber As System.Windows.Controls.TextBlock
    Friend WithEvents txtStart As System.Windows.Controls.TextBlock
    Friend WithEvents txtEnd As System.Windows.Controls.TextBlock
    Friend WithEvents txtDuration As System.Windows.Controls.TextBlock
    Friend WithEvents cmdShowOrderGrafics As System.Windows.Controls.Button
    Friend WithEvents cmdEditOrder As System.Windows.Controls.Button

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
        System.Windows.Application.LoadComponent(Me, New System.Uri("/wfPPSGraphics;component/Controls/wfPPSOrdersDetail.xaml", System.UriKind.Relative))
        Me.LayoutRoot = CType(Me.FindName("LayoutRoot"), System.Windows.Controls.Grid)
        Me.txtPPSOrderNumber = CType(Me.FindName("txtPPSOrderNumber"), System.Windows.Controls.TextBlock)
        Me.txtStart = CType(Me.FindName("txtStart"), System.Windows.Controls.TextBlock)
        Me.txtEnd = CType(Me.FindName("txtEnd"), System.Windows.Controls.TextBlock)
        Me.txtDuration = CType(Me.FindName("txtDuration"), System.Windows.Controls.TextBlock)
        Me.cmdShowOrderGrafics = CType(Me.FindName("cmdShowOrderGrafics"), System.Windows.Controls.Button)
        Me.cmdEditOrder = CType(Me.FindName("cmdEditOrder"), System.Windows.Controls.Button)
    End Sub
End Class
