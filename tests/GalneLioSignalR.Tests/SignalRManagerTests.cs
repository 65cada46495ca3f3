/*
 * Drives the object created by the ProgID GalneLio.SignalR.Manager through late binding against
 * the server process of the class fixture. Its sink's events are recorded in lists that the tests
 * poll with PumpUntil. The constructor wires every sink event and sets the connection settings
 * before any test calls Connect. Dispose stops the optional web hub client, disconnects the
 * manager and pumps briefly. Web clients join the hub with a query string carrying guid, user and
 * machine name. The tests check joins, leaves, messages each way, error texts, the encoding
 * helpers and registration.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using FenroDorDllSignalREventi;
using Microsoft.AspNetCore.SignalR.Client;
using Microsoft.VisualBasic;
using Microsoft.Win32;
using Xunit;

public class SignalRManagerTests : IClassFixture<PreviewServerFixture>, IDisposable
{
    private readonly PreviewServerFixture _srv;
    /// <summary>
    /// Created late-bound by ProgID, so every member used below is resolved at run time and the
    /// class must already be registered.
    /// </summary>
    private readonly dynamic _manager = Interaction.CreateObject("GalneLio.SignalR.Manager");
    private readonly DsSignalREventi _sink = new DsSignalREventi();
    /// <summary>
    /// Events are appended in arrival order, and tests read _info by index, so a join lands before
    /// its leave.
    /// </summary>
    private readonly List<string> _eventi = new List<string>();
    private readonly List<string> _errori = new List<string>();
    private readonly List<DsClientInfo> _info = new List<DsClientInfo>();
    private readonly string _logDir = Path.Combine(Path.GetTempPath(), "signalr_" + Guid.NewGuid().ToString("N"));
    private HubConnection _web;

    public SignalRManagerTests(PreviewServerFixture srv)
    {
        _srv = srv;
        _sink.Connesso += () => _eventi.Add("Connesso");
        _sink.Disconnesso += () => _eventi.Add("Disconnesso");
        _sink.ClientConnesso += i => { _eventi.Add("ClientConnesso"); _info.Add(i); };
        _sink.ClientDisconnesso += i => { _eventi.Add("ClientDisconnesso"); _info.Add(i); };
        _sink.ClientMessage += m => _eventi.Add("Message " + m.ClientGuid + " " + m.Comando);
        _sink.Errore.Errore += d => _errori.Add(d);
        // The server name and password here match the default --nomeserver and --serverpassword
        // options of the fixture, so Connect succeeds unless a test overrides them.
        _manager.SignalREventi = _sink;
        _manager.PercorsoLog = _logDir;
        _manager.NomeServer = "Server1";
        _manager.Password = "pwd";
        _manager.PreviewServerUrl = _srv.Url;
    }

    public void Dispose()
    {
        // _web is null when the test opened no web client; the wait caps shutdown at five seconds.
        _web?.DisposeAsync().AsTask().Wait(5000);
        _manager.Disconnect();
        // The condition is never true, so this only pumps messages for 200 ms after the
        // disconnect.
        PreviewServerFixture.PumpUntil(() => false, 200);
    }

    private void Connect()
    {
        _manager.Connect();
        // Connesso is awaited by pumping for up to the 20 s default before the test goes on.
        Assert.True(PreviewServerFixture.PumpUntil(() => _eventi.Contains("Connesso")));
    }

    private HubConnection WebClient(string guid)
    {
        // The query carries user mario and machine PC1, which the join test reads back from
        // DsClientInfo.
        var web = new HubConnectionBuilder().WithUrl(_srv.Url + "/FenroDorHub?clientGuid=" + guid + "&utente=mario&nomeMacchina=PC1").Build();
        web.StartAsync().Wait(10000);
        return web;
    }

    [Fact] // F3
    public void F3_Connect_RaisesConnessoAndWritesLogNamedAfterHost()
    {
        Connect();
        Assert.True(_manager.Connected);
        // The expected name is the host with dots turned to underscores, then .txt_, the weekday
        // number (Sunday is 0) and .txt; on a Wednesday that is 127_0_0_1.txt_3.txt.
        string log = Path.Combine(_logDir, "127_0_0_1.txt_" + (int)DateTime.Now.DayOfWeek + ".txt");
        Assert.True(File.Exists(log));
        Assert.Equal(log, _sink.FileLog);
        Assert.Empty(_errori);
    }

    [Fact]
    public void WrongPassword_RuntimeErrorAndDisconnection()
    {
        _manager.Password = "sbagliata";
        _manager.Connect();
        // A wrong password must produce both an error text and a Disconnesso event before the
        // deadline.
        Assert.True(PreviewServerFixture.PumpUntil(() => _errori.Count > 0 && _eventi.Contains("Disconnesso")));
        Assert.Equal("Nome server o password non validi", _errori[0]);
        Assert.False(_manager.Connected);
    }

    [Fact]
    public void UnreachableHub_RuntimeError_ThenReconnects()
    {
        // The port is free, so nothing listens on it and the first Connect fails. A server then
        // starts on that same port, and the manager must connect on its own within 30 s without
        // another Connect call.
        int port = PreviewServerFixture.FreePort();
        _manager.PreviewServerUrl = "http://127.0.0.1:" + port;
        _manager.Connect();
        Assert.True(PreviewServerFixture.PumpUntil(() => _errori.Count > 0));
        Assert.False(_manager.Connected);
        using (new PreviewServerFixture("--port " + port + " --nomeserver Server1 --serverpassword pwd"))
            Assert.True(PreviewServerFixture.PumpUntil(() => _eventi.Contains("Connesso"), 30000));
    }

    [Fact] // F4
    public void F4_WebClientJoinsAndLeaves_WithInfo()
    {
        Connect();
        _web = WebClient("G1");
        Assert.True(PreviewServerFixture.PumpUntil(() => _eventi.Contains("ClientConnesso")));
        // _info[0] is the join and _info[1] the leave, in the order the handlers appended them.
        Assert.Equal("G1", _info[0].ClientGuid);
        Assert.Equal("mario", _info[0].Utente);
        Assert.Equal("PC1", _info[0].NomeMacchina);
        Assert.True(_info[0].Connesso);
        Assert.False(string.IsNullOrEmpty(_info[0].ConnectionId));
        _web.StopAsync().Wait(5000);
        Assert.True(PreviewServerFixture.PumpUntil(() => _eventi.Contains("ClientDisconnesso")));
        Assert.Equal("G1", _info[1].ClientGuid);
        Assert.False(_info[1].Connesso);
    }

    [Fact]
    public void MessageFromClient_GivesGuidAndCommand_BadJsonIsRuntimeError()
    {
        Connect();
        _web = WebClient("G2");
        // Data is a nested object; only ClientGuid and Command appear in the recorded event text.
        _web.InvokeAsync("MessageFromClient", "{\"ClientGuid\":\"G2\",\"Command\":\"Stampa\",\"Data\":{\"x\":1}}").Wait(5000);
        Assert.True(PreviewServerFixture.PumpUntil(() => _eventi.Contains("Message G2 Stampa")));
        // Text that is not JSON must end up as an error event, not a thrown exception, with the
        // prefix checked below.
        _web.InvokeAsync("MessageFromClient", "non json").Wait(5000);
        Assert.True(PreviewServerFixture.PumpUntil(() => _errori.Count > 0));
        Assert.StartsWith("GeneraClientMessage_Exception> ", _errori[0]);
    }

    [Fact] // F5
    public void F5_SendMessage_ReachesWebClient_DroppedWhileDisconnected_Disconnect()
    {
        var ricevuti = new List<string>();
        Connect();
        _web = WebClient("G3");
        // The hub callback runs off this thread, so the list is locked both here and where it is
        // polled.
        _web.On<string>("MessageToClient", j => { lock (ricevuti) ricevuti.Add(j); });
        _manager.SendMessage("{\"ClientGuid\":\"G3\",\"Command\":\"Apri\"}");
        Assert.True(PreviewServerFixture.PumpUntil(() => { lock (ricevuti) return ricevuti.Count == 1; }));
        Assert.Equal("{\"ClientGuid\":\"G3\",\"Command\":\"Apri\"}", ricevuti[0]);

        _manager.Disconnect();
        Assert.False(_manager.Connected);
        Assert.True(PreviewServerFixture.PumpUntil(() => _eventi.Contains("Disconnesso")));
        // Sent after Disconnect, this message must not arrive; the 500 ms pump gives it time to,
        // and the list stays at one.
        _manager.SendMessage("{\"ClientGuid\":\"G3\",\"Command\":\"Chiudi\"}");
        PreviewServerFixture.PumpUntil(() => false, 500);
        Assert.Single(ricevuti);
    }

    [Fact] // F6
    public void F6_Base64AndEscape()
    {
        // A round trip through encode and decode must keep the non-ASCII letter intact.
        Assert.Equal("è ok", _manager.Base64Decode(_manager.Base64Encode("è ok")));
        Assert.Equal("w6g=", _manager.Base64Encode("è"));
        // '=' becomes %3D and the space becomes %20, while letters pass through.
        Assert.Equal("a%3Db%20c", _manager.EscapeDataString("a=b c"));
    }

    [Fact] // F1
    public void F1_RegserverThenUnregserver()
    {
        // Main is called directly with /regserver and /silent and must create the LocalServer32
        // key of the CLSID and the CLSID default value under the ProgID; /unregserver must remove
        // both keys.
        var main = typeof(GalneLio.SignalR.SignalRManager).Assembly.EntryPoint;
        main.Invoke(null, new object[] { new[] { "/regserver", "/silent" } });
        Assert.NotNull(Registry.ClassesRoot.OpenSubKey(@"CLSID\{f849d5e4-6b9d-4249-a94c-802335945bec}\LocalServer32"));
        Assert.Equal("{f849d5e4-6b9d-4249-a94c-802335945bec}", Registry.ClassesRoot.OpenSubKey(@"GalneLio.SignalR.Manager\CLSID").GetValue(""));
        main.Invoke(null, new object[] { new[] { "/unregserver", "/silent" } });
        Assert.Null(Registry.ClassesRoot.OpenSubKey(@"CLSID\{f849d5e4-6b9d-4249-a94c-802335945bec}"));
        Assert.Null(Registry.ClassesRoot.OpenSubKey("GalneLio.SignalR.Manager"));
    }
}
