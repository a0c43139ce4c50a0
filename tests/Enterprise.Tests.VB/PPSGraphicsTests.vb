Imports System.IO
Imports System.Net
Imports System.Threading
Imports Xunit
Imports wfPPSGraphics

' 037 wfPPSGraphics: its server client GetData (no WPF needed), against a listener on 127.0.0.1 in
' place of the PPSGraphic*SLGetData.aspx pages, which are in no part.
Public Class PPSGraphicsTests

    ''' <summary>
    ''' Tests the graphics server client classes against an in-process HttpListener that stands in
    ''' for the data pages. moInfo finds a free loopback port by briefly binding a TcpListener to
    ''' port 0, starts the HttpListener on that port, and returns it through its ByRef parameter so
    ''' the caller can dispose it with Using. Each test starts msServe before calling GetData or
    ''' Dictionary, because msServe answers only the first request. The test then waits on a
    ''' ManualResetEventSlim that is set by either the completed event or the error event. The
    ''' server task reports the request it saw, so the exact URL and the posted body can be compared
    ''' once the event has fired.
    ''' </summary>
    Private Shared Function moInfo(ByRef oListener As HttpListener, ByVal sDialogType As String) As wfInfo
        Dim oTcp As New Sockets.TcpListener(IPAddress.Loopback, 0)
        oTcp.Start()
        Dim sRoot As String = "http://127.0.0.1:" & CType(oTcp.LocalEndpoint, IPEndPoint).Port
        oTcp.Stop()
        oListener = New HttpListener()
        oListener.Prefixes.Add(sRoot & "/")
        oListener.Start()
        Return New wfInfo With {.sClientID = "wf00000000-0000-0000-0000-000000000001", .sWebPageRoot = sRoot, .sDialogType = sDialogType}
    End Function

    ''' <summary>
    ''' Serves exactly one request on a pool thread. GetContext blocks until the client connects,
    ''' and the whole request body is read before the answer is written. The task result joins the
    ''' method, the path with query, and the body with single spaces, so a GET with no body ends in
    ''' a trailing space, as the first test expects.
    ''' </summary>
    Private Shared Function msServe(ByVal oListener As HttpListener, ByVal lStatus As Integer, ByVal sAnswer As String) As Tasks.Task(Of String)
        Return Tasks.Task.Run(Function()
                                  Dim oCtx = oListener.GetContext()
                                  Dim sBody As String = New StreamReader(oCtx.Request.InputStream).ReadToEnd()
                                  oCtx.Response.StatusCode = lStatus
                                  Dim ab() As Byte = Text.Encoding.UTF8.GetBytes(sAnswer)
                                  oCtx.Response.OutputStream.Write(ab, 0, ab.Length)
                                  oCtx.Response.Close()
                                  Return oCtx.Request.HttpMethod & " " & oCtx.Request.Url.PathAndQuery & " " & sBody
                              End Function)
    End Function

    <Fact>
    Public Sub GetDataAsksTheDialogsPageAndHandsOnTheAnswer()
        Dim oListener As HttpListener = Nothing
        ' The dialog type picks the page: with PPSGraphicResource the expected request goes to
        ' /ie50/PPS/PPSGraphics/PPSGraphicResource/PPSGraphicResourceSLGetData.aspx.
        Dim oInfo = moInfo(oListener, "PPSGraphicResource")
        Using oListener
            Dim oServer = msServe(oListener, 200, "<Entries/>")
            Dim sResult As String = Nothing
            Dim oDone As New ManualResetEventSlim()
            Dim oData As New GetData
            ' Both handlers set the same event, so the wait ends on success or failure. The error
            ' text is prefixed so that a failure shows up in the Equal below rather than as a
            ' timeout.
            AddHandler oData.gEvtGetDataCompleted, Sub(sXML)
                sResult = sXML
                oDone.Set()
            End Sub
            AddHandler oData.gEvtGetDataError, Sub(sError)
                sResult = "error " & sError
                oDone.Set()
            End Sub
            ' In the expected URL the method becomes the Method value, ClientID follows it, and
            ' the extra string is appended unchanged, including its leading ampersand.
            oData.gGetData(oInfo, "GetData", "&ResourceID=17&Start=01.03.2026")
            Assert.True(oDone.Wait(10000))
            Assert.Equal("<Entries/>", sResult)
            ' Reading Result waits for the server task, which has finished once it has sent its
            ' answer.
            Assert.Equal("GET /ie50/PPS/PPSGraphics/PPSGraphicResource/PPSGraphicResourceSLGetData.aspx?Method=GetData&ClientID=" & oInfo.sClientID & "&ResourceID=17&Start=01.03.2026 ", oServer.Result)
        End Using
    End Sub

    <Fact>
    Public Sub GetDataReportsAServerErrorThroughItsErrorEvent()
        Dim oListener As HttpListener = Nothing
        Dim oInfo = moInfo(oListener, "PPSGraphicPPSOrder")
        Using oListener
            ' The server task is not kept; the client must turn the 500 status into an error event
            ' whose text contains the code.
            msServe(oListener, 500, "failed")
            Dim sError As String = Nothing
            Dim oDone As New ManualResetEventSlim()
            Dim oData As New GetData
            ' If the call completes instead of failing, the wait still ends but sError stays
            ' Nothing, so Contains fails.
            AddHandler oData.gEvtGetDataCompleted, Sub(sXML) oDone.Set()
            AddHandler oData.gEvtGetDataError, Sub(s)
                sError = s
                oDone.Set()
            End Sub
            oData.gGetData(oInfo, "GetDesc", "&PPSOrderID=5")
            Assert.True(oDone.Wait(10000))
            Assert.Contains("500", sError)
        End Using
    End Sub

    <Fact>
    Public Sub DictionaryPostsTheTermsAndReturnsTheTranslations()
        Dim oListener As HttpListener = Nothing
        Dim oInfo = moInfo(oListener, "PPSGraphicPPSOrders")
        ' The current context is kept so it can be put back, since SetSynchronizationContext
        ' changes it for this thread and later tests may run on the same thread.
        Dim oContext = SynchronizationContext.Current
        ' GetData posts the answer back to the caller's context, as to Silverlight's UI thread.
        SynchronizationContext.SetSynchronizationContext(New SynchronizationContext())
        Using oListener
            ' The answer lists the translations as Term elements, in the same order as the terms
            ' that were asked for.
            Dim oServer = msServe(oListener, 200, "<VALUES><Term>Start</Term><Term>End</Term></VALUES>")
            Dim asResult As String() = Nothing
            Dim oDone As New ManualResetEventSlim()
            Dim oDict As New Dictionary
            AddHandler oDict.gEvtDictionaryCompleted, Sub(asTerms)
                asResult = asTerms
                oDone.Set()
            End Sub
            AddHandler oDict.gEvtDictionaryError, Sub(s)
                asResult = {"error " & s}
                oDone.Set()
            End Sub
            ' Translation posts the terms as a VALUES body to the shared PPSGraphicSLGetData.aspx
            ' with Method=Translate, not to a page of the dialog type.
            oDict.gTranslate(oInfo, {"Beginn", "Ende"})
            Assert.True(oDone.Wait(10000))
            Assert.Equal({"Start", "End"}, asResult)
            Assert.Equal("POST /ie50/PPS/PPSGraphics/PPSGraphicSLGetData.aspx?Method=Translate&ClientID=" & oInfo.sClientID & " <VALUES><Term>Beginn</Term><Term>Ende</Term></VALUES>", oServer.Result)
        End Using
        SynchronizationContext.SetSynchronizationContext(oContext)
    End Sub

    <Fact>
    Public Sub DictionaryReportsAnUnreachableServerThroughItsErrorEvent()
        ' A port that nothing listens on any more.
        Dim oTcp As New Sockets.TcpListener(IPAddress.Loopback, 0)
        ' The port is read while it is bound and released at once, so the request fails to connect
        ' instead of waiting for an answer.
        oTcp.Start()
        Dim sRoot As String = "http://127.0.0.1:" & CType(oTcp.LocalEndpoint, IPEndPoint).Port
        oTcp.Stop()
        Dim oInfo As New wfInfo With {.sClientID = "wf00000000-0000-0000-0000-000000000001", .sWebPageRoot = sRoot, .sDialogType = "PPSGraphicPPSOrders"}
        Dim oContext = SynchronizationContext.Current
        ' A plain SynchronizationContext posts callbacks to the thread pool, so the error event
        ' can fire while this thread is blocked in Wait.
        SynchronizationContext.SetSynchronizationContext(New SynchronizationContext())
        Try
            Dim sError As String = Nothing
            Dim oDone As New ManualResetEventSlim()
            Dim oDict As New Dictionary
            AddHandler oDict.gEvtDictionaryCompleted, Sub(asTerms) oDone.Set()
            AddHandler oDict.gEvtDictionaryError, Sub(s)
                sError = s
                oDone.Set()
            End Sub
            oDict.gTranslate(oInfo, {"Beginn"})
            Assert.True(oDone.Wait(10000))
            ' Any error text passes; the wording of a refused connection is not checked.
            Assert.NotNull(sError)
        Finally
            SynchronizationContext.SetSynchronizationContext(oContext)
        End Try
    End Sub
End Class
