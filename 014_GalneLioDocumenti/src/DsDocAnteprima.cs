using System.IO;

namespace GalneLioDocumenti
{
    /// <summary>
    /// Il documento mostrato in anteprima, letto dal suo file di intestazione: an INI with
    /// [Proprieta] Id (and Descrizione, the Id when missing). Its pages are in Percorso\Id, where
    /// Percorso is the folder of the header file.
    /// </summary>
    public class DsDocAnteprima
    {
        public DsDocAnteprima(string fileIntestazione)
        {
            var ini = new GalneLioFileIni.DsFileIni();
            Proprieta = new DsProprieta
            {
                Id = ini.ReadIniString(fileIntestazione, "Proprieta", "Id", "", 255),
                FileIntestazione = new DsFileIntestazione { Percorso = Path.GetDirectoryName(Path.GetFullPath(fileIntestazione)) }
            };
            Proprieta.Descrizione = ini.ReadIniString(fileIntestazione, "Proprieta", "Descrizione", Proprieta.Id, 255);
        }

        public DsProprieta Proprieta { get; }
        public DsPagine Pagine { get; } = new DsPagine();
    }

    public class DsProprieta
    {
        public string Id { get; set; }
        public string Descrizione { get; set; }
        public DsFileIntestazione FileIntestazione { get; set; }
    }

    public class DsFileIntestazione
    {
        /// <summary>The folder that holds the header file.</summary>
        public string Percorso { get; set; }
    }

    /// <summary>The document's pages, counted as they are listed.</summary>
    public class DsPagine
    {
        public int Count { get; private set; }

        /// <summary>Adds a page and returns its number.</summary>
        public int Nuova() => ++Count;
    }
}
