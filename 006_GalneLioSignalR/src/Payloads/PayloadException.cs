/*
 * Error report the hub pushes as "PortalException"; an Unauthorized StatusCode makes the manager
 * disconnect, and Message is passed on to VB6.
 */
namespace GalneLio.SignalR.Payloads
{
    using System.Net;

    public class PayloadException : IPayload
    {
        #region "Property"

        public string NomeServer { get; set; } = string.Empty;
        public string ClientGuid { get; set; } = string.Empty;
        public string Command { get; set; } = "Exception";
        public HttpStatusCode StatusCode { get; set; } = HttpStatusCode.InternalServerError;
        public string Message { get; set; } = string.Empty;

        #endregion
    }
}
