' Reads the host page's startup parameters into one shared wfInfo, picks one of four pages by its
' dialog type and hands that wfInfo to it. The chosen page becomes the root visual and is
' registered with the browser as the scriptable object "mfPage", so page script can call into it.
' Outside the debugger, unhandled exceptions are marked handled and then raised again as a
' JavaScript error in the hosting page.
Imports System.Windows

Partial Public Class App
    Inherits Application

    Dim moInfo As wfInfo

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' mInit must run first, because the Select below reads moInfo.sDialogType and each page
    ''' receives this same moInfo instance.
    ''' </summary>
    Private Sub Application_Startup(ByVal o As Object, ByVal e As StartupEventArgs) Handles Me.Startup
        ' Get client ID and stuff
        mInit(e)

        Select Case moInfo.sDialogType
            Case "PPSGraphicPPSOrder"
                Me.RootVisual = New PagePPSOrder(moInfo)
            Case "PPSGraphicPPSOrders"
                Me.RootVisual = New PagePPSOrders(moInfo)
            Case "PPSGraphicResource"
                Me.RootVisual = New PageResource(moInfo)
            Case "PPSGraphicResources"
                Me.RootVisual = New PageResources(moInfo)
        End Select
        ' Registration comes after the Select, so page script reaches whichever page was chosen
        ' under the name mfPage.
        System.Windows.Browser.HtmlPage.RegisterScriptableObject("mfPage", Me.RootVisual)
    End Sub

    Private Sub Application_Exit(ByVal o As Object, ByVal e As EventArgs) Handles Me.Exit

    End Sub

    Private Sub Application_UnhandledException(ByVal sender As Object, ByVal e As ApplicationUnhandledExceptionEventArgs) Handles Me.UnhandledException
        If Not System.Diagnostics.Debugger.IsAttached Then

            ' NOTE: This will allow the application to continue running after an exception has been thrown
            ' but not handled. 
            ' For production applications this error handling should be replaced with something that will 
            ' report the error to the website and stop the application.
            e.Handled = True
            ' Reporting is queued on the dispatcher, so it runs after this handler has returned
            ' rather than during exception processing.
            Deployment.Current.Dispatcher.BeginInvoke(New Action(Of ApplicationUnhandledExceptionEventArgs)(AddressOf ReportErrorToDOM), e)
        End If
    End Sub

    Private Sub ReportErrorToDOM(ByVal e As ApplicationUnhandledExceptionEventArgs)
        ' Any failure while building or evaluating the script is swallowed, so reporting cannot
        ' raise a second unhandled exception.
        Try
            Dim errormsg As String = e.ExceptionObject.Message + e.ExceptionObject.StackTrace
            ' Double quotes become single quotes and newlines become \n, so the text fits inside
            ' the double-quoted JavaScript string literal built below.
            errormsg = errormsg.Replace(""""c, "'"c).Replace(ControlChars.NewLine, "\n")

            System.Windows.Browser.HtmlPage.Window.Eval("throw new Error(""Unhandled Error in Silverlight 2 Application " + errormsg + """);")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Copies the three recognised InitParams keys into a new wfInfo. Every key, recognised or not,
    ''' is also appended to sInfo as a key:value line.
    ''' </summary>
    Public Sub mInit(ByVal e As System.Windows.StartupEventArgs)
        Dim sItem As String
        Dim sInfo As String

        moInfo = New wfInfo()
        sInfo = ""
        For Each sItem In e.InitParams.Keys
            Select Case sItem
                Case "ClientID"
                    moInfo.sClientID = e.InitParams(sItem)
                Case "WebpageRoot"
                    moInfo.sWebPageRoot = e.InitParams(sItem)
                Case "mfType"
                    moInfo.sDialogType = e.InitParams(sItem)
            End Select
            sInfo = sInfo & sItem & ":" & e.InitParams(sItem) & vbNewLine
        Next
        ' When no ClientID was passed, all three fields get fixed default values, so the startup
        ' Select still finds a page type it knows.
        If moInfo.sClientID = "" Then
            moInfo.sClientID = "CLIENT_ID_PLACEHOLDER"
            moInfo.sWebPageRoot = "http://devserver.example/webapp30"
            moInfo.sDialogType = "PPSGraphicPPSOrder"
        End If
    End Sub

End Class
