/*
 * Starts the server dll with dotnet on a free loopback port and its own temp storage folder, then
 * waits until the port accepts connections. On disposal it kills the process and deletes the
 * storage. Tests share an instance through IClassFixture or create one with their own options, and
 * they call the static FreePort and PumpUntil helpers.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Windows.Forms;

/// <summary>Starts the preview-server stand-in of stubs/ on a free loopback port.</summary>
public sealed class PreviewServerFixture : IDisposable
{
    public readonly int Port = FreePort();
    public readonly string Storage = Path.Combine(Path.GetTempPath(), "preview_" + Guid.NewGuid().ToString("N"));
    public string Url => "http://127.0.0.1:" + Port;
    private readonly Process _server;

    /// <summary>
    /// The default server name and password match what SignalRManagerTests configures on the
    /// manager.
    /// </summary>
    public PreviewServerFixture() : this("--user utente --password segreta --nomeserver Server1 --serverpassword pwd") { }

    internal PreviewServerFixture(string options)
    {
        string dll = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/PreviewServer/bin/Debug/net10.0/PreviewServer.dll");
        var psi = new ProcessStartInfo("dotnet", $"\"{Path.GetFullPath(dll)}\" --port {Port} --storage \"{Storage}\" {options}")
        { UseShellExecute = false, RedirectStandardOutput = true };
        _server = Process.Start(psi);
        _server.OutputDataReceived += (s, e) => { };
        _server.BeginOutputReadLine();
        // Polls up to 200 times, 100 ms apart (about 20 s); a server that never listens does not
        // make the constructor fail.
        for (int i = 0; i < 200 && !Listening(Port); i++) Thread.Sleep(100);
    }

    public static int FreePort()
    {
        // Port 0 lets the system pick a free port, which is read back and then released by Stop.
        var l = new TcpListener(IPAddress.Loopback, 0);
        l.Start();
        int port = ((IPEndPoint)l.LocalEndpoint).Port;
        l.Stop();
        return port;
    }

    private static bool Listening(int port)
    {
        try { using (new TcpClient("127.0.0.1", port)) return true; } catch { return false; }
    }

    /// <summary>Pumps this thread's messages until the condition holds or the time runs out.</summary>
    public static bool PumpUntil(Func<bool> done, int ms = 20000)
    {
        var sw = Stopwatch.StartNew();
        // DoEvents lets queued window messages, and any callbacks that depend on them, run on this
        // thread between checks.
        while (!done() && sw.ElapsedMilliseconds < ms) { Application.DoEvents(); Thread.Sleep(10); }
        // The condition is checked once more after the loop, so one met right at the deadline
        // still returns true.
        return done();
    }

    public void Dispose()
    {
        // Kill and delete failures are ignored, so disposal never throws.
        try { _server.Kill(); _server.WaitForExit(5000); } catch { }
        try { Directory.Delete(Storage, true); } catch { }
    }
}
