/*
 * Drives an HTTP client COM server through late binding, against a preview server fixture that the
 * whole class shares. Results come back as Completato and Errore events on a sink and are
 * collected into two lists. After each call the tests pump through the fixture until a result
 * arrives. The cases cover JSON posts with good and bad bodies and credentials, uploads small and
 * above 5 MiB, downloads into new folders, multi-file and page uploads, Base64 and escaping
 * helpers, and registering then unregistering the server from its command line.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using FenroDorDllHttpClientEventi;
using Microsoft.VisualBasic;
using Microsoft.Win32;
using Xunit;

/// <summary>
/// xUnit shares one fixture among all tests in this class, so its Storage folder can hold files
/// left by earlier tests.
/// </summary>
public class HttpClientTests : IClassFixture<PreviewServerFixture>, IDisposable
{
    private readonly PreviewServerFixture _srv;
    /// <summary>
    /// The object is created by ProgID and used through dynamic, so method names and argument order
    /// are checked only at run time.
    /// </summary>
    private readonly dynamic _http = Interaction.CreateObject("GalneLio.HttpClient.HttpClient");
    private readonly DsHttpEventi _sink = new DsHttpEventi();
    private readonly List<object[]> _completati = new List<object[]>();
    private readonly List<object[]> _errori = new List<object[]>();
    private readonly string _dir = Path.Combine(Path.GetTempPath(), "httpclient_" + Guid.NewGuid().ToString("N"));

    public HttpClientTests(PreviewServerFixture srv)
    {
        _srv = srv;
        Directory.CreateDirectory(_dir);
        // Completato gives url, folder, file and tag; Errore puts the code and the description
        // before the tag, so in the stored arrays the code is at index 3 and the description at 4.
        _sink.Completato += (u, p, f, t) => _completati.Add(new[] { u, p, f, t });
        _sink.Errore += (u, p, f, c, d, t) => _errori.Add(new object[] { u, p, f, c, d, t });
    }

    public void Dispose() { Directory.Delete(_dir, true); }

    private string NewFile(string name, int size)
    {
        var data = new byte[size];
        // Seeding with the size gives content that differs per size and repeats on every run.
        new Random(size).NextBytes(data);
        File.WriteAllBytes(Path.Combine(_dir, name), data);
        return Path.Combine(_dir, name);
    }

    /// <summary>
    /// Returns as soon as any result exists, so later waits in a test pump for a specific count
    /// instead.
    /// </summary>
    private void Wait() => Assert.True(PreviewServerFixture.PumpUntil(() => _completati.Count + _errori.Count > 0));

    [Fact] // E3
    public void E3_HttpPostJson_CompletesAndReportsBadJson()
    {
        _http.HttpPostJson(_srv.Url + "/api/json", "{\"a\":1}", _sink, "t1", "utente", "segreta");
        Wait();
        // For a JSON post the folder and file slots come back as empty strings.
        Assert.Equal(new object[] { _srv.Url + "/api/json", "", "", "t1" }, _completati[0]);

        _http.HttpPostJson(_srv.Url + "/api/json", "{a:", _sink, "t2", "utente", "segreta");
        Assert.True(PreviewServerFixture.PumpUntil(() => _errori.Count > 0));
        Assert.Equal(400, _errori[0][3]);
        // The description is expected as the status text, " - ", then the server's message.
        Assert.StartsWith("Bad Request - ", (string)_errori[0][4]);
        Assert.Contains("JSON non valido", (string)_errori[0][4]);
    }

    [Fact]
    public void HttpPostJson_WrongCredentials_401_NoServer_16()
    {
        _http.HttpPostJson(_srv.Url + "/api/json", "{}", _sink, null, "utente", "sbagliata");
        Wait();
        Assert.Equal(401, _errori[0][3]);
        Assert.Equal("Unauthorized - Credenziali non valide", _errori[0][4]);

        _errori.Clear();
        // No listener on that port, so the error code is expected to be 16 rather than an HTTP
        // status.
        _http.HttpPostJson("http://127.0.0.1:" + PreviewServerFixture.FreePort() + "/x", "{}", _sink, null, "", "");
        Wait();
        Assert.Equal(16, _errori[0][3]);
    }

    [Fact] // E4
    public void E4_HttpUpload_SmallAndAboveFiveMiB()
    {
        string small = NewFile("piccolo.bin", 1000);
        // 5 MiB plus one byte, 5242881 bytes, just above the boundary the test name singles out.
        string big = NewFile("grande.bin", 5 * 1024 * 1024 + 1);
        _http.HttpUpload(_srv.Url + "/upload", _dir, "piccolo.bin", _sink, "t", "utente", "segreta");
        Wait();
        _http.HttpUpload(_srv.Url + "/upload", _dir, "grande.bin", _sink, "t", "utente", "segreta");
        // The large upload gets up to 60 seconds.
        Assert.True(PreviewServerFixture.PumpUntil(() => _completati.Count == 2, 60000));
        Assert.Empty(_errori);
        Assert.Equal(new object[] { _srv.Url + "/upload", _dir, "piccolo.bin", "t" }, _completati[0]);
        Assert.Equal(File.ReadAllBytes(small), File.ReadAllBytes(Path.Combine(_srv.Storage, "piccolo.bin")));
        Assert.Equal(File.ReadAllBytes(big), File.ReadAllBytes(Path.Combine(_srv.Storage, "grande.bin")));
    }

    [Fact]
    public void HttpUpload_MissingFile_16()
    {
        _http.HttpUpload(_srv.Url + "/upload", _dir, "nessuno.bin", _sink, null, "utente", "segreta");
        Wait();
        Assert.Equal(16, _errori[0][3]);
        Assert.Equal("File non trovato sul percorso specificato.", _errori[0][4]);
    }

    [Fact] // E5
    public void E5_HttpDownload_IntoNewFolder_And404LeavesNoFile()
    {
        Directory.CreateDirectory(Path.Combine(_srv.Storage, "doc"));
        File.WriteAllText(Path.Combine(_srv.Storage, "doc", "p1.vds"), "pagina");
        string target = Path.Combine(_dir, "nuova", "cartella");
        // The nuova and cartella folders don't exist yet and are expected to be created; the null
        // tag comes back as null.
        _http.HttpDownload(_srv.Url + "/doc/p1.vds", target, "p1.vds", _sink, null, "utente", "segreta");
        Wait();
        Assert.Equal(new object[] { _srv.Url + "/doc/p1.vds", target, "p1.vds", null }, _completati[0]);
        Assert.Equal("pagina", File.ReadAllText(Path.Combine(target, "p1.vds")));

        string other = Path.Combine(_dir, "altra");
        _http.HttpDownload(_srv.Url + "/doc/manca.vds", other, "manca.vds", _sink, null, "utente", "segreta");
        Assert.True(PreviewServerFixture.PumpUntil(() => _errori.Count > 0));
        Assert.Equal(404, _errori[0][3]);
        // After a 404 not even the target folder may be left behind.
        Assert.False(Directory.Exists(other));
    }

    [Fact] // E6
    public void E6_HttpUploadAnprima_SkipsMissingFiles_NoneIs16()
    {
        string f1 = NewFile("a1.dat", 10);
        string f3 = NewFile("a3.dat", 30);
        // Three files are announced and the second path doesn't exist; the sink sits between the
        // first and second paths in this method's arguments, and the result is expected to be one
        // completion naming the first file.
        _http.HttpUploadAnprima(_srv.Url + "/anprima", "guid1", "D42", 3, f1, _sink, Path.Combine(_dir, "a2.dat"), f3, "t", "utente", "segreta");
        Wait();
        Assert.Equal(new object[] { _srv.Url + "/anprima", _dir, "a1.dat", "t" }, _completati[0]);
        // The files are stored under a folder named after the document id and compared in ordinal
        // order.
        Assert.Equal(new[] { "a1.dat", "a3.dat" }, Array.ConvertAll(Directory.GetFiles(Path.Combine(_srv.Storage, "D42")), Path.GetFileName).OrderBy());

        // When the only file announced is missing the result is error 16, naming the file without
        // its folder.
        _http.HttpUploadAnprima(_srv.Url + "/anprima", "guid1", "D43", 1, Path.Combine(_dir, "x.dat"), _sink, "", "", null, "utente", "segreta");
        Assert.True(PreviewServerFixture.PumpUntil(() => _errori.Count > 0));
        Assert.Equal(16, _errori[0][3]);
        Assert.Equal("x.dat", _errori[0][2]);
    }

    [Fact] // E7
    public void E7_HttpUploadPagina_StoresPage()
    {
        string page = NewFile("000001.vds", 500);
        // Here the tag is the number 5, given after the sink, and it comes back unchanged in the
        // completion.
        _http.HttpUploadPagina(_srv.Url + "/pagina", "guid1", "D7", _dir, "000001.vds", _sink, 5, "utente", "segreta");
        Wait();
        Assert.Equal(new object[] { _srv.Url + "/pagina", _dir, "000001.vds", 5 }, _completati[0]);
        Assert.Equal(File.ReadAllBytes(page), File.ReadAllBytes(Path.Combine(_srv.Storage, "D7", "000001.vds")));
    }

    [Fact] // E8
    public void E8_Base64AndEscape()
    {
        string b64 = _http.Base64Encode("è una prova");
        // Base64 is taken over the UTF-8 bytes, so è counts as two bytes.
        Assert.Equal(Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("è una prova")), b64);
        Assert.Equal("è una prova", _http.Base64Decode(b64));
        Assert.Equal("a%20b%2F", _http.EscapeDataString("a b/"));
    }

    [Fact] // E1
    public void E1_RegserverThenUnregserver_Silent()
    {
        // Runs the server's Main as its command line would; the second call uses lower-case
        // switches, so they are expected to match regardless of case.
        MethodInfo main = typeof(GalneLio.HttpClient.HttpClient).Assembly.EntryPoint;
        main.Invoke(null, new object[] { new[] { "/RegServer", "/SILENT" } });
        using (var k = Registry.ClassesRoot.OpenSubKey(@"CLSID\{21b3d4e5-6f7a-4b8c-9d0e-1f2a3b4c5d6e}\LocalServer32"))
            Assert.StartsWith("\"", (string)k.GetValue(""));
        Assert.NotNull(Registry.ClassesRoot.OpenSubKey(@"GalneLio.HttpClient.HttpClient\CLSID"));
        main.Invoke(null, new object[] { new[] { "/unregserver", "/silent" } });
        // Unregistering must remove both the CLSID key and the ProgID key.
        Assert.Null(Registry.ClassesRoot.OpenSubKey(@"CLSID\{21b3d4e5-6f7a-4b8c-9d0e-1f2a3b4c5d6e}"));
        Assert.Null(Registry.ClassesRoot.OpenSubKey("GalneLio.HttpClient.HttpClient"));
    }
}

static class Ext
{
    /// <summary>
    /// Sorts in place with an ordinal comparer and returns the same array, so it chains after
    /// ConvertAll.
    /// </summary>
    public static string[] OrderBy(this string[] a) { Array.Sort(a, StringComparer.Ordinal); return a; }
}
