/*
 * Runs HTTP work for a COM client: a JSON POST, a file download and three multipart file uploads,
 * each started on a background task that shares one static System.Net.Http.HttpClient. Every
 * public operation returns at once and reports its outcome later by calling GeneraCompletato or
 * GeneraErrore on the event object the caller passed in. Those calls are posted through a hidden
 * Control created in the constructor, so they run on the thread that built the instance, and only
 * while that thread pumps messages. A null event object means no request is made and nothing is
 * reported. Exceptions inside a task are reported through GeneraErrore with the code 16 and the
 * inner exception's message when there is one.
 */
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading.Tasks;
using System.Diagnostics;
using System.IO;
using System.Collections.Generic;
using FenroDorDllHttpClientEventi;

namespace GalneLio.HttpClient
{
    /// <summary>
    /// COM exposes no generated class interface, so clients reach this class only through
    /// IHttpClient. The Guid and ProgId here are the same strings Program writes to the registry,
    /// so a change must be made in both places.
    /// </summary>
    [ComVisible(true)]
    [Guid("21b3d4e5-6f7a-4b8c-9d0e-1f2a3b4c5d6e")]
    [ProgId("GalneLio.HttpClient.HttpClient")]
    [ClassInterface(ClassInterfaceType.None)]
    public class HttpClient : IHttpClient
    {
        /// <summary>
        /// The window handle of this control belongs to the thread that runs the constructor.
        /// BeginInvoke on it queues delegates to that thread's message loop, and that is how
        /// results get back from the background tasks.
        /// </summary>
        private readonly Control _marshaler;

        // Metodi di supporto per la codifica
        public string EscapeDataString(string stringToEscape) => Uri.EscapeDataString(stringToEscape);

        /// <summary>
        /// Encodes the text as UTF-8 bytes and then as Base64. For example, "ab" gives the bytes
        /// 0x61 0x62, which encode to "YWI=".
        /// </summary>
        public string Base64Encode(string stringToEncode) => System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(stringToEncode));

        /// <summary>
        /// Reverses Base64Encode. Convert.FromBase64String throws FormatException on input that is
        /// not valid Base64, and the resulting bytes are read as UTF-8.
        /// </summary>
        public string Base64Decode(string stringToDecode) => System.Text.Encoding.UTF8.GetString(System.Convert.FromBase64String(stringToDecode));

        public HttpClient()
        {
            // Creating the control here ties it to the constructing thread. That thread is the one
            // that later runs every GeneraCompletato and GeneraErrore callback.
            _marshaler = new Control();
            // CreateControl forces the handle to exist now. BeginInvoke needs a handle and would
            // throw without one.
            _marshaler.CreateControl();
        }

        public void Terminate()
        {
            // Application.Exit ends the Application.Run loop that Main is blocked in, so the
            // server process can revoke its registration and quit.
            MethodInvoker exitDelegate = Application.Exit;
            // Posting the exit call puts it on the marshaler's thread in queue order after any
            // callbacks already posted. Terminate itself returns before the exit happens.
            _marshaler.BeginInvoke(exitDelegate);
        }

        
        /// <summary>
        /// Sends jsonPayload as a UTF-8 application/json POST body. On success it reports with an
        /// empty path and name. On an HTTP error it passes the status code and the text "reason -
        /// server body".
        /// </summary>
        public void HttpPostJson(string url, string jsonPayload, object objHttpEvent, object tag = null, string user = "", string password = "")
        {
            // With no event object there is nowhere to report, so no request is sent at all.
            if (objHttpEvent == null)
                return;

            // An object that does not implement DsHttpEventi throws here on the caller's thread,
            // before any task starts.
            DsHttpEventi httpEvent = (DsHttpEventi)objHttpEvent;

            // The task is not awaited, so the caller gets control back at once and learns the
            // result only through the callbacks.
            Task.Run(async () =>
            {
                try
                {
                    using (var content = new System.Net.Http.StringContent(jsonPayload, System.Text.Encoding.UTF8, "application/json"))
                    {
                        using (var request = new System.Net.Http.HttpRequestMessage(System.Net.Http.HttpMethod.Post, url))
                        {
                            request.Content = content;
                            if (!string.IsNullOrEmpty(user))
                            {
                                // Basic credentials are "user:password" as ASCII bytes, then
                                // Base64. For example, user "a" with password "b" gives "a:b",
                                // which becomes "YTpi". Any non-ASCII character becomes '?' before
                                // encoding. The header is only added when user is non-empty, and
                                // an empty password is still sent.
                                var credentials = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(user + ":" + password));
                                request.Headers.Authorization = new AuthenticationHeaderValue("Basic", credentials);
                            }

                            // A timeout or a connection failure thrown here lands in the catch
                            // below and is reported with code 16.
                            System.Net.Http.HttpResponseMessage response = await _uploadHttpClient.SendAsync(request);
                            if (response.IsSuccessStatusCode)
                            {
                                GeneraCompletato(httpEvent, url, string.Empty, string.Empty, tag);
                            }
                            else
                            {
                                int code = (int)response.StatusCode;
                                // ReasonPhrase can be null, for example on responses without a
                                // reason text. The fixed Italian text is used instead.
                                string desc = response.ReasonPhrase ?? "Errore HTTP";

                                // Leggiamo il corpo della risposta inviata dal server
                                string serverMessage = await response.Content.ReadAsStringAsync();
                                Debug.WriteLine("[DISCOVERY ERROR] " + serverMessage);

                                // The description joins reason and body. For example, a 404 "Not
                                // Found" with the body "missing" becomes "Not Found - missing".
                                GeneraErrore(httpEvent, url, string.Empty, string.Empty, code, desc + " - " + serverMessage, tag);
                            }
                        }
                    }
                }
                catch (System.Exception ex)
                {
                    // Intercettazione dell'InnerException per estrarre la stringa testuale ("10061", ecc...)
                    string message = ex.InnerException != null ? ex.InnerException.Message : ex.Message;
                    // 16 is passed in the place of an HTTP status, so the client sees it in the
                    // same statusCode argument that real HTTP codes use. The inner exception is
                    // preferred because it usually carries the underlying socket text.
                    GeneraErrore(httpEvent, url, string.Empty, string.Empty, 16, message, tag);
                }
            });
        }
/// <summary>
/// Downloads url with GET and streams the body into filePath combined with fileName. Both path
/// parts are passed back unchanged in either callback.
/// </summary>
public void HttpDownload(string url, string filePath, string fileName, object objHttpEvent, object tag = null, string user = "", string password = "")
        {
            if (objHttpEvent == null)
                return;
            DsHttpEventi httpEvent = (DsHttpEventi)objHttpEvent;
            Task.Run(async () =>
            {
                try
                {
                    // If fileName is an absolute path, Path.Combine ignores filePath and the file is
                    // written there. A missing name throws here, inside the try, and is reported.
                    string file = Path.Combine(filePath, fileName);

                    using (var request = new System.Net.Http.HttpRequestMessage(System.Net.Http.HttpMethod.Get, url))
                    {
                        // Cache-Control no-cache and no-store ask any cache along the way not to
                        // answer from, or keep, a stored copy.
                        request.Headers.CacheControl = new CacheControlHeaderValue { NoCache = true, NoStore = true };

                        if (!string.IsNullOrEmpty(user))
                        {
                            var credentials = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(user + ":" + password));
                            request.Headers.Authorization = new AuthenticationHeaderValue("Basic", credentials);
                        }

                        // Recupero intestazioni per lo streaming
                        using (System.Net.Http.HttpResponseMessage response = await _uploadHttpClient.SendAsync(request, System.Net.Http.HttpCompletionOption.ResponseHeadersRead))
                        {
                            // ResponseHeadersRead makes SendAsync return once the headers arrive,
                            // so the body is read from the network stream below instead of being
                            // buffered in memory first.
                            if (response.IsSuccessStatusCode)
                            {
                                // For example, "C:\data\out.bin" yields "C:\data". A bare file
                                // name yields an empty directory, which the check below skips.
                                string directory = Path.GetDirectoryName(file);
                                if (!string.IsNullOrEmpty(directory) && !Directory.Exists(directory))
                                {
                                    // CreateDirectory also creates any missing parent folders.
                                    Directory.CreateDirectory(directory);
                                }

                                // Salvataggio su disco in modo sicuro tramite async Copy
                                using (Stream streamDownload = await response.Content.ReadAsStreamAsync())
                                using (FileStream fileStream = new FileStream(file, FileMode.Create, FileAccess.Write, FileShare.None))
                                {
                                    // FileMode.Create truncates an existing file of the same name.
                                    // FileShare.None keeps other openers out until the copy ends.
                                    await streamDownload.CopyToAsync(fileStream);
                                }

                                // This runs after the using block has closed the file, so the
                                // client can open it as soon as the callback arrives.
                                GeneraCompletato(httpEvent, url, filePath, fileName, tag);
                            }
                            else
                            {
                                int code = (int)response.StatusCode;
                                string desc = response.ReasonPhrase ?? "Errore HTTP durante il download";
                                // No body is read on a download error, so the description is only
                                // the reason phrase or the fallback text.
                                GeneraErrore(httpEvent, url, filePath, fileName, code, desc, tag);
                            }
                        }
                    }
                }
                catch (System.Exception ex)
                {
                    // Intercettazione dell'InnerException per ottenere "10061", ecc.
                    string message = ex.InnerException != null ? ex.InnerException.Message : ex.Message;
                    // A file system failure, such as a denied path, is reported the same way as a
                    // network one, with code 16.
                    GeneraErrore(httpEvent, url, filePath, fileName, 16, message, tag);
                }
            });
        }

/// <summary>
/// Uploads one file as a multipart POST part named "file". How the file is read depends on its
/// size, as chosen below.
/// </summary>
public void HttpUpload(string url, string filePath, string fileName, object objHttpEvent, object tag = null, string user = "", string password = "")
        {
            if (objHttpEvent == null)
                return;

            DsHttpEventi httpEvent = (DsHttpEventi)objHttpEvent;

            Task.Run(async () =>
            {
                // The stream is declared outside the try so that finally can close it on every
                // exit, including the early return and any exception.
                Stream streamContentSource = null; // Flusso di invio specifico (Memory o FileStream)

                try
                {
                    string file = Path.Combine(filePath, fileName);

                    if (!File.Exists(file))
                    {
                        // A missing file is reported with code 16 without contacting the server.
                        // The return below still runs finally, where the stream is still null.
                        GeneraErrore(httpEvent, url, filePath, fileName, 16, "File non trovato sul percorso specificato.", tag);
                        return;
                    }

                    // The limit is 5 * 1024 * 1024 = 5,242,880 bytes. A file of exactly that size
                    // still takes the in-memory path.
                    long fileSize = new FileInfo(file).Length;

                    // 🔥 SOGLIA PRESTAZIONALE: 5 Megabyte
                    if (fileSize <= (5 * 1024 * 1024))
                    {
                        // ✅ PERCORSO 1: File piccolo -> Caricamento rapido in RAM (MemoryStream)
                        byte[] fileBytes = File.ReadAllBytes(file);
                        // The whole file is read and closed here, so the file on disk is no longer
                        // open while the request is sent.
                        streamContentSource = new MemoryStream(fileBytes);
                        Debug.WriteLine($"HttpUpload> File piccolo ({fileSize} bytes). Uso MemoryStream.");
                    }
                    else
                    {
                        // ✅ PERCORSO 2: File voluminoso -> Flusso diretto da disco (FileStream) senza saturare la RAM
                        streamContentSource = new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.Read);
                        // FileShare.Read lets others read the file during the upload but blocks
                        // writers until finally disposes the stream.
                        Debug.WriteLine($"HttpUpload> File grande ({fileSize} bytes). Uso FileStream diretto.");
                    }

                    using (var multipartContent = new MultipartFormDataContent())
                    {
                        using (var streamContent = new System.Net.Http.StreamContent(streamContentSource))
                        {
                            // Only the last path segment is sent as the part's file name. For
                            // example, "C:\in\a.pdf" is sent as "a.pdf".
                            multipartContent.Add(streamContent, "file", Path.GetFileName(file));

                            using (var request = new System.Net.Http.HttpRequestMessage(System.Net.Http.HttpMethod.Post, url))
                            {
                                request.Content = multipartContent;

                                if (!string.IsNullOrEmpty(user))
                                {
                                    var credentials = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(user + ":" + password));
                                    request.Headers.Authorization = new AuthenticationHeaderValue("Basic", credentials);
                                }

                                // The request is awaited while the stream is still open. The
                                // usings must not close before this returns.
                                System.Net.Http.HttpResponseMessage response = await _uploadHttpClient.SendAsync(request);

                                if (response.IsSuccessStatusCode)
                                {
                                    GeneraCompletato(httpEvent, url, filePath, fileName, tag);
                                }
                                else
                                {
                                    int code = (int)response.StatusCode;
                                    string desc = response.ReasonPhrase ?? "Errore HTTP";

                                    // 🔍 Cattura il messaggio di errore testuale restituito dal server
                                    string serverMessage = response.Content.ReadAsStringAsync().Result;
                                    Debug.WriteLine("[SERVER ERROR] " + serverMessage);

                                    // The server's response body is added to the description in
                                    // the same "reason - body" form as HttpPostJson.
                                    GeneraErrore(httpEvent, url, filePath, fileName, code, desc + " - " + serverMessage, tag);
                                }
                            }
                        }
                    }
                }
                catch (System.Exception ex)
                {
                    // 🛡️ Estrazione InnerException corretta per far uscire "10061"
                    string message = ex.InnerException != null ? ex.InnerException.Message : ex.Message;
                    GeneraErrore(httpEvent, url, filePath, fileName, 16, message, tag);
                }
                finally
                {
                    // 🧹 Chiusura pulita ed immediata dello stream per liberare il file da Windows/Lock
                    if (streamContentSource != null)
                    {
                        // On the large-file path this releases the file handle. The in-memory
                        // stream is simply closed.
                        streamContentSource.Dispose();
                    }
                }
            });
        }

        /// <summary>
        /// Posts clientGuid, docId and pagine as text fields, together with up to three files sent
        /// as repeated parts named "files". Both callbacks carry the folder and name of fullFile1,
        /// even when that file was skipped.
        /// </summary>
        public void HttpUploadAnprima(string url, string clientGuid, string docId, int pagine, string fullFile1, object objHttpEvent, string fullFile2 = "", string fullFile3 = "", object tag = null, string user = "", string password = "")
        {
            if (objHttpEvent == null)
                return;

            DsHttpEventi httpEvent = (DsHttpEventi)objHttpEvent;

            // Creiamo la lista interna dei percorsi validi passati dal client VB6
            List<string> validPaths = new List<string> { fullFile1 };
            // Empty second and third paths are left out. fullFile1 is always listed, and a missing
            // or empty one is dropped later by the File.Exists check.
            if (!string.IsNullOrEmpty(fullFile2)) validPaths.Add(fullFile2);
            if (!string.IsNullOrEmpty(fullFile3)) validPaths.Add(fullFile3);

            Task.Run(async () =>
            {
                // These two values are computed once and used for every report from this call,
                // whether success or error.
                string filePath1 = Path.GetDirectoryName(fullFile1);
                string fileName1 = Path.GetFileName(fullFile1);

                // Every stream opened in the loop is tracked here, so finally can close each one
                // even if an exception stops the loop partway.
                List<FileStream> openedStreams = new List<FileStream>();

                try
                {
                    using (var multipartContent = new MultipartFormDataContent())
                    {
                        multipartContent.Add(new System.Net.Http.StringContent(clientGuid), "clientGuid");
                        multipartContent.Add(new System.Net.Http.StringContent(docId), "docId");
                        // The page count is sent as decimal text. For example, 12 becomes "12".
                        multipartContent.Add(new System.Net.Http.StringContent(pagine.ToString()), "pagine");

                        int fileAggiunti = 0;
                        foreach (string file in validPaths)
                        {
                            // A path that does not exist is skipped without any report. Only the
                            // case where all paths are missing is an error.
                            if (!File.Exists(file))
                                continue;

                            FileStream fileStream = new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.Read);
                            // The stream is registered right after opening, before anything else
                            // can throw, so it cannot escape disposal.
                            openedStreams.Add(fileStream);

                            System.Net.Http.StreamContent streamContent = new System.Net.Http.StreamContent(fileStream);
                            streamContent.Headers.ContentType = new System.Net.Http.Headers.MediaTypeHeaderValue("application/octet-stream");

                            // Each file becomes its own part under the same name "files". Three
                            // existing paths therefore produce three parts.
                            multipartContent.Add(streamContent, "files", Path.GetFileName(file));
                            fileAggiunti++;
                        }

                        if (fileAggiunti == 0)
                        {
                            // The error is reported only when none of the listed paths exists. The
                            // return still runs finally, which has nothing to close.
                            GeneraErrore(httpEvent, url, filePath1, fileName1, 16, "Nessun file valido trovato sui percorsi specificati.", tag);
                            return;
                        }

                        using (var request = new System.Net.Http.HttpRequestMessage(System.Net.Http.HttpMethod.Post, url))
                        {
                            request.Content = multipartContent;

                            if (!string.IsNullOrEmpty(user))
                            {
                                var credentials = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(user + ":" + password));
                                request.Headers.Authorization = new AuthenticationHeaderValue("Basic", credentials);
                            }

                            System.Net.Http.HttpResponseMessage response = await _uploadHttpClient.SendAsync(request);

                            if (response.IsSuccessStatusCode)
                            {
                                GeneraCompletato(httpEvent, url, filePath1, fileName1, tag);
                            }
                            else
                            {
                                int code = (int)response.StatusCode;
                                string desc = response.ReasonPhrase ?? "Errore HTTP Multipart";

                                // Unlike HttpUpload, no server body is read, so the description is
                                // only the reason phrase or the fallback text.
                                GeneraErrore(httpEvent, url, filePath1, fileName1, code, desc, tag);
                            }
                        }
                    }
                }
                catch (System.Exception ex)
                {
                    string message = ex.InnerException != null ? ex.InnerException.Message : ex.Message;
                    GeneraErrore(httpEvent, url, filePath1, fileName1, 16, message, tag);
                }
                finally
                {
                    foreach (var stream in openedStreams)
                    {
                        // Closing the streams here releases the locks on all the uploaded files,
                        // on every exit path.
                        stream.Dispose();
                    }
                }
            });
        }
        
        /// <summary>
        /// Uploads one page file as a part named "file" alongside clientGuid and docId. There is no
        /// pagine field, and the file is always streamed from disk whatever its size.
        /// </summary>
        public void HttpUploadPagina(string url, string clientGuid, string docId, string filePath, string fileName, object objHttpEvent, object tag = null, string user = "", string password = "")
        {
            if (objHttpEvent == null)
                return;

            DsHttpEventi httpEvent = (DsHttpEventi)objHttpEvent;

            Task.Run(async () =>
            {
                // The stream lives outside the try so that finally can close it after success,
                // after an HTTP error or after an exception.
                Stream fileStream = null;

                try
                {
                    string file = Path.Combine(filePath, fileName);

                    if (!File.Exists(file))
                    {
                        // The existence check runs before the multipart content is built, so a
                        // missing file is reported without opening anything.
                        GeneraErrore(httpEvent, url, filePath, fileName, 16, "File da caricare non trovato sul disco.", tag);
                        return;
                    }

                    using (var multipartContent = new MultipartFormDataContent())
                    {
                        multipartContent.Add(new System.Net.Http.StringContent(clientGuid), "clientGuid");
                        multipartContent.Add(new System.Net.Http.StringContent(docId), "docId");

                        // The file is opened only once the text fields are added. An exception
                        // before this point leaves the stream null for finally.
                        fileStream = new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.Read);

                        System.Net.Http.StreamContent streamContent = new System.Net.Http.StreamContent(fileStream);
                        streamContent.Headers.ContentType = new System.Net.Http.Headers.MediaTypeHeaderValue("application/octet-stream");

                        // UNICO singolo file associato alla chiave corretta "file" lato server
                        multipartContent.Add(streamContent, "file", Path.GetFileName(file));

                        using (var request = new System.Net.Http.HttpRequestMessage(System.Net.Http.HttpMethod.Post, url))
                        {
                            request.Content = multipartContent;

                            if (!string.IsNullOrEmpty(user))
                            {
                                var credentials = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(user + ":" + password));
                                request.Headers.Authorization = new AuthenticationHeaderValue("Basic", credentials);
                            }

                            System.Net.Http.HttpResponseMessage response = await _uploadHttpClient.SendAsync(request);
                            if (response.IsSuccessStatusCode)
                            {
                                GeneraCompletato(httpEvent, url, filePath, fileName, tag);
                            }
                            else
                            {
                                int code = (int)response.StatusCode;
                                string desc = response.ReasonPhrase ?? "Errore HTTP durante l'upload della pagina";
                                // The page upload reports only the reason phrase and does not read
                                // the server's response body.
                                GeneraErrore(httpEvent, url, filePath, fileName, code, desc, tag);
                            }
                        }
                    }
                }
                catch (System.Exception ex)
                {
                    string message = ex.InnerException != null ? ex.InnerException.Message : ex.Message;
                    GeneraErrore(httpEvent, url, filePath, fileName, 16, message, tag);
                }
                finally
                {
                    if (fileStream != null)
                    {
                        fileStream.Dispose();
                    }
                }
            });
        }

        // Helper Marshaling Asincrono
        private void GeneraCompletato(DsHttpEventi httpEvent, string url, string filePath, string fileName, object tag = null)
        {
            // BeginInvoke queues the callback and returns at once, so the background task never
            // waits for the client's handler. An exception thrown by the handler is caught and
            // only written to debug output, so it never reaches the message loop.
            _marshaler.BeginInvoke((MethodInvoker)delegate
            {
                try
                {
                    httpEvent.GeneraCompletato(url, filePath, fileName, tag);
                }
                catch (COMException ex)
                {
                    Debug.WriteLine("GeneraCompletato> COMException: " + ex.Message);
                }
                catch (Exception ex)
                {
                    Debug.WriteLine("GeneraCompletato> Errore nel dispatch verso VB6: " + ex.Message);
                }
            });
        }

        /// <summary>
        /// The same pattern as GeneraCompletato. statusCode is either the HTTP status or 16 for
        /// failures raised in code.
        /// </summary>
        private void GeneraErrore(DsHttpEventi httpEvent, string url, string filePath, string fileName, int statusCode, string description, object tag = null)
        {
            _marshaler.BeginInvoke((MethodInvoker)delegate
            {
                try
                {
                    // This call runs on the marshaler's thread, the same thread that created this
                    // instance.
                    httpEvent.GeneraErrore(url, filePath, fileName, statusCode, description, tag);
                }
                catch (COMException ex)
                {
                    Debug.WriteLine("GeneraErrore> COMException: " + ex.Message);
                }
                catch (Exception ex)
                {
                    Debug.WriteLine("GeneraErrore> Errore nel dispatch verso VB6: " + ex.Message);
                }
            });
        }
        /// <summary>
        /// One static client serves every instance and every operation, so connections are reused.
        /// Its default settings, including the 100-second timeout, apply to all requests.
        /// </summary>
        private static readonly System.Net.Http.HttpClient _uploadHttpClient = new System.Net.Http.HttpClient();

    }
}
