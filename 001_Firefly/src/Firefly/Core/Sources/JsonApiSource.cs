/*
 * Turns a rule-described JSON search API into Release candidates. SearchAsync pages through
 * results by offset, ParsePage checks the status and takes the item array, and ToRelease maps each
 * item through the rule's dotted field paths. Find, Text, Number and Date read leniently, so a
 * missing or mistyped field gives null or 0 instead of throwing. Only a status mismatch throws, as
 * SourceException. Items whose info hash comes out empty are dropped before reaching the caller.
 */
using System.Globalization;
using System.Text.Json;
using FireFly.Core.Models;
using FireFly.Core.Parsing;
using FireFly.Core.Rules;

namespace FireFly.Core.Sources;

/// <summary>
/// 通用 JSON 搜索接口：地址来自规则文件，怎么取、字段叫什么、怎么翻页全是数据。
/// 换源只需加一条规则，不改代码。
/// </summary>
public sealed partial class JsonApiSource(SourceRule rule, HttpClient http) : IResourceSource
{
    private readonly SourceRule _rule = rule;
    private readonly HttpClient _http = http;

    public string Name => _rule.Name;

    private int _preferred;     // 上一次返回过结果的地址放前面

    public async Task<IReadOnlyList<Release>> SearchAsync(string keyword,
        CancellationToken ct, int? maxPages = null)
    {
        var results = new List<Release>();
        // Page size is the rule's PageSize kept within 1..MaxLimit, with MaxLimit floored at 1:
        // PageSize 100 with MaxLimit 50 gives 50, and PageSize 0 gives 1.
        var limit = Math.Clamp(_rule.PageSize, 1, Math.Max(1, _rule.Request.MaxLimit));
        // The caller's maxPages can only lower the rule's MaxPages, and at least one page is
        // always fetched: rule 5 with caller 2 gives 2, and rule 0 gives 1.
        var pages = Math.Max(1, Math.Min(_rule.MaxPages, maxPages ?? _rule.MaxPages));
        for (var page = 0; page < pages; page++)
        {
            // Offset is page * limit, so with limit 50 the third page starts at 100; each page's
            // document is disposed when its iteration ends.
            using var root = await FetchAsync(keyword, limit, page * limit, ct).ConfigureAwait(false);
            var items = ParsePage(_rule, root.RootElement, out var hasMore);
            // Only releases that kept a hash are counted here, so a page whose items all lack a
            // hash also ends the search.
            if (items.Count == 0) break;
            results.AddRange(items);
            if (!hasMore) break;
        }
        return results;
    }

    public static IReadOnlyList<Release> ParsePage(SourceRule rule, JsonElement root, out bool hasMore)
    {
        var response = rule.Response;
        if (!string.IsNullOrEmpty(response.StatusPath))
        {
            // Status is compared as text, so a numeric status 0 matches a StatusOk of "0".
            var status = Text(Find(root, response.StatusPath));
            if (status != response.StatusOk)
                throw new SourceException($"{rule.Name} 返回状态 {status}: {Text(Find(root, response.MessagePath))}");
        }
        var itemsValue = Find(root, response.ItemsPath);
        var items = itemsValue is { ValueKind: JsonValueKind.Array }
            ? itemsValue.Value.EnumerateArray().Select(e => ToRelease(rule, e)).Where(r => r.InfoHash.Length > 0).ToList()
            : new List<Release>();
        // This is the raw array length before hash-less items are filtered out, so dropped entries
        // still count toward a full page.
        var pageCount = itemsValue is { ValueKind: JsonValueKind.Array } ? itemsValue.Value.GetArrayLength() : 0;
        // Without HasMorePath a full page means "try another": with PageSize 20 and MaxLimit 50,
        // 20 raw items continue and 19 stop. With the path set, only a JSON true counts.
        hasMore = !string.IsNullOrEmpty(response.HasMorePath)
            ? Find(root, response.HasMorePath) is { ValueKind: JsonValueKind.True }
            : pageCount >= Math.Max(1, Math.Min(rule.PageSize, rule.Request.MaxLimit));
        return items;
    }

    /// <summary>把一条原始记录变成候选，字段叫什么、写法全由规则决定。</summary>
    internal static Release ToRelease(SourceRule rule, JsonElement item)
    {
        var fields = rule.Response.Fields;
        var hashText = (Text(Find(item, fields.InfoHash)) ?? string.Empty).Trim();
        var magnet = Text(Find(item, fields.Magnet));
        // The hash comes from the hash field (pulled out of it first if it holds a magnet), else
        // from the magnet field, else the upper-cased raw text; an empty result gets the item
        // discarded.
        var infoHash = TorznabSource.Normalize(
                hashText.StartsWith("magnet:", StringComparison.OrdinalIgnoreCase) ? TorznabSource.HashFromMagnet(hashText) : hashText)
            ?? TorznabSource.Normalize(TorznabSource.HashFromMagnet(magnet))
            ?? hashText.ToUpperInvariant();
        // When the hash field carried the magnet link and the magnet field is empty, that link is
        // reused.
        if (string.IsNullOrWhiteSpace(magnet) && hashText.StartsWith("magnet:", StringComparison.OrdinalIgnoreCase))
            magnet = hashText;
        var name = Text(Find(item, fields.Name)) ?? infoHash;
        var files = Find(item, fields.Files) is { ValueKind: JsonValueKind.Array } fs
            ? fs.EnumerateArray().Select(f => new ReleaseFile(
                Text(Find(f, fields.FilePath)) ?? string.Empty,
                Number(Find(f, fields.FileSize)))).ToList()
            : new List<ReleaseFile>();
        return new Release
        {
            InfoHash = infoHash,
            Name = name,
            Magnet = string.IsNullOrWhiteSpace(magnet) ? "magnet:?xt=urn:btih:" + infoHash : magnet,
            SizeBytes = Number(Find(item, fields.Size)),
            Files = files,
            CreatedAt = Date(Find(item, fields.CreatedAt), fields.CreatedAtFormat),
            Source = rule.Name,
            Traits = ReleaseParser.Parse(name),
        };
    }

    /// <summary>按 a.b.c 取嵌套字段</summary>
    public static JsonElement? Find(JsonElement root, string path)
    {
        // An empty path gives null, not the root. The walk stops with null at the first missing
        // segment or non-object value, so arrays can't be indexed: "data.items" works, "data.0"
        // does not.
        if (string.IsNullOrEmpty(path)) return null;
        var current = root;
        foreach (var segment in path.Split('.'))
        {
            if (current.ValueKind != JsonValueKind.Object || !current.TryGetProperty(segment, out current)) return null;
        }
        return current;
    }

    /// <summary>
    /// Numbers and booleans come back as raw JSON text, so 12 gives "12"; null, objects, arrays and
    /// absent elements give null.
    /// </summary>
    private static string? Text(JsonElement? element) => element?.ValueKind switch
    {
        JsonValueKind.String => element.Value.GetString(),
        JsonValueKind.Number or JsonValueKind.True or JsonValueKind.False => element.Value.GetRawText(),
        _ => null,
    };

    /// <summary>
    /// Accepts whole numbers or integer strings; fractions, overflow, absence and anything else
    /// become 0.
    /// </summary>
    private static long Number(JsonElement? element) => element?.ValueKind switch
    {
        JsonValueKind.Number when element.Value.TryGetInt64(out var n) => n,
        JsonValueKind.String when long.TryParse(element.Value.GetString(), out var n) => n,
        _ => 0L,
    };

    /// <summary>
    /// "iso" parses text, reading a missing offset as UTC; any other format reads a number,
    /// "unixms" as milliseconds and everything else as seconds, and zero or negative means no date.
    /// </summary>
    private static DateTimeOffset? Date(JsonElement? element, string format)
    {
        if (string.Equals(format, "iso", StringComparison.OrdinalIgnoreCase))
            return DateTimeOffset.TryParse(Text(element), CultureInfo.InvariantCulture,
                DateTimeStyles.AssumeUniversal, out var d) ? d : null;
        var n = Number(element);
        if (n <= 0) return null;
        return string.Equals(format, "unixms", StringComparison.OrdinalIgnoreCase)
            ? DateTimeOffset.FromUnixTimeMilliseconds(n)
            : DateTimeOffset.FromUnixTimeSeconds(n);
    }
}

public sealed class SourceException(string message, Exception? inner = null) : Exception(message, inner);
