/*
 * Checks that the archiver's file and byte-array entry points both return gzip data that
 * decompresses back to the input.
 */
using System;
using System.IO;
using System.IO.Compression;
using GalneLio.Compression;
using Xunit;

public class TarTests
{
    private static byte[] Gunzip(byte[] gz)
    {
        using (var input = new GZipStream(new MemoryStream(gz), CompressionMode.Decompress))
        using (var output = new MemoryStream())
        {
            input.CopyTo(output);
            return output.ToArray();
        }
    }

    [Fact] // K1
    public void K1_FromFileAndFromArray_GiveGzipOfInput()
    {
        var data = new byte[100000];
        new Random(3).NextBytes(data);
        // Zeroing the first half makes the data compressible, so the output must come out smaller,
        // while the seeded random half keeps it varied.
        Array.Clear(data, 0, 50000);
        string file = Path.GetTempFileName();
        File.WriteAllBytes(file, data);
        var tar = new Tar();
        byte[] fromFile = tar.FromFile(file);
        byte[] fromArray = tar.FromArray(ref data);
        File.Delete(file);
        // 0x1f 0x8b is the gzip magic number.
        Assert.Equal(new byte[] { 0x1f, 0x8b }, new[] { fromFile[0], fromFile[1] });
        Assert.True(fromFile.Length < data.Length);
        Assert.Equal(data, Gunzip(fromFile));
        Assert.Equal(data, Gunzip(fromArray));
    }
}
