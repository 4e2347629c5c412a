// Stand-in for the TxnFlow RPC server (PLAN.md, stand-ins 1, 2 and 5). The real server is not part
// of the project: this one speaks the same wire contract (Data/WebSocketRpc.vb) over one WebSocket,
// encrypted with the shared ResourceCodec, and does the real work on MariaDB with MySqlConnector.
// It also stands in for the mail the real server sends (messages go to an outbox file) and serves
// the update manifest (GET /update.json) on the same port.
//
// Run (from the repository root): dotnet run --project stubs/server -- 001_TxnFlow/src/appsettings.json
// Settings: that file (or TXNFLOW_SETTINGS), overridden by TXNFLOW_WS_URL, TXNFLOW_WS_TOKEN and
// TXNFLOW_DB_HOST/PORT/NAME/USER/PASSWORD as in AppConfig.vb. TXNFLOW_OUTBOX names the mail outbox
// (default: outbox.txt in the current directory); TXNFLOW_UPDATE_MANIFEST the manifest file
// (default: update.json in the build output; run.sh passes this folder's update.json).
using System.Collections.Concurrent;
using System.Globalization;
using System.Net;
using System.Net.WebSockets;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using MySqlConnector;
using TxnFlow.Resources;

// ---- Settings: the program's appsettings.json, overridden by the same environment variables. ----
var settingsPath = args.FirstOrDefault() ?? Env("TXNFLOW_SETTINGS") ?? FindSettings();
if (settingsPath is null || !File.Exists(settingsPath))
{
    Console.Error.WriteLine($"Settings file not found: {settingsPath ?? "001_TxnFlow/src/appsettings.json"} " +
                            "(pass its path as the first argument or set TXNFLOW_SETTINGS).");
    return 2;
}
var settings = JsonSerializer.Deserialize<Settings>(File.ReadAllText(settingsPath), new JsonSerializerOptions
{
    PropertyNameCaseInsensitive = true,
    ReadCommentHandling = JsonCommentHandling.Skip,
    AllowTrailingCommas = true,
}) ?? new Settings();
var server = settings.Server ?? new ServerSettings();
var db = settings.Database ?? new DatabaseSettings();
var wsUrl = Env("TXNFLOW_WS_URL") ?? server.WebSocketUrl ?? "ws://127.0.0.1:8765/";
var token = (Env("TXNFLOW_WS_TOKEN") ?? server.Token ?? "").Trim();
var heartbeat = TimeSpan.FromSeconds(Math.Max(5, server.HeartbeatSeconds <= 0 ? 15 : server.HeartbeatSeconds));
if (int.TryParse(Env("TXNFLOW_DB_PORT"), out var envPort) && envPort > 0) db.Port = envPort;
var csb = new MySqlConnectionStringBuilder
{
    Server = Env("TXNFLOW_DB_HOST") ?? Blank(db.Host) ?? "127.0.0.1",
    Port = (uint)(db.Port > 0 ? db.Port : 3306),
    Database = Env("TXNFLOW_DB_NAME") ?? Blank(db.Name) ?? "txn_progress",
    UserID = Env("TXNFLOW_DB_USER") ?? db.User ?? "",
    Password = Env("TXNFLOW_DB_PASSWORD") ?? db.Password ?? "",
    ConnectionTimeout = (uint)(db.ConnectTimeoutSeconds > 0 ? db.ConnectTimeoutSeconds : 6),
    SslMode = Enum.TryParse<MySqlSslMode>(db.SslMode, true, out var ssl) ? ssl : MySqlSslMode.Preferred,
    AllowUserVariables = true,
    TreatTinyAsBoolean = false, // TINYINT(1) comes back as 0/1
    UseAffectedRows = false,    // matched rows, not changed rows
    ConvertZeroDateTime = true,
    GuidFormat = MySqlGuidFormat.None, // CHAR(36) stays a string
};
var wsUri = new Uri(wsUrl);
var port = wsUri.IsDefaultPort ? (wsUri.Scheme is "wss" or "https" ? 443 : 80) : wsUri.Port;
var outboxPath = Path.GetFullPath(Env("TXNFLOW_OUTBOX") ?? "outbox.txt");
var manifestPath = Env("TXNFLOW_UPDATE_MANIFEST") ?? Path.Combine(AppContext.BaseDirectory, "update.json");

var sessions = new Sessions(csb.ConnectionString, TimeSpan.FromMinutes(10));
var mail = new Mail(outboxPath);

var builder = WebApplication.CreateBuilder(new WebApplicationOptions { ContentRootPath = AppContext.BaseDirectory });
builder.Logging.ClearProviders();
builder.WebHost.ConfigureKestrel(k => k.Listen(IPAddress.Loopback, port));
var app = builder.Build();
app.UseWebSockets(new WebSocketOptions { KeepAliveInterval = heartbeat });
app.Run(async ctx =>
{
    if (!ctx.WebSockets.IsWebSocketRequest)
    {
        if (HttpMethods.IsGet(ctx.Request.Method) && ctx.Request.Path.Equals("/update.json", StringComparison.OrdinalIgnoreCase)
            && File.Exists(manifestPath))
        {
            ctx.Response.ContentType = "application/json; charset=utf-8";
            await ctx.Response.SendFileAsync(Path.GetFullPath(manifestPath));
        }
        else ctx.Response.StatusCode = 404;
        return;
    }
    if (!string.Equals(ctx.Request.Query["token"].ToString(), token, StringComparison.Ordinal))
    {
        ctx.Response.StatusCode = 401;
        return;
    }
    using var socket = await ctx.WebSockets.AcceptWebSocketAsync();
    await new Client(socket, token, heartbeat, sessions, mail).RunAsync();
});

Console.WriteLine($"Settings: {Path.GetFullPath(settingsPath)}; database {csb.UserID}@{csb.Server}:{csb.Port}/{csb.Database}");
Console.WriteLine($"Mail outbox: {outboxPath}");
try
{
    await using var probe = new MySqlConnection(csb.ConnectionString);
    await probe.OpenAsync();
}
catch (Exception ex)
{
    Console.WriteLine($"Warning: cannot reach the database yet ({ex.Message}); requests will retry.");
}
await app.StartAsync();
Console.WriteLine($"TxnFlow server stand-in listening on ws://127.0.0.1:{port}/ (update manifest: http://127.0.0.1:{port}/update.json)");
await app.WaitForShutdownAsync();
return 0;

static string? Env(string name) => Blank(Environment.GetEnvironmentVariable(name));
static string? Blank(string? s) => string.IsNullOrWhiteSpace(s) ? null : s.Trim();

static string? FindSettings()
{
    for (var dir = new DirectoryInfo(Directory.GetCurrentDirectory()); dir is not null; dir = dir.Parent)
    {
        var candidate = Path.Combine(dir.FullName, "001_TxnFlow", "src", "appsettings.json");
        if (File.Exists(candidate)) return candidate;
    }
    return null;
}

sealed class Settings
{
    public ServerSettings? Server { get; set; }
    public DatabaseSettings? Database { get; set; }
}

sealed class ServerSettings
{
    public string? WebSocketUrl { get; set; }
    public string? Token { get; set; }
    public int HeartbeatSeconds { get; set; } = 15;
}

sealed class DatabaseSettings
{
    public string? Host { get; set; }
    public int Port { get; set; } = 3306;
    public string? Name { get; set; }
    public string? User { get; set; }
    public string? Password { get; set; }
    public int ConnectTimeoutSeconds { get; set; } = 6;
    public string? SslMode { get; set; }
}

/// <summary>An error to send back as {"ok": false, "error": {"number", "message"}}.</summary>
sealed class RpcException(int number, string message) : Exception(message)
{
    public int Number { get; } = number;
}

/// <summary>One WebSocket: reads requests, runs them concurrently, sends replies one at a time.</summary>
sealed class Client(WebSocket socket, string token, TimeSpan heartbeat, Sessions sessions, Mail mail)
{
    readonly SemaphoreSlim _sendLock = new(1, 1);

    public async Task RunAsync()
    {
        using var stop = new CancellationTokenSource();
        var beat = HeartbeatAsync(stop.Token);
        var buffer = new byte[65536];
        using var message = new MemoryStream();
        try
        {
            while (socket.State == WebSocketState.Open)
            {
                var result = await socket.ReceiveAsync(buffer, CancellationToken.None);
                if (result.MessageType == WebSocketMessageType.Close)
                {
                    await socket.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, null, CancellationToken.None);
                    break;
                }
                message.Write(buffer, 0, result.Count);
                if (!result.EndOfMessage) continue;
                var text = Encoding.UTF8.GetString(message.ToArray());
                message.SetLength(0);
                Dispatch(text);
            }
        }
        catch (WebSocketException) { }
        finally
        {
            stop.Cancel();
            try { await beat; } catch { }
        }
    }

    /// <summary>
    /// Sends an id-less message every heartbeat so the program's socket does not look silent
    /// (WebSocketRpc.IsConnected counts 3 heartbeats without a message as a dead connection).
    /// </summary>
    async Task HeartbeatAsync(CancellationToken stop)
    {
        while (!stop.IsCancellationRequested)
        {
            try { await Task.Delay(heartbeat, stop); } catch (OperationCanceledException) { return; }
            await SendAsync(new JsonObject { ["type"] = "heartbeat" });
        }
    }

    void Dispatch(string text)
    {
        JsonObject request;
        long? id;
        string type;
        try
        {
            request = JsonNode.Parse(ResourceCodec.Decrypt(text, token))!.AsObject();
            id = request["id"]?.GetValue<long>();
            type = request["type"]?.GetValue<string>() ?? "";
        }
        catch (Exception ex)
        {
            Console.WriteLine($"Dropped a frame that does not decrypt or parse: {ex.Message}");
            return;
        }
        Task<JsonObject> work;
        try
        {
            // Requests on one connectionId run in arrival order; different ids run side by side.
            work = Handle(type, request);
        }
        catch (Exception ex)
        {
            work = Task.FromException<JsonObject>(ex);
        }
        _ = ReplyAsync(id, type, work);
    }

    Task<JsonObject> Handle(string type, JsonObject request)
    {
        string Str(string name) => request[name]?.GetValue<string>() ?? "";
        switch (type)
        {
            case "open": return Task.Run(sessions.OpenAsync);
            case "close": return sessions.CloseAsync(Str("connectionId"));
            case "begin": return sessions.Get(Str("connectionId")).Run(s => s.BeginAsync());
            case "commit": return sessions.Get(Str("connectionId")).Run(s => s.CommitAsync());
            case "rollback": return sessions.Get(Str("connectionId")).Run(s => s.RollbackAsync());
            case "execute":
                var parameters = request["params"] as JsonObject;
                return sessions.Get(Str("connectionId")).Run(s => s.ExecuteAsync(Str("sql"), parameters, Str("mode")));
            case "send_email_code": return Task.Run(() => mail.SendCode(Str("email")));
            case "verify_email_code": return Task.Run(() => mail.VerifyCode(Str("email"), Str("code")));
            case "send_username_email": return Task.Run(() => mail.SendUsername(Str("email"), Str("username")));
            default: throw new RpcException(0, $"Unknown request type: {type}");
        }
    }

    async Task ReplyAsync(long? id, string type, Task<JsonObject> work)
    {
        JsonObject reply;
        try
        {
            reply = await work;
            reply["ok"] = true;
        }
        catch (Exception ex)
        {
            var number = ex switch { MySqlException m => m.Number, RpcException r => r.Number, _ => 0 };
            Console.WriteLine($"{type} failed: [{number}] {ex.Message}");
            reply = new JsonObject { ["ok"] = false, ["error"] = new JsonObject { ["number"] = number, ["message"] = ex.Message } };
        }
        reply["id"] = id;
        await SendAsync(reply);
    }

    async Task SendAsync(JsonObject message)
    {
        var data = Encoding.UTF8.GetBytes(ResourceCodec.Encrypt(message.ToJsonString(), token));
        await _sendLock.WaitAsync();
        try
        {
            if (socket.State == WebSocketState.Open)
                await socket.SendAsync(data, WebSocketMessageType.Text, true, CancellationToken.None);
        }
        catch (Exception) { } // the socket went away; the program fails the request itself
        finally { _sendLock.Release(); }
    }
}

/// <summary>The process-wide table of MariaDB sessions by connectionId; ids outlive a socket.</summary>
sealed class Sessions
{
    readonly ConcurrentDictionary<string, Session> _table = new();
    readonly string _connectionString;
    readonly Timer _reaper;

    public Sessions(string connectionString, TimeSpan idleLimit)
    {
        _connectionString = connectionString;
        _reaper = new Timer(state =>
        {
            foreach (var session in _table.Values)
                if (session.TryRetire(idleLimit) && _table.TryRemove(session.Id, out _))
                {
                    Console.WriteLine($"Closed idle connection {session.Id}");
                    _ = session.DisposeAsync().AsTask();
                }
        }, null, TimeSpan.FromSeconds(30), TimeSpan.FromSeconds(30));
    }

    public async Task<JsonObject> OpenAsync()
    {
        var connection = new MySqlConnection(_connectionString);
        try { await connection.OpenAsync(); }
        catch { await connection.DisposeAsync(); throw; }
        var session = new Session(Guid.NewGuid().ToString("N"), connection);
        _table[session.Id] = session;
        return new JsonObject { ["connectionId"] = session.Id };
    }

    public Session Get(string id) =>
        _table.TryGetValue(id, out var session) ? session : throw new RpcException(0, $"Unknown or expired connectionId: {id}");

    public async Task<JsonObject> CloseAsync(string id)
    {
        if (_table.TryRemove(id, out var session))
            await session.Run(async s => { await s.DisposeAsync(); return new JsonObject(); });
        return new JsonObject();
    }
}

/// <summary>One MariaDB session. Its requests run one after another, in the order they came.</summary>
sealed class Session(string id, MySqlConnection connection) : IAsyncDisposable
{
    readonly object _gate = new();
    Task _tail = Task.CompletedTask;
    int _pending;
    bool _retired;
    DateTime _lastUsed = DateTime.UtcNow;
    MySqlTransaction? _transaction;

    public string Id { get; } = id;

    public Task<JsonObject> Run(Func<Session, Task<JsonObject>> work)
    {
        lock (_gate)
        {
            if (_retired) return Task.FromException<JsonObject>(new RpcException(0, $"Connection {Id} was closed."));
            _pending++;
            _lastUsed = DateTime.UtcNow;
            var task = _tail.ContinueWith(_ => work(this), CancellationToken.None,
                TaskContinuationOptions.None, TaskScheduler.Default).Unwrap();
            _tail = task.ContinueWith(_ => { lock (_gate) { _pending--; _lastUsed = DateTime.UtcNow; } },
                TaskScheduler.Default);
            return task;
        }
    }

    /// <summary>True (and no more requests accepted) when idle for longer than the limit.</summary>
    public bool TryRetire(TimeSpan idleLimit)
    {
        lock (_gate)
        {
            if (_pending == 0 && DateTime.UtcNow - _lastUsed > idleLimit) _retired = true;
            return _retired;
        }
    }

    public async ValueTask DisposeAsync()
    {
        lock (_gate) _retired = true;
        try { if (_transaction is not null) await _transaction.RollbackAsync(); } catch { }
        _transaction = null;
        await connection.DisposeAsync();
    }

    async Task EnsureOpenAsync()
    {
        if (connection.State == System.Data.ConnectionState.Open) return;
        // A broken session loses its transaction; reopening only when there was none keeps a
        // lost transaction from silently turning into autocommit statements.
        if (_transaction is not null)
        {
            _transaction = null;
            throw new RpcException(2013, "Lost connection to the database during a transaction.");
        }
        await connection.CloseAsync();
        await connection.OpenAsync();
    }

    public async Task<JsonObject> BeginAsync()
    {
        await EnsureOpenAsync();
        if (_transaction is not null) throw new RpcException(0, "A transaction is already active on this connection.");
        _transaction = await connection.BeginTransactionAsync();
        return new JsonObject();
    }

    public async Task<JsonObject> CommitAsync()
    {
        if (_transaction is null) return new JsonObject();
        var transaction = _transaction;
        _transaction = null;
        await transaction.CommitAsync();
        return new JsonObject();
    }

    public async Task<JsonObject> RollbackAsync()
    {
        if (_transaction is null) return new JsonObject();
        var transaction = _transaction;
        _transaction = null;
        await transaction.RollbackAsync();
        return new JsonObject();
    }

    public async Task<JsonObject> ExecuteAsync(string sql, JsonObject? parameters, string mode)
    {
        await EnsureOpenAsync();
        await using var command = new MySqlCommand(sql, connection, _transaction) { CommandTimeout = 30 };
        foreach (var (name, value) in parameters ?? new JsonObject())
            command.Parameters.AddWithValue("@" + name, ToParameter(value));
        var reply = new JsonObject();
        switch (mode)
        {
            case "nonquery":
                reply["affectedRows"] = Math.Max(0, await command.ExecuteNonQueryAsync());
                break;
            case "scalar":
                await using (var reader = await command.ExecuteReaderAsync())
                {
                    do
                    {
                        if (reader.FieldCount == 0) continue;
                        if (await reader.ReadAsync()) reply["scalar"] = ToReply(reader.GetValue(0));
                        break;
                    } while (await reader.NextResultAsync());
                }
                break;
            case "reader":
                var fields = new JsonArray();
                var rows = new JsonArray();
                await using (var reader = await command.ExecuteReaderAsync())
                {
                    do
                    {
                        if (reader.FieldCount == 0) continue;
                        for (var i = 0; i < reader.FieldCount; i++) fields.Add(reader.GetName(i));
                        while (await reader.ReadAsync())
                        {
                            var row = new JsonArray();
                            for (var i = 0; i < reader.FieldCount; i++) row.Add(ToReply(reader.GetValue(i)));
                            rows.Add(row);
                        }
                        break;
                    } while (await reader.NextResultAsync());
                }
                reply["fields"] = fields;
                reply["rows"] = rows;
                return reply;
            default:
                throw new RpcException(0, $"Unknown execute mode: {mode}");
        }
        reply["insertId"] = Math.Max(0, command.LastInsertedId);
        return reply;
    }

    /// <summary>A JSON parameter value as MySqlConnector should bind it (numbers stay unquoted).</summary>
    static object ToParameter(JsonNode? node)
    {
        if (node is null) return DBNull.Value;
        if (node is not JsonValue jsonValue) return node.ToJsonString();
        var element = jsonValue.GetValue<JsonElement>();
        switch (element.ValueKind)
        {
            case JsonValueKind.Number:
                if (element.TryGetInt64(out var l)) return l;
                if (element.TryGetDecimal(out var d)) return d;
                return element.GetDouble();
            case JsonValueKind.True: return true;
            case JsonValueKind.False: return false;
            case JsonValueKind.String:
                var s = element.GetString()!;
                return s.StartsWith("__TXNBLOB__:", StringComparison.Ordinal) ? Convert.FromBase64String(s["__TXNBLOB__:".Length..]) : s;
            default: return element.GetRawText();
        }
    }

    /// <summary>A column value as the program reads it (see MySqlDataReader.ConvertElement).</summary>
    static JsonNode? ToReply(object? value) => value switch
    {
        null or DBNull => null,
        bool b => b ? 1 : 0,
        sbyte or byte or short or ushort or int or uint or long => JsonValue.Create(Convert.ToInt64(value)),
        ulong u => JsonValue.Create(u),
        decimal m => JsonValue.Create(m),
        float or double => JsonValue.Create(Convert.ToDouble(value)),
        DateTime t => t.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture),
        DateOnly d => d.ToString("yyyy-MM-dd 00:00:00", CultureInfo.InvariantCulture),
        TimeSpan t => (t < TimeSpan.Zero ? "-" : "") + ((long)Math.Abs(t.TotalHours)).ToString("00", CultureInfo.InvariantCulture) + t.ToString(@"\:mm\:ss", CultureInfo.InvariantCulture),
        byte[] bytes => Convert.ToBase64String(bytes),
        _ => Convert.ToString(value, CultureInfo.InvariantCulture),
    };
}

/// <summary>
/// Stand-in for the real server's mail: codes and usernames are "sent" by appending the message to
/// the outbox file (and the console). Codes are real: 6 random digits, one per email, 10 minutes.
/// </summary>
sealed class Mail(string outboxPath)
{
    readonly ConcurrentDictionary<string, (string Code, DateTime Expires)> _codes = new();
    readonly object _outboxLock = new();

    static string Key(string email) => email.Trim().ToLowerInvariant();

    public JsonObject SendCode(string email)
    {
        if (string.IsNullOrWhiteSpace(email)) throw new RpcException(0, "Email is required.");
        var code = RandomNumberGenerator.GetInt32(0, 1_000_000).ToString("D6", CultureInfo.InvariantCulture);
        _codes[Key(email)] = (code, DateTime.UtcNow.AddMinutes(10));
        Send(email, "TxnFlow 验证码", $"您的验证码是：{code}（10 分钟内有效）。\nYour TxnFlow verification code is {code} (valid for 10 minutes).");
        return new JsonObject();
    }

    public JsonObject VerifyCode(string email, string code)
    {
        if (_codes.TryGetValue(Key(email), out var entry) && entry.Expires > DateTime.UtcNow
            && string.Equals(entry.Code, code.Trim(), StringComparison.Ordinal))
            return new JsonObject();
        throw new RpcException(0, "验证码错误或已过期。");
    }

    public JsonObject SendUsername(string email, string username)
    {
        if (string.IsNullOrWhiteSpace(email)) throw new RpcException(0, "Email is required.");
        Send(email, "TxnFlow 用户名找回", $"您的用户名是：{username}\nYour TxnFlow username is {username}.");
        return new JsonObject();
    }

    void Send(string to, string subject, string body)
    {
        var text = $"----- {DateTime.Now:yyyy-MM-dd HH:mm:ss}\nTo: {to.Trim()}\nSubject: {subject}\n\n{body}\n\n";
        lock (_outboxLock)
        {
            File.AppendAllText(outboxPath, text, new UTF8Encoding(false));
            Console.Write(text);
        }
    }
}
