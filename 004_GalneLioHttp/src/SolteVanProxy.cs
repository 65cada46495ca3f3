using System;
using System.Net;
using System.Runtime.InteropServices;

namespace GalneLio.Http
{
    [Guid("D6F99E95-8A27-4B16-B6DE-0542B1FC703A")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ISolteVanProxy
    {
        /// <summary>
        /// True per utilizzare il proxy di sistema, false per utilizzare il proxy settato nelle proprietà Address, Username e Password
        /// </summary>
        bool UseSystemWebProxy { get; set; }
        /// <summary>
        /// Indirizzo e porta del proxy da utilizzare. Es: http://proxyaddress:8080
        /// </summary>
        string Address { get; set; }
        /// <summary>
        /// Parametro che indica se il proxy debba essere usato per le chiamate a localhost
        /// </summary>
        bool BypassOnLocal { get; set; }
        /// <summary>
        /// Proprietà che permette la gestione dell'autenticazione al proxy
        /// </summary>
        string Username { get; set; }
        string Password { get; set; }
    }

    [Guid("13FE32AD-4BF8-4B16-B6DE-0542A0FC703A")]
    [ProgId("GalneLio.Http.SolteVanProxy")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComSourceInterfaces(typeof(ISolteVanEvents))]
    public class SolteVanProxy : ISolteVanProxy
    {
        /// <summary>
        /// Both defaults are true, so a new object uses the system proxy and skips it for local
        /// addresses.
        /// </summary>
        public bool UseSystemWebProxy { get; set; } = true;
        public string Address { get; set; }
        public bool BypassOnLocal { get; set; } = true;
        public string Username { get; set; }
        public string Password { get; set; }

        internal IWebProxy GetProxy()
        {
            // The system proxy takes priority. Address, Username and Password are only used when
            // UseSystemWebProxy is false.
            if (UseSystemWebProxy)
                return WebRequest.GetSystemWebProxy();
            else if (!string.IsNullOrEmpty(Address))
                if (!string.IsNullOrEmpty(Username))
                {
                    // The empty array means no extra bypass list. Only BypassOnLocal controls
                    // which hosts skip the proxy.
                    return new WebProxy(Address, BypassOnLocal, new string[] { }, GetCredentials());
                }
                else
                return new WebProxy(Address, BypassOnLocal);

            // Null is returned when the system proxy is off and no address is set, and assigning
            // null to a request's Proxy makes it connect directly.
            return null;
        }
        private ICredentials GetCredentials()
        {
            return new NetworkCredential(Username, Password);
        }
    }
}
