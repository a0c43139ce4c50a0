Option Strict On
Option Explicit On


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class wfWindowControl
    Inherits System.Windows.Controls.UserControl

    Friend WithEvents FadeOut As System.Windows.Media.Animation.Storyboard
    Friend WithEvents FadeIn As System.Windows.Media.Animation.Storyboard
    Friend WithEvents LayoutRoot As System.Windows.Controls.Grid
    Friend WithEvents RctFrame As System.Windows.Shapes.Rectangle
    Friend WithEvents RctBackgrond As System.Windows.Shapes.Rectangle
    Friend WithEvents txtTitle As System.Windows.Controls.TextBlock
    Friend WithEvents ScvContent As System.Windows.Controls.ScrollViewer
    Friend WithEvents CcExtraContent As System.Windows.Controls.ContentControl
    Friend WithEvents BtnClose As System.Windows.Controls.Button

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
        System.Windows.Application.LoadComponent(Me, New System.Uri("/wfPPSGraphics;component/Controls/wfWindowControl.xaml", System.UriKind.Relative))
        Me.FadeOut = CType(Me.FindName("FadeOut"), System.Windows.Media.Animation.Storyboard)
        Me.FadeIn = CType(Me.FindName("FadeIn"), System.Windows.Media.Animation.Storyboard)
        Me.LayoutRoot = CType(Me.FindName("LayoutRoot"), System.Windows.Controls.Grid)
        Me.RctFrame = CType(Me.FindName("RctFrame"), System.Windows.Shapes.Rectangle)
        Me.RctBackgrond = CType(Me.FindName("RctBackgrond"), System.Windows.Shapes.Rectangle)
        Me.txtTitle = CType(Me.FindName("txtTitle"), System.Windows.Controls.TextBlock)
        Me.ScvContent = CType(Me.FindName("ScvContent"), System.Windows.Controls.ScrollViewer)
        Me.CcExtraContent = CType(Me.FindName("CcExtraContent"), System.Windows.Controls.ContentControl)
        Me.BtnClose = CType(Me.FindName("BtnClose"), System.Windows.Controls.Button)
    End Sub
End Class
