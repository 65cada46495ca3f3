// Stand-in for the COM client's VB6 event DLL FenroDorDllSignalREventi: the sink that a caller
// hands to GalneLio.SignalR.Manager. Each Genera* call and RuntimeError raise a .NET event.
namespace FenroDorDllSignalREventi
{
    public delegate void EventoHandler();
    public delegate void ClientInfoHandler(DsClientInfo ClientInfo);
    public delegate void ClientMessageHandler(DsClientMessage ClientMessage);
    public delegate void RuntimeErrorHandler(string Descrizione);

    public class DsClientInfo
    {
        public string ClientGuid, NomeMacchina, Utente, VersioneClient, ConnectionId, ConnectionRemoteIpAddress, IndirizzoRemoto, MacAddressRemoto;
        public bool Connesso, Autenticato, EmulaFronteRetro, InvioDocumentoCompleto;
    }

    public class DsClientMessage
    {
        public string ClientGuid, Comando;
    }

    public class DsSignalRErrore
    {
        public event RuntimeErrorHandler Errore;

        public void RuntimeError(string Descrizione)
        {
            Errore?.Invoke(Descrizione);
        }
    }

    public class DsSignalREventi
    {
        public event EventoHandler Connesso, Disconnesso;
        public event ClientInfoHandler ClientConnesso, ClientDisconnesso;
        public event ClientMessageHandler ClientMessage;

        public string FileLog { get; set; }
        public DsSignalRErrore Errore { get; } = new DsSignalRErrore();

        public DsClientInfo NewClientInfo() => new DsClientInfo();
        public DsClientMessage NewClientMessage() => new DsClientMessage();

        public void GeneraConnesso() => Connesso?.Invoke();
        public void GeneraDisconnesso() => Disconnesso?.Invoke();
        public void GeneraClientConnesso(ref DsClientInfo ClientInfo) => ClientConnesso?.Invoke(ClientInfo);
        public void GeneraClientDisconnesso(ref DsClientInfo ClientInfo) => ClientDisconnesso?.Invoke(ClientInfo);
        public void GeneraClientMessage(ref DsClientMessage ClientMessage) => this.ClientMessage?.Invoke(ClientMessage);
    }
}
