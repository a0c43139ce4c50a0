' Displays an error message held directly in txtErrMessage through sErrMessage, and makes
' LayoutRoot visible once the control has loaded.
Imports System.Windows
Imports System.Windows.Controls

Public Class wfShowError 
    Inherits UserControl

    Public Sub New() 
        ' Required to initialize variables
        InitializeComponent()
        
        AddHandler Me.Loaded, AddressOf WindowControl_Loaded
    End Sub

    Public Sub WindowControl_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) 
        LayoutRoot.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' No separate field is kept: reading returns whatever txtErrMessage currently shows.
    ''' </summary>
    Public Property sErrMessage() As String
        Get
            Return txtErrMessage.Text
        End Get
        Set(ByVal Value As String)
            txtErrMessage.Text = Value
        End Set
    End Property
End Class
