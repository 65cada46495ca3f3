/*
 * Runs the OAuth2Token program in-process through its entry point against a sign-in server process
 * from SignInServerFixture. It then parses the XML that the program leaves in the shared memory
 * named SylaZa. Each test starts from an emptied settings folder under common application data and
 * an emptied memory. It writes a Settings table either for the domain passed as the argument or as
 * Settings.xml, then checks the root and Domain_ elements. The memory persists between runs, which
 * is how a second run finds an unexpired token.
 */
using System;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Xml;
using Xunit;

public sealed class SignInServerFixture : IDisposable
{
    public readonly int Port = PreviewServerFixture.FreePort();
    private readonly Process _server;

    public SignInServerFixture()
    {
        string dll = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/SignInServer/bin/Debug/net10.0/SignInServer.dll"));
        // The server accepts client app1 with secret s3cret and a 3600 s lifetime, matching
        // WriteSettings and the Expiration range checked in I1.
        _server = Process.Start(new ProcessStartInfo("dotnet", $"\"{dll}\" --port {Port} --clientid app1 --secret s3cret --lifetime 3600") { UseShellExecute = false, RedirectStandardOutput = true });
        // Redirected output is read asynchronously so the pipe cannot fill up and block the
        // server.
        _server.BeginOutputReadLine();
        // Waits up to about 20 s (200 tries, 100 ms apart) for the port to accept a connection; if
        // it never does, the loop just ends.
        for (int i = 0; i < 200; i++)
        {
            try { using (new TcpClient("127.0.0.1", Port)) break; } catch { Thread.Sleep(100); }
        }
    }

    /// <summary>
    /// Errors from Kill, for example when the process has already exited, are ignored.
    /// </summary>
    public void Dispose() { try { _server.Kill(); } catch { } }
}

public class OAuth2TokenTests : IClassFixture<SignInServerFixture>
{
    private static readonly string SettingsPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "OAuth2Token");
    private readonly SignInServerFixture _srv;

    public OAuth2TokenTests(SignInServerFixture srv)
    {
        _srv = srv;
        // xUnit builds a new instance for every test, so this removes settings files left by
        // earlier tests.
        if (Directory.Exists(SettingsPath)) Directory.Delete(SettingsPath, true);
        Directory.CreateDirectory(SettingsPath);
        // Emptying the memory keeps a token from an earlier test from being reused.
        Memory().Write("");
    }

    private static OAuth2Token.MemoryFile Memory()
    {
        var mf = new OAuth2Token.MemoryFile();
        mf.CreateOrOpen("SylaZa");
        return mf;
    }

    private void WriteSettings(string file, string secret)
    {
        var tbl = new DataTable("Settings");
        foreach (var c in new[] { "TenantId", "ClientId", "ClientSecret", "Scopes", "Authority" }) tbl.Columns.Add(c);
        // Values follow the column order above; Authority points at the local sign-in server's
        // port.
        tbl.Rows.Add("tenant1", "app1", secret, "https://graph.microsoft.com/.default", "https://localhost:" + _srv.Port + "/");
        // WriteSchema stores the column definitions with the rows, so ReadXml can rebuild the
        // table.
        tbl.WriteXml(Path.Combine(SettingsPath, file), XmlWriteMode.WriteSchema);
    }

    private static XmlElement Run(params string[] args)
    {
        // Main runs synchronously on this thread; the only output checked is the XML it leaves in
        // shared memory.
        typeof(OAuth2Token.MemoryFile).Assembly.EntryPoint.Invoke(null, new object[] { args });
        var doc = new XmlDocument();
        // LoadXml throws if the program left the memory empty or not well-formed.
        doc.LoadXml(Memory().Read());
        return doc.DocumentElement;
    }

    [Fact]
    public void NoSettingsFile_WritesTemplateAndFails()
    {
        var xml = Run("contoso");
        // On Windows the folder then opens and the run ends with "Fail to load file settings
        // 'Settings.xml'"; Mono cannot shell-open a folder, so here Process.Start throws and the run
        // ends with that error, before any token request.
        Assert.NotEqual("", xml["Exception"].InnerText);
        Assert.Equal("Start", xml["Debug"].InnerText);
        var tbl = new DataTable();
        // Reads back the template table that the program wrote as Settings.xml.
        tbl.ReadXml(Path.Combine(SettingsPath, "Settings.xml"));
        Assert.Equal("00000000-0000-0000-0000-000000000000", tbl.Rows[0]["ClientId"]);
        Assert.Equal("https://login.microsoftonline.com/", tbl.Rows[0]["Authority"]);
    }

    [Fact]
    public void UnreadableSettingsFile_KeptAndFails()
    {
        string file = Path.Combine(SettingsPath, "contoso.xml");
        // The element is never closed, so loading fails, and the file must still hold exactly this
        // text afterwards.
        File.WriteAllText(file, "<Settings><ClientId>app1</ClientId>");
        Assert.NotEqual("", Run("contoso")["Exception"].InnerText);
        Assert.Equal("<Settings><ClientId>app1</ClientId>", File.ReadAllText(file));
    }

    [Fact]
    public void DecodeToken_Base64UrlUtf8Payload()
    {
        // Reflection reaches the non-public Token property and DecodeToken method; passing true to
        // CreateInstance also allows a non-public constructor.
        var type = typeof(OAuth2Token.MemoryFile).Assembly.GetType("OAuth2Token.MsOAuth2");
        object token = Activator.CreateInstance(type, true);
        // {"name":"Zoë"}: base64url with '_', and a non-ASCII letter.
        type.GetProperty("Token", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(token, "eyJhbGciOiJub25lIn0.eyJuYW1lIjoiWm_DqyJ9.c2ln");
        // DecodeToken must return the middle segment decoded from base64url as UTF-8 text.
        Assert.Equal("{\"name\":\"Zoë\"}", type.GetMethod("DecodeToken", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(token, null));
    }

    [Fact]
    public void NoArgument_MissingArgs()
    {
        WriteSettings("Settings.xml", "s3cret");
        // Even with Settings.xml present, a run with no argument fails, and the message is
        // recorded both at the root and in Domain_Settings.
        var xml = Run();
        Assert.Equal("Missing args", xml["Exception"].InnerText);
        Assert.Equal("Missing args", xml["Domain_Settings"]["Exception"].InnerText);
    }

    [Fact] // I1
    public void I1_ExpiredTokenFetched_ThenKeptInMemory()
    {
        WriteSettings("contoso.xml", "s3cret");
        var xml = Run("contoso");
        Assert.Equal("2.0.0", xml.GetAttribute("Version"));
        Assert.Equal("Token get successfully", xml["Debug"].InnerText);
        Assert.Equal("", xml["Exception"].InnerText);
        var domain = xml["Domain_contoso"];
        var parts = domain["Token"].InnerText.Split('.');
        Assert.Equal(3, parts.Length);
        // The sign-in stand-in names the requested scope as the token's audience.
        string payload = parts[1].Replace('-', '+').Replace('_', '/');
        // The base64url text is turned back into base64 ('-' to '+', '_' to '/') and padded to a
        // multiple of four. A 22-character payload gets (4 - 22 % 4) % 4 = 2 '=' signs, and a
        // 24-character one gets 0.
        payload = Encoding.UTF8.GetString(Convert.FromBase64String(payload.PadRight(payload.Length + (4 - payload.Length % 4) % 4, '=')));
        Assert.Contains("\"aud\":\"https://graph.microsoft.com\"", payload);
        // Expiration holds DateTime ticks; with a 3600 s lifetime it must fall 55 to 61 minutes
        // from now, leaving room for run time.
        var expiration = new DateTime(long.Parse(domain["Expiration"].InnerText));
        Assert.InRange(expiration, DateTime.Now.AddMinutes(55), DateTime.Now.AddMinutes(61));
        Assert.NotNull(domain["LastRun"]);

        xml = Run("contoso");
        // The second run finds the token in shared memory and requests no new one, so the token
        // text is unchanged.
        Assert.Equal("Token in memory is not expired", xml["Domain_contoso"]["Debug"].InnerText);
        Assert.Equal(domain["Token"].InnerText, xml["Domain_contoso"]["Token"].InnerText);
    }

    [Fact]
    public void WrongSecret_ErrorRecorded()
    {
        WriteSettings("contoso.xml", "sbagliato");
        var xml = Run("contoso");
        // The recorded exception must carry that code, and no token is stored.
        Assert.Contains("AADSTS7000215", xml["Domain_contoso"]["Exception"].InnerText);
        Assert.Equal("", xml["Domain_contoso"]["Token"].InnerText);
    }

    [Fact]
    public void OtherXmlVersion_Replaced()
    {
        // The memory is seeded with version 1.0.0 XML; the run must report the mismatch, write
        // version 2.0.0 and get a fresh token instead of keeping vecchio.
        Memory().Write("<SylaZa Version=\"1.0.0\"><Domain_contoso><Token>vecchio</Token></Domain_contoso></SylaZa>");
        WriteSettings("contoso.xml", "s3cret");
        var xml = Run("contoso");
        Assert.Equal("2.0.0", xml.GetAttribute("Version"));
        Assert.Equal("Xml version not match!", xml["Exception"].InnerText);
        Assert.NotEqual("vecchio", xml["Domain_contoso"]["Token"].InnerText);
    }

    [Fact]
    public void DomainFile_PreferredOverSettingsXml()
    {
        // Settings.xml holds the wrong secret, so success shows that contoso.xml was the file
        // used.
        WriteSettings("Settings.xml", "sbagliato");
        WriteSettings("contoso.xml", "s3cret");
        Assert.Equal("Token get successfully", Run("contoso")["Debug"].InnerText);
    }
}
