/*
 * Serves the plugin's HTTP endpoints under the FireFly route. Two anonymous routes serve embedded
 * web assets and proxied TMDb images. The others require the elevation policy and pass work to the
 * shared runtime: discovery, details, favorites, season lists, release search and download tasks.
 * Most TMDb-backed handlers first check that a key is configured, and they turn
 * HttpRequestException into a 502 JSON reason. Search builds a MediaQuery from a library item or
 * from request fields, then adds TMDb names before searching. Submit later finds the chosen
 * release by id in the search results, so a search has to come before each submission.
 */
using System.Net;
using System.Text.Json;
using FireFly.Core.Metadata;
using FireFly.Core.Models;
using FireFly.Core.Parsing;
using FireFly.Core.Rules;
using FireFly.Core.Storage;
using Jellyfin.Data.Enums;
using MediaBrowser.Controller.Entities.Movies;
using MediaBrowser.Controller.Entities.TV;
using MediaBrowser.Controller.Library;
using MediaBrowser.Model.Entities;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace FireFly.Jellyfin.Api;

/// <summary>
/// 插件的 HTTP 接口。这一层只做协议，业务都在 FireFlyRuntime 里。
/// 需要二级权限的接口挂 <see cref="Elevated"/> 策略；网页资源和图片匿名可访问。
/// </summary>
[ApiController]
[Route("FireFly")]
public sealed class FireFlyController : ControllerBase
{
    /// <summary>
    /// Policy name shared by the Authorize attribute on every endpoint that is not marked
    /// AllowAnonymous.
    /// </summary>
    private const string Elevated = "RequiresElevation";
    /// <summary>
    /// Upper bound on parallel TMDb detail lookups in FavoriteList. With 20 favorites, at most 6
    /// requests are in flight at any moment.
    /// </summary>
    private const int FavoriteLookupConcurrency = 6;
    private readonly FireFlyRuntime _runtime;
    private readonly ILibraryManager _library;

    public FireFlyController(FireFlyRuntime runtime, ILibraryManager library)
    {
        _runtime = runtime;
        _library = library;
    }

    // 接口的响应统一用 Web 默认选项的 System.Text.Json 序列化
    private static readonly JsonSerializerOptions ApiJsonOptions = new(JsonSerializerDefaults.Web);

    /// <summary>
    /// Writes the JSON body directly as a ContentResult, so the camelCase web-default shape and the
    /// status code are set here rather than by MVC output formatters. Success payloads and error
    /// bodies with a reason field both go through it.
    /// </summary>
    private IActionResult ApiJson(object value, int statusCode = 200) => new ContentResult
    {
        Content = JsonSerializer.Serialize(value, ApiJsonOptions),
        ContentType = "application/json; charset=utf-8",
        StatusCode = statusCode,
    };

    // 网页资源嵌入在程序集里。这些资源不含秘密，匿名即可访问。
    [HttpGet("web/{name}")]
    [AllowAnonymous]
    public IActionResult Asset(string name)
    {
        // Only names in this fixed list map to manifest resource names, so a route value cannot
        // reach any other embedded resource. Unknown names map to (null, null).
        var (resource, type) = name switch
        {
            "firefly.js" => ("FireFly.Jellyfin.Web.firefly.js", "application/javascript; charset=utf-8"),
            "firefly-i18n.js" => ("FireFly.Jellyfin.Web.firefly-i18n.js", "application/javascript; charset=utf-8"),
            "firefly-drawer.js" => ("FireFly.Jellyfin.Web.firefly-drawer.js", "application/javascript; charset=utf-8"),
            "firefly-hot.js" => ("FireFly.Jellyfin.Web.firefly-hot.js", "application/javascript; charset=utf-8"),
            "firefly-detail.js" => ("FireFly.Jellyfin.Web.firefly-detail.js", "application/javascript; charset=utf-8"),
            "firefly.css" => ("FireFly.Jellyfin.Web.firefly.css", "text/css; charset=utf-8"),
            _ => (null, null),
        };
        if (resource is null)
        {
            return NotFound();
        }
        // A null stream means the mapped resource is not embedded in the assembly. A found stream
        // is handed to File, which writes it to the response and disposes it.
        var stream = typeof(FireFlyController).Assembly.GetManifestResourceStream(resource);
        // The null-forgiving type is sound, because every matched arm sets both the resource and
        // the type.
        return stream is null ? NotFound() : File(stream, type!);
    }

    // 插件自己的 TMDb 图片接口：服务端下载→按大小缓存→返回图片，前端 <img> 直接用
    [HttpGet("image/{size}/{file}")]
    [AllowAnonymous]
    public async Task<IActionResult> Image(string size, string file, CancellationToken ct)
    {
        // The filter below maps HTTP failures and timeouts to 502 only while ct is not cancelled.
        // If the client itself aborted, the exception propagates instead.
        try
        {
            // A null result from the runtime means there is no such image, which becomes a 404.
            var image = await _runtime.Tmdb.GetImageAsync(size, file, ct).ConfigureAwait(false);
            if (image is null)
            {
                return NotFound();
            }
            // Cacheable for 30 days (2,592,000 seconds) and marked immutable, so browsers reuse a
            // given size/file URL without revalidating it.
            Response.Headers.CacheControl = "public, max-age=2592000, immutable";
            return File(image.Value.Body, image.Value.ContentType);
        }
        catch (Exception ex) when ((ex is HttpRequestException or TaskCanceledException) && !ct.IsCancellationRequested)
        {
            return StatusCode(502); // 上游(TMDb)失败
        }
    }

    [HttpDelete("cache")]
    [Authorize(Policy = Elevated)]
    public IActionResult ClearCache()
    {
        // Both caches are emptied and the response reports zero sizes directly rather than
        // measuring them again.
        _runtime.MetadataCache.Clear();
        _runtime.ImageCache.Clear();
        return ApiJson(new
        {
            metadataSizeBytes = 0,
            imageSizeBytes = 0,
        });
    }

    [HttpGet("ui")]
    [Authorize(Policy = Elevated)]
    public IActionResult Ui()
    {
        return ApiJson(new
        {
            tmdbLanguage = _runtime.TmdbLanguage,
        });
    }

    [HttpGet("status")]
    [Authorize(Policy = Elevated)]
    public IActionResult Status()
    {
        var paths = _runtime.Host.GetLibraryPaths();
        var dl = _runtime.DownloadDir;
        // Version can be null, and it is then serialized as null.
        var version = typeof(FireFlyController).Assembly.GetName().Version?.ToString();
        // libraryLocations is null unless the host is a JellyfinMediaHost. The SameVolume flags
        // are null when the matching library root is empty.
        return ApiJson(new
        {
            version, // 插件当前运行的版本
            downloadDir = dl,
            downloadDirExists = Directory.Exists(dl),
            movieDir = paths.MovieRoot,
            seriesDir = paths.SeriesRoot,
            movieSameVolume = SameVolume(dl, paths.MovieRoot),
            seriesSameVolume = SameVolume(dl, paths.SeriesRoot),
            tmdbConfigured = _runtime.Tmdb.Configured,
            rulesVersion = _runtime.Rules.Version,
            rulesOverride = _runtime.Rules.HasOverride,
            rulesWarnings = _runtime.Rules.Warnings,
            sourceCount = _runtime.SourceCount,
            metadataCacheBytes = _runtime.MetadataCache.SizeBytes(),
            imageCacheBytes = _runtime.ImageCache.SizeBytes(),
            tmdbApiBases = _runtime.Rules.Tmdb.ApiBases,
            tmdbImageBases = _runtime.Rules.Tmdb.ImageBases,
            dataDir = _runtime.DataDir,
            libraryLocations = (_runtime.Host as JellyfinMediaHost)
                ?.AllLocations().Select(l => new { location = l.Location, libraryId = l.LibraryId, service = l.Service }),
        });
    }

    // ---- TMDb 发现 -----------------------------------------------------

    [HttpGet("discover/filters")]
    [Authorize(Policy = Elevated)]
    public async Task<IActionResult> DiscoverFilters([FromQuery] string category, CancellationToken ct)
    {
        // An unconfigured key gives a normal 200 with configured=false and empty rows, which
        // callers can tell apart from the 502 failure path.
        if (!_runtime.Tmdb.Configured)
        {
            return ApiJson(new { configured = false, rows = Array.Empty<object>() });
        }
        var rule = _runtime.Rules.Discover;
        var cat = DiscoverPlanner.Category(rule, category);
        try
        {
            var genres = await _runtime.Tmdb.GenresAsync(cat.Kind, ct).ConfigureAwait(false);
            // Maps each genre id to its label so the client can name the ids used in the rows.
            var names = genres.ToDictionary(g => g.Value, g => g.Label);
            // The current local year is passed in, so any year-based rows are built relative to
            // the moment of the request.
            var rows = DiscoverPlanner.Rows(rule, cat, genres, DateTime.Now.Year);
            return ApiJson(new { configured = true, category = cat.Key, names, rows });
        }
        catch (HttpRequestException ex)
        {
            return TmdbFailed(ex);
        }
    }

    [HttpGet("discover")]
    [Authorize(Policy = Elevated)]
    public async Task<IActionResult> Discover([FromQuery] DiscoverSelection selection, CancellationToken ct)
    {
        if (!_runtime.Tmdb.Configured)
        {
            return ApiJson(new { configured = false, items = Array.Empty<object>() });
        }
        // The plan combines the discover rule, the caller's selection and today's local date.
        var plan = DiscoverPlanner.Plan(_runtime.Rules.Discover, selection, DateOnly.FromDateTime(DateTime.Now));
        try
        {
            // Each returned item is then checked against the library, one host lookup per item.
            var page = await _runtime.Tmdb.DiscoverAsync(plan, ct).ConfigureAwait(false);
            // 库里已有的条目在这里标记出来
            return ApiJson(new
            {
                configured = true,
                category = plan.Category.Key,
                page.Page,
                page.TotalPages,
                page.TotalResults,
                items = page.Items.Select(i => new
                {
                    i.TmdbId, i.Kind, i.Title, i.OriginalTitle, i.Year, i.Overview, i.PosterUrl, i.Rating, i.GenreIds,
                    inLibrary = InLibrary(i.Kind, i.TmdbId, i.Title, i.Year),
                }),
            });
        }
        catch (HttpRequestException ex)
        {
            return TmdbFailed(ex);
        }
    }

    // 按片名搜 TMDb
    [HttpGet("discover/search")]
    [Authorize(Policy = Elevated)]
    public async Task<IActionResult> SearchTitles([FromQuery] string q, [FromQuery] int page = 1, CancellationToken ct = default)
    {
        if (!_runtime.Tmdb.Configured)
        {
            return ApiJson(new { configured = false, items = Array.Empty<object>() });
        }
        // A blank query skips TMDb and returns an empty page with the same shape as a real result.
        if (string.IsNullOrWhiteSpace(q))
        {
            return ApiJson(new { configured = true, page = 1, totalPages = 0, totalResults = 0, items = Array.Empty<object>() });
        }
        try
        {
            // The page number is passed through as given.
            var result = await _runtime.Tmdb.SearchAsync(q, page, ct).ConfigureAwait(false);
            return ApiJson(new
            {
                configured = true,
                result.Page, result.TotalPages, result.TotalResults,
                items = result.Items.Select(i => new
                {
                    i.TmdbId, i.Kind, i.Title, i.OriginalTitle, i.Year, i.Overview, i.PosterUrl, i.Rating, i.GenreIds,
                    inLibrary = InLibrary(i.Kind, i.TmdbId, i.Title, i.Year),
                }),
            });
        }
        catch (HttpRequestException ex)
        {
            return TmdbFailed(ex);
        }
    }

    [HttpGet("selfcheck/tmdb")]
    [Authorize(Policy = Elevated)]
    public async Task<IActionResult> CheckTmdb(CancellationToken ct)
    {
        // Unlike the other TMDb endpoints, this one does not check Configured first. Whatever
        // CheckAsync returns is serialized as is.
        return ApiJson(await _runtime.Tmdb.CheckAsync(ct)
            .ConfigureAwait(false));
    }

    // ---- 条目详情 ---------------------------------------------

    [HttpGet("detail/{kind}/{tmdbId}")]
    [Authorize(Policy = Elevated)]
    public async Task<IActionResult> Detail(string kind, string tmdbId, CancellationToken ct)
    {
        if (!_runtime.Tmdb.Configured)
        {
            // Here a missing key is a 400 error, while the discover endpoints answer it with a
            // normal 200.
            return ApiJson(new { reason = "请先在 控制台 → 插件 → FireFly 里填写 TMDb API Key" }, 400);
        }
        // Any kind other than tv, Series or series is treated as a movie.
        var mediaKind = ParseKind(kind);
        try
        {
            // Watch regions come from the discover rule, so detail and discovery use the same
            // region list.
            var detail = await _runtime.Tmdb.FullDetailAsync(mediaKind, tmdbId, _runtime.Rules.Discover.WatchRegions, ct)
                .ConfigureAwait(false);
            // Two paths lead to 404: a null result here, and an HTTP 404 thrown by the client,
            // caught below.
            if (detail is null)
            {
                return ApiJson(new { reason = "TMDb 没有这个条目" }, 404);
            }
            return ApiJson(new
            {
                item = detail,
                inLibrary = InLibrary(mediaKind, detail.TmdbId, detail.Title, detail.Year),
                favorite = _runtime.Favorites.Contains(mediaKind, detail.TmdbId),
                showTrailers = _runtime.ShowTrailers,
                locale = _runtime.TmdbLanguage, // 当前界面语言，前端据此本地化详情面板
            });
        }
        catch (HttpRequestException ex) when (ex.StatusCode == HttpStatusCode.NotFound)
        {
            return ApiJson(new { reason = "TMDb 没有这个条目" }, 404);
        }
        catch (HttpRequestException ex)
        {
            return TmdbFailed(ex);
        }
    }

    /// <summary>
    /// The int constraint means a non-numeric season does not match this route.
    /// </summary>
    [HttpGet("detail/tv/{tmdbId}/season/{season:int}")]
    [Authorize(Policy = Elevated)]
    public async Task<IActionResult> SeasonLatest(string tmdbId, int season, CancellationToken ct)
    {
        if (!_runtime.Tmdb.Configured)
        {
            return ApiJson(new { reason = "未配置 TMDb API Key" }, 400);
        }
        try
        {
            var ep = await _runtime.Tmdb.SeasonLatestEpisodeAsync(tmdbId, season, ct).ConfigureAwait(false);
            // A null episode is sent back as episode: null rather than as an error.
            return ApiJson(new { episode = ep });
        }
        catch (HttpRequestException ex)
        {
            return TmdbFailed(ex);
        }
    }

    // ---- 收藏 ---------------------------------------------------------

    [HttpGet("favorites")]
    [Authorize(Policy = Elevated)]
    public async Task<IActionResult> FavoriteList(CancellationToken ct)
    {
        // Favorites hold the title, poster and rating stored when each was added; the lookups
        // below refresh them.
        var favorites = _runtime.Favorites.List();
        // 收藏里存的是加入时的快照：按当前语言重新取标题和海报，并发数有上限，取不到的沿用快照。
        TmdbItem?[] current;
        // The semaphore is disposed only after WhenAll finishes, so every Release runs before
        // disposal.
        using (var gate = new SemaphoreSlim(FavoriteLookupConcurrency))
        {
            // WhenAll returns results in input order, which lets the projection below pair
            // current[i] with the i-th favorite.
            current = await Task.WhenAll(favorites.Select(async f =>
            {
                // The wait sits outside the try, so a cancellation while waiting never reaches the
                // finally. Release is called only after a successful acquire.
                await gate.WaitAsync(ct).ConfigureAwait(false);
                try
                {
                    return await CurrentLanguageAsync(f, ct).ConfigureAwait(false);
                }
                finally
                {
                    gate.Release();
                }
            })).ConfigureAwait(false);
        }
        // Refreshed values win field by field when present. inLibrary still uses the stored title
        // and year.
        return ApiJson(favorites.Select((f, i) => new
        {
            tmdbId = f.TmdbId,
            kind = f.Kind,
            title = current[i]?.Title ?? f.Title,
            originalTitle = current[i]?.OriginalTitle ?? f.OriginalTitle,
            f.Year,
            posterUrl = current[i]?.PosterUrl ?? f.PosterUrl,
            rating = current[i]?.Rating ?? f.Rating,
            addedAt = f.AddedAt,
            inLibrary = InLibrary(f.Kind, f.TmdbId, f.Title, f.Year),
        }));
    }

    // 单条取不到就返回 null，调用方回落到快照
    private async Task<TmdbItem?> CurrentLanguageAsync(FavoriteItem favorite, CancellationToken ct)
    {
        // Without a key every favorite falls back to its stored snapshot.
        if (!_runtime.Tmdb.Configured)
        {
            return null;
        }
        try
        {
            // The filter below turns failures into null only while ct is not cancelled. A real
            // client abort propagates and ends the whole listing.
            return await _runtime.Tmdb.DetailAsync(favorite.Kind, favorite.TmdbId, ct).ConfigureAwait(false);
        }
        catch (Exception ex) when ((ex is HttpRequestException or TaskCanceledException or JsonException) && !ct.IsCancellationRequested)
        {
            return null;
        }
    }

    [HttpPost("favorites")]
    [Authorize(Policy = Elevated)]
    public IActionResult AddFavorite([FromBody] FavoriteItem item)
    {
        try
        {
            // An InvalidOperationException from Add is passed back to the caller as a 400 reason.
            _runtime.Favorites.Add(item);
            return ApiJson(new { favorite = true });
        }
        catch (InvalidOperationException ex)
        {
            return ApiJson(new { reason = ex.Message }, 400);
        }
    }

    [HttpDelete("favorites/{kind}/{tmdbId}")]
    [Authorize(Policy = Elevated)]
    public IActionResult RemoveFavorite(string kind, string tmdbId)
    {
        // Always answers favorite=false, whether or not the entry existed.
        _runtime.Favorites.Remove(ParseKind(kind), tmdbId);
        return ApiJson(new { favorite = false });
    }

    // ---- 季数 ---------------------------------------------

    /// <summary>
    /// 剧集的季数：库里有这剧就用库里的（它知道本地有几季）；否则问 TMDb；都没有就只给第 1 季。
    /// </summary>
    [HttpGet("seasons")]
    [Authorize(Policy = Elevated)]
    public async Task<IActionResult> Seasons([FromQuery] string? itemId, [FromQuery] string? tmdbId, CancellationToken ct)
    {
        // The library branch runs only when itemId parses as a Guid and resolves to a Series. A
        // season or episode id falls through to the TMDb branch.
        if (!string.IsNullOrEmpty(itemId) && Guid.TryParse(itemId, out var guid)
            && _library.GetItemById(guid) is Series series)
        {
            // A missing IndexNumber becomes 0, and 0 is dropped together with season 0. Duplicates
            // are removed and the rest sorted: indexes 0, 2, 1, 2 give [1, 2]. If nothing is left,
            // the answer is [1].
            var seasons = series.GetRecursiveChildren(i => i is Season)
                .OfType<Season>()
                .Select(s => s.IndexNumber ?? 0)
                .Where(n => n > 0)
                .Distinct().OrderBy(n => n).ToList();
            return ApiJson(new { seasons = seasons.Count > 0 ? seasons : [1] });
        }
        if (!string.IsNullOrEmpty(tmdbId) && _runtime.Tmdb.Configured)
        {
            // Exceptions from this lookup are not caught here.
            var item = await _runtime.Tmdb.DetailAsync(MediaKind.Series, tmdbId, ct).ConfigureAwait(false);
            // A null or zero SeasonCount becomes 1. A count of 3 gives seasons [1, 2, 3].
            var count = Math.Max(1, item?.SeasonCount ?? 1);
            return ApiJson(new { seasons = Enumerable.Range(1, count) });
        }
        return ApiJson(new { seasons = new[] { 1 } });
    }

    // ---- 搜索与提交 ---------------------------------------------

    [HttpPost("search")]
    [Authorize(Policy = Elevated)]
    public async Task<IActionResult> Search([FromBody] SearchRequest request, CancellationToken ct)
    {
        // ResolveQuery returns null when ItemId names an item that is not a movie, series, season
        // or episode with a series. A blank title is also rejected here.
        var query = ResolveQuery(request);
        if (query is null || string.IsNullOrWhiteSpace(query.Title))
        {
            return ApiJson(new { reason = "无法识别要搜索的影片" }, 400);
        }
        // Enrichment never fails the search; on any TMDb problem the query continues unchanged
        // apart from the category.
        query = await WithTmdbNamesAsync(query, request.Category, ct).ConfigureAwait(false);
        // A missing Stage is sent as 0.
        var result = await _runtime.Search.SearchAsync(query, request.Refresh, request.Stage ?? 0, ct)
            .ConfigureAwait(false);
        var categories = _runtime.Rules.Discover.Categories;
        // The display name is the release's own DisplayName, or one built by ReleaseDisplay from
        // the query. The release group comes from Traits.Publisher. For example, "Foo 2020 1080p"
        // with publisher ABC is shown as "Foo 2020 1080p @ABC". It is left as it is if it already
        // contains "abc", ignoring case.
        return ApiJson(new
        {
            query = result.Query,
            releases = result.Releases.Select(r => (r, DisplayName: r.DisplayName ?? ReleaseDisplay.Name(result.Query, r), ReleaseGroup: r.Traits.Publisher)).Select(x => new
            {
                Id = x.r.InfoHash,
                x.r.Name,
                coverage = ReleaseDisplay.Coverage(x.r, _runtime.Rules, result.Query.SeasonEpisodes),
                x.r.SizeBytes,
                PublishedAt = x.r.CreatedAt,
                x.r.Seeders,
                // 显示名与发布名不同：下载时按显示名改名；命中了关键词的排在前面
                renamed = !string.Equals(x.DisplayName, x.r.Name, StringComparison.OrdinalIgnoreCase),
                matched = x.r.KeywordRank is not null,
                // 发布名已经带着制作组了就不再加一次
                displayName = string.IsNullOrEmpty(x.ReleaseGroup) || x.DisplayName.Contains(x.ReleaseGroup, StringComparison.OrdinalIgnoreCase)
                    ? x.DisplayName : x.DisplayName + " @" + x.ReleaseGroup,
            }),
            errors = result.Errors.Count,
            fromCache = result.FromCache,
            needsFallback = result.NeedsFallback,
            plan = result.Plan is null ? null : new
            {
                category = result.Plan.Category, // 本次搜的体裁键
                categoryLabel = categories.FirstOrDefault(c => c.Key == result.Plan.Category)?.Label ?? result.Plan.Category, // 界面显示用的标签
                sources = result.Plan.Sources,
                keywords = result.Plan.Keywords,
                noSiteForCategory = result.Plan.NoSiteForCategory, // 体裁没有对口站点
            },
            categories = categories.Select(c => new { key = c.Key, label = c.Label }), // 全部体裁，按规则里的顺序
        });
    }

    /// <summary>
    /// The release is looked up by ReleaseId in the runtime's search results. A blank id or a
    /// vanished entry gives 410 Gone.
    /// </summary>
    [HttpPost("tasks")]
    [Authorize(Policy = Elevated)]
    public async Task<IActionResult> Submit([FromBody] SubmitRequest request, CancellationToken ct)
    {
        // 从搜索结果的缓存里取资源；缓存里已经没有了就提示重新搜索。
        var release = string.IsNullOrWhiteSpace(request.ReleaseId)
            ? null
            : _runtime.Search.FindRelease(request.ReleaseId);
        if (release is null)
        {
            return ApiJson(
                new { reason = "这个版本的信息已过期，请点刷新重新搜索后再下载" }, 410);
        }
        try
        {
            // The query from the request body is passed on as sent; it is not resolved again from
            // the library. An InvalidOperationException becomes a 400 reason.
            var task = await _runtime.App.SubmitAsync(request.Query, release, ct).ConfigureAwait(false);
            return ApiJson(new { task = TaskView(task) });
        }
        catch (InvalidOperationException ex)
        {
            return ApiJson(new { reason = ex.Message }, 400);
        }
    }

    [HttpGet("tasks")]
    [Authorize(Policy = Elevated)]
    public IActionResult Tasks()
    {
        // Every listed task goes through TaskView, so the list and Submit return the same shape.
        return ApiJson(_runtime.App.ListTasks().Select(TaskView));
    }

    // 任务的视图；name 是显示用的版本名称
    private static object TaskView(DownloadTask t) => new
    {
        id = t.Id,
        query = t.Query,
        state = t.State,
        name = t.Release.DisplayName ?? ReleaseDisplay.Name(t.Query, t.Release),
        submittedAt = t.SubmittedAt,
        updatedAt = t.UpdatedAt,
        bytesDone = t.BytesDone,
        bytesTotal = t.BytesTotal,
        speedBps = t.SpeedBps,
        message = t.Message,
    };

    /// <summary>
    /// Answers an empty 200 when Dismiss reports success, otherwise 404.
    /// </summary>
    [HttpPost("tasks/{id}/dismiss")]
    [Authorize(Policy = Elevated)]
    public IActionResult Dismiss(string id) => _runtime.App.Dismiss(id) ? Ok() : NotFound();

    /// <summary>
    /// 把查询补上 TMDb 的原始名和别名，还有这一季的总集数和体裁。
    /// 只有带 TmdbId 的查询才有得补；没配 Key 或没有 ID 就原样返回。
    /// 请求失败也原样返回，不因此耽误搜索。
    /// </summary>
    private async Task<MediaQuery> WithTmdbNamesAsync(MediaQuery query, string? category, CancellationToken ct)
    {
        // 前端选定的体裁，认得的才收
        if (MediaCategories.IsKnown(category))
        {
            // An unknown or null category is ignored. The query then keeps the category it already
            // had.
            query = query with { Category = category };
        }

        // Even on this early return, the category applied above is kept.
        if (string.IsNullOrWhiteSpace(query.TmdbId) || !_runtime.Tmdb.Configured)
        {
            return query;
        }
        try
        {
            var names = await _runtime.Tmdb.NamesAsync(query.Kind, query.TmdbId, ct).ConfigureAwait(false);
            // An existing OriginalTitle wins, and TMDb's is used only if it differs from the
            // title. SeasonEpisodes is set only for series: with season 2 and counts {1:10, 2:8}
            // it becomes 8, and it is null if that season is missing. For movies it is always
            // null. Category stays as already set, or is inferred from the kind and TMDb genres.
            return query with
            {
                OriginalTitle = query.OriginalTitle ?? Different(names.OriginalTitle, query.Title),
                AlternateTitles = names.AlternateTitles,
                SeasonEpisodes = query.Kind == MediaKind.Series && names.SeasonEpisodes is { } seasons
                                 && seasons.TryGetValue(query.Season ?? 1, out var n)
                    ? n : null,
                // 体裁已经定了就直接用，否则按 TMDb 的类型推
                Category = query.Category ?? MediaCategories.Of(query.Kind, names.Genres),
            };
        }
        catch (Exception ex) when (ex is HttpRequestException or TaskCanceledException or JsonException)
        {
            // This filter does not check ct, so a cancellation here is also absorbed. The query
            // comes back with only the category applied.
            return query;
        }
    }

    /// <summary>
    /// Builds a minimal query. Matching by TMDb id, title or year is up to the host's Contains.
    /// </summary>
    private bool InLibrary(MediaKind kind, string tmdbId, string title, int? year)
        => _runtime.Host.Contains(new MediaQuery { Kind = kind, Title = title, Year = year, TmdbId = tmdbId });

    /// <summary>
    /// 路由里的类型名："tv" / "Series" / "series" 是剧集，其余都按电影。
    /// </summary>
    private static MediaKind ParseKind(string? kind)
        => kind is "tv" or "Series" or "series"
            ? MediaKind.Series
            : MediaKind.Movie;

    /// <summary>
    /// TMDb 请求失败统一回 502，带上失败原因。
    /// </summary>
    private IActionResult TmdbFailed(HttpRequestException ex)
        => ApiJson(new { reason = $"TMDb 请求失败：{ex.Message}" }, 502);

    /// <summary>
    /// 把搜索请求解析成 MediaQuery：
    /// <list type="bullet">
    /// <item>带 ItemId 的：从库里的电影 / 剧集 / 季 / 集取片名、年份和 TMDb ID，季号优先用请求里选的。</item>
    /// <item>其余：用请求里填好的片名、年份和季号。</item>
    /// </list>
    /// 库里找不到对应条目时返回 null。
    /// </summary>
    private MediaQuery? ResolveQuery(SearchRequest r)
    {
        // A non-Guid ItemId does not fail; it falls through to the request-field branch.
        if (!string.IsNullOrEmpty(r.ItemId) && Guid.TryParse(r.ItemId, out var id))
        {
            // Seasons and episodes are resolved to their parent series. The season number is taken
            // from the request, then from the item's own number, then 1. Any other item type, or
            // one with no series, gives null.
            return _library.GetItemById(id) switch
            {
                Movie movie => new MediaQuery
                {
                    Kind = MediaKind.Movie, Title = movie.Name, 
                    OriginalTitle = Different(movie.OriginalTitle, movie.Name), Year = movie.ProductionYear,
                    TmdbId = movie.GetProviderId(MediaBrowser.Model.Entities.MetadataProvider.Tmdb),
                },
                Series series => FromSeries(series, r.Season ?? 1),
                Season season when season.Series is { } series => FromSeries(series, r.Season ?? season.IndexNumber ?? 1),
                Episode episode when episode.Series is { } series => FromSeries(series, r.Season ?? episode.ParentIndexNumber ?? 1),
                _ => null,
            };
        }
        // The title is trimmed, and a null title becomes empty, which Search then rejects. Season
        // is set only for series, defaulting to 1.
        return new MediaQuery
        {
            Kind = r.Kind ?? MediaKind.Movie, Title = r.Title?.Trim() ?? string.Empty,
            OriginalTitle = Different(r.OriginalTitle, r.Title), Year = r.Year,
            Season = r.Kind == MediaKind.Series ? r.Season ?? 1 : null, TmdbId = r.TmdbId,
        };
    }

    /// <summary>
    /// Carries the series' TMDb provider id, so WithTmdbNamesAsync can enrich the query.
    /// </summary>
    private static MediaQuery FromSeries(Series s, int season) => new()
    {
        Kind = MediaKind.Series, Title = s.Name, OriginalTitle = Different(s.OriginalTitle, s.Name), Year = s.ProductionYear,
        Season = season, TmdbId = s.GetProviderId(MediaBrowser.Model.Entities.MetadataProvider.Tmdb),
    };

    // 为空或和主名相同（忽略大小写和首尾空白）的就不传
    private static string? Different(string? a, string? b)
        => string.IsNullOrWhiteSpace(a) || string.Equals(a.Trim(), b?.Trim(), StringComparison.OrdinalIgnoreCase)
            ? null : a.Trim();

    /// <summary>
    /// 两个路径是否在同一个卷上。第二个路径为空时返回 null。
    /// /Volumes/&lt;名&gt; 下的路径按各自的卷算，其余都算根卷。
    /// </summary>
    private static bool? SameVolume(string a, string? b)
    {
        // A null or empty second path gives null, which Status reports as unknown.
        if (string.IsNullOrEmpty(b))
        {
            return null;
        }
        // For example, /Volumes/Media/dl and /Volumes/Media/Movies share the root /Volumes/Media.
        // /Users/x/dl maps to "/", so it differs from /Volumes/Media.
        return Root(a) == Root(b);

        static string Root(string p)
        {
            // Paths are split on '/' after being made absolute. Only a first segment of Volumes
            // followed by a name counts as a separate volume.
            var parts = Path.GetFullPath(p).Split('/', StringSplitOptions.RemoveEmptyEntries);
            return parts.Length >= 2 && parts[0] == "Volumes" ? "/Volumes/" + parts[1] : "/";
        }
    }
}
