// Stand-in for the VelviDor document server (a server that commands other machines; not rebuilt).
// Start: MONO_IOMAP=all mono DocumentServer.exe --port 5550 --utenti "anna,luca" --licenze 1
//          [--nome Server1] [--versione 01.00.01] [--ping 20] [--documento <folder>]... [--collegato <folder>]...
// It listens on 127.0.0.1, speaks with 007's texts and prints every message it receives ("<") and
// sends (">"). Handshake: asks Utente, MacAddress, Licenza and Versione, sends NomeServer and
// VersioneServer, then UtenteNonAccettato when the user is not among --utenti, LicenzeInsufficienti
// when the --licenze seats are all taken, else UtenteAccettato. Once the client confirms, the
// documents are sent in order (--collegato marks a linked one), then it pings every --ping seconds
// of silence and answers the client's pings.
// A document folder holds the header (the *.ini file with [Proprieta] Id), optionally a body
// (*.corpo) and a script (*.script), and the pages (*.vds, *.dpg) sent in name order, gzipped when
// the client uses compression.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using FenroDor.TcpUdt;

static class Program
{
    const string Separatore = "[%$&]";
    static readonly DsTcpUdtComandi Comandi = new DsTcpUdtComandi();
    static readonly Dictionary<string, string> Opzioni = new Dictionary<string, string>();
    static readonly List<KeyValuePair<string, bool>> Documenti = new List<KeyValuePair<string, bool>>();
    static int _postiOccupati;

    static void Main(string[] args)
    {
        for (int i = 0; i + 1 < args.Length; i += 2)
        {
            string nome = args[i].TrimStart('-');
            if (nome == "documento" || nome == "collegato") Documenti.Add(new KeyValuePair<string, bool>(args[i + 1], nome == "collegato"));
            else Opzioni[nome] = args[i + 1];
        }
        var listener = new TcpListener(IPAddress.Loopback, int.Parse(Opzione("port", "5550")));
        listener.Start();
        Console.WriteLine("In ascolto su 127.0.0.1:" + Opzione("port", "5550"));
        while (true)
        {
            TcpClient client = listener.AcceptTcpClient();
            new Thread(() => Servi(new Sessione(client))) { IsBackground = true }.Start();
        }
    }

    static string Opzione(string nome, string predefinito) => Opzioni.TryGetValue(nome, out string v) ? v : predefinito;

    static void Servi(Sessione s)
    {
        bool accettato = false;
        try
        {
            var q = Comandi.ServerToClient.Richieste;
            var i = Comandi.ServerToClient.Informa;
            string utente = s.Chiedi(q.Utente, Comandi.ClientToServer.Risposte.Utente);
            s.Chiedi(q.MacAddress, Comandi.ClientToServer.Risposte.MacAddress);
            s.Chiedi(q.Licenza, Comandi.ClientToServer.Risposte.Licenza);
            s.Chiedi(q.Versione, Comandi.ClientToServer.Risposte.Versione);
            s.Invia(i.NomeServer + Opzione("nome", "DocumentServer"));
            s.Invia(i.VersioneServer + Opzione("versione", "01.00.01"));
            if (!Opzione("utenti", "").Split(',').Contains(utente))
            {
                s.Invia(i.UtenteNonAccettato);
                s.Ricevi(5000);
                return;
            }
            lock (Opzioni)
            {
                accettato = _postiOccupati < int.Parse(Opzione("licenze", "1"));
                if (accettato) _postiOccupati++;
            }
            if (!accettato)
            {
                s.Invia(i.LicenzeInsufficienti + Opzione("licenze", "1"));
                s.Ricevi(5000);
                return;
            }
            s.Invia(i.UtenteAccettato);
            s.Attendi(Comandi.ClientToServer.Informa.ConfermoConnessione);
            foreach (var documento in Documenti) InviaDocumento(s, documento.Key, documento.Value);
            int ping = int.Parse(Opzione("ping", "20")) * 1000;
            while (true)
            {
                string messaggio = s.Ricevi(ping);
                if (messaggio == null || messaggio == Comandi.ClientToServer.Informa.Ping) s.Invia(i.Ping);
                else if (messaggio == Comandi.ClientToServer.Informa.Arrivederci) return;
            }
        }
        catch (Exception ex) when (ex is IOException || ex is SocketException || ex is ObjectDisposedException)
        {
            Console.WriteLine("Connessione chiusa: " + ex.Message);
        }
        finally
        {
            if (accettato) lock (Opzioni) _postiOccupati--;
            s.Chiudi();
        }
    }

    static void InviaDocumento(Sessione s, string cartella, bool collegato)
    {
        var q = Comandi.ClientToServer.Richieste;
        string[] file = Directory.GetFiles(cartella).OrderBy(f => f, StringComparer.Ordinal).ToArray();
        string intestazione = file.First(f => f.EndsWith(".ini", StringComparison.OrdinalIgnoreCase));
        string corpo = file.FirstOrDefault(f => f.EndsWith(".corpo", StringComparison.OrdinalIgnoreCase));
        string script = file.FirstOrDefault(f => f.EndsWith(".script", StringComparison.OrdinalIgnoreCase));
        var info = new DsTcpUdtInfoDocumento1
        {
            IdDocumento = new GalneLioFileIni.DsFileIni().ReadIniString(intestazione, "Proprieta", "Id", "", 255),
            NomeIntestazione = Path.GetFileName(intestazione),
            DimensioneIntestazione = new FileInfo(intestazione).Length,
            NomeCorpo = corpo == null ? "" : Path.GetFileName(corpo),
            DimensioneCorpo = corpo == null ? 0 : new FileInfo(corpo).Length,
            NomeScript = script == null ? "" : Path.GetFileName(script),
            DimensioneScript = script == null ? 0 : new FileInfo(script).Length,
            Collegato = collegato
        };

        s.Annullato = false;
        s.Invia(Comandi.ServerToClient.Richieste.RichiestaInvioDocumento);
        s.Attendi(q.InfoDocumento1DaRicevere);
        s.Invia(Comandi.ServerToClient.Risposte.InfoDocumento1 + info.ConvertiInStringa());
        foreach (var parte in new[] { Tuple.Create(script, q.InviamiScript), Tuple.Create(corpo, q.InviamiCorpo), Tuple.Create(intestazione, q.InviamiIntestazione) })
        {
            if (parte.Item1 == null) continue;
            s.Attendi(parte.Item2);
            s.InviaByte(File.ReadAllBytes(parte.Item1));
            s.Attendi(Comandi.ClientToServer.Informa.FileRicevutoCorrettamente);
        }

        string[] pagine = file.Where(f => f.EndsWith(".vds", StringComparison.OrdinalIgnoreCase) || f.EndsWith(".dpg", StringComparison.OrdinalIgnoreCase)).ToArray();
        if (pagine.Length == 0) s.Invia(Comandi.ServerToClient.Informa.DocumentoVuoto + info.IdDocumento);
        foreach (string pagina in pagine)
        {
            if (s.Annullato) break;
            byte[] dati = File.ReadAllBytes(pagina);
            if (s.UsaCompressione) dati = Comprimi(dati);
            var infoFile = new DsTcpUdtInfoFile1 { Nome = Path.GetFileName(pagina), Dimensione = dati.Length, MagicNumber = dati.Take(2).ToArray() };
            s.Invia(Comandi.ServerToClient.Richieste.RichiestaInvioFile);
            s.Attendi(q.InfoFile1DaRicevere);
            s.Invia(Comandi.ServerToClient.Risposte.InfoFile1 + infoFile.ConvertiInStringa());
            s.Attendi(q.InviamiFile);
            s.InviaByte(dati);
            s.Attendi(Comandi.ClientToServer.Informa.FileRicevutoCorrettamente);
        }
        s.Invia(Comandi.ServerToClient.Informa.FineInvioDocumento);
    }

    static byte[] Comprimi(byte[] dati)
    {
        using (var ms = new MemoryStream())
        {
            using (var gz = new GZipStream(ms, CompressionMode.Compress)) gz.Write(dati, 0, dati.Length);
            return ms.ToArray();
        }
    }

    /// <summary>One client's connection: framed text messages both ways, raw bytes from the server.</summary>
    sealed class Sessione
    {
        private readonly TcpClient _client;
        private readonly NetworkStream _stream;
        private string _buffer = "";
        public bool UsaCompressione;
        public bool Annullato;

        public Sessione(TcpClient client)
        {
            _client = client;
            _stream = client.GetStream();
            Console.WriteLine("Connesso: " + client.Client.RemoteEndPoint);
        }

        public void Invia(string messaggio)
        {
            Console.WriteLine("> " + messaggio);
            byte[] b = Encoding.ASCII.GetBytes(messaggio + Separatore);
            _stream.Write(b, 0, b.Length);
        }

        public void InviaByte(byte[] dati)
        {
            Console.WriteLine("> " + dati.Length + " byte");
            _stream.Write(dati, 0, dati.Length);
        }

        /// <summary>The next message, or null when none came within the time; throws once the client has gone.</summary>
        public string Ricevi(int millisecondi = Timeout.Infinite)
        {
            int separatore;
            while ((separatore = _buffer.IndexOf(Separatore, StringComparison.Ordinal)) < 0)
            {
                if (!_client.Client.Poll(millisecondi == Timeout.Infinite ? -1 : millisecondi * 1000, SelectMode.SelectRead)) return null;
                byte[] b = new byte[8192];
                int letti = _stream.Read(b, 0, b.Length);
                if (letti == 0) throw new IOException("il client ha chiuso la connessione");
                _buffer += Encoding.ASCII.GetString(b, 0, letti);
            }
            string messaggio = _buffer.Substring(0, separatore);
            _buffer = _buffer.Substring(separatore + Separatore.Length);
            Console.WriteLine("< " + messaggio);
            var i = Comandi.ClientToServer.Informa;
            if (messaggio.StartsWith(i.UsaCompressione, StringComparison.Ordinal)) UsaCompressione = messaggio.Substring(i.UsaCompressione.Length) != "0";
            if (messaggio == i.AnnullaOperazione) Annullato = true;
            return messaggio;
        }

        /// <summary>Waits for the message that begins with atteso and returns its value.</summary>
        public string Attendi(string atteso)
        {
            string messaggio;
            while (!(messaggio = Ricevi()).StartsWith(atteso, StringComparison.Ordinal))
                if (messaggio == Comandi.ClientToServer.Informa.Arrivederci) throw new IOException("il client ha chiuso la sessione");
            return messaggio.Substring(atteso.Length);
        }

        public string Chiedi(string richiesta, string risposta)
        {
            Invia(richiesta);
            return Attendi(risposta);
        }

        public void Chiudi()
        {
            _client.Close();
            Console.WriteLine("Disconnesso");
        }
    }
}
