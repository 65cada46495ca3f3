// Stand-in for the Windows registry's version key (HKLM\Software\Microsoft\Windows NT\CurrentVersion),
// which Mono's registry does not have: writes the Windows name it is given as ProductName, so that
// the preview window's GetWindowsVersion can read it. Run it once before the program, as root
// (Mono keeps LocalMachine in /etc/mono/registry):
//   mono WindowsRegistry.exe "Windows 7 Professional"
using System;
using Microsoft.Win32;

static class Program
{
    static int Main(string[] args)
    {
        if (args.Length != 1)
        {
            Console.Error.WriteLine("Usage: WindowsRegistry.exe \"<Windows product name>\"");
            return 1;
        }
        using (RegistryKey key = Registry.LocalMachine.CreateSubKey(@"Software\Microsoft\Windows NT\CurrentVersion"))
            key.SetValue("ProductName", args[0]);
        Console.WriteLine("ProductName = " + args[0]);
        return 0;
    }
}
