/*
 * Stores one string in a named shared-memory map of fixed size and reads it back. CreateOrOpen
 * must run first, since Write, Read and Close use the map it stores.
 */
using System;
using System.IO.MemoryMappedFiles;
using System.Text;

namespace OAuth2Token
{
    public class MemoryFile
    {
        private MemoryMappedFile mmf;
        private const int Size = 131072; // = 128 KiB

        public void CreateOrOpen(string MapName)
        {
            mmf = MemoryMappedFile.CreateOrOpen(MapName, Size, MemoryMappedFileAccess.ReadWrite);
        }

        public void Write(string Text)
        {
            using (var accessor = mmf.CreateViewAccessor())
            {
                // The zeroed buffer spans the whole view, so bytes of a longer earlier text are
                // cleared.
                var myByteArray = new byte[accessor.Capacity];
                Encoding.UTF8.GetBytes(Text).CopyTo(myByteArray, 0);
                accessor.WriteArray(0, myByteArray, 0, myByteArray.Length);
            }
        }

        public string Read()
        {
            using (var accessor = mmf.CreateViewAccessor())
            {
                var myByteArray = new byte[accessor.Capacity];
                accessor.ReadArray(0, myByteArray, 0, myByteArray.Length);
                // Trailing zero bytes pad the view after the text and are trimmed off.
                return Encoding.UTF8.GetString(myByteArray, 0, myByteArray.Length).TrimEnd('\0');
            }
        }

        public void Close()
        {
            mmf.Dispose();
        }
    }
}
