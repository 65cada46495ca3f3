/*
 * Runs as an out-of-process COM server that lets a VB6 client use a SignalR hub connection.
 * Program.Main registers SignalRManager with COM and keeps a message loop running. VB6 sets the
 * URL, credentials, log folder and its event sink, then calls Connect. Hub messages arrive on
 * background threads and reach the sink through delegates posted to a hidden Control created on
 * the COM thread, so VB6 runs on its own thread. A one-shot timer that reschedules itself every
 * ten seconds retries StartAsync while a connection object exists; Disconnect, or a 401 report,
 * stops it.
 */
namespace GalneLio.SignalR
{
    using FenroDorDllSignalREventi;
    using GalneLio.SignalR.Code;
    using GalneLio.SignalR.Models;
    using GalneLio.SignalR.Payloads;
    using Microsoft.AspNetCore.SignalR.Client;
    using Microsoft.Win32;
    using System;
    using System.Runtime.InteropServices;
    using System.Text;
    using System.Text.Json;
    using System.Threading;
    using System.Threading.Tasks;
    using System.Timers;
    using System.Windows.Forms;

    /// <summary>
    /// Definizione dell'interfaccia IDL dual per VB6.
    /// Questa interfaccia è esposta tramite COM.
    /// </summary>
    [ComVisible(true)]
    [Guid("0f813fc7-bb8c-4994-a504-a8779b3c1012")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface ISignalRManager
    {
        /// <summary>
        /// Proprietà per iniettare l'interfaccia degli eventi lato VB6.
        /// Passa qui l'oggetto WithEvents del chiamante VB6.
        /// </summary>
        object SignalREventi { get; set; }

        /// <summary>
        /// Folder for the log file, read on each Connect; an empty or blank value skips file
        /// logging entirely.
        /// </summary>
        string PercorsoLog { get; set; }

        /// <summary>
        /// Setting it also works out the hub URL that the next Connect uses.
        /// </summary>
        string PreviewServerUrl { get; set; }

        /// <summary>
        /// Sent to the hub as the X-NomeServer header; together with Password it must be set before
        /// Connect builds the connection.
        /// </summary>
        string NomeServer { get; set; }

        string Password { get; set; }

        /// <summary>
        /// True in any state other than Disconnected, so it also reads true while a connection is
        /// still being made.
        /// </summary>
        bool Connected { get; }

        /// <summary>
        /// Returns to VB6 before the connection is up; the result arrives later as a connected
        /// event or a runtime-error event.
        /// </summary>
        void Connect();

        void Disconnect();

        void Terminate();

        /// <summary>
        /// Sends the payload only while connected; otherwise it is dropped with no event.
        /// </summary>
        void SendMessage(string jsonPayload);

        string EscapeDataString(string stringToEscape);

        string Base64Encode(string stringToEncode);

        string Base64Decode(string stringToDecode);
    }

    /// <summary>
    /// The GUID and ProgId here must match the strings that Program.RegisterServer writes to the
    /// registry; ClassInterfaceType.None exposes the object to COM only through ISignalRManager.
    /// </summary>
    [ComVisible(true)]
    [Guid("f849d5e4-6b9d-4249-a94c-802335945bec")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("GalneLio.SignalR.Manager")]
    public class SignalRManager : ISignalRManager
    {
        private HubConnection _connection;
        private DsSignalREventi? _vb6Sink;
        /// <summary>
        /// Created on the thread that builds the manager, which is the COM thread running
        /// Application.Run; BeginInvoke on it queues work onto that thread's message loop.
        /// </summary>
        private readonly Control _marshaler;
        private string _previewServerUrl;
        /// <summary>
        /// Full hub endpoint; it stays null until PreviewServerUrl is set.
        /// </summary>
        private string _urlHub;
        private string _fileLog;
        private Log _log;
        /// <summary>
        /// Reconnect poller; it restarts itself from its own handler while _connection is non-null.
        /// </summary>
        private System.Timers.Timer? _reconnectTimer;

        public string EscapeDataString(string stringToEscape)
        {
            return Uri.EscapeDataString(stringToEscape);
        }

        public string Base64Encode(string stringToEncode)
        {
            return Convert.ToBase64String(Encoding.UTF8.GetBytes(stringToEncode));
        }

        public string Base64Decode(string stringToDecode)
        {
            // A string that is not valid Base64 throws FormatException back to the COM caller; the
            // decoded bytes are read as UTF-8, matching Base64Encode.
            return Encoding.UTF8.GetString(Convert.FromBase64String(stringToDecode));
        }

        public SignalRManager()
        {
            // Inizializzazione di un Control invisibile per la sincronizzazione UI (Marshal verso il thread base/VB6)
            _marshaler = new Control();
            // Binds the control to the constructing thread so that later BeginInvoke calls from
            // hub and timer threads have a target on it.
            _marshaler.CreateControl();

            // 10000 ms interval; with AutoReset false each Start fires once, and the Elapsed
            // handler decides whether to start it again.
            _reconnectTimer = new System.Timers.Timer(10000);
            _reconnectTimer.Elapsed += _reconnectTimer_Elapsed;
            _reconnectTimer.AutoReset = false;
            _reconnectTimer.Enabled = false;
        }

        /// <summary>
        /// Runs on a thread-pool thread and calls StartAsync only when the connection is
        /// Disconnected. While the connection is up it only reschedules, so the timer keeps
        /// checking every ten seconds until Disconnect clears the connection. Failed attempts are
        /// ignored.
        /// </summary>
        private async void _reconnectTimer_Elapsed(object? sender, ElapsedEventArgs e)
        {
            try
            {
                if (_connection != null && _connection.State == HubConnectionState.Disconnected)
                {
                    await _connection.StartAsync();
                    // Reached only after a successful restart, so VB6 gets the same connected
                    // event it gets after Connect.
                    GeneraConnesso();
                }
            }
            catch
            {
                // Ignora l'errore di riconnessione silenziosamente (il server è offline)
                // Il timer si riavvierà automaticamente nel blocco finally se _connection non è null
            }
            finally
            {
                // Riprogramma il timer: se la connessione esiste ancora ma non è riuscita a riconnettersi 
                // (incorso di stato transitorio), riavvialo per continuare a cercare di riconnettersi
                if (_connection != null)
                {
                    _reconnectTimer.Start();
                }
            }
        }

        /// <summary>
        /// The method is async void, so the COM call returns at the first await. Every failure is
        /// caught below and reported through the RuntimeError event instead of being thrown to VB6.
        /// The finally block starts the reconnect timer whether or not the first start worked.
        /// </summary>
        public async void Connect()
        {
            try
            {
                // Inizializza il file di log e ne memorizza il percorso in _fileLog
                _fileLog = FileLog();

                // An earlier connection is stopped and released, so its handlers no longer reach
                // the host.
                if (_connection != null) await _connection.DisposeAsync();

                // The headers carry NomeServer and Password to the hub. No automatic reconnect is
                // set on the builder, so recovery after a drop is left to _reconnectTimer.
                _connection = new HubConnectionBuilder()
                .WithUrl(_urlHub, options =>
                {
                    // 2. Qui puoi modificare gli Header o i Cookie PRIMA che la connessione parta
                    options.Headers.Add("X-NomeServer", NomeServer);
                    options.Headers.Add("X-Password", Password);
                })
                .Build();

                // Imposta un timeout breve per l'handshake
                _connection.HandshakeTimeout = TimeSpan.FromSeconds(10);

                // Imposta un timeout breve per la connessione
                _connection.ServerTimeout = TimeSpan.FromSeconds(14);

                // SignalR deserializes the hub argument into DcNetInfo before the handler runs;
                // handlers run off the COM thread, which is why they go through the marshalled
                // Genera helpers.
                _connection.On<DcNetInfo>("ClientConnected", (DcNetInfo info) =>
                {
                    GeneraClientConnesso(info);
                });

                _connection.On<DcNetInfo>("ClientDisconnected", (DcNetInfo info) =>
                {
                    GeneraClientDisconnesso(info);
                });

                _connection.On<string>("MessageFromClient", (string jsonPayload) =>
                {
                    GeneraClientMessage(jsonPayload);
                });

                // A 401 from the portal first calls Disconnect, which stops the timer and clears
                // the connection so retries do not go on with rejected credentials; the message is
                // reported to VB6 whatever the status code.
                _connection.On<PayloadException>("PortalException", (PayloadException payloadException) =>
                {
                    // Verifica se l'eccezione è un 401 Unauthorized
                    if (payloadException.StatusCode == System.Net.HttpStatusCode.Unauthorized)
                    {
                        // Stoppa attività di riconnessione
                        Disconnect();
                    }

                    // Chiama callback errore
                    GeneraRuntimeError(payloadException.Message);
                });

                // Raised whenever the connection ends, including a server drop or StopAsync, so
                // VB6 gets a disconnected event for each of them.
                _connection.Closed += (error) =>
                {
                    GeneraDisconnesso();

                    return Task.CompletedTask;
                };

                // 4. Avvia la connessione
                await _connection.StartAsync();

                GeneraConnesso();
            }
            catch (Exception ex)
            {
                // Reports the inner exception's message when there is one, otherwise the outer
                // message.
                var exceptionMessage = ex.InnerException != null ? ex.InnerException.Message : ex.Message;
                GeneraRuntimeError(exceptionMessage);
            }
            finally
            {
                //// Start timer reconnect
                _reconnectTimer.Start();
            }
        }

        /// <summary>
        /// Also async void: the call returns to VB6 while StopAsync finishes in the background.
        /// </summary>
        public async void Disconnect()
        {
            // Stopped first so that no further tick is scheduled against the connection being shut
            // down.
            _reconnectTimer.Stop();

            if (_connection != null)
            {
                var tempConn = _connection;
                // The field is cleared before stopping, so Connected reads false at once and the
                // timer handler's finally block does not reschedule.
                _connection = null;

                if (tempConn.State != HubConnectionState.Disconnected)
                {
                    await tempConn.StopAsync();
                }
            }
        }

        public void Terminate()
        {
            // Disattach sink
            _vb6Sink = null;

            // Chiude in modo pulito l'EXE giocando col marshaler
            MethodInvoker exitMethod = Application.Exit;
            // Application.Exit has to run on the message-loop thread, so it is posted there;
            // ending the loop lets Main revoke the class registration and the process exit.
            _marshaler.BeginInvoke(exitMethod);
        }

        public async void SendMessage(string jsonPayload)
        {
            if (_connection != null && _connection.State == HubConnectionState.Connected)
            {
                try
                {
                    // Prova a deserializzare il JSON per vedere se rispetta la struttura base
                    var basePayload = JsonSerializer.Deserialize<PayloadRawCommand>(jsonPayload);

                    if (basePayload != null)
                    {
                        // 3. Invia il JSON grezzo per non modificarne la struttura nel passaggio verso il JS
                        await _connection.InvokeAsync("MessageToClient", jsonPayload).ConfigureAwait(false);
                    }
                    else
                    {
                        GeneraRuntimeError($"jsonPayload non valido: {jsonPayload}");
                    }
                }
                catch (Exception ex)
                {
                    var exceptionMessage = ex.InnerException != null ? ex.InnerException.Message : ex.Message;
                    GeneraRuntimeError($"SendMessage_Exception> {exceptionMessage}");
                }
            }
        }

        /// <summary>
        /// Posts the VB6 RuntimeError call onto the COM thread. The message is discarded when no
        /// sink is attached, and exceptions raised inside VB6 are only written to debug output.
        /// </summary>
        private void GeneraRuntimeError(string descrizioneErrore)
        {
            if (_vb6Sink != null)
            {
                _marshaler.BeginInvoke(new Action(() =>
                {
                    try
                    {
                        _vb6Sink.Errore.RuntimeError(descrizioneErrore);
                    }
                    catch (Exception ex)
                    {
                        System.Diagnostics.Debug.WriteLine("GeneraRuntimeError> Errore nel dispatch verso VB6: " + ex.Message);
                    }
                }));
            }
        }

        /// <summary>
        /// Only objects that implement DsSignalREventi are accepted; any other non-null value
        /// throws InvalidCastException back to the caller, and null detaches the sink.
        /// </summary>
        public object? SignalREventi
        {
            get => _vb6Sink;
            set
            {
                if (value == null)
                {
                    _vb6Sink = null;
                }
                else
                {
                    _vb6Sink = (DsSignalREventi)value;
                }
            }
        }

        public string PreviewServerUrl
        {
            get
            {
                return _previewServerUrl;
            }
            set
            {
                _previewServerUrl = value;
                _urlHub = _previewServerUrl + "/FenroDorHub";
            }
        }

        public string PercorsoLog { get; set; }

        public string NomeServer { get; set; }

        public string Password { get; set; }

        public bool Connected
        {
            get { return _connection != null && _connection.State != HubConnectionState.Disconnected; }
        }

        // Helper interni per eseguire in sicurezza il dispatch verso il sink (eventi) VB6
        private void GeneraConnesso()
        {
            // The posted delegate reads _vb6Sink again when it runs, not the value checked here.
            if (_vb6Sink != null)
            {
                _marshaler.BeginInvoke(new Action(() =>
                {
                    try
                    {
                        _vb6Sink.GeneraConnesso();
                    }
                    catch (COMException ex)
                    {
                        System.Diagnostics.Debug.WriteLine("GeneraConnesso> COMException: " + ex.Message);
                    }
                    catch (Exception ex)
                    {
                        System.Diagnostics.Debug.WriteLine("GeneraConnesso> Errore nel dispatch verso VB6: " + ex.Message);
                    }
                }));
            }
        }

        private void GeneraDisconnesso()
        {
            if (_vb6Sink != null)
            {
                _marshaler.BeginInvoke(new Action(() =>
                {
                    try
                    {
                        _vb6Sink.GeneraDisconnesso();
                    }
                    catch (COMException ex)
                    {
                        System.Diagnostics.Debug.WriteLine("GeneraDisconnesso> COMException: " + ex.Message);
                    }
                    catch (Exception ex)
                    {
                        System.Diagnostics.Debug.WriteLine("GeneraDisconnesso> Errore nel dispatch verso VB6: " + ex.Message);
                    }
                }));
            }
        }

        private void GeneraClientConnesso(DcNetInfo info)
        {
            if (_vb6Sink != null)
            {
                _marshaler.BeginInvoke(new Action(() =>
                {
                    try
                    {
                        // The sink creates the DsClientInfo instance; it is filled from the hub
                        // data and passed by reference to the VB6 event.
                        var ClientInfo = _vb6Sink.NewClientInfo();
                        info.CopyToClientInfo(ClientInfo);
                        _vb6Sink.GeneraClientConnesso(ref ClientInfo);
                    }
                    catch (COMException ex)
                    {
                        System.Diagnostics.Debug.WriteLine("GeneraClientConnesso> COMException: " + ex.Message);
                    }
                    catch (Exception ex)
                    {
                        System.Diagnostics.Debug.WriteLine("GeneraClientConnesso> Errore nel dispatch verso VB6: " + ex.Message);
                    }
                }));
            }
        }

        private void GeneraClientDisconnesso(DcNetInfo info)
        {
            if (_vb6Sink != null)
            {
                _marshaler.BeginInvoke(new Action(() =>
                {
                    try
                    {
                        var ClientInfo = _vb6Sink.NewClientInfo();
                        info.CopyToClientInfo(ClientInfo);
                        _vb6Sink.GeneraClientDisconnesso(ref ClientInfo);
                    }
                    catch (COMException ex)
                    {
                        System.Diagnostics.Debug.WriteLine("GeneraClientDisconnesso> COMException: " + ex.Message);
                    }
                    catch (Exception ex)
                    {
                        System.Diagnostics.Debug.WriteLine("GeneraClientDisconnesso> Errore nel dispatch verso VB6: " + ex.Message);
                    }
                }));
            }
        }

        private void GeneraClientMessage(string jsonPayload)
        {
            try
            {
                if (_vb6Sink != null)
                {
                    // Deserialization runs on the hub thread before posting. Only ClientGuid and
                    // Command reach VB6, and Data is not passed on.
                    var basePayload = JsonSerializer.Deserialize<PayloadRawCommand>(jsonPayload);

                    if (basePayload != null)
                    {
                        _marshaler.BeginInvoke(new Action(() =>
                        {
                            try
                            {
                                var clientMessageInfo = _vb6Sink.NewClientMessage();
                                clientMessageInfo.ClientGuid = basePayload.ClientGuid;
                                clientMessageInfo.Comando = basePayload.Command;
                                _vb6Sink.GeneraClientMessage(ref clientMessageInfo);
                            }
                            catch (COMException ex)
                            {
                                System.Diagnostics.Debug.WriteLine("GeneraClientMessage> COMException: " + ex.Message);
                            }
                            catch (Exception ex)
                            {
                                System.Diagnostics.Debug.WriteLine("GeneraClientMessage> Errore nel dispatch verso VB6: " + ex.Message);
                            }
                        }));
                    }
                    else
                    {
                        GeneraRuntimeError($"jsonPayload non valido: {jsonPayload}");
                    }
                }
            }
            catch (Exception ex)
            {
                var exceptionMessage = ex.InnerException != null ? ex.InnerException.Message : ex.Message;
                GeneraRuntimeError($"GeneraClientMessage_Exception> {exceptionMessage}");
            }
        }

        /// <summary>
        /// Prepares the log for each Connect. It returns an empty string when PercorsoLog is blank.
        /// Otherwise it creates the folder, disposes any earlier Log, builds a new one from the
        /// server URL, tells the sink the file path and returns that path.
        /// </summary>
        private string FileLog()
        {
            if (string.IsNullOrWhiteSpace(PercorsoLog))
            {
                return string.Empty;
            }
            else
            {
                if (!System.IO.Directory.Exists(PercorsoLog))
                {
                    System.IO.Directory.CreateDirectory(PercorsoLog);
                }

                string estrattoNome;

                try
                {
                    var uri = new Uri(_previewServerUrl);
                    // Restituisce es. "server_example" da "http://server.example/Auth"

                    estrattoNome = uri.Host.Replace(".", "_");
                }
                catch (UriFormatException)
                {
                    // Fallback aggiornato: gestisce caratteri standard NTFS (Colon, Forward Slash, Backslash)
                    // e caratteri aggiuntivi che inclinano le cartelle se usati tramite Server.MapPath('/')
                    estrattoNome = _previewServerUrl
                        .Replace(".", "_")
                        .Replace(":", "_")
                        .Replace("/", "_")
                        .Replace("\\", "_");
                }

                // Log Sistema
                _log?.Dispose();
                // Log adds "_", the weekday number and its own extension to this base name, so
                // server_example on a Wednesday writes to "server_example.txt_3.txt".
                _log = new Log(PercorsoLog, $"{estrattoNome}.txt");

                // Log in GUI Lato VB6
                if (_vb6Sink != null)
                {
                    // The path is assigned through the marshaler so the VB6 property is set on the
                    // COM thread.
                    MethodInvoker synchronoInvoker = new MethodInvoker(() =>
                    {
                        _vb6Sink.FileLog = _log.File;
                    });

                    _marshaler.BeginInvoke(synchronoInvoker);
                }

                return _log.File;
            }
        }
    }

    /// <summary>
    /// Entry point dell'EXE.
    /// Supporta la registrazione COM automatica dal compilatore (REGSVR32/REGASM simulato)
    /// e l'avvio del Message Loop in background per la comunicazione Out-of-Process.
    /// </summary>
    internal static class Program
    {
        /// <summary>
        /// The COM server and the WinForms message loop that the marshaler control posts to both
        /// need a single-threaded apartment.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            string arg1 = string.Empty;
            string arg2 = string.Empty;

            // Leggiamo gli argomenti di registrazione
            if (args.Length > 1)
            {
                arg2 = args[1].ToLower();
            }

            if (args.Length > 0)
            {
                arg1 = args[0].ToLower();
                // Arguments are lowercased first, so "/RegServer /Silent" also matches; "/silent"
                // counts only as the second argument.
                if (arg1 == "/regserver")
                {
                    // Se compilato per far eseguire registrazione automatica
                    RegisterServer(arg2 == "/silent");
                    return;
                }
                else if (arg1 == "/unregserver")
                {
                    UnregisterServer(arg2 == "/silent");
                    return;
                }
            }

            // AVVIO NORMALE DEL SERVER
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            try
            {
                // Registra dinamicamente la classe nel thread base attivo come Local Server COM
                var regService = new RegistrationServices();
                // SingleUse lets this process's class factory hand out one object, and a later
                // client activation has COM launch another copy of the executable. Application.Run
                // then blocks until Terminate posts Application.Exit, and the cookie revokes the
                // registration afterwards.
                int cookie = regService.RegisterTypeForComClients(
                    typeof(SignalRManager),
                    RegistrationClassContext.LocalServer,
                    RegistrationConnectionType.SingleUse
                );

                // Stampiamo in console per debug quando si lancia da riga di comando
                Console.WriteLine("Server attivo. In attesa di chiamate da VB6...");

                // Avvia il loop dei messaggi COM per soddisfare le richieste del client VB6
                Application.Run();

                // Chiusura pacchetto COM
                regService.UnregisterTypeForComClients(cookie);
            }
            catch (Exception ex)
            {
                // Shown only when registering with COM or running the loop fails.
                MessageBox.Show("Errore avvio Server SignalR: " + ex.Message);
            }
        }

        // Registrazione Classe
        private static void RegisterServer(bool silent)
        {
            try
            {
                // The type library is looked for next to the executable, with the same name and a
                // .tlb extension.
                string exePath = Application.ExecutablePath;
                string tlbPath = exePath.Replace(".exe", ".tlb");

                // GUID Constanti necessarie
                string classGuid = "{f849d5e4-6b9d-4249-a94c-802335945bec}";
                string interfaceGuid = "{0f813fc7-bb8c-4994-a504-a8779b3c1012}"; // <-- GUID dell'interfaccia, NON del TypeLib
                string typeLibGuid = "{4d0418a4-defe-49d7-9943-45972dbd31ce}"; // <-- GUID del TypeLib (vedi .IDL)
                string progId = "GalneLio.SignalR.Manager";

                // 1. Registra ProgID
                using (RegistryKey key = Registry.ClassesRoot.CreateSubKey("CLSID\\" + classGuid))
                {
                    key.SetValue("", progId);
                    // LocalServer32 points COM at this executable, quoted so paths with spaces
                    // still resolve, which makes activation out-of-process.
                    key.CreateSubKey("LocalServer32").SetValue("", "\"" + exePath + "\"");
                    key.CreateSubKey("ProgId").SetValue("", progId);
                    key.CreateSubKey("TypeLib").SetValue("", typeLibGuid);
                }

                using (RegistryKey key = Registry.ClassesRoot.CreateSubKey(progId))
                {
                    key.SetValue("", progId);
                    key.CreateSubKey("CLSID").SetValue("", classGuid);
                }

                // 2. Registra Interfaccia ISignalRManager
                using (RegistryKey key = Registry.ClassesRoot.CreateSubKey("Interface\\" + interfaceGuid))
                {
                    key.SetValue("", "ISignalRManager");
                    key.CreateSubKey("ProxyStubClsid32").SetValue("", "{00020424-0000-0000-C000-000000000046}"); // OLE Dual
                    using (RegistryKey tl = key.CreateSubKey("TypeLib"))
                    {
                        tl.SetValue("", typeLibGuid);
                        tl.SetValue("Version", "1.0");
                    }
                }

                // 3. Registra TypeLib
                using (RegistryKey key = Registry.ClassesRoot.CreateSubKey("TypeLib\\" + typeLibGuid + "\\1.0"))
                {
                    key.SetValue("", "GalneLio.SignalR Library");
                    key.CreateSubKey("0\\win32").SetValue("", tlbPath);
                    key.CreateSubKey("FLAGS").SetValue("", "0");
                }

                // 4. Compatibilità WOW6432
                string[] clsidKeys = { "CLSID\\" + classGuid, "WOW6432Node\\CLSID\\" + classGuid };
                // Deletes any InprocServer32 entry in both the native and the 32-bit registry
                // views so the class cannot be resolved in-process; false makes a missing entry
                // not an error.
                foreach (var basePath in clsidKeys)
                {
                    using (RegistryKey key = Registry.ClassesRoot.OpenSubKey(basePath, true))
                    {
                        key?.DeleteSubKeyTree("InprocServer32", false);
                    }
                }

                // In silent mode success and failure both pass without a message, so an installer
                // gets no feedback.
                if (!silent)
                    MessageBox.Show("Server registrato con successo!", "COM Register");
            }
            catch (Exception ex)
            {
                if (!silent)
                    MessageBox.Show("Errore durante la registrazione: " + ex.Message);
            }
        }

        // Rimozione Classe
        private static void UnregisterServer(bool silent)
        {
            try
            {
                // false stops a missing key from throwing, so unregistering twice does not fail.
                Registry.ClassesRoot.DeleteSubKeyTree("CLSID\\{f849d5e4-6b9d-4249-a94c-802335945bec}", false);
                Registry.ClassesRoot.DeleteSubKeyTree("GalneLio.SignalR.Manager", false);

                if (!silent)
                    MessageBox.Show("Server rimosso con successo!", "COM Unregister");
            }
            catch (Exception ex)
            {
                if (!silent)
                    MessageBox.Show("Errore durante la rimozione: " + ex.Message);
            }
        }
    }
}
