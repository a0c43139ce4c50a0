Imports System.Data
Imports System.Web
Imports dorrador.Sys.Data
Imports dorrador.Sys.DataConnection

' The sessions that db/schema.sql holds as a successful login leaves them. LastAccess is refreshed
' first, so that the licence check does not take the session for timed out.
Friend Module TestSession
    Friend Function goSession(sClientID As String) As ClientInfo
        Using cnn = DBConnection.GetConnection("Data Source=pgsql:127.0.0.1;Initial Catalog=enterprise;User ID=enterprise;Password=enterprise")
            cnn.Open()
            Dim cmd = DBConnection.GetCommand("UPDATE tsClients SET LastAccess=GETDATE() WHERE ClientID=@ClientID", cnn)
            ' The parameter holds up to 40 characters; the client ID the tests pass, "wf" plus a
            ' 36-character GUID (38 characters), fits.
            Dim oParam = DBConnection.GetParameter("@ClientID", SqlDbType.NVarChar, 40)
            oParam.Value = sClientID
            cmd.Parameters.Add(oParam)
            ' The number of updated rows is not checked, so an unknown client ID updates nothing
            ' and the lookup below still runs.
            cmd.ExecuteNonQuery()
        End Using
        ' This runs after the Using block, so the connection used for the update is already
        ' disposed when the client info is loaded.
        Return ClientLogin.goGetClientInfo(sClientID, "")
    End Function
End Module

' A request as ASP.NET hands it to a page: its path and query and, when given, the posted body
' (GET without one, POST with it).
Friend Class TestRequest
    Inherits HttpWorkerRequest
    ''' <summary>
    ''' A body of Nothing marks a GET request: no body headers and no POST verb.
    ''' </summary>
    Private ReadOnly msPath As String, msQuery As String, msContentType As String, mabyForm As Byte()
    Public Sub New(sPath As String, sQuery As String, sContentType As String, abyBody As Byte())
        msPath = sPath : msQuery = sQuery : msContentType = sContentType : mabyForm = abyBody
    End Sub
    Public Overrides Function GetKnownRequestHeader(index As Integer) As String
        ' Without a body, no header is reported at all, so ASP.NET sees a request with no content
        ' type or length.
        If mabyForm Is Nothing Then Return Nothing
        If index = HeaderContentType Then Return msContentType
        ' The length comes from the body bytes, e.g. a 12-byte form gives "12".
        If index = HeaderContentLength Then Return CStr(mabyForm.Length)
        Return Nothing
    End Function
    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return mabyForm
    End Function
    ''' <summary>
    ''' The whole body is handed over by GetPreloadedEntityBody, so ASP.NET reads nothing more from
    ''' the connection.
    ''' </summary>
    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function
    Public Overrides Function GetHttpVerbName() As String
        ' The verb depends only on whether a body was given, not on the content type.
        Return If(mabyForm Is Nothing, "GET", "POST")
    End Function
    Public Overrides Function GetUriPath() As String
        Return msPath
    End Function
    Public Overrides Function GetFilePath() As String
        Return msPath
    End Function
    Public Overrides Function GetAppPath() As String
        Return "/"
    End Function
    Public Overrides Function GetAppPathTranslated() As String
        ' The application's physical root is the temp directory; the path is "/" only as a URL.
        Return IO.Path.GetTempPath()
    End Function
    Public Overrides Function GetQueryString() As String
        Return msQuery
    End Function
    Public Overrides Function GetRawUrl() As String
        ' Path "/a.aspx" with query "x=1" gives "/a.aspx?x=1". An empty query gives the bare path,
        ' and in Visual Basic a query of Nothing also compares equal to "".
        Return msPath & If(msQuery = "", "", "?" & msQuery)
    End Function
    Public Overrides Function GetHttpVersion() As String
        Return "HTTP/1.1"
    End Function
    Public Overrides Function GetRemoteAddress() As String
        Return "127.0.0.1"
    End Function
    Public Overrides Function GetRemotePort() As Integer
        Return 0
    End Function
    Public Overrides Function GetLocalAddress() As String
        Return "127.0.0.1"
    End Function
    Public Overrides Function GetLocalPort() As Integer
        Return 80
    End Function
    ''' <summary>
    ''' All the response-writing overrides discard what they get, so the response is not read
    ''' through this class.
    ''' </summary>
    Public Overrides Sub SendStatus(statusCode As Integer, statusDescription As String)
    End Sub
    Public Overrides Sub SendKnownResponseHeader(index As Integer, value As String)
    End Sub
    Public Overrides Sub SendUnknownResponseHeader(name As String, value As String)
    End Sub
    Public Overrides Sub SendResponseFromMemory(data() As Byte, length As Integer)
    End Sub
    Public Overrides Sub SendResponseFromFile(filename As String, offset As Long, length As Long)
    End Sub
    Public Overrides Sub SendResponseFromFile(handle As IntPtr, offset As Long, length As Long)
    End Sub
    Public Overrides Sub FlushResponse(finalFlush As Boolean)
    End Sub
    Public Overrides Sub EndOfRequest()
    End Sub
End Class
