/*
 * Tests an HTTP download class against an HttpListener on a free loopback port. A background
 * thread serves 20000 seeded random bytes in flushed 1000-byte chunks, answers 401 on /protetto
 * without an Authorization header and 404 on /mancante, and pauses between chunks on /lento. Run
 * wires the Progress, Error and State events, starts a Get and waits for State, which these tests
 * take as the end of each download. The cases cover success, HTTP and write errors, a refused
 * connection, Basic credentials, Abort and escaping.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Threading;
using GalneLio.Http;
using Xunit;

public class SolteVanTests : IDisposable
{
    private readonly HttpListener _listener = new HttpListener();
    private readonly string _base;
    private readonly string _file = Path.GetTempFileName();
    private readonly byte[] _data = new byte[20000];
    /// <summary>
    /// The Authorization header of each request in arrival order, null when absent; it is locked
    /// because the server thread adds to it.
    /// </summary>
    private readonly List<string> _auth = new List<string>();

    public SolteVanTests()
    {
        new Random(1).NextBytes(_data);
        int port = PreviewServerFixture.FreePort();
        _base = "http://127.0.0.1:" + port + "/";
        _listener.Prefixes.Add(_base);
        _listener.Start();
        // IsBackground keeps a thread blocked in GetContext from holding the test process open.
        new Thread(Serve) { IsBackground = true }.Start();
    }

    public void Dispose() { _listener.Close(); File.Delete(_file); }

    private void Serve()
    {
        while (_listener.IsListening)
        {
            HttpListenerContext ctx;
            // Closing the listener in Dispose makes GetContext throw, which ends the loop.
            try { ctx = _listener.GetContext(); } catch { return; }
            var req = ctx.Request; var res = ctx.Response;
            lock (_auth) _auth.Add(req.Headers["Authorization"]);
            if (req.Url.AbsolutePath == "/protetto" && req.Headers["Authorization"] == null)
            {
                res.StatusCode = 401;
                res.AddHeader("WWW-Authenticate", "Basic realm=\"prova\"");
                res.Close();
                continue;
            }
            if (req.Url.AbsolutePath == "/mancante") { res.StatusCode = 404; res.Close(); continue; }
            bool slow = req.Url.AbsolutePath == "/lento";
            // The length is set up front so the client knows the total, which Progress is asserted
            // to report as size.
            res.ContentLength64 = _data.Length;
            try
            {
                for (int i = 0; i < _data.Length; i += 1000)
                {
                    res.OutputStream.Write(_data, i, 1000);
                    res.OutputStream.Flush();
                    // Only /lento with a dc= query is slowed, by 50 ms per chunk, which leaves
                    // Abort time to act mid-download.
                    if (slow && req.Url.Query.Contains("dc=")) Thread.Sleep(50);
                }
                res.Close();
            }
            catch { }
        }
    }

    private SolteVan Run(string path, string user, out List<int> progress, out List<StatusCode> errors, Action<SolteVan> onProgress = null, string file = null)
    {
        var sv = new SolteVan { Url = _base + path };
        sv.Proxy.UseSystemWebProxy = false;
        var done = new ManualResetEvent(false);
        var p = new List<int>(); var e = new List<StatusCode>();
        sv.Progress += (count, size) => { Assert.Equal(_data.Length, size); p.Add(count); onProgress?.Invoke(sv); };
        sv.Error += (n, d) => e.Add(n);
        sv.State += () => done.Set();
        sv.Inizializza();
        // The password is always "segreta"; only the user name varies between tests.
        sv.Get(file ?? _file, user, "segreta");
        // State must arrive within 10 seconds; the extra 100 ms gives any events raised around it
        // time to reach the lists before they are read.
        Assert.True(done.WaitOne(10000));
        Thread.Sleep(100);
        progress = p; errors = e;
        return sv;
    }

    [Fact] // D1
    public void D1_Get_DownloadsWithProgressAndState()
    {
        var sv = Run("file.bin", null, out var progress, out var errors);
        Assert.Empty(errors);
        Assert.Equal(StatusCode.OK, sv.Status);
        Assert.Equal("OK", sv.StatusText);
        Assert.Equal(_data, File.ReadAllBytes(_file));
        Assert.Equal(_data.Length, progress[progress.Count - 1]);
        // Progress counts must strictly increase and end at 20000.
        for (int i = 1; i < progress.Count; i++) Assert.True(progress[i] > progress[i - 1]);
        // With no user name, no request carries an Authorization header.
        Assert.DoesNotContain(_auth, a => a != null);
    }

    [Fact]
    public void Get_NotFound_RaisesErrorAndDownloadsNothing()
    {
        var sv = Run("mancante", null, out var progress, out var errors);
        Assert.Equal(new List<StatusCode> { StatusCode.ProtocolError }, errors);
        Assert.Equal(StatusCode.ProtocolError, sv.Status);
        Assert.Contains("404", sv.StatusText);
        Assert.Empty(progress);
        // GetTempFileName creates the target empty, so after a 404 it must still hold 0 bytes.
        Assert.Equal(0, new FileInfo(_file).Length);
    }

    [Fact]
    public void Get_WriteFails_ErrorThenState()
    {
        // The disk is full partway (/dev/full): Error, then State ends the download.
        var sv = Run("file.bin", null, out var progress, out var errors, null, "/dev/full");
        Assert.Equal(new List<StatusCode> { StatusCode.UnknownError }, errors);
        Assert.Equal(StatusCode.UnknownError, sv.Status);
        // Progress stopped short of the full 20000 bytes.
        Assert.True(progress[progress.Count - 1] < _data.Length);
    }

    [Fact]
    public void Get_ClosedPort_RaisesConnectFailure()
    {
        var sv = new SolteVan { Url = "http://127.0.0.1:" + PreviewServerFixture.FreePort() + "/x" };
        sv.Proxy.UseSystemWebProxy = false;
        StatusCode? err = null;
        sv.Error += (n, d) => err = n;
        // Without Run there is no wait for State, so the assertions expect the error to be raised
        // before Get returns.
        sv.Get(_file, null, null);
        Assert.Equal(StatusCode.ConnectFailure, err);
        Assert.Equal(StatusCode.ConnectFailure, sv.Status);
    }

    [Fact]
    public void Get_CredentialsSentOnlyWithUserName()
    {
        var sv = Run("protetto", "utente", out _, out var errors);
        Assert.Empty(errors);
        Assert.Equal(StatusCode.OK, sv.Status);
        // The Basic header is "Basic " plus the Base64 of the ASCII text "utente:segreta".
        Assert.Contains("Basic " + Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes("utente:segreta")), _auth);

        // An empty user name sends no credentials, so the 401 surfaces as a ProtocolError.
        Run("protetto", "", out _, out errors);
        Assert.Equal(new List<StatusCode> { StatusCode.ProtocolError }, errors);
    }

    [Fact]
    public void Abort_EndsWithRequestCanceled()
    {
        // Abort is called from each Progress handler; the test expects no Error event, only the
        // RequestCanceled status.
        var sv = Run("lento", null, out var progress, out var errors, s => s.Abort());
        Assert.Empty(errors);
        Assert.Equal(StatusCode.RequestCanceled, sv.Status);
        Assert.True(progress[progress.Count - 1] < _data.Length);
    }

    [Fact]
    public void EscapeDataString_EscapesUtf8()
    {
        // The space becomes %20, è becomes its two UTF-8 bytes %C3%A8, and & becomes %26.
        Assert.Equal("a%20b%C3%A8%26", new SolteVan().EscapeDataString("a bè&"));
    }
}
