/*
 * Loose shape used to check that a JSON payload parses and to read its ClientGuid and Command;
 * Data accepts any JSON value.
 */
namespace GalneLio.SignalR.Payloads
{
    internal class PayloadRawCommand : IPayload
    {
        #region "Property"

        public string NomeServer { get; set; } = string.Empty;
        public string ClientGuid { get; set; } = string.Empty;
        public string Command { get; set; } = string.Empty;
        public object? Data { get; set; } = null;

        #endregion
    }
}
