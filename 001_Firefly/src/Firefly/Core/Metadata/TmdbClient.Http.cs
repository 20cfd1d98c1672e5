/*
 * Fetches a TMDB JSON response in three tiers: an unexpired in-memory entry, then a disk entry
 * younger than ttl, then the network. If a network error or timeout is not the caller's
 * cancellation, a disk entry up to StaleLimit old is used instead. The full URL, including api key
 * and language, is the key for both caches, so changing either setting misses them.
 */
using System.Text;

namespace FireFly.Core.Metadata;

public sealed partial class TmdbClient
{
    /// <summary>
    /// 取一段 TMDB JSON：先看内存缓存，再看磁盘缓存（ttl 内算新鲜），再发请求；
    /// 请求失败时，StaleLimit 以内的旧磁盘记录顶上，否则错误交给调用方。
    /// </summary>
    private async Task<string> GetJsonAsync(string path, IReadOnlyDictionary<string, string?>? query, TimeSpan ttl, CancellationToken ct)
    {
        var settings = _settings();
        var parameters = new List<string>
        {
            "api_key=" + Uri.EscapeDataString(settings.ApiKey.Trim()),
            "language=" + Uri.EscapeDataString(settings.Language),
        };
        // Entries with a null value are left out; api_key and language always come first.
        foreach (var (key, value) in query ?? new Dictionary<string, string?>())
            if (value is not null) parameters.Add(key + "=" + Uri.EscapeDataString(value));
        var url = settings.Api + path + "?" + string.Join('&', parameters);

        var now = DateTimeOffset.UtcNow;
        if (_cache.TryGetValue(url, out var memory) && memory.Expires > now) return memory.Json;
        if (_metadataCache?.Get(url, ttl) is { } fresh)
        {
            var cached = Encoding.UTF8.GetString(fresh.Data);
            // Memory expiry is set to when the disk entry stops being fresh; e.g. a ttl of 1 hour
            // and a 20-minute-old entry gives 40 minutes in memory.
            Remember(url, now + ttl - fresh.Age, cached);
            return cached;
        }
        try
        {
            using var response = await _http.GetAsync(url, ct).ConfigureAwait(false);
            // A non-success status throws HttpRequestException here, so it also reaches the stale
            // fallback.
            response.EnsureSuccessStatusCode();
            var json = await response.Content.ReadAsStringAsync(ct).ConfigureAwait(false);
            Remember(url, now + ttl, json);
            // Fresh responses go to both tiers; disk holds UTF-8 bytes that are decoded again on
            // read.
            _metadataCache?.Set(url, Encoding.UTF8.GetBytes(json));
            return json;
        }
        catch (Exception e) when ((e is HttpRequestException or TaskCanceledException) && !ct.IsCancellationRequested
                                  && _metadataCache?.Get(url, StaleLimit) is { } stale)
        {
            // A stale copy is not put back into memory, so the next call tries the network again.
            return Encoding.UTF8.GetString(stale.Data);
        }
    }
}
