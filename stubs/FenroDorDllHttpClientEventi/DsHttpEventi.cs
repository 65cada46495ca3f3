// Stand-in for DsHttpEventi of the COM client's VB6 DLL FenroDorDllHttpClientEventi: the event sink
// that a caller hands to GalneLio.HttpClient.HttpClient. Each Genera* call raises the .NET event.
namespace FenroDorDllHttpClientEventi
{
    public delegate void CompletatoHandler(string url, string filePath, string fileName, object tag);
    public delegate void ErroreHandler(string url, string filePath, string fileName, int statusCode, string description, object tag);

    public class DsHttpEventi
    {
        public event CompletatoHandler Completato;
        public event ErroreHandler Errore;

        public void GeneraCompletato(string url, string filePath, string fileName, object tag)
        {
            Completato?.Invoke(url, filePath, fileName, tag);
        }

        public void GeneraErrore(string url, string filePath, string fileName, int statusCode, string description, object tag)
        {
            Errore?.Invoke(url, filePath, fileName, statusCode, description, tag);
        }
    }
}
