/*
 * Declares the operations that a COM-visible dual interface exposes: string escaping, Base64
 * conversion, and HTTP post, upload and download calls. Each HTTP method returns nothing and takes
 * an untyped objHttpEvent and tag, so how results are reported is left to the implementing class.
 */
using System;
using System.Security.Cryptography;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Runtime.InteropServices;

namespace GalneLio.HttpClient
{
    /// <summary>
    /// COM clients bind to this fixed Guid and, when early-bound, to the member order, so changing
    /// either breaks clients that are already compiled.
    /// </summary>
    [ComVisible(true)]
    [Guid("5a8f2c3d-9b1a-4e76-8f2c-3d9b1a4e768f")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IHttpClient
    {
        void Terminate();

        string EscapeDataString(string stringToEscape);
        string Base64Encode(string stringToEncode);
        string Base64Decode(string stringToDecode);

        /// <summary>
        /// The empty-string credential defaults are compiled into the callers, so changing them
        /// only affects callers that are rebuilt.
        /// </summary>
        void HttpPostJson(string url, string jsonPayload, object objHttpEvent, Object tag = null, string user = "", string password = "");

        void HttpUpload(string url, string filePath, string fileName, object objHttpEvent, object tag = null, string user = "", string password = "");
        void HttpDownload(string url, string filePath, string fileName, object objHttpEvent, object tag = null, string user = "", string password = "");

        /// <summary>
        /// Only fullFile1 is required; fullFile2 and fullFile3 default to empty strings.
        /// </summary>
        void HttpUploadAnprima(string url, string clientGuid, string docId, int pagine,
          string fullFile1, object objHttpEvent, string fullFile2 = "", string fullFile3 = "",
          object tag = null, string user = "", string password = "");
        void HttpUploadPagina(string url, string clientGuid, string docId, string filePath, string fileName,
       object objHttpEvent, object tag = null, string user = "", string password = "");
    }
}
