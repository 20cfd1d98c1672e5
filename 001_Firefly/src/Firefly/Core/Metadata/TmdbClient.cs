/*
 * Fetches movie and TV data from the TMDB API and turns it into the app's own models. Public
 * methods build a path and query, get raw JSON through GetJsonAsync with a time-to-live for that
 * kind of request, then either deserialize it into the nested DTOs or walk it with the tolerant
 * Arr/Str/Int/Long helpers. Settings come from a delegate that is called on each read, so a
 * changed API key or image base applies to the next request. The static parsers take the date and
 * image base as parameters, so they can run on fixed inputs. Image downloads are limited to a size
 * whitelist and a filename pattern, and are kept in an optional disk cache.
 */
using System.Collections.Concurrent;
using System.Globalization;
using System.Text.Json;
using System.Text.Json.Serialization;
using System.Text.RegularExpressions;
using FireFly.Core.Models;
using FireFly.Core.Rules;
using FireFly.Core.Storage;

namespace FireFly.Core.Metadata;

public sealed partial class TmdbClient
{
    /// <summary>
    /// Used both for the image HEAD probe in CheckAsync and for image downloads in GetImageAsync.
    /// </summary>
    private readonly HttpClient _http;
    /// <summary>
    /// Called on every access, so Images and Configured always reflect the current settings rather
    /// than a copy taken at construction.
    /// </summary>
    private readonly Func<TmdbSettings> _settings;
    /// <summary>
    /// Maps a request URL to its expiry time and raw JSON. Remember empties it in one step once it
    /// grows past 500 entries.
    /// </summary>
    private readonly ConcurrentDictionary<string, (DateTimeOffset Expires, string Json)> _cache = new();
    private readonly DiskCache? _metadataCache;
    /// <summary>
    /// When null, GetImageAsync downloads every image on each call and stores nothing.
    /// </summary>
    private readonly DiskCache? _imageCache;

    public TmdbClient(HttpClient http, Func<TmdbSettings> settings, DiskCache? metadataCache = null, DiskCache? imageCache = null)
    {
        _http = http;
        _settings = settings;
        _metadataCache = metadataCache;
        _imageCache = imageCache;
    }

    // 图片基址追随设置
    private string Images => _settings().Images;

    /// <summary>
    /// Only checks that a key is present. Whether the key actually works is tested by CheckAsync.
    /// </summary>
    public bool Configured => !string.IsNullOrWhiteSpace(_settings().ApiKey);

    public async Task<IReadOnlyList<TmdbItem>> TrendingAsync(MediaKind kind, CancellationToken ct)
    {
        // Each result is mapped with the caller's kind, because the trending path is already split
        // by segment. A missing page or missing results gives an empty list.
        var page = await GetAsync<TmdbPage>("/trending/" + Segment(kind) + "/week", null, ListTtl, ct).ConfigureAwait(false);
        return page?.Results?.Select(r => r.ToItem(kind, Images)).ToList() ?? [];
    }

    public async Task<TmdbPageResult> DiscoverAsync(DiscoverPlan plan, CancellationToken ct)
    {
        var page = await GetAsync<TmdbPage>(plan.Path, plan.Parameters, ListTtl, ct).ConfigureAwait(false);
        var kind = plan.Category.Kind;
        // Total pages is capped at 500, matching the page clamp in SearchSingleAsync. For example,
        // an upstream total of 812 is reported as 500. A missing page defaults to page 1 of 1 with
        // zero results.
        return new TmdbPageResult(page?.Page ?? 1, Math.Min(page?.TotalPages ?? 1, 500),
            page?.TotalResults ?? 0, page?.Results?.Select(r => r.ToItem(kind, Images)).ToList() ?? []);
    }

    public async Task<IReadOnlyList<FilterOption>> GenresAsync(MediaKind kind, CancellationToken ct)
    {
        var page = await GetAsync<TmdbGenreList>("/genre/" + Segment(kind) + "/list", null, GenreTtl, ct).ConfigureAwait(false);
        // Genre ids become invariant-culture strings so they can be used as filter values. A
        // missing name becomes an empty label.
        return page?.Genres?.Select(g => new FilterOption(g.Id.ToString(CultureInfo.InvariantCulture), g.Name ?? "")).ToList() ?? [];
    }

    public async Task<TmdbPageResult> SearchAsync(string query, int page, CancellationToken ct)
    {
        // 常见错字换字（权利→权力）：首页结果不足 5 条时再搜一次换字后的词，
        // 换字结果排在前面，与原结果合并去重
        var result = await SearchSingleAsync(query, page, ct).ConfigureAwait(false);
        // The variant is only tried for page 1. For example, a first page reporting 3 total
        // results triggers it, while one reporting 5 does not.
        var variant = page == 1 && result.TotalResults < 5 ? QueryVariant(query) : null;
        // Skips the second request when no variant exists or the variant matches the trimmed
        // query.
        if (variant is null || string.Equals(variant, query.Trim(), StringComparison.Ordinal)) return result;
        // Variant hits come first, so when both searches return the same (Kind, TmdbId), the
        // variant's copy is kept. The merged list is reported as one page, which drops the
        // original search's paging. For example, 4 variant hits plus 3 original hits with 1
        // overlap gives 6 items, page 1 of 1.
        var merged = (await SearchSingleAsync(variant, 1, ct).ConfigureAwait(false)).Items
            .Concat(result.Items)
            .GroupBy(i => (i.Kind, i.TmdbId)).Select(g => g.First()).ToList();
        return new TmdbPageResult(1, 1, merged.Count, merged);
    }

    private async Task<TmdbPageResult> SearchSingleAsync(string query, int page, CancellationToken ct)
    {
        // The page is clamped to 1–500, so 0 becomes 1 and 900 becomes 500.
        var doc = await GetAsync<TmdbPage>("/search/multi",
            new Dictionary<string, string?> { ["query"] = query.Trim(), ["page"] = Math.Clamp(page, 1, 500).ToString(CultureInfo.InvariantCulture), ["include_adult"] = "false" },
            ListTtl, ct).ConfigureAwait(false);
        return ToSearchPage(doc, Images);
    }

    internal static string? QueryVariant(string query)
    {
        var q = query.Trim();
        // The table is checked in order and only the first matching pair is applied. Replace
        // changes every occurrence of that pair. If no pair matches, the result is null.
        foreach (var (from, to) in ChineseTitleVariants)
            if (q.Contains(from, StringComparison.Ordinal)) return q.Replace(from, to, StringComparison.Ordinal);
        return null;
    }

    /// <summary>
    /// Multi-search results can include other media types, so only "movie" and "tv" entries are
    /// kept. Each one's kind comes from its own media_type.
    /// </summary>
    internal static TmdbPageResult ToSearchPage(TmdbPage? page, string images = TmdbSettings.DefaultImageBase)
        => new(page?.Page ?? 1, Math.Min(page?.TotalPages ?? 1, 500), page?.TotalResults ?? 0,
            page?.Results?.Where(r => r.MediaType is "movie" or "tv")
                .Select(r => r.ToItem(r.MediaType == "tv" ? MediaKind.Series : MediaKind.Movie, images)).ToList() ?? []);

    // 条目原名、中文地区备用名、各季集数与类型
    public async Task<TmdbNames> NamesAsync(MediaKind kind, string tmdbId, CancellationToken ct)
    {
        // Parsed as a raw document because the alternative titles are nested. ParseNames copies
        // everything out as strings and numbers before the document is disposed.
        using var doc = JsonDocument.Parse(await GetJsonAsync("/" + Segment(kind) + "/" + Uri.EscapeDataString(tmdbId),
            new Dictionary<string, string?> { ["append_to_response"] = "alternative_titles" }, DetailTtl, ct).ConfigureAwait(false));
        return ParseNames(kind, doc.RootElement);
    }

    internal static TmdbNames ParseNames(MediaKind kind, JsonElement r)
    {
        // When the property is absent, alt is an undefined element. Arr yields nothing for it, so
        // chineseAlt ends up empty.
        var alt = r.TryGetProperty("alternative_titles", out var a)
            ? a
            : default;
        // Titles are ranked by the position of their region in ChineseRegions, and the stable sort
        // keeps source order within a region. Titles are then trimmed, blanks are dropped,
        // case-insensitive duplicates are removed, and at most 4 are kept.
        var chineseAlt = Arr(alt, kind == MediaKind.Movie ? "titles" : "results")
            .Where(t => Str(t, "iso_3166_1") is { } region && ChineseRegions.Contains(region))
            .OrderBy(t => Array.IndexOf(ChineseRegions, Str(t, "iso_3166_1")))
            .Select(t => Str(t, "title")).OfType<string>().Select(t => t.Trim())
            .Where(t => t.Length > 0).Distinct(StringComparer.OrdinalIgnoreCase).Take(4).ToList();
        // Entries with no season number or with zero or missing episode counts are dropped.
        // Duplicate season numbers keep the first entry, so ToDictionary does not throw. Season 0
        // is kept here, unlike in ParseDetail.
        var counts = Arr(r, "seasons")
            .Select(x => (Num: Int(x, "season_number"), Episodes: Int(x, "episode_count")))
            .Where(x => x.Num is not null && x.Episodes is > 0)
            .GroupBy(x => x.Num!.Value)
            .ToDictionary(g => g.Key, g => g.First().Episodes!.Value);
        var genres = Arr(r, "genres").Select(g => Int(g, "id")).OfType<int>().ToList();
        return new TmdbNames(Str(r, kind == MediaKind.Movie ? "original_title" : "original_name"),
            chineseAlt, counts) { Genres = genres };
    }

    public async Task<TmdbItem?> DetailAsync(MediaKind kind, string tmdbId, CancellationToken ct)
    {
        // A lighter lookup than FullDetailAsync. It appends nothing and maps through the
        // TmdbResult DTO.
        var doc = await GetAsync<TmdbResult>("/" + Segment(kind) + "/" + Uri.EscapeDataString(tmdbId), null, DetailTtl, ct).ConfigureAwait(false);
        return doc?.ToItem(kind, Images);
    }

    public async Task<TmdbDetail?> FullDetailAsync(MediaKind kind, string tmdbId, IReadOnlyList<string> watchRegions, CancellationToken ct)
    {
        // The appended sections differ by kind, and ParseDetail reads exactly these: credits and
        // release_dates for movies, aggregate_credits and content_ratings for TV.
        var append = kind == MediaKind.Movie
            ? "videos,credits,release_dates,watch/providers"
            : "videos,aggregate_credits,content_ratings,watch/providers";
        using var doc = JsonDocument.Parse(await GetJsonAsync("/" + Segment(kind) + "/" + Uri.EscapeDataString(tmdbId),
            new Dictionary<string, string?>
                { ["append_to_response"] = append, ["include_video_language"] = "zh,en,null" },
            DetailTtl, ct).ConfigureAwait(false));
        // Passing null for today makes ParseDetail use the current local date when choosing the
        // current season.
        return ParseDetail(kind, doc.RootElement, watchRegions, null, Images);
    }

    // 设置窗口的连通性检查：分别验 TMDB 接口与图片服务器是否可达。
    public async Task<TmdbCheck> CheckAsync(CancellationToken ct)
    {
        // Read once so both probes and all messages use the same API and image base, even if
        // settings change during the check.
        var settings = _settings();
        string head, imageLine, imagesHint;
        bool apiOk;
        try
        {
            // 探一条图片：拿清单里的真实海报地址
            var page = JsonSerializer.Deserialize<TmdbPage>(await GetJsonAsync("/trending/movie/week", null, ListTtl, ct).ConfigureAwait(false), JsonOptions);
            var sample = page?.Results?
                .Select(r => r.ToItem(MediaKind.Movie, settings.Images).PosterUrl).FirstOrDefault(u => u != null);
            apiOk = true;
            head = settings.Api + " 可用";
            imagesHint = sample;
        }
        catch (Exception e) when ((e is HttpRequestException or TaskCanceledException or InvalidOperationException or JsonException) && !ct.IsCancellationRequested)
        {
            apiOk = false;
            head = settings.Api + " 不可用：" + e.Message;
            imagesHint = null;
        }
        bool imgOk;
        try
        {
            using var linked = CancellationTokenSource.CreateLinkedTokenSource(ct);
            // Adds a 10-second limit on top of the caller's token. Because the filter below checks
            // only ct, hitting this timeout is reported as unreachable.
            linked.CancelAfter(TimeSpan.FromSeconds(10));
            // 没有样例海报时退回探测小尺寸目录
            using var probe = new HttpRequestMessage(HttpMethod.Head, imagesHint ?? settings.Images + "/w92/");
            using var response = await _http.SendAsync(probe, linked.Token).ConfigureAwait(false);
            // Any HTTP response counts as reachable, including error statuses. The status code is
            // shown in the message so they can be told apart.
            imgOk = true;
            imageLine = $"{settings.Images} 可达（HTTP {(int)response.StatusCode}）";
        }
        catch (Exception e) when ((e is HttpRequestException or TaskCanceledException) && !ct.IsCancellationRequested)
        {
            imgOk = false;
            imageLine = settings.Images + " 不可达：" + e.Message;
        }
        return new TmdbCheck(apiOk, head, imgOk, imageLine, imagesHint);
    }

    /// <summary>
    /// Web defaults match property names case-insensitively, so DTO properties without
    /// JsonPropertyName, such as Page, Results and Id, bind to the lowercase keys.
    /// </summary>
    private async Task<T?> GetAsync<T>(string path, IReadOnlyDictionary<string, string?>? query, TimeSpan ttl, CancellationToken ct)
        => JsonSerializer.Deserialize<T>(await GetJsonAsync(path, query, ttl, ct).ConfigureAwait(false), JsonOptions);

    private void Remember(string url, DateTimeOffset expires, string json)
    {
        // Clears before adding, so the cache can hold 501 entries. The next call then empties it
        // and leaves 1.
        if (_cache.Count > 500) _cache.Clear();
        _cache[url] = (expires, json);
    }

    /// <summary>按尺寸白名单下载 TMDB 图片，命中磁盘缓存时直接返回。</summary>
    public async Task<(byte[] Body, string ContentType)?> GetImageAsync(string size, string file, CancellationToken ct)
    {
        // Invalid input returns null instead of throwing. The filename pattern allows only 1–128
        // letters, digits, underscores or hyphens plus an image extension, so it stays a single
        // path segment under the size directory.
        if (!ImageSizes.Contains(size) || !ImageFile.IsMatch(file)) return null;
        // The type comes only from the extension, for both cache hits and fresh downloads. The
        // response header is not used.
        var type = ContentType(file);
        var key = size + "/" + file;
        if (_imageCache?.Get(key) is { } hit) return (hit.Data, type);
        // Here the file has no leading slash, unlike the poster_path values that Image joins.
        using var response = await _http.GetAsync($"{_settings().Images}/{size}/{file}", ct).ConfigureAwait(false);
        // A failed status returns null and nothing is cached.
        if (!response.IsSuccessStatusCode) return null;
        var body = await response.Content.ReadAsByteArrayAsync(ct).ConfigureAwait(false);
        _imageCache?.Set(key, body);
        return (body, type);
    }

    /// <summary>
    /// Any other extension, including jpg and jpeg, falls through to JPEG.
    /// </summary>
    private static string ContentType(string file) => Path.GetExtension(file).ToLowerInvariant() switch
    {
        ".png" => "image/png", ".svg" => "image/svg+xml", ".webp" => "image/webp", _ => "image/jpeg"
    };

    /// <summary>
    /// Every field is read through helpers that return null or an empty list on missing or wrongly
    /// typed values, so partial responses still produce a detail object.
    /// </summary>
    internal static TmdbDetail ParseDetail(
        MediaKind kind,
        JsonElement r,
        IReadOnlyList<string> watchRegions,
        DateOnly? today = null,
        string images = TmdbSettings.DefaultImageBase)
    {
        var isMovie = kind == MediaKind.Movie;
        var title = Str(r, isMovie ? "title" : "name") ?? "";
        var original = Str(r, isMovie ? "original_title" : "original_name");
        var date = Str(r, isMovie ? "release_date" : "first_air_date");
        // Takes the year from the first four characters. For example, "2019-05-03" gives 2019,
        // while an empty string or a non-numeric prefix gives null.
        var year = date is { Length: >= 4 } ? int.TryParse(date[..4], out var y) ? y : (int?)null : null;

        // For TV, the runtime is the first positive entry, and non-number entries count as 0. For
        // example, [0, 45, 50] gives 45, and an empty array gives null.
        var runtime = isMovie
            ? Int(r, "runtime")
            : Arr(r, "episode_run_time").Select(e => e.ValueKind == JsonValueKind.Number ? e.GetInt32() : 0).FirstOrDefault(v => v > 0) is var first and > 0 ? first : (int?)null;

        var people = new List<TmdbPerson>();
        var cast = new List<TmdbPerson>();
        if (isMovie && r.TryGetProperty("credits", out var credits))
        {
            // Directors sort first. Crew entries are then grouped by name, so one person with
            // several jobs appears once with the role labels joined. Screenplay and Writer share
            // one label, which Distinct collapses. The photo comes from the first credit that has
            // one, and at most 6 people are kept.
            people.AddRange(Arr(credits, "crew")
                .Where(c => Str(c, "job") is "Director" or "Screenplay" or "Writer")
                .OrderBy(c => Str(c, "job") == "Director" ? 0 : 1)   // 导演排最前
                .GroupBy(c => Str(c, "name") ?? "")
                .Select(g => new TmdbPerson(g.Key,
                    string.Join(" / ", g.Select(c => Str(c, "job") == "Director" ? "导演" : "编剧").Distinct()),
                    g.Select(c => Image(images, ProfileSize, Str(c, "profile_path"))).FirstOrDefault(u => u != null), null))
                .Take(6));
            // Keeps the first 18 cast members in source order. Movies have no episode count.
            cast.AddRange(Arr(credits, "cast").Take(18).Select(c => new TmdbPerson(Str(c, "name") ?? "",
                Str(c, "character"), Image(images, ProfileSize, Str(c, "profile_path")), null)));
        }
        else if (!isMovie)
        {
            // Takes up to 6 creators, all given the same fixed role label.
            people.AddRange(Arr(r, "created_by").Take(6).Select(c => new TmdbPerson(Str(c, "name") ?? "",
                "主创", Image(images, ProfileSize, Str(c, "profile_path")), null)));
            if (r.TryGetProperty("aggregate_credits", out var aggregate))
                cast.AddRange(Arr(aggregate, "cast").Take(18).Select(c => new TmdbPerson(Str(c, "name") ?? "",
                    Arr(c, "roles").Select(role => Str(role, "character")).FirstOrDefault(n => !string.IsNullOrEmpty(n)),
                    Image(images, ProfileSize, Str(c, "profile_path")), Int(c, "total_episode_count"))));
        }

        // Keeps only YouTube videos that have a key. They are ordered Trailer, then Teaser, then
        // the rest, with Chinese-language entries first within each type, and at most 8 are kept.
        var videos = r.TryGetProperty("videos", out var vv)
            ? Arr(vv, "results").Where(x => Str(x, "site") == "YouTube" && !string.IsNullOrEmpty(Str(x, "key")))
                .Select(x => new TmdbVideo(Str(x, "key"), Str(x, "name") ?? "", Str(x, "type") ?? "", Str(x, "iso_639_1")))
                .OrderBy(x => x.Type switch { "Trailer" => 0, "Teaser" => 1, _ => 2 })
                .ThenBy(x => x.Language == "zh" ? 0 : 1).Take(8).ToList()
            : [];

        // A missing id becomes "0". The original title is dropped when it equals the title by
        // ordinal comparison.
        return new TmdbDetail((Int(r, "id") ?? 0).ToString(CultureInfo.InvariantCulture), kind, title,
            string.Equals(original, title, StringComparison.Ordinal) ? null : original,
            Str(r, "original_language"), year, date, Str(r, "overview"), Str(r, "tagline"),
            Image(images, PosterSize, Str(r, "poster_path")), Image(images, BackdropSize, Str(r, "backdrop_path")),
            r.TryGetProperty("vote_average", out var vote) && vote.ValueKind == JsonValueKind.Number ? vote.GetDouble() : null,
            Int(r, "vote_count") ?? 0, runtime, Str(r, "status"),
            Arr(r, "genres").Select(g => Str(g, "name")).OfType<string>().ToList(),
            Certification(kind, r, watchRegions), Int(r, "number_of_seasons"), Int(r, "number_of_episodes"),
            isMovie ? Long(r, "budget") : null, isMovie ? Long(r, "revenue") : null, Str(r, "homepage"),
            isMovie ? Arr(r, "production_countries").Select(c => Str(c, "iso_3166_1")).OfType<string>().ToList()
                    : Arr(r, "origin_country").Select(c => c.ValueKind == JsonValueKind.String ? c.GetString() : null).OfType<string>().ToList(),
            people, cast, videos, Logos(r, "production_companies", images), Logos(r, "networks", images), Providers(r, watchRegions, images),
            Arr(r, "seasons").Where(se => Int(se, "season_number") > 0).Select(se =>
            {
                var n = Int(se, "season_number") ?? 0;
                return new TmdbSeason(n, Str(se, "name") ?? "", Int(se, "episode_count") ?? 0,
                    Str(se, "air_date") is { Length: >= 4 } d && int.TryParse(d[..4], out var sy) ? sy : null,
                    Image(images, PosterSize, Str(se, "poster_path")), Str(se, "air_date"), Str(se, "overview"),
                    se.TryGetProperty("vote_average", out var sv) && sv.ValueKind == JsonValueKind.Number
                        && sv.GetDouble() > 0 ? sv.GetDouble() : null);
            }).ToList(),
            isMovie ? null : CurrentSeason(r, today ?? DateOnly.FromDateTime(DateTime.Now)),
            Arr(r, "genres").Select(g => Int(g, "id")).OfType<int>().ToList());
    }

    // 当前季：优先取 last_episode_to_air.season_number。
    // 取不到时退回：已开播的季里取最大季号，都未开播则取最小季号。
    private static int? CurrentSeason(JsonElement r, DateOnly today)
    {
        // A last aired episode from season 0 falls through to the season scan.
        if (r.TryGetProperty("last_episode_to_air", out var le) && Int(le, "season_number") is { } n and > 0) return n;
        // Dates are compared as text, which orders correctly only because the yyyy-MM-dd form
        // sorts the same way as time.
        var todayText = today.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
        var regular = Arr(r, "seasons").Where(se => Int(se, "season_number") > 0).ToList();
        if (regular.Count == 0) return null;
        var aired = regular.Where(se => Str(se, "air_date") is { } d && string.CompareOrdinal(d, todayText) <= 0).Select(se => Int(se, "season_number") ?? 0).ToList();
        // Seasons airing today count as aired. For example, if today falls between the air dates
        // of seasons 2 and 3, the result is 2. If no season has aired, the lowest season number is
        // returned.
        return aired.Count > 0 ? aired.Max() : regular.Min(se => Int(se, "season_number") ?? 0);
    }

    // 单季最近播出集：海报条下方「更到第几集」里的那一集。今天开播的算数。
    internal static TmdbEpisodeBrief? ParseSeasonLatest(JsonElement r, int season, DateOnly today)
    {
        var todayText = today.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
        // Episodes with missing numbers sort as 0, ahead of the rest.
        var all = Arr(r, "episodes").OrderBy(e => Int(e, "episode_number") ?? 0).ToList();
        if (all.Count == 0) return null;
        var aired = all.Where(e => Str(e, "air_date") is { } d && string.CompareOrdinal(d, todayText) <= 0).ToList();
        // When nothing has aired, the first episode stands in, and the returned brief says it has
        // not aired.
        var last = aired.Count > 0 ? aired[^1] : all[0];
        // 季终集：上游直接标 finale，或全季都已播出且最近一集就是末集
        var isFinale = aired.Count > 0 && (Str(last, "episode_type") == "finale" || ((Int(last, "episode_number") ?? 0) == (Int(all[^1], "episode_number") ?? -1) && aired.Count == all.Count));
        return new TmdbEpisodeBrief(season, Int(last, "episode_number") ?? 0, Str(last, "name") ?? "", Str(last, "air_date"), isFinale, aired.Count > 0, aired.Count);
    }

    public async Task<TmdbEpisodeBrief?> SeasonLatestEpisodeAsync(string tmdbId, int season, CancellationToken ct)
    {
        using var doc = JsonDocument.Parse(await GetJsonAsync($"/tv/{Uri.EscapeDataString(tmdbId)}/season/{season}",
            null, DetailTtl, ct).ConfigureAwait(false));
        // Uses the local date, so an episode airing today counts as aired.
        return ParseSeasonLatest(doc.RootElement, season, DateOnly.FromDateTime(DateTime.Now));
    }

    private static string? Certification(MediaKind kind, JsonElement r, IReadOnlyList<string> regions)
    {
        var rows = kind == MediaKind.Movie
            ? r.TryGetProperty("release_dates", out var v) ? Arr(v, "results").ToList() : []
            : r.TryGetProperty("content_ratings", out var t) ? Arr(t, "results").ToList() : [];
        // Regions are tried in the caller's order, and the first non-blank rating wins. For
        // example, with [CN, US], a CN row whose certifications are all empty falls through to US.
        foreach (var region in regions)
        {
            var row = rows.FirstOrDefault(x => Str(x, "iso_3166_1") == region);
            // With no matching row, FirstOrDefault returns an undefined element, which is skipped
            // here.
            if (row.ValueKind != JsonValueKind.Object) continue;
            var rating = kind == MediaKind.Movie
                ? Arr(row, "release_dates").Select(d => Str(d, "certification")).FirstOrDefault(c => !string.IsNullOrWhiteSpace(c))
                : Str(row, "rating");
            if (!string.IsNullOrWhiteSpace(rating)) return rating!.Trim();
        }
        return null;
    }

    private static TmdbWatchProviders? Providers(JsonElement r, IReadOnlyList<string> regions, string images)
    {
        if (!r.TryGetProperty("watch/providers", out var wp) || !wp.TryGetProperty("results", out var results) || results.ValueKind != JsonValueKind.Object) return null;
        // This local function reads provider_name and, inside this method, takes the place of the
        // static Logos, which reads name.
        List<TmdbLogo> Logos(JsonElement entry, string name) => Arr(entry, name).Select(p => new TmdbLogo(Str(p, "provider_name") ?? "", Image(images, LogoSize, Str(p, "logo_path")))).ToList();
        // The first region present wins, even if its lists are empty.
        foreach (var region in regions)
            if (results.TryGetProperty(region, out var entry))
                return new TmdbWatchProviders(region, Str(entry, "link"),
                    Logos(entry, "flatrate").Concat(Logos(entry, "free")).Concat(Logos(entry, "ads")).DistinctBy(p => p.Name).ToList(),
                    Logos(entry, "rent"), Logos(entry, "buy"));
        return null;
    }

    /// <summary>
    /// Reads the "name" and "logo_path" of company and network entries.
    /// </summary>
    private static List<TmdbLogo> Logos(JsonElement r, string name, string images) =>
        Arr(r, name).Select(c => new TmdbLogo(Str(c, "name") ?? "", Image(images, LogoSize, Str(c, "logo_path")))).ToList();

    /// <summary>
    /// Plain concatenation. Paths are expected to start with a slash, giving base + "/w342" +
    /// "/abc.jpg".
    /// </summary>
    private static string? Image(string images, string size, string? path) => string.IsNullOrEmpty(path) ? null : images + size + path;

    // 图片尺寸；清单海报与详情海报共用同一套常量，改一处两边才会一致
    private const string PosterSize = "/w342";
    private const string BackdropSize = "/w1280";
    private const string ProfileSize = "/w185";
    private const string LogoSize = "/w92";

    /// <summary>
    /// These helpers return null or empty whenever the element is not an object, the property is
    /// missing, or it has the wrong kind. This lets the parsers chain over default elements without
    /// exceptions.
    /// </summary>
    private static IEnumerable<JsonElement> Arr(JsonElement e, string name)
        => e.ValueKind == JsonValueKind.Object && e.TryGetProperty(name, out var a) && a.ValueKind == JsonValueKind.Array ? a.EnumerateArray() : [];
    private static string? Str(JsonElement e, string name)
        => e.ValueKind == JsonValueKind.Object && e.TryGetProperty(name, out var v) && v.ValueKind == JsonValueKind.String ? v.GetString() : null;
    /// <summary>
    /// Numbers that are fractional or out of Int32 range return null.
    /// </summary>
    private static int? Int(JsonElement e, string name)
        => e.ValueKind == JsonValueKind.Object && e.TryGetProperty(name, out var v) && v.ValueKind == JsonValueKind.Number && v.TryGetInt32(out var n) ? n : null;
    /// <summary>
    /// Also returns null for zero and negative values.
    /// </summary>
    private static long? Long(JsonElement e, string name)
        => e.ValueKind == JsonValueKind.Object && e.TryGetProperty(name, out var v) && v.ValueKind == JsonValueKind.Number && v.TryGetInt64(out var n) && n > 0 ? n : null;

    private static string Segment(MediaKind kind) => kind == MediaKind.Movie ? "movie" : "tv";

    private static readonly TimeSpan ListTtl = TimeSpan.FromMinutes(30);
    private static readonly TimeSpan DetailTtl = TimeSpan.FromHours(6);
    private static readonly TimeSpan GenreTtl = TimeSpan.FromHours(24);
    private static readonly JsonSerializerOptions JsonOptions = new(JsonSerializerDefaults.Web);
    private static readonly TimeSpan StaleLimit = TimeSpan.FromDays(30);
    /// <summary>
    /// These entries have no leading slash, unlike the size constants above, because they are
    /// checked against the size segment of an image request.
    /// </summary>
    private static readonly string[] ImageSizes = ["w92", "w185", "w342", "w500", "w780", "w1280", "original"];
    private static readonly Regex ImageFile = new("^[A-Za-z0-9_-]{1,128}\\.(jpg|jpeg|png|svg|webp)$", RegexOptions.IgnoreCase);
    /// <summary>
    /// Order matters: QueryVariant applies only the first pair that matches.
    /// </summary>
    private static readonly (string From, string To)[] ChineseTitleVariants = [("权利", "权力")];
    /// <summary>
    /// Order matters: ParseNames ranks alternative titles by their position here.
    /// </summary>
    private static readonly string[] ChineseRegions = ["CN", "TW", "HK", "SG"];

    internal sealed class TmdbPage
    {
        public int Page { get; set; }
        [JsonPropertyName("total_pages")] public int TotalPages { get; set; }
        [JsonPropertyName("total_results")] public int TotalResults { get; set; }
        public List<TmdbResult>? Results { get; set; }
    }
    internal sealed class TmdbGenreList { public List<TmdbGenre>? Genres { get; set; } }
    internal sealed class TmdbGenre { public int Id { get; set; } public string? Name { get; set; } }
    internal sealed class TmdbResult
    {
        public long Id { get; set; }
        public string? Title { get; set; }
        public string? Name { get; set; }
        [JsonPropertyName("original_title")] public string? OriginalTitle { get; set; }
        [JsonPropertyName("original_name")] public string? OriginalName { get; set; }
        [JsonPropertyName("release_date")] public string? ReleaseDate { get; set; }
        [JsonPropertyName("first_air_date")] public string? FirstAirDate { get; set; }
        public string? Overview { get; set; }
        [JsonPropertyName("poster_path")] public string? PosterPath { get; set; }
        [JsonPropertyName("vote_average")] public double? VoteAverage { get; set; }
        [JsonPropertyName("number_of_seasons")] public int? NumberOfSeasons { get; set; }
        [JsonPropertyName("genre_ids")] public List<int>? GenreIds { get; set; }
        [JsonPropertyName("media_type")] public string? MediaType { get; set; }

        /// <summary>
        /// The title prefers the field for the given kind, then falls back to the other field. For
        /// example, a result with only Name still gets a title when mapped as a movie. Posters use
        /// the same PosterSize as the detail view.
        /// </summary>
        public TmdbItem ToItem(MediaKind kind, string images = TmdbSettings.DefaultImageBase)
        {
            var title = (kind == MediaKind.Movie ? Title : Name) ?? Title ?? Name ?? "";
            var original = kind == MediaKind.Movie ? OriginalTitle : OriginalName;
            var date = kind == MediaKind.Movie ? ReleaseDate : FirstAirDate;
            int? year = date is { Length: >= 4 } && int.TryParse(date[..4], out var y) ? y : null;
            return new TmdbItem(Id.ToString(CultureInfo.InvariantCulture), kind, title,
                string.Equals(original, title, StringComparison.Ordinal) ? null : original, year, Overview,
                string.IsNullOrEmpty(PosterPath) ? null : images + PosterSize + PosterPath, VoteAverage, NumberOfSeasons, GenreIds);
        }
    }
}
