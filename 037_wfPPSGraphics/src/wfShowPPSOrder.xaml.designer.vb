Partial Public Class wfShowPPSOrder
    
    '''<summary>
    '''GrdMainPanel-Steuerelement.
    '''</summary>
    Friend WithEvents GrdMainPanel As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''rowParam-Steuerelement.
    '''</summary>
    Friend WithEvents rowParam As Global.System.Windows.Controls.RowDefinition
    
    '''<summary>
    '''rowList-Steuerelement.
    '''</summary>
    Friend WithEvents rowList As Global.System.Windows.Controls.RowDefinition
    
    '''<summary>
    '''conParam-Steuerelement.
    '''</summary>
    Friend WithEvents conParam As Global.wfPPSGraphics.wfWindowControl
    
    '''<summary>
    '''canMain-Steuerelement.
    '''</summary>
    Friend WithEvents canMain As Global.System.Windows.Controls.Canvas
    
    '''<summary>
    '''myScrollViewer-Steuerelement.
    '''</summary>
    Friend WithEvents myScrollViewer As Global.System.Windows.Controls.ScrollViewer
    
    '''<summary>
    '''canScroll-Steuerelement.
    '''</summary>
    Friend WithEvents canScroll As Global.System.Windows.Controls.Canvas
    
    '''<summary>
    '''canEntryDesc-Steuerelement.
    '''</summary>
    Friend WithEvents canEntryDesc As Global.System.Windows.Controls.Canvas
    
    '''<summary>
    '''canEntries-Steuerelement.
    '''</summary>
    Friend WithEvents canEntries As Global.System.Windows.Controls.Canvas
    
    '''<summary>
    '''myScrollViewerEntries-Steuerelement.
    '''</summary>
    Friend WithEvents myScrollViewerEntries As Global.System.Windows.Controls.ScrollViewer
    
    '''<summary>
    '''canList-Steuerelement.
    '''</summary>
    Friend WithEvents canList As Global.System.Windows.Controls.Canvas
    
    '''<summary>
    '''InfoText-Steuerelement.
    '''</summary>
    Friend WithEvents InfoText As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''CnvWindows-Steuerelement.
    '''</summary>
    Friend WithEvents CnvWindows As Global.System.Windows.Controls.Canvas
    
    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Public Sub InitializeComponent() 
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Global.System.Windows.Application.LoadComponent(Me, New Global.System.Uri("/wfPPSGraphics;component/Controls/wfShowPPSOrder.xaml", Global.System.UriKind.Relative))
        Me.GrdMainPanel = CType(Me.FindName("GrdMainPanel"),Global.System.Windows.Controls.Grid)
        Me.rowParam = CType(Me.FindName("rowParam"),Global.System.Windows.Controls.RowDefinition)
        Me.rowList = CType(Me.FindName("rowList"),Global.System.Windows.Controls.RowDefinition)
        Me.conParam = CType(Me.FindName("conParam"),Global.wfPPSGraphics.wfWindowControl)
        Me.canMain = CType(Me.FindName("canMain"),Global.System.Windows.Controls.Canvas)
        Me.myScrollViewer = CType(Me.FindName("myScrollViewer"),Global.System.Windows.Controls.ScrollViewer)
        Me.canScroll = CType(Me.FindName("canScroll"),Global.System.Windows.Controls.Canvas)
        Me.canEntryDesc = CType(Me.FindName("canEntryDesc"),Global.System.Windows.Controls.Canvas)
        Me.canEntries = CType(Me.FindName("canEntries"),Global.System.Windows.Controls.Canvas)
        Me.myScrollViewerEntries = CType(Me.FindName("myScrollViewerEntries"),Global.System.Windows.Controls.ScrollViewer)
        Me.canList = CType(Me.FindName("canList"),Global.System.Windows.Controls.Canvas)
        Me.InfoText = CType(Me.FindName("InfoText"),Global.System.Windows.Controls.TextBlock)
        Me.CnvWindows = CType(Me.FindName("CnvWindows"),Global.System.Windows.Controls.Canvas)
    End Sub
End Class
