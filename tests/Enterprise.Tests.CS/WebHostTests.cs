/*
 * Each test writes one page into a fresh root folder and starts the host executable under mono on
 * a free loopback port. RunHost polls the page until an answer arrives, then passes the answer,
 * the shared cookie container and the page URI to the test's check. Afterwards it kills the
 * process and deletes the root. Post sends every request as a form-encoded POST carrying those
 * cookies, so cookies set by a page are available to later requests and checks.
 */
using System.Linq;
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Xunit;

// web/host runs pages of a temporary folder under ASP.NET; requests go through HttpWebRequest on 127.0.0.1.
public class WebHostTests
{
    [Fact]
    public void HostPassesRequestToPageAndBack()
    {
        // The page sets a cookie named back and echoes method, query value, form field and
        // incoming cookie, so one request covers both directions.
        RunHost("<%@ Page Language=\"C#\" %><% Response.Cookies[\"back\"].Value = \"b1\"; %>"
            + "<%= Request.HttpMethod %>|<%= Request.QueryString[\"q\"] %>|<%= Request.Form[\"f\"] %>|<%= Request.Cookies[\"c\"].Value %>",
            "?q=qv", "f=fv", (answer, cookies, uri) =>
            {
                // POST comes from Post, qv from the ?q=qv query, fv from the form body, and cv
                // from the cookie RunHost adds.
                Assert.Equal("POST|qv|fv|cv", answer);
                // The cookie the page set is stored in the shared container by the response.
                Assert.Equal("b1", cookies.GetCookies(uri)["back"].Value);
            });
    }

    [Fact]
    public void LoginRefusesWithoutLicence()
    {
        // Login.aspx is read from the web folder four levels above the test output and written as
        // the temporary page.
        string web = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "web");
        RunHost(File.ReadAllText(Path.Combine(web, "Login.aspx")), "", "User=Admin&Pwd=x", (answer, cookies, uri) =>
        {
            Assert.Contains("Lizenznummer", answer);
            // The answer must mention Lizenznummer and hold no ClientID=.
            Assert.DoesNotContain("ClientID=", answer);
        });
    }

    [Fact]
    public void PathAspNetCannotMapGetsAnErrorAndTheHostServesOn()
    {
        RunHost("<%@ Page Language=\"C#\" %>ok", "", "", (answer, cookies, uri) =>
        {
            // Putting the page's absolute URI into the path yields a path with a second scheme and
            // a colon, which must be answered with status 400.
            var ex = Assert.Throws<WebException>(() => Post(new Uri(uri, "/" + uri.AbsoluteUri), cookies, ""));
            Assert.Equal(HttpStatusCode.BadRequest, ((HttpWebResponse)ex.Response).StatusCode);
            // The same host process still serves the normal page after the refused request.
            Assert.Equal("ok", Post(uri, cookies, ""));
        });
    }

    // Starts the host on a free port against a folder with the page and the test's assemblies in bin.
    static void RunHost(string page, string query, string form, Action<string, CookieContainer, Uri> check)
    {
        string root = Path.Combine(Path.GetTempPath(), "webhost" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(Path.Combine(root, "bin"));
        // Every DLL beside the test is copied into bin except the test runner's own, so the page
        // can load the product assemblies.
        foreach (string f in Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll").Where(f => !Path.GetFileName(f).StartsWith("Microsoft.TestPlatform") && !Path.GetFileName(f).StartsWith("Microsoft.VisualStudio") && !Path.GetFileName(f).StartsWith("xunit.runner.visualstudio")))
            File.Copy(f, Path.Combine(root, "bin", Path.GetFileName(f)));
        string host = Path.Combine(root, "bin", "host.exe");
        // The host's assembly is copied into bin as host.exe, the file mono is started with.
        File.Copy(typeof(WebHost.Program).Assembly.Location, host);
        File.WriteAllText(Path.Combine(root, "page.aspx"), page);
        // Listening on port 0 lets the system pick a free port; its number is read and the
        // listener stopped so the host can bind it.
        var free = new TcpListener(IPAddress.Loopback, 0);
        free.Start();
        int port = ((IPEndPoint)free.LocalEndpoint).Port;
        free.Stop();
        var uri = new Uri("http://127.0.0.1:" + port + "/page.aspx" + query);
        var cookies = new CookieContainer();
        cookies.Add(new Cookie("c", "cv", "/", "127.0.0.1"));
        var proc = Process.Start(new ProcessStartInfo("mono", $"\"{host}\" --port {port} --root \"{root}\"") { UseShellExecute = false });
        try
        {
            string answer = null;
            // The loop retries every 300 ms while a request fails without any response, as it does
            // before the host listens. An HTTP error response, or passing the 60-second deadline,
            // lets the exception escape.
            for (var until = DateTime.Now.AddSeconds(60); answer == null; Thread.Sleep(300))
                try { answer = Post(uri, cookies, form); }
                catch (WebException ex) when (ex.Response == null && DateTime.Now < until) { }
            check(answer, cookies, uri);
        }
        finally
        {
            // The host is killed and waited for before the root that holds its executable is
            // deleted.
            proc.Kill();
            proc.WaitForExit();
            Directory.Delete(root, true);
        }
    }

    /// <summary>
    /// HttpWebRequest throws WebException for a non-success status, and the container also stores
    /// cookies from the answer.
    /// </summary>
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
