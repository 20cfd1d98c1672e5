/*
 * Exposes the rules editor's HTTP endpoints, all behind the elevation policy, and works through
 * the shared FireFly runtime: it reads the saved rules, lowered rules, health and HTTP client from
 * it, and builds throwaway preview rules from draft overlays. Reads return a combined snapshot,
 * while preview, test and keyword-try endpoints apply a draft without saving it. Live fetches are
 * bounded by linked timeouts. Their outcomes feed back into the runtime's health table, but only
 * for sites already in the saved rules. Every response goes through one serializer, and rule dumps
 * mask API keys.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Text.Encodings.Web;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Threading;
using System.Threading.Tasks;
using FireFly.Core.Models;
using FireFly.Core.Rules;
using FireFly.Core.Sources;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace FireFly.Jellyfin.Api;

/// <summary>
/// 资源站的规则编辑器 —— 让你看清楚 FireFly「抓了哪些站、关键词是从哪来的」，
/// 并在不懂 JSON 也不懂正则的情况下把它们调到自己顺手。
/// </summary>
[ApiController]
[Route("FireFly")]
[Authorize(Policy = "RequiresElevation")]
public sealed class RulesController : ControllerBase
{
    /// <summary>
    /// The runtime is the only state shared between requests; the controller itself keeps nothing
    /// between calls.
    /// </summary>
    private readonly FireFlyRuntime _runtime;

    /// <summary>导入的规则片段大小上限。</summary>
    private const int MaxImportBytes = 512 * 1024;

    public RulesController(FireFlyRuntime runtime) => _runtime = runtime;

    /// <summary>
    /// Web 命名约定，且不转义 <c>+</c> / 中文，方便浏览器直接读。
    /// </summary>
    private static readonly JsonSerializerOptions Json = new(JsonSerializerDefaults.Web)
    {
        Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping
    };

    /// <summary>
    /// Builds the body by hand with the options above, so every response gets Web naming and
    /// relaxed escaping regardless of the MVC JSON settings. The status code defaults to 200, so
    /// error payloads still answer 200 unless a code is passed.
    /// </summary>
    private static ContentResult ApiJson(object value, int statusCode = 200) =>
        new()
        {
            Content = JsonSerializer.Serialize(value, Json),
            ContentType = "application/json; charset=utf-8",
            StatusCode = statusCode
        };

    /// <summary>
    /// 编辑器一次性要的东西：规则、覆盖片段、分类、来源健康、生效规则和警告。
    /// </summary>
    [HttpGet("rules/editor")]
    public IActionResult Editor()
    {
        // The lowered rules are parsed from the runtime's JSON, and any problem reported while
        // producing it is appended to the rule warnings further down, with duplicates removed.
        var lowered = RulesLoader.Parse(_runtime.LowerRulesJson(out var problem));
        var rules = _runtime.Rules;
        // When the plugin instance is missing, the overlay is null and ParseOverlay turns it into
        // an empty object instead of failing.
        var config = Plugin.Instance?.Configuration;

        return ApiJson(new
        {
            lowered = new
            {
                sources = lowered.Sources.Select(SourceView),
                keywords = lowered.EffectiveKeywords(),
                publisherKeywords = lowered.PublisherKeywords.Count > 0
            },
            overlay = ParseOverlay(config?.RulesOverlay),
            discover = rules.Discover.Categories.Select(c => new { key = c.Key, label = c.Label }),
            health = _runtime.Health.Values
                .ToDictionary(h => h.Source, h => new
                {
                    ok = h.Ok,
                    at = h.At,
                    ms = (long)h.Elapsed.TotalMilliseconds,
                    count = h.Count,
                    error = h.Error
                }),
            effective = Effective(rules),
            warnings = rules.Warnings.Concat(problem).Distinct(),
            version = rules.Version,
            file = _runtime.RulesFilePath,
            fileExists = System.IO.File.Exists(_runtime.RulesFilePath),
            example = "流浪地球"
        });
    }

    /// <summary>用草稿覆盖片段预览生效规则和警告。</summary>
    [HttpPost("rules/preview")]
    public IActionResult Preview([FromBody] PreviewRequest request)
    {
        // Applies the draft overlay without saving it, so the editor can show the effect before
        // committing.
        var rules = _runtime.PreviewRules(request.Overlay);
        SourceFactory.Create(rules, _runtime.Http);   // adds the warnings of the sources that saving would skip
        return ApiJson(new
        {
            effective = Effective(rules),
            warnings = rules.Warnings
        });
    }

    /// <summary>
    /// 真抓一次 —— 给编辑器里的站点卡片用。<c>rule</c> 是卡片上的草稿，
    /// 所以保存前就能试；省略则按名字到规则里找。
    /// </summary>
    [HttpPost("sources/test")]
    public async Task<IActionResult> Test([FromBody] SourceTestRequest request, CancellationToken ct)
    {
        SourceRule? rule;
        try
        {
            // Only a JSON object counts as a draft rule. A missing rule or any other JSON kind
            // falls back to looking the site up by name.
            if (request.Rule is { ValueKind: JsonValueKind.Object } node)
            {
                rule = JsonSerializer.Deserialize<SourceRule>(node, Json);
            }
            else
            {
                // The lookup uses the request's draft overlay, or the saved configuration overlay
                // when none is sent, and matches names ignoring case.
                rule = _runtime.PreviewRules(request.Overlay ?? Plugin.Instance?.Configuration.RulesOverlay)
                    .Sources.FirstOrDefault(s =>
                        string.Equals(s.Name, request.Name, StringComparison.OrdinalIgnoreCase));
            }
        }
        catch (JsonException ex)
        {
            // A malformed draft is reported in the body as ok=false rather than as an HTTP error,
            // so the site card can show the message.
            return ApiJson(new { ok = false, error = $"规则格式不对：{ex.Message}" });
        }

        if (rule is null)
        {
            return ApiJson(new { ok = false, error = "没有找到这个站点" });
        }

        // Construction can refuse a rule, for example one that saving would skip, and its reason
        // is returned to the card.
        if (!SourceFactory.TryCreate(rule, _runtime.Http, out var source, out var reason))
        {
            return ApiJson(new { ok = false, error = reason });
        }

        // A blank keyword falls back to the same sample title the editor offers as its example;
        // otherwise the keyword is trimmed.
        var keyword = string.IsNullOrWhiteSpace(request.Keyword) ? "流浪地球" : request.Keyword.Trim();
        var clock = System.Diagnostics.Stopwatch.StartNew();
        try
        {
            // 测试不该拖住你太久：最多等 30 秒。
            using var cts = CancellationTokenSource.CreateLinkedTokenSource(ct);
            cts.CancelAfter(TimeSpan.FromSeconds(30));
            // Fetches only one page, which keeps the test inside the 30-second window. TryCreate
            // succeeded above, so source is set here.
            var page = await source!.SearchAsync(keyword, cts.Token, maxPages: 1).ConfigureAwait(false);
            // The result is recorded only if the site is in the saved rules; see Remember.
            Remember(new SourceReport(rule.Name, true, clock.Elapsed, page.Count, null));
            return ApiJson(new
            {
                ok = true,
                ms = (long)clock.Elapsed.TotalMilliseconds,
                count = page.Count,
                sample = Rows(page)
            });
        }
        catch (Exception ex) when (ex is SourceException or HttpRequestException or TaskCanceledException
                                   && !ct.IsCancellationRequested)
        {
            // The filter lets these errors through only while the caller is still connected, so a
            // client abort is neither recorded nor answered. A TaskCanceledException here
            // therefore means the 30-second limit fired. A SourceException with an inner cause
            // shows both messages, as in "outer（inner）".
            var error = ex is TaskCanceledException
                ? "连接超时"
                : ex.InnerException is not null && ex is SourceException
                    ? $"{ex.Message}（{ex.InnerException.Message}）"
                    : ex.Message;
            Remember(new SourceReport(rule.Name, false, clock.Elapsed, 0, error));
            return ApiJson(new
            {
                ok = false,
                ms = (long)clock.Elapsed.TotalMilliseconds,
                error
            });
        }
    }

    /// <summary>
    /// 贴一个 API 地址：识别站点类型和字段，并试抓几条。
    /// </summary>
    [HttpPost("sources/detect")]
    public async Task<IActionResult> Detect([FromBody] DetectRequest request, CancellationToken ct)
    {
        // A null URL becomes an empty string, and whatever the detector makes of it is passed
        // through unchanged.
        var result = await new SourceDetector(_runtime.Http)
            .DetectAsync(request.Url ?? string.Empty, request.Sample, _runtime.Rules, ct)
            .ConfigureAwait(false);

        return ApiJson(new
        {
            steps = result.Steps,
            rule = result.Rule,
            known = result.Known,
            sample = Rows(result.Preview),
            count = result.Preview.Count,
            apiUrl = result.ApiUrl,
            keywordParam = result.KeywordParam,
            arrays = result.Arrays,
            fields = result.Fields,
            sampleJson = result.SampleJson
        });
    }

    /// <summary>
    /// URL 导入由插件代为抓取，浏览器只和你自己的 Jellyfin 说话。
    /// </summary>
    [HttpPost("sources/import")]
    public async Task<IActionResult> Import([FromBody] ImportRequest request, CancellationToken ct)
    {
        // A null URL trims to null and fails TryCreate, so it gets the same 400 as a non-http
        // scheme.
        if (!Uri.TryCreate(request.Url?.Trim(), UriKind.Absolute, out var uri)
            || (uri.Scheme != Uri.UriSchemeHttp && uri.Scheme != Uri.UriSchemeHttps))
        {
            return ApiJson(new { error = "请填写 http / https 开头的地址" }, 400);
        }

        try
        {
            using var cts = CancellationTokenSource.CreateLinkedTokenSource(ct);
            cts.CancelAfter(TimeSpan.FromSeconds(15));
            // Reading headers first lets the declared length be checked before any body is
            // downloaded.
            using var response = await _runtime.Http
                .GetAsync(uri, HttpCompletionOption.ResponseHeadersRead, cts.Token)
                .ConfigureAwait(false);
            response.EnsureSuccessStatusCode();

            var declared = response.Content.Headers.ContentLength;
            // A missing Content-Length is null, and the comparison is then false. The length check
            // after reading still applies in that case.
            if (declared > MaxImportBytes)
            {
                return ApiJson(new { error = "文件太大，规则片段一般只有几 KB" }, 400);
            }

            var text = await response.Content.ReadAsStringAsync(cts.Token).ConfigureAwait(false);
            return text.Length > MaxImportBytes
                ? ApiJson(new { error = "文件太大，规则片段一般只有几 KB" }, 400)
                : ApiJson(new { text });
        }
        catch (Exception ex) when (ex is HttpRequestException or TaskCanceledException
                                   && !ct.IsCancellationRequested)
        {
            // Upstream failures answer 502, and the 15-second limit is reported as a timeout.
            return ApiJson(new { error = "取不到这个地址：" + (ex is TaskCanceledException ? "连接超时" : ex.Message) }, 502);
        }
    }

    /// <summary>
    /// 「试一试」—— 用编辑器里<b>当前的草稿</b>跑一次真正的搜索，
    /// 列出每个关键词命中的条数。
    /// </summary>
    [HttpPost("keywords/try")]
    public async Task<IActionResult> TryKeywords([FromBody] KeywordTryRequest request, CancellationToken ct)
    {
        if (string.IsNullOrWhiteSpace(request.Title))
        {
            return ApiJson(new { error = "请输入片名" }, 400);
        }

        // An unknown or missing category falls back to "movie".
        var category = MediaCategories.IsKnown(request.Category) ? request.Category! : "movie";
        var rules = _runtime.PreviewRules(request.Overlay);
        // These sources come from the draft, so the search runs against unsaved rules. Both the
        // service and the returned plan use the same draft rules and sources.
        var sources = SourceFactory.Create(rules, _runtime.Http);
        var plan = SearchPlanner.Plan(rules, sources, category);

        // 接真正的搜索服务 —— 它就是用来把「怎么搜」和「哪个后端」拆开的
        var service = new SearchService(() => rules, c => SearchPlanner.Plan(rules, sources, c))
        {
            Report = Remember
        };

        // Anything that is not a movie is searched as a series starting at season 1.
        var media = new MediaQuery
        {
            Kind = category == "movie" ? MediaKind.Movie : MediaKind.Series,
            Title = request.Title.Trim(),
            Season = category == "movie" ? null : 1,
            Category = category
        };

        var result = await service
            .SearchAsync(media, refresh: true, SearchStage.Preferred, ct)
            .ConfigureAwait(false);

        // The counts below include only releases that pass the quality filter, not every release
        // found.
        var preferred = result.Releases.Where(RequestFilter.MatchesQuality).ToList();

        // Lists only keywords that at least one planned source uses. Each count is a
        // case-insensitive substring match on the release name, so the keyword "4K" counts
        // "Film.4k.mkv".
        return ApiJson(new
        {
            preferred = preferred.Count,
            searchedKeywords = plan.KeywordOrder
                .Where(k => plan.Sources.Any(s => s.Keywords.Contains(k)))
                .Select(k => new { keyword = k, count = preferred.Count(r => r.Name.Contains(k, StringComparison.OrdinalIgnoreCase)) }),
            sourcesConsulted = plan.Sources.Count,
            sourceErrors = result.Errors.Count
        });
    }

    /// <summary>只有站点还在规则清单里时才记录它的健康状态。</summary>
    private void Remember(SourceReport report)
    {
        // Checks the saved rules, not the draft, so testing a site that exists only in an unsaved
        // draft leaves the health table untouched.
        if (_runtime.Rules.Sources.Any(s => string.Equals(s.Name, report.Source, StringComparison.OrdinalIgnoreCase)))
        {
            _runtime.RecordHealth(report);
        }
    }

    /// <summary>
    /// 编辑器左边那一列 —— 一个站只回这几条，别把整份规则倒给它。
    /// </summary>
    private static object SourceView(SourceRule s) => new
    {
        name = s.Name,
        kind = s.Kind,
        endpoints = s.Endpoints,
        enabled = s.Enabled,
        types = s.Types
    };

    /// <summary>试抓的样例 —— 再多就不是抽样了。</summary>
    private static IEnumerable<object> Rows(IEnumerable<Release> releases) =>
        releases.Take(5).Select(r => new { title = r.Name, size = r.SizeBytes, created = r.CreatedAt });

    /// <summary>
    /// 插件自己那份覆盖片段。它为空、不是对象或不可解析时退回空覆盖，而不是报错。
    /// </summary>
    private static JsonNode ParseOverlay(string? overlay)
    {
        // Null, empty or whitespace-only overlays all yield an empty object.
        if (string.IsNullOrWhiteSpace(overlay))
        {
            return new JsonObject();
        }

        try
        {
            // Valid JSON that is an array or a scalar also yields an empty object, so callers
            // always receive an object.
            return JsonNode.Parse(overlay) is JsonObject root ? root : new JsonObject();
        }
        catch (JsonException)
        {
            return new JsonObject();
        }
    }

    /// <summary>
    /// 「现在生效的规则」的完整 JSON —— 不回显 API Key，整段复制出去求助也不会泄露它。
    /// </summary>
    private static string Effective(RulesDocument rules)
    {
        // If serialization does not produce an object, an empty object is used, so the editor
        // still gets valid JSON.
        if (JsonSerializer.SerializeToNode(rules, Json) is not JsonObject root)
        {
            root = new JsonObject();
        }

        if (root["sources"] is JsonArray sources)
        {
            foreach (var source in sources.OfType<JsonObject>())
            {
                // Only a non-empty string key is masked. An empty string, null or non-string value
                // is left as serialized, so an unset key stays visibly unset.
                if (source["apiKey"] is JsonValue key && key.TryGetValue<string>(out var raw) && raw.Length > 0)
                {
                    source["apiKey"] = "******";
                }
            }
        }

        // Copies the shared options before turning on indentation, because the shared static
        // instance is used by every response.
        return root.ToJsonString(new JsonSerializerOptions(Json) { WriteIndented = true });
    }
}
