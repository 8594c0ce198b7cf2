// Stand-in for the niconico servers (a sign-in service and a live-broadcast host that can't be had
// here): the three endpoints nicolive2OBS calls, answered from the accounts and broadcasts in data.json.
using System.Net;
using System.Security;
using System.Security.Cryptography.X509Certificates;
using System.Text.Json;

// Reads the accounts and broadcasts from data.json once at startup and serves them over HTTPS on
// loopback port 443 only. The login endpoint sets the user_session cookie, and both status
// endpoints match it through SignedIn, so a client must log in first. Both status endpoints answer
// a missing login or an unknown broadcast with an XML fail status and an error code.
var builder = WebApplication.CreateBuilder(args);
var data = JsonSerializer.Deserialize<Data>(File.ReadAllText("data.json"), new JsonSerializerOptions(JsonSerializerDefaults.Web))!;
var certificate = X509Certificate2.CreateFromPemFile("certs/server.crt", "certs/server.key");
builder.WebHost.ConfigureKestrel(k => k.Listen(IPAddress.Loopback, 443, l => l.UseHttps(certificate)));
var app = builder.Build();

Account? SignedIn(HttpRequest request) =>
    data.Accounts.FirstOrDefault(a => a.UserSession == request.Cookies["user_session"]);
IResult Xml(string body) => Results.Text("<?xml version=\"1.0\" encoding=\"utf-8\"?>\n" + body, "text/xml; charset=utf-8");
IResult Failure(string root, string code) => Xml($"<{root} status=\"fail\"><error><code>{code}</code></error></{root}>");
string Text(string value) => SecurityElement.Escape(value);
long Unix(DateTimeOffset time) => time.ToUnixTimeSeconds();

// A known mail and password gets the account's user_session for the whole nicovideo.jp domain.
app.MapPost("/secure/login", async (HttpRequest request, HttpResponse response) =>
{
    var form = await request.ReadFormAsync();
    var account = data.Accounts.FirstOrDefault(a => a.Mail == form["mail"] && a.Password == form["password"]);
    if (account is null)
        return Results.Text("login failed", "text/plain");
    response.Cookies.Append("user_session", account.UserSession, new CookieOptions { Domain = ".nicovideo.jp", Path = "/", Secure = true });
    return Results.Text("logged in as " + account.Mail, "text/plain");
});

// The community's broadcast on air, found by community ID.
app.MapGet("/api/getplayerstatus", (HttpRequest request) =>
{
    var account = SignedIn(request);
    if (account is null)
        return Failure("getplayerstatus", "notlogin");
    var b = data.Broadcasts.FirstOrDefault(x => x.Community == request.Query["v"]);
    if (b is null)
        return Failure("getplayerstatus", "closed");
    return Xml($"<getplayerstatus status=\"ok\" time=\"{Unix(DateTimeOffset.UtcNow)}\"><stream><id>{b.Lv}</id>" +
        $"<title>{Text(b.Title)}</title><default_community>{b.Community}</default_community>" +
        $"<start_time>{Unix(b.Start)}</start_time></stream><user><nickname>{Text(account.Nickname)}</nickname></user></getplayerstatus>");
});

// The broadcast's details, then where and with which key to publish it.
app.MapGet("/api/getpublishstatus", (HttpRequest request) =>
{
    if (SignedIn(request) is null)
        return Failure("getpublishstatus", "notlogin");
    var b = data.Broadcasts.FirstOrDefault(x => x.Lv == request.Query["v"]);
    if (b is null)
        return Failure("getpublishstatus", "notfound");
    return Xml($"<getpublishstatus status=\"ok\" time=\"{Unix(DateTimeOffset.UtcNow)}\">\n<broadcast>\n" +
        $"<lv>{b.Lv}</lv>\n<title>{Text(b.Title)}</title>\n<description>{Text(b.Description)}</description>\n" +
        $"<community>{b.Community}</community>\n<provider_type>community</provider_type>\n" +
        $"<base_time>{Unix(b.Start.AddMinutes(-10))}</base_time>\n<open_time>{Unix(b.Start.AddMinutes(-10))}</open_time>\n" +
        $"<start_time>{Unix(b.Start)}</start_time>\n<end_time>{Unix(b.Start.AddMinutes(b.Minutes))}</end_time>\n" +
        $"<tags>{string.Concat(b.Tags.Select(t => $"<tag>{Text(t)}</tag>"))}</tags>\n</broadcast>\n" +
        $"<rtmp>\n<url>{Text(b.Url)}</url>\n<stream>{Text(b.Key)}</stream>\n</rtmp>\n</getpublishstatus>");
});

app.Run();

record Account(string Mail, string Password, string UserSession, string Nickname);
record Broadcast(string Community, string Lv, string Title, string Description, string[] Tags, DateTimeOffset Start, int Minutes, string Url, string Key);
record Data(Account[] Accounts, Broadcast[] Broadcasts);
