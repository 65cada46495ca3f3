using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Windows.Forms;

namespace FenroDor.Localize
{
    /// <summary>
    /// Testi dell'interfaccia per chiave. La chiave è il nome di un membro di enumerazione (passato
    /// come valore) oppure una stringa (Name di un form o di un controllo, "str_PaginaDi", ...).
    /// I testi stanno nel file Testi.txt incluso nella libreria: una riga per chiave,
    /// Chiave TAB Testo [TAB Descrizione [TAB Suggerimento]]. Una descrizione mancante vale il testo,
    /// un suggerimento mancante vale la descrizione; una chiave senza voce restituisce la chiave.
    /// </summary>
    public class DsLocalize
    {
        public enum DsLocalizeZoomModalita
        {
            zmPrevValue,
            zmAdjustWindow,
            zmAdjutsWidth,
            zmAdjustHeight
        }

        public enum DsLocalizeCommonError
        {
            emxID_NotVldFile
        }

        public enum DsLocalizeCommonButton
        {
            cbOK,
            cbCancel,
            hdcb_Ok,
            hdcb_Annulla
        }

        private readonly Dictionary<string, string[]> _voci = new Dictionary<string, string[]>(StringComparer.Ordinal);

        public DsLocalize()
        {
            using (var stream = typeof(DsLocalize).Assembly.GetManifestResourceStream("FenroDor.Localize.Testi.txt"))
            using (var reader = new StreamReader(stream, Encoding.UTF8))
            {
                string riga;
                while ((riga = reader.ReadLine()) != null)
                {
                    if (riga.Trim().Length == 0 || riga.StartsWith("#")) continue;
                    string[] campi = riga.Split('\t');
                    _voci[campi[0]] = campi;
                }
            }
        }

        private string Voce(object key, int campo)
        {
            // Un membro di enumerazione vale per il suo nome.
            string chiave = Convert.ToString(key);
            if (!_voci.TryGetValue(chiave, out string[] campi)) return chiave;
            for (int i = Math.Min(campo, campi.Length - 1); i >= 1; i--)
                if (campi[i].Length > 0) return campi[i];
            return chiave;
        }

        /// <summary>Il testo breve (didascalia) della chiave.</summary>
        public string GetString(object key) => Voce(key, 1);

        /// <summary>Il testo lungo della chiave, con gli argomenti inseriti al posto di {0}, {1}, ...</summary>
        public string GetDescription(object key, params object[] args)
        {
            string testo = Voce(key, 2);
            return args == null || args.Length == 0 ? testo : string.Format(testo, args);
        }

        /// <summary>Il suggerimento (tooltip) della chiave.</summary>
        public string GetHint(object key) => Voce(key, 3);

        /// <summary>Il testo del controllo dalla voce del suo Name.</summary>
        public void SetUI(Control control) => control.Text = GetString(control.Name);

        /// <summary>Il testo del pulsante dalla voce del pulsante comune.</summary>
        public void SetButton(Control button, DsLocalizeCommonButton commonButton) => button.Text = GetString(commonButton);

        /// <summary>Il membro di enumType il cui GetString, o il cui nome, è text; Nothing se nessuno.</summary>
        public object GetEnumValue(string text, Type enumType)
        {
            foreach (object value in Enum.GetValues(enumType))
                if (GetString(value) == text || value.ToString() == text) return value;
            return null;
        }
    }
}
