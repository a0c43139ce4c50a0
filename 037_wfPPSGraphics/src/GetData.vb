' Fetches data from server pages over HTTP and reports the outcome only through events. gGetData
' builds a GET URL from wfInfo and downloads it as a string with the shared WebClient, raising
' gEvtGetDataCompleted or gEvtGetDataError. gTranslate posts terms as XML to a fixed translate
' page through a chain of callbacks: RequestStreamCallback writes the body, ResponseCallback ends
' the request, and ExtractResponse is posted to the captured SynchronizationContext, where it
' raises the translate events. The callbacks pass msTerms, syncContext and statusString to each
' other through instance fields, so a second gTranslate on the same instance before the first
' finishes overwrites them.
Imports System.Windows.Browser
Imports System.Net 
Imports System.Threading
Imports System.IO
Imports System.Security

Public Class GetData

    ''' <summary>
    ''' One WebClient per instance, reused by every gGetData call made on it.
    ''' </summary>
    Private oWebClient As New System.Net.WebClient
    Public Event gEvtGetDataCompleted As gGetDataComplete
    Public Event gEvtGetDataError As gGetDataError
    Public Event gEvtTranslateCompleted As gGetTranslateDataComplete
    Public Event gEvtTranslateError As gGetTranslateDataError
    ''' <summary>
    ''' Captured in gTranslate and used by both callbacks to get back to the calling thread.
    ''' </summary>
    Private syncContext As SynchronizationContext
    ''' <summary>
    ''' Error text set by the callbacks and raised by ExtractResponse when no usable response
    ''' exists.
    ''' </summary>
    Private statusString As String
    Private msTerms As String

    Public Sub gGetData(ByVal oInfo As wfInfo, ByVal sMethod As String, ByVal sAddUrl As String)
        Try

            ' sAddUrl is appended as is, so it must start with "&"; e.g. root "R", process
            ' "/p.aspx", method "GetDesc", client "7" and "&PPSOrderID=5" give
            ' "R/p.aspx?Method=GetDesc&ClientID=7&PPSOrderID=5", with no URL encoding of the
            ' values.
            Dim sRequest As String = oInfo.sWebPageRoot & oInfo.sURLProcess & "?Method=" & sMethod & "&ClientID=" & oInfo.sClientID & sAddUrl

            ' Absolute kind makes a relative or malformed string throw here, which the Catch turns
            ' into gEvtGetDataError.
            Dim oUri As New System.Uri(sRequest, System.UriKind.Absolute)

            AddHandler oWebClient.DownloadStringCompleted, AddressOf AlertStringDownloaded

            oWebClient.DownloadStringAsync(oUri)

        Catch ex As Exception
            RaiseEvent gEvtGetDataError(ex.Message)
        End Try
    End Sub

    Public Sub AlertStringDownloaded(ByVal sender As Object, ByVal e As System.Net.DownloadStringCompletedEventArgs)
        ' Result is read only when the download was neither cancelled nor failed, because reading
        ' it in those cases throws.
        If Not e.Cancelled AndAlso e.Error Is Nothing Then
            RaiseEvent gEvtGetDataCompleted(e.Result)
        Else
            RaiseEvent gEvtGetDataError(e.Error.ToString)
        End If
    End Sub

    Public Sub gTranslate(ByVal oInfo As wfInfo, ByRef sTerm As String)
        ' Wraps the single term in a one-element array so both overloads send the same XML shape.
        gTranslate(oInfo, New String() {sTerm})
    End Sub

    Public Sub gTranslate(ByVal oInfo As wfInfo, ByRef asTerm As String())


        Dim sRequest As String = oInfo.sWebPageRoot & "/ie50/PPS/PPSGraphics/PPSGraphicSLGetData.aspx?" & _
            "Method=Translate&ClientID=" & oInfo.sClientID

        Dim oUri As New System.Uri(sRequest, System.UriKind.Absolute)

        ' The body is built before the request starts, because RequestStreamCallback reads it from
        ' this field later on another thread.
        msTerms = XMLFunctions.gsStringArray2XML(asTerm)

        ' Taken on the calling thread so that ExtractResponse, which raises the events, runs back
        ' on that thread.
        syncContext = SynchronizationContext.Current

        ' Create the Web request  
        Dim request = TryCast(WebRequest.Create(oUri), HttpWebRequest)
        request.Method = "POST"

        ' Returns at once; the work continues in RequestStreamCallback.
        Dim ar = request.BeginGetRequestStream(New AsyncCallback(AddressOf RequestStreamCallback), request)
    End Sub

    Private Sub RequestStreamCallback(ByVal ar As IAsyncResult)

        Dim request = TryCast(ar.AsyncState, HttpWebRequest)

        Try
            ' Get the stream that is used to write the body
            ' of the request  
            Dim postStream = request.EndGetRequestStream(ar)
            Dim writer = New StreamWriter(postStream)
            ' Write the XML to the stream  
            writer.Write(msTerms)
            ' Closing flushes and ends the request body, which must be complete before the
            ' response is requested.
            writer.Close()

            ' Start the asynchronous request for a response  
            request.BeginGetResponse(New AsyncCallback(AddressOf ResponseCallback), request)
        Catch ex As Exception
            statusString = ex.Message
            ' No response exists here, so Nothing is posted and ExtractResponse takes its error
            ' branch with statusString.
            syncContext.Post(New SendOrPostCallback(AddressOf ExtractResponse), Nothing)
        End Try
    End Sub

    Private Sub ResponseCallback(ByVal ar As IAsyncResult)
        ' Get the webrequest from the async state  
        Dim request = TryCast(ar.AsyncState, HttpWebRequest)

        ' Get the WebResponse from the WebRequest  
        Dim response As WebResponse = Nothing

        Try
            ' On either caught exception, response stays Nothing and only statusString carries the
            ' cause.
            response = request.EndGetResponse(ar)
        Catch ex As WebException
            ' Reports the WebExceptionStatus name, such as "ConnectFailure", rather than a
            ' message.
            statusString = ex.Status.ToString()
        Catch ex2 As SecurityException
            statusString = ex2.Message
            If statusString = "" Then
                statusString = ex2.InnerException.Message
            End If
        End Try

        ' Marshall the response back to the UI thread  
        syncContext.Post(New SendOrPostCallback(AddressOf ExtractResponse), response)
    End Sub

    ' This is the delegate passed to Post to execute on the UI thread  
    ' The parameter will be the WebResponse from the original call  
    Private Sub ExtractResponse(ByVal state As Object)
        Dim asTerms As String()

        ' Nothing, or anything that is not an HttpWebResponse, sends control to the error branch.
        Dim response = TryCast(state, HttpWebResponse)
        Dim XML As String = ""
        If Not response Is Nothing AndAlso response.StatusCode = HttpStatusCode.OK Then
            Try
                ' Read out the response body from the HttpWebResponse  
                Dim streamResult As New StreamReader(response.GetResponseStream())
                XML = streamResult.ReadToEnd()

                asTerms = XMLFunctions.gasXML2StringArray(XML)

                RaiseEvent gEvtTranslateCompleted(asTerms)

            Catch ex As Exception
                ' The raw XML is appended so a parse failure can be traced to the server reply.
                RaiseEvent gEvtTranslateError(ex.Message & Chr(13) & Chr(10) & XML)
            Finally
                ' Runs whether parsing succeeded or not, so the response is always closed once it
                ' reaches this branch.
                response.Close()
            End Try
        Else
            RaiseEvent gEvtTranslateError(statusString)
        End If
    End Sub

    Public Delegate Sub gGetDataComplete(ByVal sXML As String)
    Public Delegate Sub gGetDataError(ByVal sError As String)
    Public Delegate Sub gGetTranslateDataComplete(ByVal asTranslatedTerms As String())
    Public Delegate Sub gGetTranslateDataError(ByVal sError As String)

End Class
