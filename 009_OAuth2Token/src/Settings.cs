/*
 * Reads the app registration values used for token requests from an XML file in a common
 * application data folder, falling back to built-in defaults for any absent column. Load reads the
 * file's first row; when the file is missing it writes a template with Save, so the values can be
 * filled in.
 */
using System;
using System.Data;
using System.Diagnostics;
using System.IO;

namespace OAuth2Token
{
    internal class Settings
    {
        /// <summary>
        /// Joins and splits the Scopes list in the file, so "a|b" becomes two scopes.
        /// </summary>
        private char _Separator = '|';
        private string _FileXml = string.Empty;

        public string TenantId = @"00000000-0000-0000-0000-000000000000";
        public string ClientId = @"00000000-0000-0000-0000-000000000000";
        public string ClientSecret = @"00000000-0000-0000-0000-000000000000";
        public string[] Scopes = new string[] { "https://outlook.office365.com/.default" };
        public string Authority = @"https://login.microsoftonline.com/";

        public Settings(string SettingsFileName)
        {
            // The folder is created here so that the Save called from Load can write the file.
            _FileXml = Path.Combine(SettingsPath, SettingsFileName);
            if (!Directory.Exists(SettingsPath)) Directory.CreateDirectory(SettingsPath);
        }

        /// <summary>
        /// Static, so Program can check for a file in this folder before constructing Settings.
        /// </summary>
        public static string SettingsPath { get; } = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "OAuth2Token");

        public string WorkPath { get { return SettingsPath; } }

        public bool Load()
        {
            var tbSettings = LoadTable();

            // When the file is missing or unreadable the folder is opened, and Load reports false so
            // the caller stops. Only a missing file is written as a template: an unreadable one
            // keeps the user's values for mending.
            if (tbSettings == null)
            {
                if (!File.Exists(_FileXml)) Save();
                Process.Start(SettingsPath);
                return false;
            }

            // A readable file with no rows returns false without opening the folder or writing a
            // template.
            if (tbSettings.Rows.Count > 0)
            {
                // Only the first row is used; any further rows are ignored.
                var r = tbSettings.Rows[0];
                TenantId = (r.Table.Columns.Contains("TenantId") ? r["TenantId"].ToString() : @"00000000-0000-0000-0000-000000000000");
                ClientId = (r.Table.Columns.Contains("ClientId") ? r["ClientId"].ToString() : @"00000000-0000-0000-0000-000000000000");
                ClientSecret = (r.Table.Columns.Contains("ClientSecret") ? r["ClientSecret"].ToString() : @"00000000-0000-0000-0000-000000000000");
                // An empty Scopes cell gives one empty scope, since Split on "" returns a single
                // item.
                Scopes = (r.Table.Columns.Contains("Scopes") ? r["Scopes"].ToString() : "https://outlook.office365.com/.default").Split(_Separator);
                Authority = (r.Table.Columns.Contains("Authority") ? r["Authority"].ToString() : @"https://login.microsoftonline.com/");

                return true;
            }
            return false;
        }

        /// <summary>
        /// A parse error returns null, the same as a missing file.
        /// </summary>
        private DataTable LoadTable() => File.Exists(_FileXml) ?
            ((Func<DataTable>)(() =>
            {
                // The table starts without columns, so ReadXml takes them from the inline schema
                // that Save writes.
                try
                {
                    var tb = new DataTable();
                    tb.ReadXml(_FileXml);
                    return tb;
                }
                catch
                {
                    return null;
                }
            }))()
            : null;

        public void Save()
        {
            // The schema written below lets LoadTable read the file back into a table that has no
            // columns.
            var tbl = new DataTable("Settings") { CaseSensitive = true };

            var cn = tbl.Columns.Add("TenantId", Type.GetType("System.String"));
            cn.ColumnMapping = MappingType.Element;

            cn = tbl.Columns.Add("ClientId", Type.GetType("System.String"));
            cn.ColumnMapping = MappingType.Element;

            cn = tbl.Columns.Add("ClientSecret", Type.GetType("System.String"));
            cn.ColumnMapping = MappingType.Element;

            cn = tbl.Columns.Add("Scopes", Type.GetType("System.String"));
            cn.ColumnMapping = MappingType.Element;

            cn = tbl.Columns.Add("Authority", Type.GetType("System.String"));
            cn.ColumnMapping = MappingType.Element;

            var row = tbl.NewRow();
            row["TenantId"] = TenantId;
            row["ClientId"] = ClientId;
            row["ClientSecret"] = ClientSecret;
            // Stored as one '|'-joined string, the form Load splits again.
            row["Scopes"] = string.Join(_Separator.ToString(), Scopes);
            row["Authority"] = Authority;
            tbl.Rows.Add(row);
            tbl.WriteXml(_FileXml, XmlWriteMode.WriteSchema);
        }
    }
}
