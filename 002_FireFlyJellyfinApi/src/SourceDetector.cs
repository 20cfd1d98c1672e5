/*
 * Works out a search rule from one pasted URL. It first calls the address as a Torznab feed,
 * moving any apikey query value into the rule. If that fails, it tries the address as a JSON
 * search API: first with a parameter already holding the sample keyword, otherwise with each
 * common keyword name in turn. The JSON is walked into path and sample rows, the longest array
 * becomes the result list, and field paths are guessed from its first item. FinishAsync compares
 * the host with existing rules and runs a one-page test search with the new rule. Every stage is
 * recorded as a step.
 */
using System.Text.Json;
using System.Text.RegularExpressions;
using FireFly.Core.Models;
using FireFly.Core.Rules;
using FireFly.Core.Sources;

namespace FireFly.Jellyfin.Api;

/// <summary>
/// 「识别 / 构建」：贴一个地址，先当 Torznab 试，不是再当 JSON 接口试；
/// JSON 就列出它的数组与字段、猜出结果列表和各字段的路径与关键词参数，拼成一条规则，再用这条规则试抓。
/// 每一步都写进 Steps 给编辑器看。
/// </summary>
public sealed partial class SourceDetector(HttpClient http)
{
    private const string DefaultSample = "流浪地球";
    private static readonly string[] KeywordParams = ["keyword", "q", "query", "search", "kw", "wd"];

    public async Task<DetectResult> DetectAsync(string url, string? sample, RulesDocument rules, CancellationToken ct)
    {
        var steps = new List<DetectStep>();
        // A blank sample falls back to the default keyword; any other sample is trimmed.
        var keyword = string.IsNullOrWhiteSpace(sample) ? DefaultSample : sample.Trim();
        // Returned on early failure: no usable rule, no preview, and the URL echoed back.
        var empty = new DetectResult(steps, new SourceRule(), false, [], url, string.Empty, [], [], string.Empty);
        // Only absolute http or https URLs go further.
        if (!Uri.TryCreate(url.Trim(), UriKind.Absolute, out var uri) || (uri.Scheme != Uri.UriSchemeHttp && uri.Scheme != Uri.UriSchemeHttps))
        {
            steps.Add(new DetectStep("地址", "fail", "请填写 http / https 开头的地址"));
            return empty;
        }
        steps.Add(new DetectStep("地址", "ok", uri.GetLeftPart(UriPartial.Path)));
        var name = uri.Host;

        // Torznab：按 t=search 发一次，能读成 rss 就是它；地址里的 apikey 挪进规则的 apiKey
        var keyed = System.Web.HttpUtility.ParseQueryString(uri.Query);
        var apiKey = keyed["apikey"];
        keyed.Remove("apikey");
        // The key is taken out of the endpoint and kept only in the rule's ApiKey; e.g.
        // .../api?t=x&apikey=K becomes .../api?t=x with ApiKey K. Without an apikey parameter,
        // ApiKey is null.
        var keyless = new UriBuilder(uri) { Query = keyed.ToString() }.Uri.ToString();
        var torznab = new SourceRule { Name = name, Kind = SourceFactory.Torznab, Endpoints = [keyless], ApiKey = apiKey };
        try
        {
            var xml = await http.GetStringAsync(TorznabSource.SearchUrl(keyless, apiKey, keyword, 10, 0), ct).ConfigureAwait(false);
            // Reaching the next line means the feed parsed; raw is the count shown in the step.
            TorznabSource.ParseFeed(name, xml, out var raw);
            steps.Add(new DetectStep("类型", "ok", $"Torznab（{raw} 条）"));
            return await FinishAsync(steps, torznab, rules, keyword, TorznabSource.ApiUrl(keyless), "q", [], [], string.Empty, ct).ConfigureAwait(false);
        }
        catch (Exception ex) when (ex is HttpRequestException or SourceException or TaskCanceledException && !ct.IsCancellationRequested)
        {
            // Caller cancellation is not caught. A timeout, HTTP error or unreadable feed only
            // marks Torznab as skipped, and detection moves on to JSON.
            steps.Add(new DetectStep("Torznab", "skip", ex.Message));
        }

        // JSON：地址里带着样例片名的参数就是关键词参数，否则挨个试常见的名字
        var query = System.Web.HttpUtility.ParseQueryString(uri.Query);
        // A parameter whose value equals the sample or the literal "{keyword}" becomes the only
        // candidate; if there is none, the six common names are tried in order.
        var given = query.AllKeys.FirstOrDefault(k => k != null && (query[k] == keyword || query[k] == "{keyword}"));
        foreach (var param in given is null ? KeywordParams : [given])
        {
            // The same collection is reused across attempts, so each failed name is removed before
            // the next; e.g. q is not left in the URL when query is tried.
            query[param] = keyword;
            var attempt = new UriBuilder(uri) { Query = query.ToString() }.Uri;
            JsonDocument doc;
            try { doc = JsonDocument.Parse(await http.GetStringAsync(attempt, ct).ConfigureAwait(false)); }
            catch (Exception ex) when (ex is HttpRequestException or JsonException or TaskCanceledException && !ct.IsCancellationRequested)
            {
                steps.Add(new DetectStep($"JSON（{param}）", "fail", ex.Message));
                query.Remove(param);
                continue;
            }
            using (doc)
            {
                var arrays = new List<SamplePath>();
                Walk(doc.RootElement, string.Empty, arrays);
                // The array with the largest length wins. Walk does not descend into arrays, so
                // arrays nested inside other arrays are never candidates.
                var items = arrays.Where(a => a.Type == "array").OrderByDescending(a => int.Parse(a.Sample ?? "0")).FirstOrDefault();
                // The list must be non-empty and start with an object, because the fields are read
                // from its first item.
                if (items is null || JsonApiSource.Find(doc.RootElement, items.Path) is not { } list || list.GetArrayLength() == 0
                    || list[0].ValueKind != JsonValueKind.Object)
                {
                    steps.Add(new DetectStep($"JSON（{param}）", "fail", "响应里没有结果列表"));
                    query.Remove(param);
                    continue;
                }
                var fields = new List<SamplePath>();
                Walk(list[0], string.Empty, fields);
                steps.Add(new DetectStep("类型", "ok", $"JSON 接口，关键词参数 {param}，结果列表 {items.Path}"));
                // The keyword parameter is removed from the stored endpoint, because SearchUrl
                // appends it on every search.
                query.Remove(param);
                var endpoint = new UriBuilder(uri) { Query = query.ToString() }.Uri.ToString();
                var rule = new SourceRule
                {
                    Name = name, Kind = SourceFactory.JsonApi, Endpoints = [endpoint],
                    Request = new JsonApiRequest { KeywordParam = param },
                    Response = Response(doc.RootElement, items.Path, fields),
                };
                // The raw sample text and the response mapping are produced before the using block
                // disposes the document.
                return await FinishAsync(steps, rule, rules, keyword, endpoint, param, arrays, fields, doc.RootElement.GetRawText(), ct).ConfigureAwait(false);
            }
        }
        steps.Add(new DetectStep("类型", "fail", "既不是 Torznab，也不是认得出的 JSON 搜索接口"));
        return empty;
    }

    private async Task<DetectResult> FinishAsync(List<DetectStep> steps, SourceRule rule, RulesDocument rules, string keyword,
        string apiUrl, string keywordParam, List<SamplePath> arrays, List<SamplePath> fields, string sampleJson, CancellationToken ct)
    {
        // Both callers build the rule with exactly one endpoint, so Endpoints[0] exists.
        var host = new Uri(rule.Endpoints[0]).Host;
        // Known means some existing rule has an endpoint on the same host (case-insensitive); this
        // is only flagged, not rejected.
        var known = rules.Sources.Any(s => s.Endpoints.Any(e => Uri.TryCreate(e, UriKind.Absolute, out var u) && string.Equals(u.Host, host, StringComparison.OrdinalIgnoreCase)));
        steps.Add(new DetectStep("规则", known ? "skip" : "ok", known ? "规则里已经有这个站点" : "新站点"));
        IReadOnlyList<Release> preview = [];
        // If the factory rejects the rule, the test search is skipped and the factory's reason is
        // reported.
        if (SourceFactory.TryCreate(rule, http, out var source, out var problem))
        {
            try
            {
                // Fetches one page only. An empty result marks the step failed, but the rule is
                // still returned.
                preview = await source!.SearchAsync(keyword, ct, maxPages: 1).ConfigureAwait(false);
                steps.Add(new DetectStep("试抓", preview.Count > 0 ? "ok" : "fail", $"「{keyword}」{preview.Count} 条"));
            }
            catch (SourceException ex)
            {
                // Only SourceException is caught here; other errors from the search propagate to
                // the caller.
                steps.Add(new DetectStep("试抓", "fail", ex.Message));
            }
        }
        else steps.Add(new DetectStep("试抓", "fail", problem));
        return new DetectResult(steps, rule, known, preview, apiUrl, keywordParam, arrays, fields, sampleJson);
    }

    /// <summary>列出所有数组（样本为长度）与标量字段（样本为值）；数组内只看第一项。</summary>
    private static void Walk(JsonElement element, string path, List<SamplePath> found)
    {
        // Example: {"data":{"list":[a,b,c]},"code":0} gives rows data.list / "3" / array and code
        // / "0" / number. Strings are sampled as their value, other scalars as raw text.
        switch (element.ValueKind)
        {
            case JsonValueKind.Object:
                foreach (var p in element.EnumerateObject())
                    Walk(p.Value, path.Length == 0 ? p.Name : path + "." + p.Name, found);
                break;
            case JsonValueKind.Array:
                found.Add(new SamplePath(path, element.GetArrayLength().ToString(System.Globalization.CultureInfo.InvariantCulture), "array"));
                break;
            default:
                found.Add(new SamplePath(path, element.ValueKind == JsonValueKind.String ? element.GetString() : element.GetRawText(),
                    element.ValueKind.ToString().ToLowerInvariant()));
                break;
        }
    }

    /// <summary>按字段的值与名字猜路径：哈希看 40 位十六进制 / 32 位 base32 / 磁力，其余看名字。</summary>
    private static JsonApiResponse Response(JsonElement root, string itemsPath, List<SamplePath> fields)
    {
        // Matches a field of the given type whose last path segment contains any of the words,
        // first in walk order; e.g. "torrent.title" matches "title".
        string? Named(string type, params string[] names) => fields
            .Where(f => f.Type == type && names.Any(n => f.Path.Split('.')[^1].Contains(n, StringComparison.OrdinalIgnoreCase)))
            .Select(f => f.Path).FirstOrDefault();
        // The hash field is chosen by its value alone: the first that is 40 hex digits, 32 base32
        // characters or a magnet link.
        var hash = fields.FirstOrDefault(f => f.Sample is { } s && (HashText().IsMatch(s) || s.StartsWith("magnet:", StringComparison.OrdinalIgnoreCase)))?.Path;
        // A numeric time field is preferred to a string one.
        var created = Named("number", "time", "date", "created", "pub") ?? Named("string", "time", "date", "created", "pub");
        // Status is looked for only at the root, trying "code" before "status". Its sample value
        // becomes the success value, e.g. code 0 gives "0"; with no status field, "200" is
        // assumed.
        var status = new[] { "code", "status" }.FirstOrDefault(n => root.ValueKind == JsonValueKind.Object && root.TryGetProperty(n, out var v) && v.ValueKind is JsonValueKind.Number or JsonValueKind.String);
        // The first array field with "file" in its path becomes the file list.
        var fileList = fields.FirstOrDefault(f => f.Type == "array" && f.Path.Contains("file", StringComparison.OrdinalIgnoreCase))?.Path;
        // Name and hash fall back to the literal field names "name" and "hash". Size and creation
        // time stay null when nothing matches. A string time is treated as ISO, a number as Unix.
        return new JsonApiResponse
        {
            ItemsPath = itemsPath,
            StatusPath = status,
            StatusOk = status is null ? "200" : JsonApiSource.Find(root, status)!.Value.ToString(),
            Fields = new JsonApiFields
            {
                InfoHash = hash ?? "hash",
                Name = Named("string", "name", "title") ?? "name",
                Size = Named("number", "size", "length", "bytes") ?? Named("string", "size", "length", "bytes"),
                CreatedAt = created,
                CreatedAtFormat = created is not null && fields.First(f => f.Path == created).Type == "string" ? "iso" : "unix",
                Files = fileList,
            },
        };
    }

    /// <summary>
    /// Anchored, so the whole value must be exactly 40 hex digits or exactly 32 base32 characters.
    /// </summary>
    [GeneratedRegex("^(?:[0-9A-Fa-f]{40}|[A-Za-z2-7]{32})$")]
    private static partial Regex HashText();
}
