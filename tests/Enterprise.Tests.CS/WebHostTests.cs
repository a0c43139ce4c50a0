using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Xunit;

// web/host: a page run by ASP.NET through the host gets method, query, form body and cookies, and its cookie comes back.
public class WebHostTests
{
    [Fact]
    public void HostPassesRequestToPageAndBack()
    {
        string root = Path.Combine(Path.GetTempPath(), "webhost" + Guid.NewGuid().ToString("N"));
        string host = Path.Combine(root, "bin", "host.exe");
        Directory.CreateDirectory(Path.Combine(root, "bin"));
        File.Copy(typeof(WebHost.Program).Assembly.Location, host);
        File.WriteAllText(Path.Combine(root, "echo.aspx"), "<%@ Page Language=\"C#\" %><% Response.Cookies[\"back\"].Value = \"b1\"; %>"
            + "<%= Request.HttpMethod %>|<%= Request.QueryString[\"q\"] %>|<%= Request.Form[\"f\"] %>|<%= Request.Cookies[\"c\"].Value %>");
        var free = new TcpListener(IPAddress.Loopback, 0);
        free.Start();
        int port = ((IPEndPoint)free.LocalEndpoint).Port;
        free.Stop();
        var uri = new Uri("http://127.0.0.1:" + port + "/echo.aspx?q=qv");
        var cookies = new CookieContainer();
        cookies.Add(new Cookie("c", "cv", "/", "127.0.0.1"));
        var proc = Process.Start(new ProcessStartInfo("mono", $"\"{host}\" --port {port} --root \"{root}\"") { UseShellExecute = false });
        try
        {
            string answer = null;
            for (var until = DateTime.Now.AddSeconds(60); answer == null; Thread.Sleep(300))
                try { answer = Post(uri, cookies, "f=fv"); }
                catch (WebException) when (DateTime.Now < until) { }
            Assert.Equal("POST|qv|fv|cv", answer);
            Assert.Equal("b1", cookies.GetCookies(uri)["back"].Value);
        }
        finally
        {
            proc.Kill();
            proc.WaitForExit();
            Directory.Delete(root, true);
        }
    }

    static string Post(Uri uri, CookieContainer cookies, string form)
    {
        var req = (HttpWebRequest)WebRequest.Create(uri);
        req.Method = "POST";
        req.ContentType = "application/x-www-form-urlencoded";
        req.CookieContainer = cookies;
        byte[] body = Encoding.ASCII.GetBytes(form);
        using (var s = req.GetRequestStream()) s.Write(body, 0, body.Length);
        using (var resp = req.GetResponse())
        using (var r = new StreamReader(resp.GetResponseStream())) return r.ReadToEnd();
    }
}
