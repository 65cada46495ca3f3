// Stand-in for the preview web portal (not rebuilt): the HTTP calls of 005 and, later, the hub of 006.
// Start: dotnet PreviewServer.dll --port 5080 --storage /tmp/preview [--user U --password P]
//   POST a JSON body: 200, or 400 with a message when the JSON is not valid.
//   POST multipart/form-data (fields clientGuid, docId, pagine; parts "file" and "files"): the files
//   are stored under <storage>/<docId>/ (or <storage>/ without docId), 200 with the stored names.
//   GET /<path>: the stored file <storage>/<path>, 404 when missing.
//   With --user, every request needs those Basic credentials (401 otherwise).
//   SignalR hub /FenroDorHub: a manager (006) connects with headers X-NomeServer and X-Password,
//   checked against --nomeserver and --serverpassword (else PortalException 401); a web client
//   connects with ?clientGuid=G&utente=U&nomeMacchina=M. ClientConnected / ClientDisconnected and
//   MessageFromClient reach the managers; MessageToClient from a manager reaches the web clients.
using System.Collections.Concurrent;
using System.Net;
using System.Text;
using System.Text.Json;
using Microsoft.AspNetCore.SignalR;

var builder = WebApplication.CreateBuilder(args);
builder.Logging.ClearProviders();
string port = builder.Configuration["port"] ?? "5080";
builder.WebHost.UseUrls("http://127.0.0.1:" + port);
builder.WebHost.ConfigureKestrel(k => k.Limits.MaxRequestBodySize = null);
string storage = Path.GetFullPath(builder.Configuration["storage"] ?? Path.Combine(Path.GetTempPath(), "preview"));
string user = builder.Configuration["user"];
string password = builder.Configuration["password"] ?? "";
Directory.CreateDirectory(storage);
builder.Services.AddSignalR();

var app = builder.Build();
app.MapHub<FenroDorHub>("/FenroDorHub");

app.Use(async (ctx, next) =>
{
    if (!string.IsNullOrEmpty(user) && !ctx.Request.Path.StartsWithSegments("/FenroDorHub"))
    {
        string expected = "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(user + ":" + password));
        if (ctx.Request.Headers.Authorization.ToString() != expected)
        {
            ctx.Response.StatusCode = 401;
            ctx.Response.Headers.WWWAuthenticate = "Basic realm=\"preview\"";
            await ctx.Response.WriteAsync("Credenziali non valide");
            return;
        }
    }
    await next();
});

app.MapPost("/{**path}", async (HttpRequest req) =>
{
    if (req.HasFormContentType)
    {
        var form = await req.ReadFormAsync();
        string folder = Path.Combine(storage, Path.GetFileName(form["docId"].ToString()));
        Directory.CreateDirectory(folder);
        var saved = new List<string>();
        foreach (var file in form.Files.Where(f => f.Name == "file" || f.Name == "files"))
        {
            string name = Path.GetFileName(file.FileName);
            using (var fs = File.Create(Path.Combine(folder, name))) await file.CopyToAsync(fs);
            saved.Add(name);
        }
        Console.WriteLine($"upload clientGuid={form["clientGuid"]} docId={form["docId"]} pagine={form["pagine"]} files={string.Join(",", saved)}");
        return Results.Ok(new { clientGuid = form["clientGuid"].ToString(), docId = form["docId"].ToString(), pagine = form["pagine"].ToString(), files = saved });
    }
    string body = await new StreamReader(req.Body).ReadToEndAsync();
    try
    {
        using var doc = JsonDocument.Parse(body);
        Console.WriteLine("json " + body);
        return Results.Ok(new { ricevuto = doc.RootElement.ValueKind.ToString() });
    }
    catch (JsonException ex)
    {
        return Results.BadRequest("JSON non valido: " + ex.Message);
    }
});

app.MapGet("/{**path}", (string path) =>
{
    string file = Path.GetFullPath(Path.Combine(storage, path ?? ""));
    if (!file.StartsWith(storage + Path.DirectorySeparatorChar) || !File.Exists(file)) return Results.NotFound();
    return Results.File(file, "application/octet-stream");
});

app.Run();

class FenroDorHub(IConfiguration config) : Hub
{
    private static readonly ConcurrentDictionary<string, Dictionary<string, object>> WebClients = new();

    public override async Task OnConnectedAsync()
    {
        var http = Context.GetHttpContext();
        string nomeServer = http.Request.Headers["X-NomeServer"];
        if (nomeServer != null)
        {
            if (nomeServer != config["nomeserver"] || http.Request.Headers["X-Password"] != config["serverpassword"])
            {
                Console.WriteLine("hub: server " + nomeServer + " refused");
                await Clients.Caller.SendAsync("PortalException", new { NomeServer = nomeServer, Command = "Exception", StatusCode = HttpStatusCode.Unauthorized, Message = "Nome server o password non validi" });
                return;
            }
            Console.WriteLine("hub: server " + nomeServer + " connected");
            await Groups.AddToGroupAsync(Context.ConnectionId, "servers");
            return;
        }
        var info = new Dictionary<string, object>
        {
            ["ClientGuid"] = (string)http.Request.Query["clientGuid"],
            ["Utente"] = (string)http.Request.Query["utente"],
            ["NomeMacchina"] = (string)http.Request.Query["nomeMacchina"],
            ["ConnectionId"] = Context.ConnectionId,
            ["ConnectionRemoteIpAddress"] = http.Connection.RemoteIpAddress?.ToString(),
            ["Connesso"] = true,
            ["Autenticato"] = true,
        };
        WebClients[Context.ConnectionId] = info;
        await Groups.AddToGroupAsync(Context.ConnectionId, "clients");
        await Clients.Group("servers").SendAsync("ClientConnected", info);
    }

    public override async Task OnDisconnectedAsync(Exception exception)
    {
        if (WebClients.TryRemove(Context.ConnectionId, out var info))
        {
            info["Connesso"] = false;
            await Clients.Group("servers").SendAsync("ClientDisconnected", info);
        }
    }

    public Task MessageToClient(string json) => Clients.Group("clients").SendAsync("MessageToClient", json);

    public Task MessageFromClient(string json) => Clients.Group("servers").SendAsync("MessageFromClient", json);
}
