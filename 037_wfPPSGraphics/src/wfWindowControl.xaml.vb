' Code-behind for a window-like user control with a title, an optional close button and a content
' host. The control fades in when it is loaded. Closing it runs a fade-out, and when that finishes
' the control removes itself from a Grid or Canvas parent. Resizes of the layout root are reported
' through gEvtChangeSize using the content host's size. When dragging is enabled, a press on the
' frame captures the mouse, each move shifts Canvas.Left and Canvas.Top by the pointer's movement,
' and releasing the button ends tracking.
Imports System.Windows.Media.Animation

Partial Public Class wfWindowControl
    Inherits UserControl

#Region " Events "

    ''' <summary>
    ''' Listeners receive the height first, then the width.
    ''' </summary>
    Public Delegate Sub gChangeSize(ByVal dHeight As Double, ByVal dWidth As Double)

    Public Event gEvtChangeSize As gChangeSize

#End Region

#Region " Members "

    'Draging
    Private mbisDragAndDropEnabled As Boolean
    Private mbDetailWindow As Boolean

#End Region

#Region " DownLinnk move canvas"

    ''' <summary>
    ''' Last pointer position in root coordinates; each move measures its offset from this point and
    ''' then overwrites it.
    ''' </summary>
    Dim beginX As Double
    Dim beginY As Double
    ''' <summary>
    ''' Set only by a press while dragging is enabled and cleared on release; moves are ignored
    ''' while it is False.
    ''' </summary>
    Dim trackingMouseMove As Boolean = False

#End Region

#Region " Constructors "


    Sub New()

        InitializeComponent()

        ' Hooked after InitializeComponent, because LayoutRoot is assigned only once the markup
        ' has loaded.
        AddHandler Me.Loaded, AddressOf WindowControl_Loaded
        AddHandler Me.LayoutRoot.SizeChanged, AddressOf WindowControl_Changed


    End Sub

#End Region

#Region " Exposed Events "

    Sub WindowControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)



        If Me.mbDetailWindow Then


        End If

        ' Runs on every Loaded event, so adding the control to the tree again replays the fade-in.
        Me.FadeIn.Begin()
        Me.LayoutRoot.Visibility = Windows.Visibility.Visible

    End Sub

    Sub WindowControl_Changed(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Triggered when LayoutRoot resizes, but it reports ScvContent's actual size, so listeners
        ' get the content area's height and width.
        RaiseEvent gEvtChangeSize(ScvContent.ActualHeight, ScvContent.ActualWidth)

    End Sub

#End Region

#Region " Public Functions "

    Public Property WindowContent() As System.Windows.UIElement
        Get
            ' Content that isn't a UIElement, such as plain text or Nothing, reads back as
            ' Nothing.
            If TypeOf ScvContent.Content Is System.Windows.UIElement Then
                Return CType(ScvContent.Content, System.Windows.UIElement)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As System.Windows.UIElement)
            ScvContent.Content = value
        End Set
    End Property

    Public Sub CloseWindow()

        ' The handler is attached before the animation starts, so the control is removed only
        ' after the fade has finished.
        AddHandler Me.FadeOut.Completed, AddressOf FadeOut_Completed
        FadeOut.Begin()


    End Sub

    Private Sub BtnClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        CloseWindow()
    End Sub

    Private Sub FadeOut_Completed(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Only a Grid or Canvas parent is detached; under any other parent the control stays in
        ' the tree.
        If TypeOf Me.Parent Is Grid Or TypeOf Me.Parent Is Canvas Then
            Dim wfParent As System.Windows.Controls.Panel
            wfParent = Me.Parent
            wfParent.Children.Remove(Me)
        End If

    End Sub

    Public Property bIsDragAndDropEnabled() As Boolean
        Get
            Return mbisDragAndDropEnabled
        End Get
        Set(ByVal value As Boolean)
            mbisDragAndDropEnabled = value
        End Set
    End Property

    Public Property bHasCloseButton() As Boolean
        Get
            ' Only Visible counts as having the button; Hidden and Collapsed both read as False.
            If Me.BtnClose.Visibility = Windows.Visibility.Visible Then
                Return True
            Else
                Return False
            End If
        End Get

        Set(ByVal value As Boolean)
            If value Then
                Me.BtnClose.Visibility = Windows.Visibility.Visible
            Else
                ' Uses Collapsed rather than Hidden, so the button gives up its layout space.
                Me.BtnClose.Visibility = Windows.Visibility.Collapsed
            End If

        End Set
    End Property

    Public Property sWindowTitle() As String
        Get
            Return Me.txtTitle.Text
        End Get
        Set(ByVal value As String)
            Me.txtTitle.Text = value
        End Set
    End Property

    Public Property bDetailWindow() As Boolean
        Get
            Return mbDetailWindow
        End Get
        Set(ByVal value As Boolean)
            mbDetailWindow = value
        End Set
    End Property

#End Region

#Region " Dragging Functions "

    Private Sub RctFrame_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        If Me.bIsDragAndDropEnabled Then

            ' Positions are taken relative to the root (Nothing), so they stay stable while the
            ' control itself moves.
            Me.beginX = e.GetPosition(Nothing).X
            Me.beginY = e.GetPosition(Nothing).Y
            Me.trackingMouseMove = True

            Dim rect As FrameworkElement = CType(sender, FrameworkElement)
            If rect IsNot Nothing Then
                ' Capture keeps move events coming to this element when the pointer leaves it
                ' during a fast drag.
                rect.CaptureMouse()
            End If

            ' The lower opacity and the hand cursor mark the drag; release sets opacity back to 1
            ' and the cursor back to the arrow.
            Me.Opacity = 0.7
            Me.Cursor = Windows.Input.Cursors.Hand

        End If

    End Sub

    Private Sub RctFrame_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        If Me.bIsDragAndDropEnabled Then

            Dim rect As FrameworkElement = CType(sender, FrameworkElement)
            If rect IsNot Nothing Then
                rect.ReleaseMouseCapture()
                Me.trackingMouseMove = False
                Me.Opacity = 1
                Me.Cursor = Windows.Input.Cursors.Arrow

            End If
        End If

    End Sub

    Private Sub RctFrame_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)

        If Me.bIsDragAndDropEnabled Then

            If Me.trackingMouseMove Then

                Dim x As Double = e.GetPosition(Nothing).X
                Dim y As Double = e.GetPosition(Nothing).Y
                Dim rect As FrameworkElement = CType(sender, FrameworkElement)
                ' The Left and Top attached values position the control only when its parent is a
                ' Canvas.
                Dim currentLeft As Double = Convert.ToDouble(Me.GetValue(Canvas.LeftProperty))
                Dim currentTop As Double = Convert.ToDouble(Me.GetValue(Canvas.TopProperty))
                ' Adds the pointer's movement: Left 100 with previous X 50 and new X 58 gives Left
                ' 108.
                Dim newLeft As Double = currentLeft + x - Me.beginX
                Dim newTop As Double = currentTop + y - Me.beginY

                Me.SetValue(Canvas.LeftProperty, newLeft)
                Me.SetValue(Canvas.TopProperty, newTop)
                ' Moving the reference point makes each step incremental, so earlier movement is
                ' not added again.
                Me.beginX = x
                Me.beginY = y

            End If

        End If

    End Sub

#End Region

End Class
