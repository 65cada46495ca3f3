using System;
using System.Net;
using System.Net.Cache;
using System.IO;
using System.Runtime.InteropServices;

namespace GalneLio.Http
{
    [Guid("D6F99E95-8A27-4B18-B6DE-0542A0FC703A")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ISolteVan
    {
        /// <summary>
        /// Fa si che la richiesta HTTP utilizzi la cache
        /// </summary>
        bool Cache { get; set; }
        /// <summary>
        /// Restituisce lo stato HTTP della richiesta
        /// </summary>
        StatusCode Status { get; }
        /// <summary>
        /// Restituisce la descrizione dello stato HTTP della richiesta
        /// </summary>
        string StatusText { get; }
        /// <summary>
        /// Restituisce la descrizione dell'errore generato da un'eccezione
        /// </summary>
        string ExceptionMessage { get; }
        /// <summary>
        /// Url della pagina web che deve scaricare
        /// </summary>
        string Url { get; set; }
        /// <summary>
        /// Impostazioni proxy
        /// </summary>
        SolteVanProxy Proxy { get; }
        /// <summary>
        /// Inizializza l'oggetto
        /// </summary>
        void Inizializza();
        /// <summary>
        /// Arresta il download in corso
        /// </summary>
        void Abort();
        /// <summary>
        /// Invia una richiesta di tipo GET
        /// </summary>
        /// <param name="FilePath">Percorso locale del file scaricato</param>
        /// <param name="User">Nome utente per l'autenticazione HTTP</param>
        /// <param name="Password">Password per l'autenticazione HTTP</param>
        void Get(string FilePath, string User, string Password);
        /// <summary>
        /// Applica l'escape UTF8 ad una stringa
        /// </summary>
        string EscapeDataString(string stringToEscape);
    }

    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ISolteVanEvents
    {
        /// <summary>
        /// Error HTTP o eccezione
        /// </summary>
        [DispId(1)] void Error(StatusCode Number, string Description);
        /// <summary>
        /// Progresso di download
        /// </summary>
        [DispId(2)] void Progress(int Count, int Size);
        /// <summary>
        /// Download terminato
        /// </summary>
        [DispId(3)] void State();
    }

    [Guid("13FE32AD-4BF8-4B18-AB4D-0542A0FC703A")]
    [ProgId("GalneLio.Http.SolteVan")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComSourceInterfaces(typeof(ISolteVanEvents))]
    public class SolteVan : ISolteVan
    {
        [ComVisible(false)]
        public delegate void ErrorHandler(StatusCode Number, string Description);
        [ComVisible(false)]
        public delegate void ProgressHandler(int Count, int Size);
        [ComVisible(false)]
        public delegate void StateHandler();

        /// <summary>
        /// Gestore di errori
        /// </summary>
        public event ErrorHandler Error;
        /// <summary>
        /// Gestore dello stato dell'operazione
        /// </summary>
        public event StateHandler State;
        /// <summary>
        /// Gestore di progresso
        /// </summary>
        /// <param name="Count">Bytes letti</param>
        /// <param name="Size">Dimensione totale</param>
        public event ProgressHandler Progress;

        /// <summary>
        /// Impostazioni del proxy
        /// </summary>
        public SolteVanProxy Proxy { get; } = new SolteVanProxy();
        /// <summary>
        /// Fa si che la richiesta HTTP utilizzi la cache
        /// </summary>
        public bool Cache { get; set; } = false;
        /// <summary>
        /// Restituisce lo stato HTTP della richiesta
        /// </summary>
        public StatusCode Status { get; private set; }
        /// <summary>
        /// Restituisce la descrizione dello stato HTTP della richiesta
        /// </summary>
        public string StatusText { get; private set; }
        /// <summary>
        /// Url della pagina web che deve scaricare
        /// </summary>
        public string Url { get; set; }
        /// <summary>
        /// Restituisce la descrizione dell'errore generato da un'eccezione
        /// </summary>
        public string ExceptionMessage { get; private set; }

        /// <summary>
        /// Each read asks for at most 8192 bytes.
        /// </summary>
        private const int mcstBufferSize = 8192;

        private bool mAnnulla;
        private int mintContentLength;
        private int mintReadBytes;
        private Stream mobjStream;
        private FileStream mobjFile;
        private byte[] mbytDataBuffer;
        private System.Net.WebClient mobjWebClient;

        /// <summary>
        /// Invia una richiesta di tipo GET
        /// </summary>
        /// <param name="FilePath">Percorso locale del file scaricato</param>
        /// <param name="User">Nome utente per l'autenticazione HTTP</param>
        /// <param name="Password">Password per l'autenticazione HTTP</param>
        public void Get(string FilePath, string User, string Password)
        {
            // The flag is cleared before each download so that an earlier Abort cannot cancel this
            // one. Status starts as UnknownError until the probe sets it.
            mAnnulla = false;
            Status = StatusCode.UnknownError;
            Download(Url, FilePath, User, Password);
        }
        /// <summary>
        /// Arresta il download in corso
        /// </summary>
        public void Abort()
        {
            mAnnulla = true;
        }

        /// <summary>
        /// Inizializza l'oggetto
        /// </summary>
        public void Inizializza()
        {
            // Abilita i protocolli TLS 1.1, 1.2 e 1.3
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12 | SecurityProtocolType.Tls13;
        }

        /// <summary>
        /// Inizializza il download
        /// </summary>
        /// <param name="Url">Url della pagina web da scaricare</param>
        /// <param name="FilePath">Percorso locale del file scaricato</param>
        /// <param name="User">Nome utente per l'autenticazione HTTP</param>
        /// <param name="Password">Password per l'autenticazione HTTP</param>
        private void Download(string Url, string FilePath, string User, string Password)
        {
            // A new client and buffer are created on every call. The fields are shared, so this
            // must not be called again while a download is still running.
            mobjWebClient = new WebClient();
            mbytDataBuffer = new byte[mcstBufferSize];
            mobjWebClient.Proxy = Proxy.GetProxy();
            // With Cache off, nothing is read from or stored in the cache. With Cache on, a cached
            // copy is used if one exists.
            if (!Cache)
            {
                mobjWebClient.CachePolicy = new RequestCachePolicy(RequestCacheLevel.NoCacheNoStore);
            }
            else
            {
                mobjWebClient.CachePolicy = new RequestCachePolicy(RequestCacheLevel.CacheIfAvailable);
            }
            // Credentials are sent only when a user name is given. A null or empty User means the
            // request goes out anonymously.
            if (!string.IsNullOrEmpty(User))
            {
                mobjWebClient.Credentials = new NetworkCredential(User, Password);
            }
            // The size probe sends a complete request first, and its status fills Status and
            // StatusText. A missing Content-Length comes back as -1. That value, like 0 or any
            // probe error, skips the download and fires only State.
            int Size = GetDownloadFileSize(Url, User, Password);
            if (Size > 0)
            {
                mintContentLength = Size;
                mintReadBytes = 0;
                try
                {
                    // With Cache off, the random dc query parameter changes the address on each
                    // call, so no intermediate cache can return an old copy. It is appended with
                    // "&" when the URL already has a query string, and with "?" otherwise.
                    mobjStream = mobjWebClient.OpenRead(Cache ? Url : Url + (Url.Contains("?") ? "&" : "?") + "dc=" + Environment.TickCount.ToString());
                    mobjFile = new FileStream(FilePath, FileMode.Create);
                    // The download then continues on a thread-pool thread through AsynDownload, so
                    // Get returns at once. Progress, Error and State are raised from that thread,
                    // not the caller's.
                    mobjStream.BeginRead(mbytDataBuffer, 0, mcstBufferSize, new AsyncCallback(AsynDownload), null);
                }
                catch (Exception ex)
                {
                    // What was opened is closed again.
                    mobjStream?.Close();
                    mobjFile?.Close();
                    mobjWebClient.Dispose();
                    // The inner exception's message is kept when one exists, while StatusText and
                    // the event always carry the outer message.
                    if (ex.InnerException != null) ExceptionMessage = ex.InnerException.Message;
                    else ExceptionMessage = ex.Message;
                    Status = StatusCode.UnknownError;
                    StatusText = ex.Message;
                    Error?.Invoke(StatusCode.UnknownError, ex.Message);
                    // State is raised after Error, so a client waiting for the end is also
                    // notified when the open fails.
                    State?.Invoke();
                }
            }
            else
            {
                State?.Invoke();
            }
        }

        /// <summary>
        /// Restituisce la dimensione in bytes del file da scaricare
        /// </summary>
        /// <param name="FileUrl">Url del file da scaricare</param>
        /// <param name="User">Nome utente per l'autenticazione HTTP</param>
        /// <param name="Password">Password per l'autenticazione HTTP</param>
        private int GetDownloadFileSize(string FileUrl, string User, string Password)
        {
            try
            {
                // The probe applies the same proxy and credentials as the download but not the
                // cache policy.
                HttpWebRequest WebReq = WebRequest.Create(FileUrl) as HttpWebRequest;
                WebReq.Proxy = Proxy.GetProxy();
                if (!string.IsNullOrEmpty(User))
                {
                    WebReq.Credentials = new NetworkCredential(User, Password);
                }
                HttpWebResponse WebRes = WebReq.GetResponse() as HttpWebResponse;
                // Only the headers are needed, so the response is closed once they are read: a
                // closed response may refuse its properties.
                Status = (StatusCode)WebRes.StatusCode;
                StatusText = WebRes.StatusDescription;
                int Length = (int)WebRes.ContentLength;
                WebRes.Close();
                return Length;
            }
            catch (WebException ex)
            {
                // The value is the numeric WebExceptionStatus of the failure, not an HTTP code.
                // An HTTP error's response is closed, so its connection is freed.
                ex.Response?.Close();
                Status = (StatusCode)ex.Status;
                StatusText = ex.Message;
                Error?.Invoke(Status, ex.Message);
                return -1;
            }
            catch (Exception ex)
            {
                ExceptionMessage = ex.InnerException != null ? ex.InnerException.Message : ex.Message;
                Status = StatusCode.UnknownError;
                StatusText = ex.Message;
                Error?.Invoke(StatusCode.UnknownError, ex.Message);
                return -1;
            }
        }


        private void AsynDownload(IAsyncResult ar)
        {
            try
            {
                int bytesread = mobjStream.EndRead(ar);
                // Abort only sets a flag, so cancelling takes effect when the next read completes.
                // A read of 0 bytes marks the end of the stream.
                if (mAnnulla || bytesread < 1)
                {
                    mobjStream.Close();
                    mobjFile.Close();
                    mobjWebClient.Dispose();
                    // The flag decides the outcome: OK for a normal end, RequestCanceled for a
                    // cancel. Both paths close the streams and the client before State is raised.
                    if (!mAnnulla)
                    {
                        Status = StatusCode.OK;
                        StatusText = StatusCode.OK.ToString();
                    }
                    else
                    {
                        Status = StatusCode.RequestCanceled;
                        StatusText = StatusCode.RequestCanceled.ToString();
                    }
                    State?.Invoke();
                    return;
                }
                mintReadBytes += bytesread;
                // Count is cumulative and Size is the length from the probe. For example, a
                // 20000-byte file reports 8192, 16384 and 20000 when reads return full buffers.
                // Reads may return fewer bytes than the buffer holds.
                Progress?.Invoke(mintReadBytes, mintContentLength);
                mobjFile.Write(mbytDataBuffer, 0, bytesread);
                // Each completed read starts the next one into the same buffer. It is safe to
                // reuse because the data was written to the file just above.
                mobjStream.BeginRead(mbytDataBuffer, 0, mcstBufferSize, new AsyncCallback(AsynDownload), null);
            }
            catch (Exception ex)
            {
                // Every failure during the transfer closes the streams and the client. The file
                // keeps whatever was written up to that point; after a failed write (a full disk)
                // its Close throws again on the rest of its buffer, and it is closed all the same.
                mobjStream.Close();
                try { mobjFile.Close(); } catch (IOException) { }
                mobjWebClient.Dispose();
                // Only an exact WebException takes this branch. It reports the request's
                // WebException status and leaves ExceptionMessage unchanged.
                if (ex.GetType() == typeof(WebException))
                {
                    WebException e = ex as WebException;
                    Status = (StatusCode)e.Status;
                    StatusText = e.Message;
                    Error?.Invoke(Status, e.Message);
                }
                else
                {
                    ExceptionMessage = ex.InnerException != null ? ex.InnerException.Message : ex.Message;
                    Status = StatusCode.UnknownError;
                    StatusText = ex.Message;
                    Error?.Invoke(StatusCode.UnknownError, ex.Message);
                }
                // State follows Error, as when the open fails, so a client waiting for the end is
                // notified.
                State?.Invoke();
            }
        }

        /// <summary>
        /// Applica l'escape UTF8 ad una stringa
        /// </summary>
        public string EscapeDataString(string stringToEscape)
        {
            // Characters are escaped as UTF-8 percent sequences, which makes the result suitable
            // for building query values in Url.
            return Uri.EscapeDataString(stringToEscape);
        }
    }
}
