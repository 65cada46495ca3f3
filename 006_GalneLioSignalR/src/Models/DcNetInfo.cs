/*
 * Holds the details of a remote client as received in the hub's ClientConnected and
 * ClientDisconnected messages, where SignalR deserializes the message argument into it. Strings
 * default to empty and flags to false, so fields missing from the message keep those values.
 * CopyToClientInfo then moves all twelve values onto a DsClientInfo object that the VB6 event sink
 * creates, which is the type the sink's events take.
 */
namespace GalneLio.SignalR.Models
{
    using FenroDorDllSignalREventi;

    internal class DcNetInfo
    {
        public string ClientGuid { get; set; } = string.Empty;
        public string NomeMacchina { get; set; } = string.Empty;
        public string Utente { get; set; } = string.Empty;
        public string VersioneClient { get; set; } = string.Empty;
        public string ConnectionId { get; set; } = string.Empty;
        public string ConnectionRemoteIpAddress { get; set; } = string.Empty;
        public string IndirizzoRemoto { get; set; } = string.Empty;
        public string MacAddressRemoto { get; set; } = string.Empty;
        public bool Connesso { get; set; } = false;
        public bool Autenticato { get; set; } = false;
        public bool EmulaFronteRetro { get; set; } = false;
        public bool InvioDocumentoCompleto { get; set; } = false;

        /// <summary>
        /// Fills an object it is given rather than returning a new one, because the target instance
        /// must come from the sink's NewClientInfo.
        /// </summary>
        public void CopyToClientInfo(DsClientInfo ClientInfo) 
        {
            ClientInfo.ClientGuid = this.ClientGuid;
            ClientInfo.NomeMacchina = this.NomeMacchina;
            ClientInfo.Utente = this.Utente;
            ClientInfo.VersioneClient = this.VersioneClient;
            ClientInfo.ConnectionId = this.ConnectionId;
            ClientInfo.ConnectionRemoteIpAddress = this.ConnectionRemoteIpAddress;
            ClientInfo.IndirizzoRemoto = this.IndirizzoRemoto;
            ClientInfo.MacAddressRemoto = this.MacAddressRemoto;
            ClientInfo.Connesso = this.Connesso;
            ClientInfo.Autenticato = this.Autenticato;
            ClientInfo.EmulaFronteRetro = this.EmulaFronteRetro;
            ClientInfo.InvioDocumentoCompleto = this.InvioDocumentoCompleto;
        }
    }
}
