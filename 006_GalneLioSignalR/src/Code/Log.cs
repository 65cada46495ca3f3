/*
 * Writes timestamped lines to one text file per weekday, named from a base name plus the
 * day-of-week number, so the same seven files rotate from week to week. The constructor makes sure
 * the folder exists and opens today's file. Each EventoLog call checks whether the calendar date
 * has changed and, if it has, closes the writer and reopens the file for the new day before
 * writing. One lock guards the writer for both logging and Dispose, and after Dispose every
 * logging call returns without writing.
 */
namespace GalneLio.SignalR.Code
{
    using System;
    using System.Diagnostics;
    using System.IO;
    using System.Text;

    public class Log : IDisposable
    {
        private readonly string _percorsoLog;
        private readonly string _nomeLogBase;
        /// <summary>
        /// Local calendar date of the open file; every write compares it with today to decide
        /// whether to switch files.
        /// </summary>
        private DateTime _dataInizializzazione;
        private StreamWriter _sWriter;

        public string File { get; private set; }

        public readonly string EstensioneLog = ".txt";

        public Log(string percorsoLog, string nomeLogBase)
        {
            _nomeLogBase = nomeLogBase;
            _percorsoLog = percorsoLog;
            try
            {
                // Folder creation errors are swallowed here; if the folder is still missing, the
                // failure surfaces when OpenLogFile opens the stream.
                if (!Directory.Exists(_percorsoLog))
                {
                    Directory.CreateDirectory(_percorsoLog);
                }
            }
            catch
            {
                // ignora
            }

            _sWriter = OpenLogFile();
        }

        private StreamWriter OpenLogFile()
        {
            _dataInizializzazione = DateTime.Now.Date;

            // The weekday number runs from 0 (Sunday) to 6, so base "app" on a Wednesday gives
            // "app_3.txt" and the same names come back every week.
            string nomeFileLog = string.Format("{0}_{1}{2}",
                _nomeLogBase,
                (short)_dataInizializzazione.DayOfWeek,
                EstensioneLog
            );

            string percorsoCompleto = Path.Combine(_percorsoLog, nomeFileLog);
            FileInfo fi = new FileInfo(percorsoCompleto);
            bool nuovoFile = !fi.Exists;

            // A file last written on another date is last week's file for this weekday, so it is
            // deleted and started again; a file already written today is appended to, for example
            // after a process restart.
            if (fi.Exists && fi.LastWriteTime.Date != _dataInizializzazione)
            {
                fi.Delete();
                nuovoFile = true;
            }

            // OpenOrCreate plus the seek to the end appends to an existing file; FileShare.Read
            // lets other processes read the log while it stays open.
            FileStream fs = new FileStream(fi.FullName, FileMode.OpenOrCreate, FileAccess.Write, FileShare.Read);
            fs.Seek(0, SeekOrigin.End);

            // AutoFlush pushes each line to the file as it is written, with no explicit flush
            // needed.
            StreamWriter sw = new StreamWriter(fs, Encoding.UTF8) { AutoFlush = true };

            // The header and separator go only at the top of a file that was just created or
            // restarted.
            if (nuovoFile)
            {
                DateTime ora = DateTime.Now;
                sw.WriteLine(string.Format("[SYS] {0:yyyy/MM/dd} {1:HH.mm.ss.fff} FILE LOG DEL {2} {3} {4} {5}",
                    _dataInizializzazione, ora, _dataInizializzazione.ToString("dddd"), _dataInizializzazione.Day, _dataInizializzazione.ToString("MMMM"), _dataInizializzazione.Year));
                sw.WriteLine(string.Empty.PadRight(80, '='));
            }

            File = fi.FullName;

            return sw;
        }

        public void EventoLog(string descrizione, enmTipoEvento tipoEvento)
        {
            lock (_lockObj)
            {
                // Se _sWriter non è inizializzato, esci senza lanciare errori
                if (_sWriter == null)
                {
                    return;
                }

                DateTime now = DateTime.Now;
                // The first write after midnight moves output to the new weekday's file; the check
                // happens only here, so an idle logger keeps the old file open until its next
                // call.
                if (now.Date != _dataInizializzazione)
                {
                    _sWriter.Close();
                    _sWriter = OpenLogFile(); // Rigiro il nuovo file di log
                }

                string tipoEventoNome;
                switch (tipoEvento)
                {
                    case enmTipoEvento.Debug:
                        tipoEventoNome = "DBG";
                        break;

                    case enmTipoEvento.Avviso:
                        tipoEventoNome = "WRN";
                        break;

                    case enmTipoEvento.Errore:
                        tipoEventoNome = "ERR";
                        break;

                    case enmTipoEvento.Informazione:
                        tipoEventoNome = "INF";
                        break;

                    default:
                        tipoEventoNome = "UNK";
                        break;
                }

                _sWriter.WriteLine(string.Format("[{0}] {1:HH.mm.ss.fff} {2}", tipoEventoNome, now, descrizione));
            }
        }

        /// <summary>
        /// Registra un errore ed i relativi dettagli tecnici dell'eccezione specificata.
        /// </summary>
        /// <param name="descrizione">Descrizione custom aggiuntiva (può essere null o vuota).</param>
        /// <param name="ex">L'eccezione catturata dal blocco try-catch.</param>
        public void EventoLog(string descrizione, Exception ex)
        {
            if (ex == null)
            {
                // Fallback sicurezza in caso di chiamata errata con eccezione nulla
                EventoLog(descrizione, enmTipoEvento.Errore);
                return;
            }

            // Builds one multi-line entry: the optional description, the exception message, the
            // inner exception's message (one level only) and the stack trace, all under a single
            // ERR timestamp.
            StringBuilder sbLog = new StringBuilder();

            // Se c'è una descrizione personalizzata, la aggiungiamo all'inizio
            if (!string.IsNullOrWhiteSpace(descrizione))
            {
                sbLog.AppendLine(descrizione);
            }

            // Aggiunta dettagli principali dell'eccezione
            sbLog.AppendLine("[Eccezione] " + ex.Message);

            // Aggiunta dettagli dell'InnerException (se presente, utile per eccezioni avvolte)
            if (ex.InnerException != null)
            {
                sbLog.AppendLine("[InnerException] " + ex.InnerException.Message);
            }

            // Aggiunta tracciato stack (utilissimo per il debug)
            sbLog.Append("[StackTrace] " + ex.StackTrace);

            // Invia il report completo al metodo base marchiandolo come errore
            EventoLog(sbLog.ToString(), enmTipoEvento.Errore);
        }

        public void Dispose()
        {
            lock (_lockObj)
            {
                if (_sWriter != null)
                {
                    try
                    {
                        _sWriter.Close();        // Forza lo svuotamento del buffer interno su disco
                        _sWriter.Dispose();      // Libera l'handle nativo
                    }
                    catch
                    {
                        // ignora
                    }
                    finally
                    {
                        // With the field cleared, later EventoLog calls hit the null check and
                        // return without writing.
                        _sWriter = null;         // Impedisce l'uso accidentale da parte di thread paralleli
                    }
                }
            }
        }

        /// <summary>
        /// Field initializers run before the constructor body wherever they are declared, so the
        /// lock exists before the constructor calls OpenLogFile.
        /// </summary>
        private readonly object _lockObj = new object();
    }

    /// <summary>
    /// Each value maps to a three-letter tag in EventoLog; any value outside these four is written
    /// as "UNK".
    /// </summary>
    public enum enmTipoEvento
    {
        Debug,
        Avviso,
        Errore,
        Informazione
    }
}
