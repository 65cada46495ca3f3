/*
 * Refreshes the cached access token for one settings name when it has expired, and records each
 * run's progress and errors in the shared-memory XML cache. The first argument picks both the
 * settings file and the cache domain; the cache is written at the start and again at the end, so a
 * reader can see a run that stopped midway.
 */
using System;
using System.IO;

namespace OAuth2Token
{
    internal class Program
    {
        private static void Main(string[] args)
        {
            // With no argument the name is "Settings", so the cache domain element becomes
            // Domain_Settings.
            string SettingsFileName = args.Length > 0 ? args[0] : "Settings";
            string SettingsXmlFileName = $"{SettingsFileName}.xml";

            try
            {
                XmlOAuth2Token XmlCache = new XmlOAuth2Token(SettingsFileName);

                XmlCache.Debug = "Start";
                XmlCache.LastStart = DateTime.Now;
                // Saved before settings are read, so a later failure still leaves the start time
                // in memory.
                XmlCache.SaveToMemory();
                try
                {
                    // Falls back to Settings.xml when the named file is absent, e.g. argument
                    // "Tenant1" with no Tenant1.xml.
                    if (!File.Exists(Path.Combine(Settings.SettingsPath, SettingsXmlFileName))) SettingsXmlFileName = @"Settings.xml";

                    Settings ConfigSettings = new Settings(SettingsXmlFileName);

                    if (!ConfigSettings.Load())
                    {
                        XmlCache.Exception = @"Fail to load file settings '" + SettingsXmlFileName + "'";
                        XmlCache.SaveToMemory();
                        return;
                    }
                    // Checked only after settings load, so a run with no arguments can report a
                    // load failure first.
                    if (args.Length == 0)
                    {
                        XmlCache.Exception = "Missing args";
                        XmlCache.SaveToMemory();
                        return;
                    }

                    try
                    {
                        if (XmlCache.IsExpired())
                        {
                            XmlCache.Debug = "Token is expired";

                            MsOAuth2 Token365App = new MsOAuth2(ConfigSettings.ClientSecret, ConfigSettings.ClientId, ConfigSettings.TenantId) { Authority = ConfigSettings.Authority, Scopes = ConfigSettings.Scopes };
                            // GetToken may return false with Token empty; the empty token and
                            // default Expiration are still written, and IsExpired below then
                            // reports the new token as expired.
                            Token365App.GetToken();
                            XmlCache.WriteDomainToken(Token365App);

                            if (Token365App.IsExpired())
                                XmlCache.Debug = "New token is expired!";
                            else
                                XmlCache.Debug = "Token get successfully";
                        }
                        else
                        {
                            XmlCache.Debug = "Token in memory is not expired";
                        }
                    }
                    catch (Exception e)
                    {
                        XmlCache.Exception = e.Message;
                    }

                    // Set only when this path finishes; early returns and outer exceptions keep
                    // the previous value.
                    XmlCache.LastEnd = DateTime.Now;
                }
                catch (Exception e)
                {
                    XmlCache.Exception = e.Message;
                }

                XmlCache.SaveToMemory();
            }
            catch (Exception ex)
            {
                // Reached when the XmlOAuth2Token constructor or a setter throws; the arguments are
                // joined, so none reads as ''.
                new XmlOAuth2Token("Settings")
                {
                    Debug = "Invalid args '" + string.Join(" ", args) + "'",
                    LastStart = DateTime.Now,
                    Exception = ex.Message,
                    LastEnd = DateTime.Now,
                }.SaveToMemory();
            }
        }
    }
}
