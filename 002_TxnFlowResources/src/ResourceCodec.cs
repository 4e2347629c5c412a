/*
 * Seals a JSON string with AES-GCM under a key derived from a shared token, and opens it again.
 * Encrypt wraps the text and the current Unix-millisecond time in an inner JSON object, encrypts
 * it, and returns an outer JSON object holding the scheme marker "v1" plus the base64 nonce,
 * ciphertext and tag. Decrypt checks the marker, authenticates and decrypts, then rejects
 * timestamps too far from the current clock. Both sides must use the same token.
 */
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;

namespace TxnFlow.Resources;

public static class ResourceCodec
{
    static readonly byte[] Aad = Encoding.UTF8.GetBytes("txnflow-payload-v1");
    /// <summary>
    /// 300,000 ms, so five minutes, checked in either direction.
    /// </summary>
    const long MaxClockSkewMs = 5 * 60_000;

    /// <summary>
    /// SHA-256 yields 32 bytes, so AesGcm runs as AES-256; equal tokens give equal keys.
    /// </summary>
    static byte[] KeyFromToken(string token) =>
        SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(token + "|txnflow-payload-v1"));

    public static string Encrypt(string json, string token)
    {
        var key = KeyFromToken(token);

        var ts = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
        // The timestamp is sealed with the payload, so altering it breaks the tag check.
        var payload = Encoding.UTF8.GetBytes(JsonSerializer.Serialize(
            new Dictionary<string, object?> { ["ts"] = ts, ["p"] = json }));

        var nonce = new byte[12];
        using (var rng = RandomNumberGenerator.Create()) rng.GetBytes(nonce);
        var data = new byte[payload.Length];
        var tag = new byte[16];
        using var aes = new AesGcm(key, 16);
        aes.Encrypt(nonce, payload, data, tag, Aad);

        return JsonSerializer.Serialize(new Dictionary<string, object?>
        {
            ["e"] = "v1",
            ["n"] = Convert.ToBase64String(nonce),
            ["d"] = Convert.ToBase64String(data),
            ["g"] = Convert.ToBase64String(tag),
        });
    }

    public static string Decrypt(string text, string token)
    {
        using var doc = JsonDocument.Parse(text);
        var root = doc.RootElement;
        if (!root.TryGetProperty("e", out var scheme) || scheme.GetString() != "v1")
            throw new InvalidDataException("消息未加密。");

        var nonce = Convert.FromBase64String(root.GetProperty("n").GetString()!);
        var data = Convert.FromBase64String(root.GetProperty("d").GetString()!);
        var tag = Convert.FromBase64String(root.GetProperty("g").GetString()!);
        var plain = new byte[data.Length];

        using var aes = new AesGcm(KeyFromToken(token), 16);
        // A wrong token or altered nonce, data or tag makes this throw before any inner parsing.
        aes.Decrypt(nonce, data, tag, plain, Aad);

        using var inner = JsonDocument.Parse(plain);
        var ts = inner.RootElement.GetProperty("ts").GetInt64();
        // With now at 1,000,000 and ts 650,000, the gap is 350,000 ms, which exceeds the limit and
        // is rejected.
        if (Math.Abs(DateTimeOffset.UtcNow.ToUnixTimeMilliseconds() - ts) > MaxClockSkewMs)
            throw new InvalidDataException("消息时间戳无效。");

        return inner.RootElement.GetProperty("p").GetString()!;
    }
}
