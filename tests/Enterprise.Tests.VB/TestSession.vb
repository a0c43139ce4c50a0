Imports System.Data
Imports dorrador.Sys.Data
Imports dorrador.Sys.DataConnection

' The sessions that db/schema.sql holds as a successful login leaves them. LastAccess is refreshed
' first, so that the licence check does not take the session for timed out.
Friend Module TestSession
    Friend Function goSession(sClientID As String) As ClientInfo
        Using cnn = DBConnection.GetConnection("Data Source=pgsql:127.0.0.1;Initial Catalog=enterprise;User ID=enterprise;Password=enterprise")
            cnn.Open()
            Dim cmd = DBConnection.GetCommand("UPDATE tsClients SET LastAccess=GETDATE() WHERE ClientID=@ClientID", cnn)
            Dim oParam = DBConnection.GetParameter("@ClientID", SqlDbType.NVarChar, 40)
            oParam.Value = sClientID
            cmd.Parameters.Add(oParam)
            cmd.ExecuteNonQuery()
        End Using
        Return ClientLogin.goGetClientInfo(sClientID, "")
    End Function
End Module
