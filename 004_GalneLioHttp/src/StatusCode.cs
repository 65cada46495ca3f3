/*
 * Names the outcome of a request with one enum that reuses the numbers of System.Net's
 * WebExceptionStatus and HttpStatusCode, so a value of either can be cast straight to StatusCode.
 */
using System.Net;

namespace GalneLio.Http
{
    /// <summary>
    /// Stato di una richiesta: un codice HTTP (HttpStatusCode) oppure, quando non arriva risposta,
    /// lo stato dell'eccezione (WebExceptionStatus). I due insiemi di valori non si sovrappongono.
    /// </summary>
    public enum StatusCode
    {
        /// <summary>
        /// Success is 0 in WebExceptionStatus, and the members from here through
        /// RequestProhibitedByProxy keep that enum's numbers 0 to 20 in the same order.
        /// </summary>
        Success = WebExceptionStatus.Success,
        NameResolutionFailure = WebExceptionStatus.NameResolutionFailure,
        ConnectFailure = WebExceptionStatus.ConnectFailure,
        ReceiveFailure = WebExceptionStatus.ReceiveFailure,
        SendFailure = WebExceptionStatus.SendFailure,
        PipelineFailure = WebExceptionStatus.PipelineFailure,
        RequestCanceled = WebExceptionStatus.RequestCanceled,
        ProtocolError = WebExceptionStatus.ProtocolError,
        ConnectionClosed = WebExceptionStatus.ConnectionClosed,
        TrustFailure = WebExceptionStatus.TrustFailure,
        SecureChannelFailure = WebExceptionStatus.SecureChannelFailure,
        ServerProtocolViolation = WebExceptionStatus.ServerProtocolViolation,
        KeepAliveFailure = WebExceptionStatus.KeepAliveFailure,
        Pending = WebExceptionStatus.Pending,
        Timeout = WebExceptionStatus.Timeout,
        ProxyNameResolutionFailure = WebExceptionStatus.ProxyNameResolutionFailure,
        UnknownError = WebExceptionStatus.UnknownError,
        MessageLengthLimitExceeded = WebExceptionStatus.MessageLengthLimitExceeded,
        CacheEntryNotFound = WebExceptionStatus.CacheEntryNotFound,
        RequestProhibitedByCachePolicy = WebExceptionStatus.RequestProhibitedByCachePolicy,
        RequestProhibitedByProxy = WebExceptionStatus.RequestProhibitedByProxy,
        /// <summary>
        /// OK takes HttpStatusCode.OK, 200, the only HTTP code named here; any other HTTP code cast
        /// to StatusCode is an unnamed value whose ToString gives the bare number, for example 404
        /// gives "404".
        /// </summary>
        OK = HttpStatusCode.OK
    }
}
