// Stand-in for the sign-in service (Microsoft identity platform), not rebuilt: it answers the
// client-credentials token request that MSAL sends to <authority>/<tenant>/oauth2/v2.0/token.
// Start (after make-cert.sh): dotnet SignInServer.dll --port 5443 --clientid ID --secret S [--lifetime 3600]
// The client id and secret are checked against those given; the answer is a JWT-shaped access
// token with its lifetime, or an OAuth error.
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.Json;

var builder = WebApplication.CreateBuilder(args);
builder.Logging.ClearProviders();
var config = builder.Configuration;
var cert = X509CertificateLoader.LoadPkcs12FromFile(config["cert"] ?? "/etc/oauth2-standin/standin.pfx", "");
builder.WebHost.ConfigureKestrel(k => k.Listen(System.Net.IPAddress.Loopback, int.Parse(config["port"] ?? "5443"), o => o.UseHttps(cert)));
var app = builder.Build();

app.MapPost("/{tenant}/oauth2/v2.0/token", async (string tenant, HttpRequest req) =>
{
    var form = await req.ReadFormAsync();
    Console.WriteLine($"token request tenant={tenant} client_id={form["client_id"]} grant_type={form["grant_type"]} scope={form["scope"]}");
    if (form["grant_type"] != "client_credentials")
        return Results.Json(new { error = "unsupported_grant_type", error_description = "AADSTS70003: The grant type is not supported." }, statusCode: 400);
    if (form["client_id"] != config["clientid"])
        return Results.Json(new { error = "unauthorized_client", error_description = $"AADSTS700016: Application with identifier '{form["client_id"]}' was not found." }, statusCode: 400);
    if (form["client_secret"] != config["secret"])
        return Results.Json(new { error = "invalid_client", error_description = "AADSTS7000215: Invalid client secret provided." }, statusCode: 401);

    int lifetime = int.Parse(config["lifetime"] ?? "3600");
    long now = DateTimeOffset.UtcNow.ToUnixTimeSeconds();
    static string B64(object o) => Convert.ToBase64String(Encoding.UTF8.GetBytes(JsonSerializer.Serialize(o))).TrimEnd('=').Replace('+', '-').Replace('/', '_');
    string token = B64(new { typ = "JWT", alg = "none" }) + "." +
        B64(new { aud = form["scope"].ToString().Replace("/.default", ""), iss = $"https://{req.Host}/{tenant}/", tid = tenant, appid = form["client_id"].ToString(), iat = now, nbf = now, exp = now + lifetime, jti = Guid.NewGuid() }) + "." +
        Convert.ToBase64String(Guid.NewGuid().ToByteArray()).TrimEnd('=');
    return Results.Json(new { token_type = "Bearer", expires_in = lifetime, ext_expires_in = lifetime, access_token = token });
});

app.Run();
