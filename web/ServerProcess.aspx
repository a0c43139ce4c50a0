<%@ Page Language="C#" AutoEventWireup="false" ValidateRequest="false" Inherits="dorrador.FrontendSystem.AspSystem.ProcessPage, dorrador.FrontendSystem.AspSystem" %>
<script runat="server">
// A server process by its tsServerProcesses name (query Process) with its parameters (Params):
// started, its items processed batch by batch, closed (cancelled after a failed batch, and after a
// start or batch that throws, its exception logged to the event log, before the error goes on)
// through 158 ServerProcess; answers OK;<item count> or ERROR;<error texts>.
public override string sResponseText(dorrador.Sys.Data.ClientInfo oClientInfo, string sClientID, ref dorrador.FrontendSystem.AspSystem.wfEnumContentTypes lContentType)
{
    string sProcess = Request["Process"] ?? "";
    int lCount = 0, lItem = 0;
    bool bEnd = false;
    lContentType = dorrador.FrontendSystem.AspSystem.wfEnumContentTypes.wfContentTypeText;
    bool bOK = false, bStarted = false;
    try
    {
        bOK = bStarted = dorrador.Sys.Main.ServerProcess.gbStartServerProcess(oClientInfo, sProcess, Request["Params"] ?? "", ref lCount);
        while (bOK && !bEnd) bOK = dorrador.Sys.Main.ServerProcess.gbProcessItems(oClientInfo, sProcess, ref bEnd, ref lItem);
    }
    catch (Exception ex)
    {
        oClientInfo.LogSysEvent(ex, "ServerProcess " + sProcess);
        dorrador.Sys.Main.ServerProcess.gbCloseServerProcess(oClientInfo, sProcess, true);
        throw;
    }
    if (bStarted) bOK = dorrador.Sys.Main.ServerProcess.gbCloseServerProcess(oClientInfo, sProcess, !bOK) && bOK;
    return bOK ? "OK;" + lCount : "ERROR;" + oClientInfo.oErrors.sErrText();
}
</script>