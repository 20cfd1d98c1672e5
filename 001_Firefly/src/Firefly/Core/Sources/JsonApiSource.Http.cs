/*
 * Fetches one page from a JSON API source and builds its request URL. Endpoints are tried in
 * rotation starting from _preferred, which persists between calls, so once an endpoint answers,
 * later pages start there.
 */
using System.Text.Json;
using FireFly.Core.Rules;

namespace FireFly.Core.Sources;

public sealed partial class JsonApiSource
{
    /// <summary>
    /// 按规则拼请求，从上次答过的地址试起；答得上来（且状态对）的地址钉住，后面的页都从它取。
    /// </summary>
    private async Task<JsonDocument> FetchAsync(string keyword, int limit, int offset, CancellationToken ct)
    {
        Exception? last = null;
        var count = _rule.Endpoints.Count;
        for (var attempt = 0; attempt < count; attempt++)
        {
            // Rotation example: with 3 endpoints and _preferred 2, the order is 2, 0, 1.
            var index = (_preferred + attempt) % count;
            try
            {
                var body = await _http.GetStringAsync(SearchUrl(_rule, _rule.Endpoints[index], keyword, limit, offset), ct).ConfigureAwait(false);
                var document = JsonDocument.Parse(body);
                // The page is parsed here only as a check. A parse error disposes the document and
                // counts as a failure of this endpoint. On success the caller owns the returned
                // document and must dispose it.
                try { ParsePage(_rule, document.RootElement, out _); }
                catch { document.Dispose(); throw; }
                _preferred = index;
                return document;
            }
            catch (Exception ex) when ((ex is HttpRequestException or TaskCanceledException or JsonException or SourceException) && !ct.IsCancellationRequested)
            {
                last = ex;
            }
        }
        // After all endpoints fail, the message of the last SourceException is reused, otherwise a
        // generic one. Caller cancellation is never caught and propagates directly.
        throw new SourceException(last is SourceException ? last.Message : $"{Name} 所有地址都不可用", last);
    }

    internal static string SearchUrl(SourceRule rule, string endpoint, string keyword, int limit, int offset)
    {
        var request = rule.Request;
        var url = endpoint.Trim();
        // An endpoint that already has a query string gets '&'; apikey is added only when one is
        // set.
        var separator = url.Contains('?') ? '&' : '?';
        var key = string.IsNullOrWhiteSpace(rule.ApiKey) ? string.Empty : "&apikey=" + Uri.EscapeDataString(rule.ApiKey.Trim());
        return $"{url}{separator}{request.KeywordParam}={Uri.EscapeDataString(keyword)}&{request.LimitParam}={limit}&{request.OffsetParam}={offset}{key}";
    }
}
