/*
 * Runs a two-stage search for a media title across several resource sources and caches the outcome
 * for six hours. SearchAsync first runs PreferredAsync, which tries each search title in turn with
 * every source's own keywords until some release survives filtering. If there are too few results
 * for a movie, or too few of any pack type for a series, it runs FallbackAsync, which sends plain
 * title and season queries for up to three pages each. Every batch of queries goes through
 * RunAsync under a six-request gate. The results then pass through Filter, Merge (infohash dedupe)
 * and Order. The preferred stage can be cached on its own, so a later Fallback call resumes from
 * it.
 */
using System.Collections.Concurrent;
using System.Diagnostics;
using FireFly.Core.Models;
using FireFly.Core.Parsing;
using FireFly.Core.Rules;

namespace FireFly.Core.Sources;

/// <summary>
/// 多源顺序搜索：
/// 首轮执行每个源的自身优先关键词，先建立每个源第一页候选；
/// 若候选不足，再以片名（剧集带季号）在每个源挖掘至多三页。
/// 多关键词时以第一个命中的最早关键词排序。
/// </summary>
public sealed class SearchService
{
    /// <summary>
    /// A factory rather than a stored document: each call reads whatever rules it currently
    /// returns.
    /// </summary>
    private readonly Func<RulesDocument> _rules;

    /// <summary>
    /// 每个影片类别一份搜索计划。
    /// </summary>
    private readonly Func<string, SearchPlan> _plan;

    /// <summary>
    /// One threshold serves two checks: the total count for movies, and each of the full, multi and
    /// single pack counts for series.
    /// </summary>
    private const int MinResultsPerPackType = 5;
    private static readonly TimeSpan CacheTtl = TimeSpan.FromHours(6);
    /// <summary>
    /// Each RunAsync call builds its own gate with this count, so the limit applies per batch, not
    /// across concurrent searches.
    /// </summary>
    private const int MaxParallelRequests = 6;
    private const int FallbackPages = 3;
    /// <summary>
    /// In Normalize, a bracket from this set between two CJK letters keeps the separating space.
    /// </summary>
    private const string Brackets = "[]【】()（）「」『』〔〕<>《》";

    /// <summary>
    /// Every source gets the same keyword list and its index as rank, and the list also defines
    /// keyword order; keywords() and sources() are called again for every plan built.
    /// </summary>
    public SearchService(
        Func<IReadOnlyList<IResourceSource>> sources,
        Func<RulesDocument> rules,
        Func<IReadOnlyList<string>> keywords)
        : this(
            rules,
            category => {
                var words = keywords();
                return new SearchPlan(category, sources().Select((s, i) => new SourcePlan(s, words, i)).ToList(), words, false);
            }) { }

    /// <summary>
    /// Keys are "TitleKey|full" or "TitleKey|preferred"; expiry is checked on read, so stale
    /// entries stay until overwritten or ClearCache.
    /// </summary>
    private readonly ConcurrentDictionary<string, (DateTimeOffset At, SearchResult Result)> _cache = new();

    public SearchService(Func<RulesDocument> rules, Func<string, SearchPlan> plan)
    {
        _rules = rules;
        _plan = plan;
    }

    /// <summary>每个源的检索报告。</summary>
    public Action<SourceReport>? Report { get; set; }

    public void ClearCache() => _cache.Clear();

    /// <summary>
    /// 按磁力 infohash 取回搜索结果里缓存的那条资源。
    /// </summary>
    public Release? FindRelease(string infoHash) => _cache.Values
        .Where(c => DateTimeOffset.UtcNow - c.At < CacheTtl)
        .SelectMany(c => c.Result.Releases)
        .FirstOrDefault(r => string.Equals(r.InfoHash, infoHash, StringComparison.OrdinalIgnoreCase));

    public Task<SearchResult> SearchAsync(MediaQuery query, bool refresh, CancellationToken ct)
        => SearchAsync(query, refresh, SearchStage.Full, ct);

    /// <summary>
    /// Preferred stores and returns the first-round result, whose NeedsFallback may be true.
    /// Fallback resumes from that cached partial, and Full runs both stages; both store under the
    /// full key.
    /// </summary>
    public async Task<SearchResult> SearchAsync(MediaQuery query, bool refresh, SearchStage stage, CancellationToken ct)
    {
        var fullKey = $"{query.TitleKey}|full";
        var preferredKey = $"{query.TitleKey}|preferred";

        // A full hit satisfies any stage, and its mining is already done, so NeedsFallback is
        // forced off.
        if (!refresh && Cached(fullKey) is { } hit)
        {
            return hit with { FromCache = true, NeedsFallback = false };
        }

        if (stage is SearchStage.Preferred && !refresh && Cached(preferredKey) is { } preferred)
        {
            return preferred with { FromCache = true };
        }

        // The cached partial is reused here even when refresh is true; only a missing or expired
        // entry triggers a new first round.
        var result = stage is SearchStage.Fallback && Cached(preferredKey) is { } partial
            ? partial
            : await PreferredAsync(query, ct).ConfigureAwait(false);
        if (stage is SearchStage.Preferred)
        {
            Store(preferredKey, result);
            return result;
        }

        if (result.NeedsFallback)
        {
            result = await FallbackAsync(query, result, ct).ConfigureAwait(false);
        }

        // Both flags are reset before storing, so a later full cache hit never asks for more
        // mining.
        result = result with { NeedsFallback = false, FromCache = false };
        Store(fullKey, result);
        return result;
    }

    /// <summary>
    /// Missing and expired entries both yield null.
    /// </summary>
    private SearchResult? Cached(string key) =>
        _cache.TryGetValue(key, out var hit) && DateTimeOffset.UtcNow - hit.At < CacheTtl ? hit.Result : null;

    private void Store(string key, SearchResult result)
    {
        // 整站都查不到是暂时性的，不锁六小时。
        if (result.Errors.Count == 0 || result.Releases.Count > 0)
        {
            // Example: both sources throw, so Errors=2 and Releases=0, and nothing is cached. If
            // one fails but the other returns three releases, the result is cached.
            _cache[key] = (DateTimeOffset.UtcNow, result);
        }
    }

    // ---------------------------------------------------------------- 首轮

    private async Task<SearchResult> PreferredAsync(MediaQuery query, CancellationToken ct)
    {
        var plan = _plan(query.EffectiveCategory);
        var queries = new List<string>();
        var errors = new List<string>();
        var all = new List<Release>();

        // 片名 × 入口，而不是入口 × 片名：某个片名有结果即止。
        foreach (var title in SearchTitles(query))
        {
            // For a series each keyword expands three ways; title "Foo", season 2, keyword "1080p"
            // gives "Foo 1080p", "Foo 第二季 1080p" and "Foo S02 1080p".
            var requests = plan.Sources.SelectMany(sp => query.Kind is MediaKind.Series
                ? sp.Keywords.SelectMany(k => SeasonForms(query).Select(f => (sp.Source, title + f + " " + k)))
                : sp.Keywords.Select(k => (sp.Source, title + " " + k)));
            // Results accumulate across titles, and the loop stops after the first title that
            // leaves any release after filtering.
            all = Merge(all, Filter(await RunAsync(requests, queries, errors, ct).ConfigureAwait(false), query));
            if (all.Count > 0) { break; }
        }

        // Movies need five releases in total. Series need five of each pack type, so an absent
        // type alone forces fallback.
        bool needs = query.Kind == MediaKind.Series
            ? NeedsSeriesFallback(all, _rules(), query.SeasonEpisodes)
            : all.Count < MinResultsPerPackType;

        return new SearchResult(query, Order(all, plan), queries, errors, false) { Plan = plan.Summary(), NeedsFallback = needs };
    }

    // ------------------------------------------------------------- 少量挖掘

    private async Task<SearchResult> FallbackAsync(MediaQuery query, SearchResult preferred, CancellationToken ct)
    {
        var plan = _plan(query.EffectiveCategory);
        var titles = SearchTitles(query);
        var queries = preferred.Queries.ToList();
        var errors = preferred.Errors.ToList();
        // 挖掘层连季号一起发：混合索引器里 S01 / 中文「第一季」反而是命中。
        var keywordLists = query.Kind is MediaKind.Series
            ? titles.SelectMany(t => SeasonForms(query).Where(f => f.Length > 0).Select(f => t + f)).ToList()
            : titles;
        var more = await RunAsync(Each(plan, keywordLists), queries, errors, ct, FallbackPages).ConfigureAwait(false);
        // Preferred releases come first, so on a duplicate infohash Merge keeps the first-round
        // copy.
        var all = Merge(preferred.Releases, Filter(more, query));
        // 带季号一条都没有时，再只用片名挖一遍。
        if (all.Count == 0 && query.Kind == MediaKind.Series)
        {
            more = await RunAsync(Each(plan, titles), queries, errors, ct, FallbackPages).ConfigureAwait(false);
            // This replaces the list instead of merging; all is empty here, so nothing from
            // earlier is lost.
            all = Filter(more, query);
        }

        return new SearchResult(query, Order(all, plan), queries, errors, false) { Plan = plan.Summary() };
    }

    /// <summary>季号的三种写法：不带季号、「第N季」、「SNN」。</summary>
    private static IEnumerable<string> SeasonForms(MediaQuery query)
    {
        // A query without a season is searched as season 1, matching the default in Filter.
        var season = query.Season ?? 1;
        return ["", $" 第{ChineseNumeral(season)}季", $" S{season:00}"];
    }

    /// <summary>
    /// Examples: 3 → 三, 10 → 十, 21 → 二十一; 0 and 100 fall outside 1–99 and come back as digits.
    /// </summary>
    internal static string ChineseNumeral(int n) => n is < 1 or > 99
        ? n.ToString(System.Globalization.CultureInfo.InvariantCulture)
        : n < 10
            ? "零一二三四五六七八九"[n].ToString()
            : (n / 10 == 1 ? string.Empty : "零一二三四五六七八九"[n / 10].ToString()) + "十" + (n % 10 == 0 ? string.Empty : "零一二三四五六七八九"[n % 10].ToString());

    /// <summary>
    /// Order is kept: the main title, then the original title, then alternates, deduplicated
    /// case-insensitively after colon cleanup and capped at four; PreferredAsync tries them in this
    /// order.
    /// </summary>
    internal static List<string> SearchTitles(MediaQuery query) =>
        new[] { query.Title, query.OriginalTitle }.Concat(query.AlternateTitles)
            .Where(t => !string.IsNullOrWhiteSpace(t)).Select(ColonToSpace).Where(t => t.Length > 0)
            .Distinct(StringComparer.OrdinalIgnoreCase)
            .Take(4)
            .ToList();

    /// <summary>
    /// Both full-width and ASCII colons become spaces and runs of spaces collapse, so "Foo：Bar" and
    /// "Foo: Bar" both become "Foo Bar".
    /// </summary>
    private static string ColonToSpace(string title) => string.Join(' ', title.Replace('：', ' ').Replace(':', ' ').Split(' ', StringSplitOptions.RemoveEmptyEntries));

    /// <summary>降级档：枪版为 2，ForeignOnly 的为 1，其余为 0。</summary>
    public static int Demotion(Release r) => r.Traits.MediaSource == ReleaseParser.CamSource ? 2 : r.Traits.ForeignOnly ? 1 : 0;

    /// <summary>
    /// 挖掘层的触发条件。按包型计数，不按总数：整季、多分集、单集任一类不足五条就继续挖掘。
    /// </summary>
    private static bool NeedsSeriesFallback(IReadOnlyCollection<Release> releases, RulesDocument rules, int? seasonEpisodes)
    {
        // GetValueOrDefault gives 0 for a pack type with no releases at all.
        var counts = releases.GroupBy(r => PackType(r, rules, seasonEpisodes)).ToDictionary(g => g.Key, g => g.Count());
        return counts.GetValueOrDefault("full") < MinResultsPerPackType
            || counts.GetValueOrDefault("multi") < MinResultsPerPackType
            || counts.GetValueOrDefault("single") < MinResultsPerPackType;
    }

    /// <summary>
    /// 包型与 <see cref="ReleaseDisplay.Coverage"/> 用同一条覆盖规则：整季为 full，
    /// 至多一集为 single，其余为 multi。
    /// </summary>
    private static string PackType(Release release, RulesDocument rules, int? seasonEpisodes)
    {
        var coverage = ReleaseDisplay.Coverage(release, rules, seasonEpisodes);
        // Zero episodes also counts as single, since the test is at most one.
        return coverage.FullSeason ? "full" : coverage.Episodes.Count <= 1 ? "single" : "multi";
    }

    // ---------------------------------------------------------- 合并与过滤

    private static List<Release> Merge(IEnumerable<Release> current, IEnumerable<Release> more) =>
        current.Concat(more)
            .GroupBy(r => r.InfoHash, StringComparer.OrdinalIgnoreCase)
            .Select(g => g.First())
            .ToList();

    /// <summary>
    /// Source is the outer loop, so requests are grouped per source in plan order.
    /// </summary>
    private static IEnumerable<(IResourceSource, string)> Each(SearchPlan plan, IReadOnlyList<string> words) =>
        plan.Sources.SelectMany(sp => words.Select(w => (sp.Source, w)));

    /// <summary>
    /// 每个（源，关键词）发一条请求，每条最多 maxPages 页。
    /// </summary>
    private async Task<List<Release>> RunAsync(
        IEnumerable<(IResourceSource Source, string Keyword)> requests,
        List<string> queries,
        List<string> errors,
        CancellationToken ct, int? maxPages = null)
    {
        // Materialized once so the recorded queries and the started tasks come from the same
        // sequence.
        var list = requests.ToList();
        // Records each new query string once; Distinct and Contains here compare ordinally, so
        // case variants are kept as separate entries.
        queries.AddRange(list.Select(r => r.Keyword).Distinct().Where(k => !queries.Contains(k)).ToList());

        using var gate = new SemaphoreSlim(MaxParallelRequests);
        // All tasks start at once and queue on the gate; WhenAll returns results in request order.
        var results = await Task.WhenAll(list.Select(r => SearchOneAsync(r.Source, r.Keyword, maxPages, gate, ct)).ToList()).ConfigureAwait(false);
        var more = new List<Release>();
        // Releases keep request order, so later deduplication favours earlier requests.
        foreach (var (releases, error) in results)
        {
            more.AddRange(releases);
            if (error != null) { errors.Add(error); }
        }
        return more;
    }

    /// <summary>
    /// 并发门限制同时发往上游的请求数。
    /// </summary>
    private async Task<(IReadOnlyList<Release>, string?)> SearchOneAsync(IResourceSource source, string keyword, int? maxPages, SemaphoreSlim gate, CancellationToken ct)
    {
        // The wait sits outside the try, so a cancellation while queued never reaches the Release
        // in finally.
        await gate.WaitAsync(ct).ConfigureAwait(false);
        // Timing starts after the slot is acquired, so reported durations exclude time spent
        // queued.
        var watch = Stopwatch.StartNew();
        try
        {
            // Only SourceException becomes an error entry; any other exception faults the whole
            // WhenAll batch.
            var releases = await source.SearchAsync(keyword, ct, maxPages).ConfigureAwait(false);
            Report?.Invoke(new SourceReport(source.Name, true, watch.Elapsed, releases.Count, null));
            return (releases, null);
        }
        catch (SourceException e)
        {
            Report?.Invoke(new SourceReport(source.Name, false, watch.Elapsed, 0, e.Message));
            return ([], e.Message);
        }
        finally
        {
            gate.Release();
        }
    }

    /// <summary>
    /// 去重后剔除：没有合格视频文件的、年份或季号不符的、成人内容，以及资源名里没有片名的。
    /// </summary>
    internal List<Release> Filter(IEnumerable<Release> releases, MediaQuery query)
    {
        // Rules are read once and shared across the whole batch.
        var rules = _rules();
        var seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        var kept = new List<Release>();
        foreach (var release in releases)
        {
            // Repeated infohashes are skipped case-insensitively, keeping the first copy.
            if (!seen.Add(release.InfoHash)) { continue; }
            // A release with no file list passes; only one with files but no video of at least
            // MinVideoBytes is dropped.
            if (release.Files.Count > 0 && !release.Files.Any(f => rules.IsVideo(f.Path) && f.Size >= rules.MinVideoBytes)) { continue; }
            // 年份只约束电影。
            if (query.Year is { } year && release.Traits.Year is { } pub && Math.Abs(pub - year) > 1 && query.Kind == MediaKind.Movie)
            {
                // Example: query 2019, release 2021, difference 2, dropped; a 2020 release passes,
                // and a missing year on either side passes.
                continue;
            }
            // Example: query season 2 and a release with no season tag, read as 1, so it is
            // dropped.
            if (query.Kind == MediaKind.Series && (release.Traits.Season ?? 1) != (query.Season ?? 1))
            {
                continue;
            }
            if (!ReleaseParser.IsAdult(release.Name) && NameMentions(release.Name, query))
            {
                kept.Add(release);
            }
        }
        return kept;
    }

    /// <summary>
    /// 词，不是子串：任何一个搜索片名在资源名里作为完整的词出现才算命中。
    /// </summary>
    internal static bool NameMentions(string name, MediaQuery query)
    {
        // Name and titles are normalized the same way, so punctuation and bracket differences
        // don't block a match.
        var haystack = Normalize(name);
        return SearchTitles(query)
            .Select(Normalize).Where(t => t.Length > 0)
            .Any(title => ContainsWord(haystack, title));
    }

    /// <summary>片名前后都不与同类字符相连才算命中；以汉字结尾的片名不看右侧。</summary>
    private static bool ContainsWord(string haystack, string title)
    {
        // Every case-insensitive occurrence is tried, restarting one character after the last
        // start.
        for (var at = haystack.IndexOf(title, StringComparison.OrdinalIgnoreCase); at >= 0; at = haystack.IndexOf(title, at + 1, StringComparison.OrdinalIgnoreCase))
        {
            var end = at + title.Length;
            // Example: title "foo" in "foobar 2019" fails because 'b' continues the word; "foo
            // bar" matches.
            var left = at > 0 && SameClass(haystack[at - 1], title[0]);
            // For a title ending in a CJK letter the right side is ignored, so "流浪地球" matches
            // inside "流浪地球2".
            var right = end < haystack.Length && !IsCjk(title[^1]) && SameClass(haystack[end], title[^1]);
            if (!left && !right) { return true; }
        }
        return false;
    }

    /// <summary>
    /// A space never matches. A digit matches only a digit, and two letters match only if both are
    /// CJK or both are not, so a Latin-to-CJK switch counts as a boundary.
    /// </summary>
    private static bool SameClass(char a, char b) => a != ' ' && b != ' ' ? char.IsDigit(a) ? char.IsDigit(b) : !char.IsDigit(b) && IsCjk(a) == IsCjk(b) : false;
    /// <summary>
    /// Any letter above U+024F qualifies, so Greek and Cyrillic letters count as CJK here too.
    /// </summary>
    private static bool IsCjk(char c) => char.IsLetter(c) && c > 0x024F;
    private static string Normalize(string s)
    {
        var builder = new System.Text.StringBuilder(s.Length);
        var cleaned = false;
        foreach (var c in s)
        {
            // Letters and digits are kept with their case; every run of other characters collapses
            // to one space.
            if (char.IsLetterOrDigit(c))
            {
                // 两个汉字之间的空格擦掉，括号隔开的除外。
                if (!cleaned && builder.Length >= 2 && builder[^1] == ' ' && IsCjk(c) && IsCjk(builder[^2])) { builder.Length--; }
                builder.Append(c);
                cleaned = false;
            }
            else
            {
                // "流浪 地球" becomes "流浪地球", but "流浪【地球" stays "流浪 地球" because the bracket sets
                // cleaned.
                if (Brackets.Contains(c)) { cleaned = true; }
                if (builder.Length > 0 && builder[^1] != ' ') { builder.Append(' '); }
            }
        }
        // Trim removes the single trailing space a closing symbol leaves behind.
        return builder.ToString().Trim();
    }

    // -------------------------------------------------------------- 排序

    /// <summary>
    /// 没给计划就按关键词本身排：测试用。正式排序走 <see cref="Order(IEnumerable{Release},SearchPlan)"/>。
    /// </summary>
    internal static List<Release> Order(IEnumerable<Release> releases, IReadOnlyList<string> keywords) =>
        Order(releases, r => FirstHit(r.Name, keywords, keywords), _ => 0);

    /// <summary>
    /// 正式的排序：词序用计划定义的串，源顺序用计划里各源的位次。
    /// </summary>
    internal static List<Release> Order(IEnumerable<Release> releases, SearchPlan plan)
    {
        var bySource = new Dictionary<string, SourcePlan>(StringComparer.OrdinalIgnoreCase);
        foreach (var sp in plan.Sources)
        {
            // TryAdd keeps the first plan entry when two sources share a name, compared
            // case-insensitively.
            bySource.TryAdd(sp.Source.Name, sp);
        }
        // A release from a source missing from the plan gets no keyword rank and the largest
        // source rank, so it sorts last.
        return Order(releases,
            r => bySource.TryGetValue(r.Source, out var sp) ? FirstHit(r.Name, sp.Keywords, plan.KeywordOrder) : null,
            r => bySource.TryGetValue(r.Source, out var sp) ? sp.Rank : int.MaxValue);
    }

    /// <summary>
    /// Each release is copied with KeywordRank set, and a null rank sorts after all others.
    /// </summary>
    private static List<Release> Order(IEnumerable<Release> releases, Func<Release, int?> keywordRank, Func<Release, int> sourceRank) =>
        releases.Select(r => r with { KeywordRank = keywordRank(r) })
            .OrderBy(r => r.KeywordRank ?? int.MaxValue)
            // 降级档排在同一关键词档的后面，之后才看源顺序、分辨率和发布时间。
            .ThenBy(Demotion)
            .ThenBy(sourceRank)
            .ThenByDescending(r => r.Traits.Resolution).ThenByDescending(r => r.CreatedAt ?? DateTimeOffset.MinValue).ToList();

    /// <summary>
    /// Returns the smallest position in order among the keywords found in the name; a found keyword
    /// missing from order gets order.Count. Example: order ["A","B"], name has "B" and "C", ranks 1
    /// and 2, so the result is 1; no hit gives null.
    /// </summary>
    private static int? FirstHit(string name, IReadOnlyList<string> keywords, IReadOnlyList<string> order)
    {
        int? best = null;
        foreach (var k in keywords)
        {
            if (k.Length == 0 || !name.Contains(k, StringComparison.OrdinalIgnoreCase)) { continue; }
            var value = IndexOf(order, k);
            value = value < 0 ? order.Count : value;
            best = Math.Min(best ?? value, value);
        }
        return best;
    }

    /// <summary>
    /// Case-insensitive linear scan that returns -1 when the value is absent.
    /// </summary>
    private static int IndexOf(IReadOnlyList<string> list, string value)
    {
        for (var i = 0; i < list.Count; i++)
        {
            if (string.Equals(list[i], value, StringComparison.OrdinalIgnoreCase)) { return i; }
        }
        return -1;
    }
}
