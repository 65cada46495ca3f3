/*
 * Gzip-compresses and decompresses byte arrays in memory, and wraps them for strings by converting
 * through UTF-8 before compressing and after decompressing. String.Decompress gives back the
 * original text only for gzip data of UTF-8 bytes, such as String.Compress output.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Text;

namespace GalneLio.Compression
{
    static class Compression
    {
        public static class String
        {
            public static byte[] Compress(string uncompressedString)
            {

                return Compression.Array.Compress(Encoding.UTF8.GetBytes(uncompressedString));
            }

            public static string Decompress(byte[] compressedBytes)
            {

                return Encoding.UTF8.GetString(Compression.Array.Decompress(compressedBytes));
            }
        }
        public static class Array
        {
            public static byte[] Compress(byte[] uncompressedArray)
            {
            using (MemoryStream memoryStreamInput = new MemoryStream(uncompressedArray))
                {
                    MemoryStream memoryStreamOutput = new MemoryStream();

                    // The output stream is left open so its bytes can still be read after the gzip
                    // stream is disposed; that disposal flushes the last block and the gzip
                    // trailer, so ToArray must run after this using ends.
                    using (GZipStream gZipStream = new GZipStream(memoryStreamOutput, CompressionLevel.Optimal, true))
                        memoryStreamInput.CopyTo(gZipStream);

                    return memoryStreamOutput.ToArray();
                }
            }

            public static byte[] Decompress(byte[] compressedBytes)
            {
                using (MemoryStream memoryStreamInput = new MemoryStream(compressedBytes))
                {

                    using (GZipStream gZipStream = new GZipStream(memoryStreamInput, CompressionMode.Decompress))
                    {
                        using (MemoryStream resultMemoryStream = new MemoryStream())
                        {
                            // Copies until the end of the gzip data, so the decompressed size need
                            // not be known beforehand.
                            gZipStream.CopyTo(resultMemoryStream);

                            return resultMemoryStream.ToArray();
                        }
                    }
                }
            }
        }
    }
}
