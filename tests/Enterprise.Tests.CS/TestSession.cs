using System.Data;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;

// The session that db/schema.sql holds as a successful login leaves it. LastAccess is refreshed
// first, so that the licence check does not take the session for timed out.
static class TestSession
{
    internal const string ClientID = "wf00000000-0000-0000-0000-000000000001";

    internal static ClientInfo goSession(string sClientID = ClientID)
    {
        using (var cnn = DBConnection.GetConnection("Data Source=pgsql:127.0.0.1;Initial Catalog=enterprise;User ID=enterprise;Password=enterprise"))
        {
            cnn.Open();
            var cmd = DBConnection.GetCommand("UPDATE tsClients SET LastAccess=GETDATE() WHERE ClientID=@ClientID", cnn);
            var oParam = DBConnection.GetParameter("@ClientID", SqlDbType.NVarChar, 40);
            oParam.Value = sClientID;
            cmd.Parameters.Add(oParam);
            cmd.ExecuteNonQuery();
        }
        return ClientLogin.goGetClientInfo(sClientID, "");
    }

    // An SMTP server on 127.0.0.1 for one session; returns the envelope and the data it got.
    internal static string msReceiveOne(TcpListener oListener)
    {
        using (TcpClient oClient = oListener.AcceptTcpClient())
        {
            oClient.ReceiveTimeout = 10000;
            var oIn = new StreamReader(oClient.GetStream(), Encoding.ASCII);
            var oOut = new StreamWriter(oClient.GetStream(), Encoding.ASCII) { AutoFlush = true, NewLine = "\r\n" };
            var sbData = new StringBuilder();
            oOut.WriteLine("220 127.0.0.1");
            for (string sLine; (sLine = oIn.ReadLine()) != null;)
            {
                string sCmd = sLine.ToUpperInvariant();
                if (sCmd == "DATA")
                {
                    oOut.WriteLine("354 go on");
                    for (string sData; (sData = oIn.ReadLine()) != "." && sData != null;) sbData.AppendLine(sData);
                    oOut.WriteLine("250 queued");
                }
                else if (sCmd == "QUIT") { oOut.WriteLine("221 bye"); break; }
                else { sbData.AppendLine(sLine); oOut.WriteLine("250 ok"); }
            }
            return sbData.ToString();
        }
    }

    // The engine's way: component and class from the reporting page's row, then CreateObject.
    internal static dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface goReport(ClientInfo oClientInfo, string sReportingName)
    {
        string sClause = "ReportingName=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sReportingName);
        string sComponent = DataMethods.gsGetDBValue(oClientInfo, "BusinessComponent", "tsReportingPage", sClause);
        string sFullClassName = DataMethods.gsGetDBValue(oClientInfo, "BusinessTaskFullName", "tsReportingPage", sClause);
        return (dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface)dorrador.Sys.Tools.BasicFunctions.CreateObject(sComponent, sFullClassName);
    }

    // Removes the mail folders that sWhere picks on tdMailFolders, with their mails and properties: a
    // sender with no folder of its own takes its user's first outgoing folder, so none stays behind.
    internal static void gRemoveMailFolders(ClientInfo oClientInfo, string sWhere)
    {
        string sIDs = string.Join(",", gasColumn(DataMethods.grsGetDBRecordset(oClientInfo, "MailFolderID", "tdMailFolders", sWhere, "", ""), "MailFolderID").Append("0"));
        DataMethods2.glDBDelete(oClientInfo, "tdMailContents", "MailID IN (SELECT MailID FROM tdMailInfos WHERE FolderID IN (" + sIDs + "))");
        DataMethods2.glDBDelete(oClientInfo, "tdMailInfos", "FolderID IN (" + sIDs + ")");
        DataMethods2.glDBDelete(oClientInfo, "tdMailFolderProperties", "MailFolderID IN (" + sIDs + ")");
        DataMethods2.glDBDelete(oClientInfo, "tdMailFolders", "MailFolderID IN (" + sIDs + ")");
    }

    // The outgoing folder that a mail sent from sEMail made for its sender, which had none (091 MailTools.gbSaveMail).
    internal static void gRemoveSenderFolder(ClientInfo oClientInfo, string sEMail) =>
        gRemoveMailFolders(oClientInfo, "MailFolderID IN (SELECT MailFolderID FROM tdMailFolderProperties WHERE PropertyName='EMail' AND PropertyValue='" + sEMail + "')");

    internal static string[] gasColumn(Recordset rs, string sField)
    {
        var a = new System.Collections.Generic.List<string>();
        for (rs.MoveFirst(); !rs.EOF; rs.MoveNext()) a.Add(rs[sField].sValue);
        return a.ToArray();
    }
}
