using System;
using System.IO;
using System.Text;

namespace FenroDor.Log
{
	/// <summary>
	/// Classe per la gestione dei log.
	///
	/// I log vengono salvati in un file di testo nella cartella specificata in fase di istanziazione.
	/// Il formato del nome del file è il seguente:
	///     NomeLog_NumeroDelGiornoDellaSettimanaInBase0.txt, dove NomeLog è il nome passato al costruttore.
	///
	/// All'avvio viene cancellato il file di log con lo stesso nome, se questo non è del giorno corrente.
	/// Durante l'esecuzione, se rileva un cambio di data sovrascrive il log esistente (se nominalmente presente).
	/// </summary>
	public class DsLog : IDisposable
	{
		// Campi
		private readonly string _percorsoLog;
		private readonly string _nomeLogBase;
		private DateTime _dataInizializzazione;
		private StreamWriter _sWriter;
		public readonly string EstensioneLog = ".txt";

		// Oggetto lock
		private readonly object _lockObj = new object();

		// Costruttore
		public DsLog(string percorsoLog, string nomeLogBase)
		{
			_percorsoLog = percorsoLog;
			_nomeLogBase = nomeLogBase;

			try
			{
				// Controlla se la cartella esiste e la crea se necessario
				if (!Directory.Exists(_percorsoLog))
				{
					Directory.CreateDirectory(_percorsoLog);
				}
			}
			catch
			{
				// Non bloccare l'inizializzazione se la cartella non può essere creata
			}

			// If the folder could not be created, opening the file throws here and the constructor
			// fails.
			_sWriter = OpenLogFile();
		}

		/// <summary>
		/// Apre (o crea) il file di log per il giorno corrente.
		/// Gestisce rotazione del log: se il file esiste ma è di un giorno precedente lo cancella.
		/// </summary>
		private StreamWriter OpenLogFile()
		{
			// Records the day this writer belongs to; EventoLog compares each entry's date against
			// it to decide when to switch files, so it must be set before any write.
			_dataInizializzazione = DateTime.Now.Date;

			// Nome file: nome base + giorno della settimana + estensione
			string nomeFile = string.Format("{0}_{1}{2}", _nomeLogBase, (short)_dataInizializzazione.DayOfWeek, EstensioneLog);
			FileInfo fi = new FileInfo(Path.Combine(_percorsoLog, nomeFile));

			// Flag per indicare se il file è stato creato ex novo
			bool f_file_nuovo = !fi.Exists;

			// Se il file esiste, verifica che sia del giorno corrente
			if (fi.Exists)
			{
				// A same-named file last written on an earlier date is last week's log for this
				// weekday, so it is removed to keep at most seven files in rotation.
				if (fi.LastWriteTime.Date != _dataInizializzazione)
				{
					fi.Delete(); // Cancella il file se non è del giorno corrente
					f_file_nuovo = true;
				}
			}

			// Lo StreamWriter chiude il FileStream quando viene a sua volta chiuso
			FileStream fsLog = new FileStream(fi.FullName, FileMode.OpenOrCreate, FileAccess.Write, FileShare.Read);
			// OpenOrCreate keeps existing content, so without this seek new entries would
			// overwrite today's file from the start.
			fsLog.Seek(0, SeekOrigin.End); // Posizionati alla fine del file

			// AutoFlush pushes each line to disk immediately, so other readers (FileShare.Read)
			// see entries as they are written.
			StreamWriter stLog = new StreamWriter(fsLog, Encoding.UTF8)
			{
				AutoFlush = true
			};

			// Se il file è nuovo, scrivi l'intestazione
			if (f_file_nuovo)
			{
				DateTime now = DateTime.Now;
				stLog.WriteLine(string.Format("[SYS] {0:yyyy/MM/dd} {1:HH.mm.ss.fff} FILE LOG DI {2} {3} {4} {5}",
					_dataInizializzazione, now,
					_dataInizializzazione.ToString("dddd"),
					_dataInizializzazione.Day,
					_dataInizializzazione.ToString("MMMM"),
					_dataInizializzazione.Year));
				stLog.WriteLine("================================================================================");
			}

			return stLog;
		}

		public void EventoLog(string descrizione, enmTipoEvento tipoEvento)
		{
			lock (_lockObj)
			{
				// After Dispose the writer is null and entries are silently dropped.
				if (_sWriter == null) return;

				DateTime now = DateTime.Now;

				// Cambio log se ci sono le condizioni all'interno di un lock
				if (now.Date != _dataInizializzazione)
				{
					// Rotation happens inside the lock so no other thread writes to the closed
					// writer; entries stay in the day they were timestamped.
					_sWriter.Close();
					_sWriter = OpenLogFile();
				}

				string descr;
				switch (tipoEvento)
				{
					case enmTipoEvento.Debug:		descr = "DBG"; break;
					case enmTipoEvento.Avviso:		descr = "WRN"; break;
					case enmTipoEvento.Errore:		descr = "ERR"; break;
					case enmTipoEvento.Informazione: descr = "INF"; break;
					default:						descr = "UNK"; break;
				}

				_sWriter.WriteLine(string.Format("[{0}] {1:HH.mm.ss.fff} {2}",
					descr, now, descrizione));
			}
		}

		/// <summary>
		/// Registra una eccezione nel log con livello Errore.
		/// </summary>
		/// <param name="descrizione">Descrizione dell'errore (es. "Errore salvataggio gruppo 'X'")</param>
		/// <param name="ex">Eccezione da registrare. Se null viene registrato senza dettagli.</param>
		public void EventoLog(string descrizione, Exception ex)
		{
			// A null exception still produces a plain Errore entry with only the description.
			if (ex == null)
			{
				EventoLog(descrizione, enmTipoEvento.Errore);
				return;
			}

			var sb = new StringBuilder();
			if (!string.IsNullOrWhiteSpace(descrizione))
				sb.AppendLine(descrizione);

			sb.AppendLine("[Eccezione] " + ex.Message);

			if (ex.InnerException != null)
				sb.AppendLine("[InnerException] " + ex.InnerException.Message);

			// Append rather than AppendLine so WriteLine adds the only final newline; a null
			// StackTrace yields an empty field.
			sb.Append("[StackTrace] " + ex.StackTrace);

			EventoLog(sb.ToString(), enmTipoEvento.Errore);
		}

		public void Dispose()
		{
			lock (_lockObj)
			{
				if (_sWriter != null)
				{
					try
					{
						_sWriter.Close();
						// Dispose after Close is redundant but harmless; the writer is cleared in
						// finally even if closing throws.
						_sWriter.Dispose();
					}
					catch { }
					finally
					{
						_sWriter = null;
					}
				}
			}
		}
	}

	// Tipi di evento
	public enum enmTipoEvento
	{
		Debug,
		Avviso,
		Errore,
		Informazione
	}
}
