using System;
using System.IO.MemoryMappedFiles;
using System.Runtime.InteropServices;
using System.Text;

namespace GalneLio.SharedMemory
{
    [Guid("D6F99E95-8A27-4B18-B6DE-05A2407C7A91")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IMemoryFile
    {
        void CreateOrOpen(string MapName);
        void Write(string Text);
        string Read();
    }

    [Guid("D6F99E95-8A27-4AE8-B6DE-05A2407C7A91")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("SharedMemory.MemoryFile")]
    public class MemoryFile : IMemoryFile
    {
        private MemoryMappedFile mmf;
        private const int Size = 128 * 1024; // 128 KB

        public void CreateOrOpen(string MapName)
        {
            // If a map with this name already exists it is opened, and Size only applies when the
            // map is created. A map this object opened before is released once the new one is
            // open, so reopening the same name keeps its text.
            MemoryMappedFile previous = mmf;
            mmf = MemoryMappedFile.CreateOrOpen(
                MapName,
                Size,
                MemoryMappedFileAccess.ReadWrite);
            previous?.Dispose();
        }

        public void Write(string Text)
        {
            using (var accessor = mmf.CreateViewAccessor())
            {
                // The whole view is written as zeros past the text, so a shorter string clears
                // what a longer earlier write left behind. Read depends on this padding.
                byte[] data = new byte[accessor.Capacity];
                // UTF-8 bytes longer than the view make CopyTo throw before anything is written,
                // so the stored text stays unchanged.
                Encoding.UTF8.GetBytes(Text).CopyTo(data, 0);
                accessor.WriteArray(0, data, 0, data.Length);
            }
        }

        public string Read()
        {
            using (var accessor = mmf.CreateViewAccessor())
            {
                byte[] data = new byte[accessor.Capacity];
                accessor.ReadArray(0, data, 0, data.Length);
                // This also strips any NUL characters the caller wrote at the end of the text.
                return Encoding.UTF8.GetString(data).TrimEnd('\0');
            }
        }
    }
}
