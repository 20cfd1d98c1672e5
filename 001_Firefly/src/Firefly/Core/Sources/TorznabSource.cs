using System.Globalization;
using System.Net.Http;
using System.Xml.Linq;
using FireFly.Core.Models;
using FireFly.Core.Parsing;
using FireFly.Core.Rules;

namespace FireFly.Core.Sources;

/// <summary>
/// A Torznab indexer behind a small RSS search, the API Jackett / Prowlarr expose. Unlike a page
/// that has to be scraped, it gives infohash + magnet + size outright.
///
/// It is given a <b>list</b> of endpoints rather than one. Torznab carries no paging metadata, so
/// paging has to rely on the responses themselves, and that only works when every page comes from
/// the <b>same</b> host. So the first endpoint that answers is pinned for the following requests,
/// and failures move on to the next one.
/// </summary>
public sealed class TorznabSource : IResourceSource
{
    /// <summary>
    /// The Torznab namespace. XML attributes normally carry none, so this only matters for
    /// <c>torznab:attr</c> — the indexer's own metadata (infohash, size, …).
    /// </summary>
    static readonly XNamespace Torznab = "http://torznab.com/schemas/2015/feed";

    readonly SourceRule _rule;
    readonly HttpClient _http;
    int _preferred;

    /// <summary>Results per request.</summary>
    public const int PageLimit = 100;

    public TorznabSource(SourceRule rule, HttpClient http)
    {
        _rule = rule;
        _http = http;
    }

    public string Name => _rule.Name;

    public async Task<IReadOnlyList<Release>> SearchAsync(string keyword, CancellationToken ct, int? maxPages = null)
    {
        var results = new List<Release>();
        // The page count is clamped to at least 1 and at most the rule's MaxPages, so a caller's
        // maxPages can only lower it; with MaxPages 3, maxPages 5 gives 3 and maxPages 0 gives 1.
        var pages = Math.Max(1, Math.Min(_rule.MaxPages, maxPages ?? _rule.MaxPages));
        for (var page = 0; page < pages; page++)
        {
            var xml = await FetchAsync(keyword, PageLimit, page * PageLimit, ct).ConfigureAwait(false);
            results.AddRange(ParseFeed(_rule.Name, xml, out var raw));

            // Torznab gives no total, so the only way to know there is more is that this page came
            // back full.
            if (raw < PageLimit) break;
        }
        return results;
    }

    /// <summary>
    /// Normalizes an endpoint to its API root (<c>…/api</c>), whether it was given with or without
    /// <c>/api</c>. An existing query string survives the <c>/api</c> insertion, so the URL is
    /// rebuilt from its pieces rather than by appending.
    /// </summary>
    public static string ApiUrl(string endpoint)
    {
        var url = endpoint.Trim();
        var query = string.Empty;
        var at = url.IndexOf('?');
        if (at >= 0)
        {
            query = url[(at + 1)..];
            url = url[..at];
        }
        url = url.TrimEnd('/');
        if (!url.EndsWith("/api", StringComparison.OrdinalIgnoreCase)) url += "/api";
        return query.Length > 0 ? $"{url}?{query}" : url;
    }

    /// <summary>
    /// Builds a Torznab <c>t=search</c> request against an endpoint. <c>extended=1</c> asks for the
    /// extended attributes; <c>offset</c> pages the results.
    /// </summary>
    public static string SearchUrl(string endpoint, string? apiKey, string keyword, int limit, int offset)
    {
        var api = ApiUrl(endpoint);
        var separator = api.Contains('?') ? '&' : '?';
        var key = string.IsNullOrWhiteSpace(apiKey) ? string.Empty : "&apikey=" + Uri.EscapeDataString(apiKey.Trim());
        return $"{api}{separator}t=search&q={Uri.EscapeDataString(keyword)}&limit={limit}&offset={offset}&extended=1{key}";
    }

    async Task<string> FetchAsync(string keyword, int limit, int offset, CancellationToken ct)
    {
        Exception? last = null;
        // With no endpoints the loop never runs and the throw below carries no inner exception.
        var count = _rule.Endpoints.Count;
        for (var attempt = 0; attempt < count; attempt++)
        {
            // Attempts start at the pinned mirror and wrap around; with 3 endpoints and _preferred
            // 2, the order is 2, 0, 1.
            var index = (_preferred + attempt) % count;
            try
            {
                var xml = await _http.GetStringAsync(SearchUrl(_rule.Endpoints[index], _rule.ApiKey, keyword, limit, offset), ct).ConfigureAwait(false);
                // The response is parsed here only to reject a mirror that answers with a
                // non-Torznab body or an error element; the caller parses it again to keep the
                // results.
                ParseFeed(_rule.Name, xml, out _);    // only pin a mirror that actually answers in the right shape
                // Pinning happens only after a successful parse, so later pages keep coming from
                // the same host.
                _preferred = index;
                return xml;
            }
            catch (Exception ex) when ((ex is HttpRequestException or TaskCanceledException or SourceException) && !ct.IsCancellationRequested)
            {
                last = ex;
            }
        }
        // A SourceException from the last mirror keeps its message, so a feed or error-element
        // problem is reported instead of the generic one.
        throw new SourceException(last is SourceException ? last.Message : $"{Name} 所有地址都不可用", last);
    }

    /// <summary>
    /// Turns a Torznab feed into releases. <paramref name="raw"/> counts the <c>&lt;item&gt;</c>s in
    /// the page, including ones that yield no release, so paging can tell whether the page came back
    /// full.
    /// </summary>
    public static IReadOnlyList<Release> ParseFeed(string sourceName, string xml, out int raw)
    {
        XDocument document;
        try { document = XDocument.Parse(xml); }
        catch (System.Xml.XmlException ex) { throw new SourceException($"{sourceName} 返回的不是 Torznab 格式（{ex.Message}）"); }

        // Torznab reports failures in the response body rather than via HTTP status.
        if (document.Root?.Name.LocalName == "error")
        {
            var code = (string?)document.Root.Attribute("code");
            var description = (string?)document.Root.Attribute("description");
            throw new SourceException($"{sourceName} 返回错误 {code}: {description}");
        }

        // Items are counted before the rss root check, so raw reflects every item element even
        // when the root turns out to be wrong and the method throws.
        var items = document.Descendants("item").ToList();
        raw = items.Count;

        if (document.Root?.Name.LocalName != "rss") throw new SourceException(sourceName + " 返回的不是 Torznab 格式");

        var results = new List<Release>();
        foreach (var item in items)
        {
            // Attribute names are lowercased and only the first value of a repeated name is kept;
            // entries missing a name or value are dropped.
            var attributes = item.Elements(Torznab + "attr")
                .Select(a => (name: ((string?)a.Attribute("name"))?.ToLowerInvariant(), value: (string?)a.Attribute("value")))
                .Where(a => a.name is not null && a.value is not null)
                .GroupBy(a => a.name!)
                .ToDictionary(g => g.Key, g => g.First().value);

            var link = (string?)item.Element("link");
            var enclosure = (string?)item.Element("enclosure")?.Attribute("url");
            // The magneturl attribute wins; otherwise the first of link, enclosure url and guid
            // that starts with magnet: is used.
            var magnet = attributes.GetValueOrDefault("magneturl")
                         ?? new[] { link, enclosure, (string?)item.Element("guid") }
                             .FirstOrDefault(u => u?.StartsWith("magnet:", StringComparison.OrdinalIgnoreCase) == true);

            // The feed does not always carry the hash as its own attribute, and either form may be
            // hex or base32, so both have to end up comparable.
            var hash = Normalize(attributes.GetValueOrDefault("infohash")) ?? Normalize(HashFromMagnet(magnet));
            if (hash is null) continue;        // nothing downloadable without it

            var title = ((string?)item.Element("title") ?? hash).Trim();
            var sizeText = (string?)item.Element("size");
            var length = (string?)item.Element("enclosure")?.Attribute("length");

            results.Add(new Release
            {
                InfoHash = hash,
                Name = title,
                Magnet = string.IsNullOrWhiteSpace(magnet) ? "magnet:?xt=urn:btih:" + hash : magnet,
                SizeBytes = Long(sizeText) ?? Long(attributes.GetValueOrDefault("size")) ?? Long(length) ?? 0,
                CreatedAt = DateTimeOffset.TryParse((string?)item.Element("pubDate"), CultureInfo.InvariantCulture,
                    DateTimeStyles.AssumeUniversal, out var date) ? date : null,
                Source = sourceName,
                Traits = ReleaseParser.Parse(title),
                Seeders = (int?)Long(attributes.GetValueOrDefault("seeders")),
            });
        }
        return results;
    }

    /// <summary>The hash text embedded in a magnet URI after <c>urn:btih:</c>, when there is one.</summary>
    internal static string? HashFromMagnet(string? magnet)
    {
        if (string.IsNullOrEmpty(magnet)) return null;
        const string marker = "urn:btih:";
        var at = magnet.IndexOf(marker, StringComparison.OrdinalIgnoreCase);
        if (at < 0) return null;

        var start = at + marker.Length;
        var end = magnet.IndexOf('&', start);
        // The hash runs to the next parameter separator, or to the end when it is the last
        // parameter.
        return end >= 0 ? magnet[start..end] : magnet[start..];
    }

    /// <summary>
    /// Canonical form of a bittorrent v1 infohash: uppercase hex. Hex and base32 spell the same
    /// 20 bytes, so comparing raw strings would show one torrent twice.
    /// </summary>
    internal static string? Normalize(string? hash)
    {
        hash = hash?.Trim();
        if (string.IsNullOrEmpty(hash)) return null;

        // Forty hex digits are the 20-byte infohash in hex; only case is changed.
        if (hash.Length == 40 && hash.All(Uri.IsHexDigit)) return hash.ToUpperInvariant();
        // Thirty-two base32 characters hold 160 bits, exactly 20 bytes; any other length yields
        // null.
        return hash.Length == 32 ? DecodeBase32(hash) : null;
    }

    static string? DecodeBase32(string value)
    {
        const string alphabet = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567";
        var bytes = new byte[20];
        var buffer = 0;
        var bits = 0;
        var count = 0;
        foreach (var c in value.ToUpperInvariant())
        {
            var v = alphabet.IndexOf(c);
            // A character outside the alphabet rejects the whole hash, including base32 padding.
            if (v < 0) return null;
            // Each character adds 5 bits; every time 8 are available one byte is taken off the
            // top, so 32 characters give 160 bits and fill all 20 bytes.
            buffer = (buffer << 5) | v;
            bits += 5;
            if (bits >= 8)
            {
                bits -= 8;
                bytes[count++] = (byte)((buffer >> bits) & 0xFF);
            }
        }
        return Convert.ToHexString(bytes);
    }

    static long? Long(string? text) =>
        long.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out var value) && value > 0 ? value : null;
}
