' Opens a draggable, closable detail window on the wfShowPPSOrder page that hosts a control.
' ShowPopup configures the window, and attachPopup finds the page through GetPage, closes the
' windows already on its canvas canMain, then adds the new one centred.
Imports System.Windows
Imports System.Windows.Controls

Public Class Helper

    Public Shared Sub ShowPopup(ByVal title As String, ByVal popupContent As FrameworkElement, ByVal caller As UserControl)
        Dim popup As New wfWindowControl

        popup.sWindowTitle = title
        popup.WindowContent = popupContent
        popup.bIsDragAndDropEnabled = True
        popup.bHasCloseButton = True
        popup.bDetailWindow = True

        attachPopup(caller, popup, popupContent)
    End Sub

    Public Shared Sub attachPopup(ByVal caller As UserControl, ByVal popup As wfWindowControl, ByVal popupContent As FrameworkElement)

        Dim page As wfShowPPSOrder
        page = GetPage(caller)

        ' The direct cast throws for children that are not wfWindowControl; the empty Catch skips
        ' them, so only window children are closed.
        If page.canMain.Children.Count > 0 Then
            For Each child As FrameworkElement In page.canMain.Children
                Try
                    DirectCast(child, wfWindowControl).CloseWindow()
                Catch ex As Exception
                End Try
            Next
        End If


        page.canMain.Children.Add(popup)
        ' position the dialog on the screen according to our generic window size
        Canvas.SetLeft(popup, page.ActualWidth / 2 - popupContent.Width / 2)
        Canvas.SetTop(popup, page.ActualHeight / 2 - popupContent.Height / 2)

    End Sub

    Public Shared Function GetPage(ByVal caller As UserControl) As wfShowPPSOrder

        ' get the current wfShowPPSOrder page in which the control is plugged in currently
        ' by traversing the visual tree above this control
        Dim oParent As FrameworkElement = caller
        ' Climbs parents while the element is a wfWindowControl; the first other element is cast
        ' to wfShowPPSOrder, and that cast throws if it is another type.
        While (TypeOf (oParent) Is wfWindowControl)
            oParent = CType(oParent.Parent, FrameworkElement)
        End While

        Return CType(oParent, wfShowPPSOrder)
    End Function

    Public Shared Sub gbChangeSize(ByVal oCaller As FrameworkElement)
    End Sub

End Class
