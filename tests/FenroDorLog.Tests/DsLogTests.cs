/*
 * Checks a daily text log written into a fresh temp folder. The tests cover the header and the
 * three-letter tag on each entry, how exceptions and their inner exceptions are written, appending
 * when the log is reopened on the same day, starting afresh when the file was last written a week
 * earlier, and dropping writes made after Dispose. The file name ends with the weekday number, so
 * one file per weekday is reused from week to week.
 */
using System;
using System.IO;
using FenroDor.Log;
using Xunit;

public class DsLogTests : IDisposable
{
    private readonly string _dir = Path.Combine(Path.GetTempPath(), "dslog_" + Guid.NewGuid().ToString("N"));
    /// <summary>
    /// (short)DayOfWeek runs from 0 for Sunday to 6 for Saturday, so on a Wednesday this is
    /// Prova_3.txt.
    /// </summary>
    private string FileName => Path.Combine(_dir, "Prova_" + (short)DateTime.Now.DayOfWeek + ".txt");

    /// <summary>
    /// xUnit calls this after each test, and each test instance has its own folder.
    /// </summary>
    public void Dispose() { if (Directory.Exists(_dir)) Directory.Delete(_dir, true); }

    private static string[] ReadLines(string file)
    {
        // FileShare.ReadWrite lets the file be read even while a writer still holds it open.
        using (var fs = new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
        using (var sr = new StreamReader(fs))
            return sr.ReadToEnd().Split(new[] { Environment.NewLine }, StringSplitOptions.RemoveEmptyEntries);
    }

    [Fact] // C1
    public void C1_EventoLog_WritesHeaderAndTaggedEntries()
    {
        using (var log = new DsLog(_dir, "Prova"))
        {
            log.EventoLog("uno", enmTipoEvento.Debug);
            log.EventoLog("due", enmTipoEvento.Avviso);
            log.EventoLog("tre", enmTipoEvento.Errore);
            log.EventoLog("quattro", enmTipoEvento.Informazione);
        }
        var lines = ReadLines(FileName);
        // The first entry is a header with today's date as yyyy/MM/dd; a rule of 80 '=' follows
        // it.
        Assert.StartsWith("[SYS] " + DateTime.Now.ToString("yyyy/MM/dd"), lines[0]);
        Assert.Contains("FILE LOG DI", lines[0]);
        Assert.Equal(new string('=', 80), lines[1]);
        // Each entry is its tag, then the time as two-digit parts and three-digit milliseconds
        // joined by dots, then the message.
        Assert.Matches(@"^\[DBG\] \d\d\.\d\d\.\d\d\.\d{3} uno$", lines[2]);
        Assert.StartsWith("[WRN] ", lines[3]);
        Assert.StartsWith("[ERR] ", lines[4]);
        Assert.StartsWith("[INF] ", lines[5]);
    }

    [Fact]
    public void EventoLog_Exception_WithAndWithoutInner()
    {
        using (var log = new DsLog(_dir, "Prova"))
        {
            log.EventoLog("fallito", new InvalidOperationException("esterna", new IOException("interna")));
            log.EventoLog("semplice", new Exception("sola"));
            log.EventoLog("nulla", (Exception)null);
        }
        string text = File.ReadAllText(FileName);
        // After the message come [Eccezione] with the exception's message, [InnerException] only
        // when there is an inner exception, then [StackTrace].
        Assert.Contains(" fallito" + Environment.NewLine + "[Eccezione] esterna" + Environment.NewLine + "[InnerException] interna" + Environment.NewLine + "[StackTrace] ", text);
        Assert.Contains(" semplice" + Environment.NewLine + "[Eccezione] sola" + Environment.NewLine + "[StackTrace] ", text);
        Assert.DoesNotContain("[InnerException] sola", text);
        // A null exception still logs the message, tagged as an error.
        Assert.Matches(@"\[ERR\] [\d.]+ nulla", text);
    }

    [Fact]
    public void SameDayRestart_Appends_LastWeekFile_Replaced()
    {
        using (var log = new DsLog(_dir, "Prova")) log.EventoLog("primo", enmTipoEvento.Debug);
        using (var log = new DsLog(_dir, "Prova")) log.EventoLog("secondo", enmTipoEvento.Debug);
        var lines = ReadLines(FileName);
        // Two openings on the same day give one header, one rule and two entries, four lines in
        // all.
        Assert.Equal(4, lines.Length);
        Assert.EndsWith("primo", lines[2]);
        Assert.EndsWith("secondo", lines[3]);

        // Backdating the file by seven days makes the next opening replace it, leaving a header, a
        // rule and one entry.
        File.SetLastWriteTime(FileName, DateTime.Now.AddDays(-7));
        using (var log = new DsLog(_dir, "Prova")) log.EventoLog("nuovo", enmTipoEvento.Debug);
        lines = ReadLines(FileName);
        Assert.Equal(3, lines.Length);
        Assert.EndsWith("nuovo", lines[2]);
    }

    [Fact]
    public void WritesAfterDispose_AreDropped()
    {
        var log = new DsLog(_dir, "Prova");
        log.EventoLog("prima", enmTipoEvento.Debug);
        log.Dispose();
        log.EventoLog("dopo", enmTipoEvento.Debug);
        // A second Dispose is expected not to throw.
        log.Dispose();
        Assert.DoesNotContain("dopo", File.ReadAllText(FileName));
    }
}
