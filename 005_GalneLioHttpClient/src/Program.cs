/*
 * Acts as the entry point of an out-of-process COM server. With /regserver or /unregserver as the
 * first argument, and optionally /silent as the second, it writes or removes the registry entries
 * and exits. Otherwise it registers the HttpClient class with COM for local-server activation and
 * runs a message loop until Application.Exit, for example from Terminate, ends it, and then
 * revokes the registration. That same loop is what lets HttpClient deliver its BeginInvoke
 * callbacks.
 */
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using GalneLio.HttpClient; // Collega alla classe HttpClient.cs

namespace GalneLio.HttpClient
{
    static class Program
    {
        /// <summary>
        /// The main thread is a single-threaded apartment, which WinForms controls and the message
        /// loop require.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            string command = string.Empty;
            string modificatore = string.Empty;

            // Se ci sono argomenti da riga di comando (/regserver o /unregserver)
            if (args.Length > 1)
            {
                // Arguments are lowercased, so "/RegServer /SILENT" also matches. Any second
                // argument other than /silent means message boxes are shown.
                modificatore = args[1].ToLower();
            }

            if (args.Length > 0)
            {
                command = args[0].ToLower();
                // Registration mode returns without starting the message loop, so the process ends
                // right after writing the keys.
                if (command == "/regserver")
                {
                    RegisterServer(modificatore == "/silent");
                    return;
                }
                else if (command == "/unregserver")
                {
                    UnregisterServer(modificatore == "/silent");
                    return;
                }
            }

            // Esecuzione standard (Avvio come processo COM out-of-process)
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            // In SydaTo esponiamo solo la classe HttpClient
            try
            {
                RegistrationServices regClass = new RegistrationServices();
                // SingleUse lets the class factory create only one object, so each further client
                // activation starts a new process. The cookie identifies this registration for the
                // revoke below.
                int cookie = regClass.RegisterTypeForComClients(typeof(HttpClient), RegistrationClassContext.LocalServer, RegistrationConnectionType.SingleUse);

                Console.WriteLine("Server attivo. In attesa di chiamate da VB6...");

                // Mantiene viva l'applicazione in esecuzione finché non viene chiusa
                Application.Run();

                // This only runs after Application.Run returns, which happens once
                // Application.Exit has been called on this thread.
                regClass.UnregisterTypeForComClients(cookie);
            }
            catch (Exception ex)
            {
                // Any failure during registration or in the loop is shown in a message box, and
                // then Main returns and the process ends.
                MessageBox.Show($"Errore avvio Server HttpClient: {ex.Message}");
            }
        }

        /// <summary>
        /// Writes the registry keys under HKEY_CLASSES_ROOT: the CLSID with LocalServer32, ProgId
        /// and TypeLib, the ProgId mapped back to that CLSID, the interface's IID with its
        /// proxy/stub and type library, and the type library path. Writing there normally needs
        /// administrator rights, and any failure is shown unless silent.
        /// </summary>
        private static void RegisterServer(bool silent)
        {
            try
            {
                string exePath = System.Windows.Forms.Application.ExecutablePath;
                // The type library is expected beside the executable with the same name. For
                // example, "C:\app\x.exe" gives "C:\app\x.tlb".
                string tlbPath = exePath.Replace(".exe", ".tlb");
                // This must equal the Guid attribute on HttpClient, or activation will not find
                // the class.
                string clsidHttpClient = "{21b3d4e5-6f7a-4b8c-9d0e-1f2a3b4c5d6e}";
                string iidHttpClient = "{5a8f2c3d-9b1a-4e76-8f2c-3d9b1a4e768f}";
                string libid = "{ed34e48f-96a3-4012-9b12-a8b0bc0ca2a2}";
                string progId = "GalneLio.HttpClient.HttpClient";

                // 1. Registrazione CLSID
                using (var clsidKey = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey($"CLSID\\{clsidHttpClient}"))
                {
                    clsidKey.SetValue("", progId);
                    // The path is quoted so that a folder containing spaces still launches
                    // correctly.
                    clsidKey.CreateSubKey("LocalServer32").SetValue("", $"\"{exePath}\"");
                    clsidKey.CreateSubKey("ProgId").SetValue("", progId);
                    clsidKey.CreateSubKey("TypeLib").SetValue("", libid);
                }

                // 2. Registrazione ProgId
                using (var progIdKey = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(progId))
                {
                    progIdKey.SetValue("", progId);
                    progIdKey.CreateSubKey("CLSID").SetValue("", clsidHttpClient);
                }

                // 3. Registrazione IID dell'Interfaccia
                using (var iidKey = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey($"Interface\\{iidHttpClient}"))
                {
                    iidKey.SetValue("", "IHttpClient");
                    // A fixed proxy/stub CLSID is written for the interface, so calls across the
                    // process boundary are marshalled using the type library registered below.
                    iidKey.CreateSubKey("ProxyStubClsid32").SetValue("", "{00020424-0000-0000-C000-000000000046}");
                    using (var tlKey = iidKey.CreateSubKey("TypeLib"))
                    {
                        tlKey.SetValue("", libid);
                        // "1.0" here must match the version subkey written under TypeLib below.
                        tlKey.SetValue("Version", "1.0");
                    }
                }

                // 4. Registrazione TypeLib ID (TLBID)
                using (var tlbidKey = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey($"TypeLib\\{libid}\\1.0"))
                {
                    tlbidKey.SetValue("", "GalneLio.HttpClient Library");
                    // Subkey "0\win32" is locale 0 and the 32-bit platform, and its value is the
                    // .tlb path.
                    tlbidKey.CreateSubKey("0\\win32").SetValue("", tlbPath);
                    tlbidKey.CreateSubKey("FLAGS").SetValue("", "0");
                }

                // 5. Pulizia chiave di registro legacy
                string[] legacyKeys = { $"CLSID\\{clsidHttpClient}", $"WOW6432Node\\CLSID\\{clsidHttpClient}" };
                // Removes any InprocServer32 under the CLSID, in both the normal and the
                // WOW6432Node views, so that LocalServer32 is the only way to activate the class.
                foreach (var keyPath in legacyKeys)
                {
                    // OpenSubKey returns null when the key is absent, and DeleteSubKeyTree with
                    // false does not throw on a missing subtree.
                    using (var k = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(keyPath, true))
                    {
                        if (k != null) k.DeleteSubKeyTree("InprocServer32", false);
                    }
                }

                if (!silent) MessageBox.Show("Server registrato con successo!", "COM Register");
            }
            catch (Exception ex)
            {
                if (!silent) MessageBox.Show($"Errore durante la registrazione: {ex.Message}");
            }
        }

        /// <summary>
        /// Deletes the CLSID and ProgId trees. The Interface and TypeLib keys written by
        /// RegisterServer are left in place.
        /// </summary>
        private static void UnregisterServer(bool silent)
        {
            try
            {
                string clsidHttpClient = "{21b3d4e5-6f7a-4b8c-9d0e-1f2a3b4c5d6e}";
                string progId = "GalneLio.HttpClient.HttpClient";

                // Passing false means a key that does not exist raises no error, so running
                // unregister twice is harmless.
                Microsoft.Win32.Registry.ClassesRoot.DeleteSubKeyTree($"CLSID\\{clsidHttpClient}", false);
                Microsoft.Win32.Registry.ClassesRoot.DeleteSubKeyTree(progId, false);

                if (!silent) MessageBox.Show("Server rimosso con successo!", "COM Unregister");
            }
            catch (Exception ex)
            {
                if (!silent) MessageBox.Show($"Errore durante la rimozione: {ex.Message}");
            }
        }
    }
}
