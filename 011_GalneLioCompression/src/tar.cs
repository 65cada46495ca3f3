/*
 * Exposes gzip compression to COM clients through a late-bound IDispatch interface, registered
 * under a fixed ProgId and class GUID; both methods pass their bytes to
 * Compression.Array.Compress.
 */
using System.Runtime.InteropServices;
using System.IO;

namespace GalneLio.Compression
{
    [Guid("D2672A5A-2A67-40FF-89B9-5C149ED18E4D")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ITar
    {
        byte[] FromFile(string FullFileName);
        byte[] FromArray(ref byte[] UncompressedArray);
    }
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("2DAF0B48-60B5-479C-AB08-3330E179FD29")]
    [ProgId("Compression.Tar")]
    public class Tar : ITar
    {
        public byte[] FromFile(string FullFileName)
        {
            return Compression.Array.Compress(File.ReadAllBytes(FullFileName));
        }
        /// <summary>
        /// The array is taken by reference for the COM signature, but it is only read and never
        /// reassigned.
        /// </summary>
        public byte[] FromArray(ref byte[] UncompressedArray)
        {
            return Compression.Array.Compress(UncompressedArray);
        }
    }
}
