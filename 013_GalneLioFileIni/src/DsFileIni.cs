using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace GalneLioFileIni
{
    /// <summary>
    /// Lettura e scrittura dei file INI con il significato delle funzioni di profilo di Windows:
    /// sezioni e chiavi senza distinzione fra maiuscole e minuscole; file, sezione o chiave mancanti
    /// danno il valore predefinito; la scrittura crea file, sezione o chiave, oppure sostituisce il
    /// valore, e lascia il resto del file com'è.
    /// </summary>
    public class DsFileIni
    {
        private static List<string> Righe(string file) =>
            File.Exists(file) ? new List<string>(File.ReadAllLines(file, Encoding.Default)) : new List<string>();

        private static string Sezione(string riga)
        {
            string t = riga.Trim();
            return t.StartsWith("[") && t.EndsWith("]") ? t.Substring(1, t.Length - 2).Trim() : null;
        }

        /// <summary>L'indice della riga della chiave nella sezione (-1 se manca) e la fine della sezione (-1 se manca).</summary>
        private static int Trova(List<string> righe, string section, string key, out int fineSezione)
        {
            fineSezione = -1;
            bool dentro = false;
            for (int i = 0; i < righe.Count; i++)
            {
                string s = Sezione(righe[i]);
                if (s != null)
                {
                    if (dentro) return -1;
                    dentro = string.Equals(s, section, StringComparison.OrdinalIgnoreCase);
                    if (dentro) fineSezione = i + 1;
                    continue;
                }
                if (!dentro) continue;
                if (righe[i].Trim().Length > 0) fineSezione = i + 1;
                int uguale = righe[i].IndexOf('=');
                if (uguale > 0 && string.Equals(righe[i].Substring(0, uguale).Trim(), key, StringComparison.OrdinalIgnoreCase))
                    return i;
            }
            return -1;
        }

        private static string Valore(string file, string section, string key)
        {
            var righe = Righe(file);
            int i = Trova(righe, section, key, out _);
            if (i < 0) return null;
            string v = righe[i].Substring(righe[i].IndexOf('=') + 1).Trim();
            return v.Length >= 2 && (v[0] == '"' && v[v.Length - 1] == '"' || v[0] == '\'' && v[v.Length - 1] == '\'') ? v.Substring(1, v.Length - 2) : v;
        }

        /// <summary>Il valore della chiave, al più size - 1 caratteri (come un buffer di size caratteri).</summary>
        public string ReadIniString(string file, string section, string key, string defaultValue, int size)
        {
            string v = Valore(file, section, key) ?? defaultValue ?? string.Empty;
            return v.Length > size - 1 ? v.Substring(0, Math.Max(0, size - 1)) : v;
        }

        /// <summary>Il numero intero della chiave: le cifre iniziali del valore (0 se non ne ha), il predefinito se manca.</summary>
        public int ReadIniNumber(string file, string section, string key, int defaultValue)
        {
            string v = Valore(file, section, key);
            if (v == null) return defaultValue;
            int n = 0, i = 0;
            bool negativo = v.StartsWith("-");
            if (negativo) i = 1;
            for (; i < v.Length && char.IsDigit(v[i]); i++) n = n * 10 + (v[i] - '0');
            return negativo ? -n : n;
        }

        /// <summary>Scrive il valore della chiave, creando file, sezione o chiave se mancano.</summary>
        public bool WriteIniString(string file, string section, string key, string value)
        {
            var righe = Righe(file);
            int i = Trova(righe, section, key, out int fine);
            string riga = key + "=" + value;
            if (i >= 0) righe[i] = riga;
            else if (fine >= 0) righe.Insert(fine, riga);
            else
            {
                if (righe.Count > 0 && righe[righe.Count - 1].Trim().Length > 0) righe.Add(string.Empty);
                righe.Add("[" + section + "]");
                righe.Add(riga);
            }
            File.WriteAllLines(file, righe, Encoding.Default);
            return true;
        }
    }
}
