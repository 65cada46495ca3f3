/*
 * Checks an INI reader and writer against a file in the temp folder. The tests cover lookup of
 * sections and keys regardless of case, trimming and unquoting of values, the size cap on strings,
 * and defaults for a missing file, section or key. They also check that a non-number reads as 0
 * and that writing replaces or appends one key without disturbing the rest of the file.
 */
using System;
using System.IO;
using GalneLioFileIni;
using Xunit;

public class DsFileIniTests : IDisposable
{
    private readonly string _file = Path.Combine(Path.GetTempPath(), "ini_" + Guid.NewGuid().ToString("N") + ".ini");
    private readonly DsFileIni _ini = new DsFileIni();

    public void Dispose() { File.Delete(_file); }

    [Fact]
    public void Reads_StringAndNumber_WithDefaults()
    {
        File.WriteAllText(_file, "[Proprieta]\r\nId = DOC42 \r\nTitolo=\"Fattura 7\"\r\n[Collegati]\r\nnumerocollegati=3\r\nAltro=x\r\n");
        Assert.Equal("DOC42", _ini.ReadIniString(_file, "proprieta", "ID", "", 255));
        Assert.Equal("Fattura 7", _ini.ReadIniString(_file, "Proprieta", "Titolo", "", 255));
        // A size of 4 yields three characters, "DOC", as if one slot were kept for a terminator.
        Assert.Equal("DOC", _ini.ReadIniString(_file, "Proprieta", "Id", "", 4));
        Assert.Equal("nessuno", _ini.ReadIniString(_file, "Proprieta", "Manca", "nessuno", 255));
        Assert.Equal("nessuno", _ini.ReadIniString(_file, "Manca", "Id", "nessuno", 255));
        Assert.Equal("def", _ini.ReadIniString(_file + ".no", "Proprieta", "Id", "def", 255));
        Assert.Equal(3, _ini.ReadIniNumber(_file, "Collegati", "NumeroCollegati", 0));
        // A non-numeric value gives 0, not the default 9; only a missing key gives the default.
        Assert.Equal(0, _ini.ReadIniNumber(_file, "Collegati", "Altro", 9));
        Assert.Equal(9, _ini.ReadIniNumber(_file, "Collegati", "Manca", 9));
        // Keys are found only in the section named.
        Assert.Equal(0, _ini.ReadIniNumber(_file, "Proprieta", "NumeroCollegati", 0));
    }

    [Fact]
    public void Write_CreatesAndReplaces_KeepsOtherSections()
    {
        // Writing to a file that does not exist yet is expected to create it.
        _ini.WriteIniString(_file, "Collegati", "Percorso1", @"C:\Doc\a.ini");
        Assert.Equal(@"C:\Doc\a.ini", _ini.ReadIniString(_file, "Collegati", "Percorso1", "", 255));

        File.WriteAllText(_file, "; intestazione\r\n[Proprieta]\r\nId=D1\r\n\r\n[Collegati]\r\nNumeroCollegati=2\r\n");
        _ini.WriteIniString(_file, "Proprieta", "Id", "D2");
        _ini.WriteIniString(_file, "Proprieta", "Nuova", "v");
        _ini.WriteIniString(_file, "Collegati", "Percorso1", "p1");
        _ini.WriteIniString(_file, "Altra", "K", "1");
        // Id is replaced in place, new keys go after the last key of their section and ahead of
        // its blank line, a new section is added at the end after a blank line, and the leading
        // comment is kept.
        Assert.Equal(new[] { "; intestazione", "[Proprieta]", "Id=D2", "Nuova=v", "", "[Collegati]", "NumeroCollegati=2", "Percorso1=p1", "", "[Altra]", "K=1" },
            File.ReadAllLines(_file));
    }
}
