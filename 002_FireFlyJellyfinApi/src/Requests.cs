/*
 * Request bodies for the rules editor's preview, source test, detection, import and keyword-trial
 * calls, plus a filter that keeps only releases with no search demotion.
 */
using System.Text.Json;
using FireFly.Core.Models;
using FireFly.Core.Sources;

namespace FireFly.Jellyfin.Api;

/// <summary>用草稿覆盖片段预览规则。</summary>
public sealed record PreviewRequest(string? Overlay);

/// <summary>试抓一个站点：卡片上的草稿规则，或按名字在规则里找。</summary>
public sealed record SourceTestRequest(string? Name, JsonElement? Rule, string? Overlay, string? Keyword);

/// <summary>识别一个 API 地址，用样例片名试抓。</summary>
public sealed record DetectRequest(string? Url, string? Sample);

/// <summary>从地址导入一段规则片段。</summary>
public sealed record ImportRequest(string? Url);

/// <summary>用草稿规则试一试关键词。</summary>
public sealed record KeywordTryRequest(string? Title, string? Category, string? Overlay);

/// <summary>「试一试」只数画质合格的资源：不是枪版、不是纯外语。</summary>
public static class RequestFilter
{
    /// <summary>
    /// Any non-zero demotion fails, however small.
    /// </summary>
    public static bool MatchesQuality(Release release) => SearchService.Demotion(release) == 0;
}
