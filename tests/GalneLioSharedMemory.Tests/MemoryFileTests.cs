/*
 * Checks that text written through one MemoryFile is read back through another MemoryFile opened
 * with the same name, while a differently named one reads empty. It also checks that a shorter
 * write fully replaces a longer one, and that 128 * 1024 characters is the largest text accepted:
 * a longer write throws and leaves the old text in place.
 */
using System;
using GalneLio.SharedMemory;
using Xunit;

public class MemoryFileTests
{
    private static MemoryFile Open(string name)
    {
        var mf = new MemoryFile();
        mf.CreateOrOpen(name);
        return mf;
    }

    [Fact] // H1
    public void H1_WriteThenRead_SharedByName()
    {
        // A fresh GUID suffix keeps each test's memory apart from other tests and runs.
        string name = "test_" + Guid.NewGuid().ToString("N");
        var a = Open(name);
        var b = Open(name);
        a.Write("<Token>è</Token>");
        Assert.Equal("<Token>è</Token>", a.Read());
        Assert.Equal("<Token>è</Token>", b.Read());
        Assert.Equal("", Open("other_" + name).Read());
    }

    [Fact]
    public void ShorterText_ClearsLonger()
    {
        var mf = Open("test_" + Guid.NewGuid().ToString("N"));
        mf.Write("una stringa lunga");
        mf.Write("corta");
        Assert.Equal("corta", mf.Read());
    }

    [Fact]
    public void TooLongText_ThrowsAndKeepsOld()
    {
        var mf = Open("test_" + Guid.NewGuid().ToString("N"));
        mf.Write("vecchio");
        // One character past the length that the next successful write shows is accepted.
        Assert.ThrowsAny<ArgumentException>(() => mf.Write(new string('x', 128 * 1024 + 1)));
        Assert.Equal("vecchio", mf.Read());
        mf.Write(new string('y', 128 * 1024));
        Assert.Equal(128 * 1024, mf.Read().Length);
    }
}
