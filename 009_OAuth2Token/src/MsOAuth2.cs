/*
 * Gets an app-only access token through the client-credentials flow and can use it to send a test
 * message over SMTP with STARTTLS and XOAUTH2. GetToken stores the token and its local expiry,
 * which IsExpired, DecodeToken and SendTestEmail then read. SendTestEmail talks plain text on the
 * network stream until STARTTLS, then sets the static _sslStream that the SSL read and write
 * helpers use, so those helpers work only inside its using block.
 */
using Microsoft.Identity.Client;
using System;
using System.Net.Security;
using System.Net.Sockets;
using System.Text;

namespace OAuth2Token
{
    internal class MsOAuth2
    {
        private static TcpClient _smtpClient;
        private static SslStream _sslStream;

        internal string ClientId { get; set; }
        internal string TenantId { get; set; }
        internal string ClientSecret { get; set; }
        internal string[] Scopes { get; set; } = new string[] { "https://outlook.office365.com/.default" };
        internal string Authority { get; set; } = "https://login.microsoftonline.com/";
        internal string Token { get; private set; } = string.Empty;
        internal DateTime Expiration { get; private set; }

        internal MsOAuth2() { }

        internal MsOAuth2(
            string ClientSecret,
            string ClientId,
            string TenantId)
        {
            this.ClientSecret = ClientSecret;
            this.ClientId = ClientId;
            this.TenantId = TenantId;
        }

        internal bool GetToken()
        {
            // Clearing first means a failed or empty result leaves no earlier token behind.
            Token = string.Empty;
            try
            {
                IConfidentialClientApplication confidentialClientApplication = ConfidentialClientApplicationBuilder
                    .Create(ClientId)
                    .WithAuthority(Authority, TenantId, false)
                    .WithInstanceDiscovery(false)
                    .WithClientSecret(ClientSecret)
                    .Build();

                // Blocks on the task; a failure in the call surfaces as an AggregateException and
                // is passed on to the caller.
                AuthenticationResult result = confidentialClientApplication
                    .AcquireTokenForClient(Scopes).ExecuteAsync().Result;

                if (string.IsNullOrEmpty(result.AccessToken))
                {
                    return false;
                }

                Token = result.AccessToken;
                // Converted to local time because IsExpired compares it with DateTime.Now; on a
                // new instance it keeps its default value until a GetToken succeeds.
                Expiration = result.ExpiresOn.ToLocalTime().DateTime;
            }
            catch (Exception e)
            {
                throw e;
            }
            return true;
        }

        internal string DecodeToken()
        {
            if (string.IsNullOrWhiteSpace(Token))
            {
                return string.Empty;
            }

            int firstDot = Token.IndexOf('.') + 1;
            // Takes the claims segment between the first and last dots; a token with no dot makes
            // the length -1 and Substring throws. The '=' padding then brings the length to a
            // multiple of 4, so 10 characters become 12.
            string Base64String = Token.Substring(firstDot, Token.LastIndexOf('.') - firstDot);

            while (Base64String.Length % 4 != 0) Base64String += "=";

            // The segment is base64url ('-' and '_' for '+' and '/') and the claims are UTF-8.
            return Encoding.UTF8.GetString(Convert.FromBase64String(Base64String.Replace('-', '+').Replace('_', '/')));
        }

        internal bool IsExpired()
        {
            // A token that expires within the next minute counts as expired, so one ending in 30
            // seconds yields true.
            DateTime now = DateTime.Now.AddMinutes(1);
            return DateTime.Compare(Expiration, now) < 0;
        }

        internal void SendTestEmail(string From, string To)
        {
            try
            {
                // Refreshes only when the token is empty or due within a minute; GetToken may
                // return false and leave Token empty, which the next line turns into an exception.
                if (string.IsNullOrWhiteSpace(Token) || IsExpired()) GetToken();
                if (string.IsNullOrWhiteSpace(Token)) throw new Exception("Invalid Token");

                // Port 587 starts in plain text; the using disposes the TcpClient however the
                // block ends.
                using (_smtpClient = new TcpClient("outlook.office365.com", 587))
                {
                    //Open smtpClient session
                    NetworkStream stream = _smtpClient.GetStream();
                    try
                    {
                        // 1. Verify that you connected to the right server and check the server's status.
                        string response = ReadNetworkStream(stream);
                        if (!response.StartsWith("220"))
                            throw new Exception("Unexpected welcome message");

                        // 2. Say EHLO to the server and send the STARTTLS command.
                        WriteNetworkStream(stream, "EHLO OAuthTest.app");
                        response = ReadNetworkStream(stream);
                        if (!response.StartsWith("250"))
                            throw new Exception("Failed on EHLO");

                        // The reply to STARTTLS is read after the catch, at the 220 check below.
                        WriteNetworkStream(stream, "STARTTLS");

                    }
                    catch (Exception ex1) //If an exception occurs close user session and break execution
                    {
                        // On any failure before STARTTLS the session is quit, the stream closed
                        // and the failure passed on to the caller.
                        Console.WriteLine(ex1.Message); WriteNetworkStream(stream, "QUIT"); stream.Close(); stream = null;
                        throw;
                    }
                    if (stream != null)
                    {
                        // 3. Verify the reponse which should return code 220, wich means that server is ready to begin the TLS negotiation.
                        if (ReadNetworkStream(stream).StartsWith("220"))
                        {

                            // 4. TLS negotiation begins.
                            // Create an SSL stream that will close the client's stream.
                            using (_sslStream = new SslStream(stream))
                            {
                                Exception failure = null;
                                // The server name must match the name on the server certificate.
                                _sslStream.AuthenticateAsClient("outlook.office365.com");

                                try
                                {
                                    // A second EHLO is sent because the SMTP session starts over
                                    // once TLS is up; its reply is read but not checked.
                                    WriteSSLStream("EHLO");
                                    ReadSSLStream();
                                    WriteSSLStream("AUTH XOAUTH2");
                                    // 334 is the server's prompt for the XOAUTH2 credentials.
                                    if (!ReadSSLStream().StartsWith("334"))
                                        throw new Exception("Failed on AUTH XOAUTH2");

                                    //Authenticate
                                    WriteSSLStream(XOauth2(Token, From));

                                    // 235 means the bearer token was accepted for the From user.
                                    if (!ReadSSLStream().StartsWith("235"))
                                        throw new Exception("Log on failed");  //If authentication fails close session and break

                                    // 5. Send the SMTP commands over the SslStream.
                                    // Any data written to the client will be encrypted.

                                    // Send test message
                                    WriteSSLStream("MAIL FROM:<" + From + ">");  //From mail

                                    if (!ReadSSLStream().StartsWith("250"))
                                        throw new Exception("Failed at MAIL FROM");

                                    WriteSSLStream("RCPT TO:<" + To + ">");  //To mail

                                    if (!ReadSSLStream().StartsWith("250"))
                                        throw new Exception("Failed at RCPT TO");

                                    //Mail message to be established
                                    WriteSSLStream("DATA");

                                    // 354 invites the message body, which has to end with a line
                                    // holding only a dot.
                                    if (!ReadSSLStream().StartsWith("354"))
                                        throw new Exception("Failed at DATA");

                                    // Headers, a blank line, the body, then the lone dot that ends
                                    // DATA; the text already ends with NewLine, so WriteSSLStream
                                    // adds none.
                                    WriteSSLStream("Subject: OAuth SMTP Test Message" + Environment.NewLine + Environment.NewLine + "This is a test." + Environment.NewLine + "." + Environment.NewLine);  //Actual message

                                    if (!ReadSSLStream().StartsWith("250"))
                                        throw new Exception("Message not accepted");

                                }
                                catch (Exception ex2)
                                {
                                    Console.WriteLine(ex2.Message);
                                    failure = ex2;
                                }
                                // QUIT is sent even after a failure in the try above, so the
                                // server closes the session cleanly; the failure then goes on to
                                // the caller.
                                WriteSSLStream("QUIT");
                                ReadSSLStream();

                                Console.WriteLine("Closing connection");
                                if (failure != null) throw failure;

                            }
                        }
                        else throw new Exception("Failed on STARTTLS");
                    }
                    if (stream != null) stream.Close();
                }
            }
            catch (SocketException exsock)
            {
                Console.WriteLine(exsock.Message);
                throw exsock;
            }
            catch (Exception ex1)
            {
                throw ex1;
            }
        }

        /// <summary>
        /// Builds the XOAUTH2 initial response: 'user=' and the name, a 0x01 char, 'auth=Bearer '
        /// and the token, two 0x01 chars, then Base64 of the UTF-8 bytes. For user u and token t
        /// the text is user=u^Aauth=Bearer t^A^A.
        /// </summary>
        private string XOauth2(string AccessToken, string Username)
        {
            char bin0 = (char)0x1;
            string auth = string.Format("user={0}{1}auth=Bearer {2}{3}{4}", Username, bin0, AccessToken, bin0, bin0);
            return Convert.ToBase64String(Encoding.UTF8.GetBytes(auth));
        }

        private string ReadSSLStream()
        {
            // Returns what a single Read delivers, at most 4096 bytes decoded as ASCII, and echoes
            // it to the console; callers check only the leading status code.
            byte[] buffer = new byte[4096];

            // Read returns 0 once the server has closed the connection, giving an empty string
            // that fails every StartsWith check.
            int bytes = _sslStream.Read(buffer, 0, buffer.Length);

            string str = Encoding.ASCII.GetString(buffer, 0, bytes);

            Console.WriteLine(str);

            return (str);
        }

        private void WriteSSLStream(string Data)
        {
            // Appends the line ending unless it is already there, so each command is one line; the
            // data is also echoed to the console.
            if (!Data.EndsWith(Environment.NewLine)) Data += Environment.NewLine;

            _sslStream.Write(Encoding.ASCII.GetBytes(Data));
            _sslStream.Flush();

            Console.Write(Data);
        }

        /// <summary>
        /// Same single-read behaviour as ReadSSLStream, but on the plain stream passed in, used
        /// before TLS starts.
        /// </summary>
        private string ReadNetworkStream(NetworkStream Stream)
        {
            byte[] buffer = new byte[4096];

            int bytes = Stream.Read(buffer, 0, buffer.Length);

            string str = Encoding.ASCII.GetString(buffer, 0, bytes);

            Console.WriteLine(str);

            return (str);
        }

        private static void WriteNetworkStream(NetworkStream Stream, string Data)
        {
            // Like WriteSSLStream but on the plain stream given, for the commands sent before TLS.
            if (!Data.EndsWith(Environment.NewLine)) Data += Environment.NewLine;

            var data = Encoding.ASCII.GetBytes(Data);
            Stream.Write(data, 0, data.Length);
            Stream.Flush();

            Console.Write(Data);
        }
    }
}
