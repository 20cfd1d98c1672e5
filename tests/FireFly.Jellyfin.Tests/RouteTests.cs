/*
 * Drives the plugin's /FireFly HTTP routes end to end through a shared host fixture and reads the
 * JSON replies with System.Text.Json. The xUnit "host" collection hands every test the same
 * fixture and keeps them from running in parallel. State therefore carries between calls:
 * configuration, caches, favorites, tasks and source health. Tests that replace the configuration
 * put back the fixture overlay, pointed at its server's /tmdb address, in a finally block so that
 * later tests still see the same setup.
 */
using System.Net;
using System.Text.Json;
using FireFly.Jellyfin.Api;

namespace FireFly.Jellyfin.Tests;

[Collection("host")]
public sealed class RouteTests(HostFixture host)
{
    /// <summary>
    /// Maps each element of a JSON array to the text of one named property. JsonElement.ToString
    /// gives the raw text for numbers and the value for strings, so ids compare as "1001" in either
    /// form. GetProperty throws if an element lacks the property.
    /// </summary>
    private static string[] Strings(JsonElement array, string name) => array.EnumerateArray().Select(e => e.GetProperty(name).ToString()).ToArray();

    [Fact]
    public async Task PluginStartsWithItsConfigurationAndSavingRebuildsTheRules()
    {
        // The starting status reflects the fixture configuration: TMDB set up, the rules overlay
        // active, two sources and the movie directory.
        var status = await host.Get("/FireFly/status");
        Assert.True(status.GetProperty("tmdbConfigured").GetBoolean());
        Assert.True(status.GetProperty("rulesOverride").GetBoolean());
        Assert.Equal(2, status.GetProperty("sourceCount").GetInt32());
        Assert.Equal(host.Movies, status.GetProperty("movieDir").GetString());
        Assert.Equal(["movies", "tvshows"], Strings(status.GetProperty("libraryLocations"), "service"));
        Assert.Equal("zh-CN", (await host.Get("/FireFly/ui")).GetProperty("tmdbLanguage").GetString());

        // Saving a configuration must rebuild the rules at once; the next status call shows zero
        // sources.
        await host.Configure("{\"sources\": []}");
        try
        {
            status = await host.Get("/FireFly/status");
            Assert.Equal(0, status.GetProperty("sourceCount").GetInt32());
            // Once the overlay is gone, the first listed TMDB base is the public api.tmdb.org
            // address.
            Assert.Equal("https://api.tmdb.org/3", status.GetProperty("tmdbApiBases")[0].GetProperty("value").GetString());
        }
        finally
        {
            // Restoring in finally keeps the shared fixture usable even when an assertion above
            // fails.
            await host.Configure(host.Overlay(host.ServersUrl + "/tmdb"));
        }
    }

    [Fact]
    public async Task DiscoverFiltersPagesAndMarksWhatTheLibraryHolds()
    {
        var filters = await host.Get("/FireFly/discover/filters?category=anime");
        Assert.Equal(["category", "genre", "region", "time", "company", "sort"], Strings(filters.GetProperty("rows"), "key"));
        // rows[1] is the genre row, per the key order asserted above; for the anime category its
        // options must not include the value "16".
        Assert.DoesNotContain("16", Strings(filters.GetProperty("rows")[1].GetProperty("options"), "value"));

        var top = await host.Get("/FireFly/discover?category=movie&sort=top");
        // The expected order under sort=top depends entirely on the fixture's catalogue data.
        Assert.Equal(["沙丘", "流浪地球2", "流浪地球"], Strings(top.GetProperty("items"), "title"));
        var tv = await host.Get("/FireFly/discover?category=tv&region=CN&time=2023");
        // Region CN plus year 2023 narrows the TV list to exactly one show. That show also exists
        // in the fixture library, so it is flagged inLibrary.
        var item = Assert.Single(tv.GetProperty("items").EnumerateArray());
        Assert.Equal("三体", item.GetProperty("title").GetString());
        Assert.True(item.GetProperty("inLibrary").GetBoolean());
    }

    [Fact]
    public async Task TitleSearchDetailAndSeasonLatest()
    {
        // The query is escaped before it goes into the URL; the two ids must come back in this
        // order.
        var found = await host.Get("/FireFly/discover/search?q=" + Uri.EscapeDataString("wandering"));
        Assert.Equal(["1001", "1002"], Strings(found.GetProperty("items"), "tmdbId"));

        var detail = await host.Get("/FireFly/detail/tv/2001");
        Assert.Equal("三体", detail.GetProperty("item").GetProperty("title").GetString());
        Assert.Equal(6, detail.GetProperty("item").GetProperty("episodeCount").GetInt32());
        Assert.True(detail.GetProperty("inLibrary").GetBoolean());
        // The raw client is used here so that the 404 status for an unknown id can be checked
        // directly.
        var missing = await host.Client.GetAsync("/FireFly/detail/movie/999");
        Assert.Equal(HttpStatusCode.NotFound, missing.StatusCode);

        var latest = (await host.Get("/FireFly/detail/tv/2001/season/1")).GetProperty("episode");
        // The latest episode of season 1 is 6 and is flagged as the finale, which matches the
        // episodeCount of 6 above.
        Assert.Equal((6, true), (latest.GetProperty("episode").GetInt32(), latest.GetProperty("isFinale").GetBoolean()));
        Assert.True((await host.Get("/FireFly/selfcheck/tmdb")).GetProperty("apiOk").GetBoolean());
    }

    [Fact]
    public async Task TmdbFailureIsAnswered502()
    {
        // Nothing is expected to listen on port 1 of the loopback address, so every TMDB call
        // fails.
        await host.Configure(host.Overlay("http://127.0.0.1:1"));
        try
        {
            var response = await host.Client.GetAsync("/FireFly/discover?category=movie&sort=votes");
            // A TMDB failure surfaces as 502 Bad Gateway, and the self-check below then reports
            // apiOk false.
            Assert.Equal(HttpStatusCode.BadGateway, response.StatusCode);
            Assert.False((await host.Get("/FireFly/selfcheck/tmdb")).GetProperty("apiOk").GetBoolean());
        }
        finally
        {
            await host.Configure(host.Overlay(host.ServersUrl + "/tmdb"));
        }
    }

    [Fact]
    public async Task ImagesAreProxiedAndTheCacheCanBeCleared()
    {
        // The image route proxies a size segment and a file name, and answers with the PNG type
        // and an immutable cache header.
        var image = await host.Client.GetAsync("/FireFly/image/w342/p1001.png");
        Assert.Equal("image/png", image.Content.Headers.ContentType?.MediaType);
        Assert.Contains("immutable", image.Headers.CacheControl?.ToString());
        // An unsupported size segment such as w1 gives 404.
        Assert.Equal(HttpStatusCode.NotFound, (await host.Client.GetAsync("/FireFly/image/w1/p1001.png")).StatusCode);
        // This is only positive because the request above filled the image cache.
        Assert.True((await host.Get("/FireFly/status")).GetProperty("imageCacheBytes").GetInt64() > 0);

        // DELETE /cache must empty both the image and the metadata cache, and the status below
        // shows both as zero.
        var cleared = await host.Client.DeleteAsync("/FireFly/cache");
        cleared.EnsureSuccessStatusCode();
        var status = await host.Get("/FireFly/status");
        Assert.Equal((0, 0), (status.GetProperty("imageCacheBytes").GetInt64(), status.GetProperty("metadataCacheBytes").GetInt64()));
    }

    [Fact]
    public async Task FavoritesAreAddedListedAndRemoved()
    {
        // The posted title is not kept: the list below shows the catalogue title for id 1003
        // instead of "Dune (old)".
        var (ok, _) = await host.Post("/FireFly/favorites", new { kind = "Movie", tmdbId = "1003", title = "Dune (old)", year = 2021 });
        Assert.Equal(200, ok);
        var list = await host.Get("/FireFly/favorites");
        Assert.Equal("沙丘", list[0].GetProperty("title").GetString());
        Assert.True((await host.Get("/FireFly/detail/movie/1003")).GetProperty("favorite").GetBoolean());
        // An empty tmdbId is rejected with 400.
        Assert.Equal(400, (await host.Post("/FireFly/favorites", new { kind = "Movie", tmdbId = "", title = "x" })).Status);

        (await host.Client.DeleteAsync("/FireFly/favorites/movie/1003")).EnsureSuccessStatusCode();
        // The list must be empty afterwards, which assumes no other test leaves a favorite behind.
        Assert.Equal(0, (await host.Get("/FireFly/favorites")).GetArrayLength());
    }

    [Fact]
    public async Task SeasonsComeFromTheLibraryElseFromTmdb()
    {
        var series = host.Library.Items().Single(i => i.Name == "三体");
        // An itemId reads seasons from the library (here [1]), a tmdbId reads them from TMDB (2002
        // gives [1, 2]), and a request with neither still answers [1].
        Assert.Equal([1], (await host.Get("/FireFly/seasons?itemId=" + series.Id)).GetProperty("seasons").EnumerateArray().Select(s => s.GetInt32()));
        Assert.Equal([1, 2], (await host.Get("/FireFly/seasons?tmdbId=2002")).GetProperty("seasons").EnumerateArray().Select(s => s.GetInt32()));
        Assert.Equal([1], (await host.Get("/FireFly/seasons")).GetProperty("seasons").EnumerateArray().Select(s => s.GetInt32()));
    }

    [Fact]
    public async Task ReleaseSearchIsStagedAndCached()
    {
        // refresh = true forces a new search. The later calls copy this anonymous object with
        // `with` and change only refresh and stage.
        var request = new { itemId = "", title = "三体", kind = "Series", season = 1, tmdbId = "2001", refresh = true, stage = "Preferred" };
        var (_, preferred) = await host.Post("/FireFly/search", request);
        Assert.True(preferred.GetProperty("needsFallback").GetBoolean());
        // seasonEpisodes is 6, the same episode count the TV detail reports for 2001.
        Assert.Equal(6, preferred.GetProperty("query").GetProperty("seasonEpisodes").GetInt32());
        // Takes the first release whose coverage marks a whole-season pack.
        var pack = preferred.GetProperty("releases").EnumerateArray().First(r => r.GetProperty("coverage").GetProperty("fullSeason").GetBoolean());
        Assert.Equal("三体 S01 2160p WEB-DL H.265 AAC", pack.GetProperty("displayName").GetString());

        var (_, full) = await host.Post("/FireFly/search", request with { refresh = false, stage = "Fallback" });
        // After the Fallback stage no further fallback is needed, and the plan counts both
        // configured sources.
        Assert.False(full.GetProperty("needsFallback").GetBoolean());
        Assert.Equal(2, full.GetProperty("plan").GetProperty("sources").GetInt32());
        // A Full stage without refresh is served from the cache that the calls above filled, so
        // this order of calls matters.
        var (_, cached) = await host.Post("/FireFly/search", request with { refresh = false, stage = "Full" });
        Assert.True(cached.GetProperty("fromCache").GetBoolean());
        // A title made only of whitespace is rejected with 400.
        Assert.Equal(400, (await host.Post("/FireFly/search", new { itemId = "", title = " ", refresh = false })).Status);
    }

    [Fact]
    public async Task SubmittedReleaseIsDownloadedByThunderAndArchivedIntoTheLibrary()
    {
        var query = new { kind = "Movie", title = "流浪地球2", year = 2023, tmdbId = "1002" };
        // Projection initializers turn query.title and the others into properties named title,
        // year, kind and tmdbId.
        var (_, found) = await host.Post("/FireFly/search", new { itemId = "", query.title, query.year, query.kind, query.tmdbId, refresh = true });
        var release = found.GetProperty("releases").EnumerateArray().First(r => r.GetProperty("name").GetString()!.Contains("2160p"));
        Assert.Equal(300, release.GetProperty("seeders").GetInt32());

        // The task refers to the release by the id that the search just returned.
        var (status, submitted) = await host.Post("/FireFly/tasks", new { query, releaseId = release.GetProperty("id").GetString() });
        Assert.Equal(200, status);
        var id = submitted.GetProperty("task").GetProperty("id").GetString();
        // An unknown releaseId gives 410 Gone.
        Assert.Equal(410, (await host.Post("/FireFly/tasks", new { query, releaseId = "NOPE" })).Status);

        var task = submitted.GetProperty("task");
        // Polls at most 100 times, 200 ms apart (about 20 seconds), and re-reads the task list
        // each round until the state is Done.
        for (var i = 0; i < 100 && task.GetProperty("state").GetString() != "Done"; i++)
        {
            await Task.Delay(200);
            task = (await host.Get("/FireFly/tasks")).EnumerateArray().First(t => t.GetProperty("id").GetString() == id);
        }
        Assert.Equal("Done", task.GetProperty("state").GetString());
        // The finished file lands in a "title (year)" folder and carries the same name, under the
        // movie directory.
        Assert.True(File.Exists(Path.Combine(host.Movies, "流浪地球2 (2023)", "流浪地球2 (2023).mkv")));
        Assert.True(host.Library.Scans > 0);
        // The first dismiss removes the task; the second finds nothing and gives 404.
        Assert.Equal(200, (int)(await host.Client.PostAsync($"/FireFly/tasks/{id}/dismiss", null)).StatusCode);
        Assert.Equal(404, (int)(await host.Client.PostAsync($"/FireFly/tasks/{id}/dismiss", null)).StatusCode);
    }

    [Fact]
    public async Task RulesEditorShowsLayersAndPreviewMergesTheDraftWithWarnings()
    {
        var editor = await host.Get("/FireFly/rules/editor");
        // The editor shows the layers separately: the lowered layer has no sources and the overlay
        // holds both.
        Assert.Equal(0, editor.GetProperty("lowered").GetProperty("sources").GetArrayLength());
        Assert.Equal(2, editor.GetProperty("overlay").GetProperty("sources").GetArrayLength());
        Assert.Equal("movie", editor.GetProperty("discover")[0].GetProperty("key").GetString());

        // The draft overlay adds a keyword order and one source that carries an apiKey.
        var (_, preview) = await host.Post("/FireFly/rules/preview", new { overlay = "{\"keywords\":{\"order\":[\"中字\"]},\"sources\":[{\"name\":\"k\",\"kind\":\"torznab\",\"endpoints\":[\"http://127.0.0.1:1\"],\"apiKey\":\"secret\"}]}" });
        var effective = JsonDocument.Parse(preview.GetProperty("effective").GetString()!).RootElement;
        // Keys in the effective preview are masked as six asterisks.
        Assert.Equal("******", effective.GetProperty("sources")[0].GetProperty("apiKey").GetString());
        Assert.Equal(3, effective.GetProperty("keywords").GetProperty("items").GetArrayLength());
        // The draft does not set the thunder section, so tempSuffixes must come from another
        // layer, with ".xltd" first.
        Assert.Equal(".xltd", effective.GetProperty("thunder").GetProperty("tempSuffixes")[0].GetString());

        // A JSON array instead of an object yields a warning rather than a failed request.
        var (_, broken) = await host.Post("/FireFly/rules/preview", new { overlay = "[1]" });
        Assert.Contains("覆盖片段不是 JSON 对象", broken.GetProperty("warnings")[0].GetString());

        var (_, skipped) = await host.Post("/FireFly/rules/preview", new { overlay = "{\"sources\":[{\"name\":\"bare\",\"kind\":\"torznab\",\"endpoints\":[]}]}" });
        // A source with an empty endpoints list is skipped, and that is the only warning produced.
        Assert.Equal(["搜索源 bare 缺少地址（endpoints），已跳过"], skipped.GetProperty("warnings").EnumerateArray().Select(w => w.GetString()));
    }

    [Fact]
    public async Task SourceTestRunsASavedOrDraftRuleAndRecordsHealth()
    {
        // Testing a saved source by name returns its hit count and records health, which the
        // editor shows as ok afterwards.
        var (_, saved) = await host.Post("/FireFly/sources/test", new { name = "indexer", keyword = "Dune" });
        Assert.Equal(2, saved.GetProperty("count").GetInt32());
        Assert.True((await host.Get("/FireFly/rules/editor")).GetProperty("health").GetProperty("indexer").GetProperty("ok").GetBoolean());

        // This draft rule has no apiKey, so the indexer's credential error text is passed back in
        // the error field.
        var (_, draft) = await host.Post("/FireFly/sources/test", new { rule = new { name = "draft", kind = "torznab", endpoints = new[] { host.ServersUrl + "/torznab" } } });
        Assert.Contains("Incorrect user credentials", draft.GetProperty("error").GetString());
        var (_, unknown) = await host.Post("/FireFly/sources/test", new { name = "nobody" });
        // An unknown source name is reported in the body's error field.
        Assert.Equal("没有找到这个站点", unknown.GetProperty("error").GetString());
    }

    [Fact]
    public async Task DetectTellsTorznabFromAJsonApiAndBuildsTheRule()
    {
        // The apikey query parameter is moved into the rule's apiKey, and the endpoint keeps only
        // the address without the query.
        var (_, torznab) = await host.Post("/FireFly/sources/detect", new { url = host.ServersUrl + "/torznab?apikey=" + Servers.IndexerKey, sample = "Dune" });
        Assert.Equal(("torznab", 2, true), (torznab.GetProperty("rule").GetProperty("kind").GetString(), torznab.GetProperty("count").GetInt32(), torznab.GetProperty("known").GetBoolean()));
        Assert.Equal((Servers.IndexerKey, host.ServersUrl + "/torznab"), (torznab.GetProperty("rule").GetProperty("apiKey").GetString(), torznab.GetProperty("rule").GetProperty("endpoints")[0].GetString()));

        // For a JSON API, detection infers the keyword parameter, the items path, the status check
        // and the field mapping from a sample response.
        var (_, json) = await host.Post("/FireFly/sources/detect", new { url = host.ServersUrl + "/json/search", sample = "Dune" });
        var response = json.GetProperty("rule").GetProperty("response");
        Assert.Equal(("jsonApi", "keyword", "data.items", "status", "0"), (json.GetProperty("rule").GetProperty("kind").GetString(), json.GetProperty("keywordParam").GetString(),
            response.GetProperty("itemsPath").GetString(), response.GetProperty("statusPath").GetString(), response.GetProperty("statusOk").GetString()));
        Assert.Equal(("hash", "name", "size", "created", "files"), (response.GetProperty("fields").GetProperty("infoHash").GetString(), response.GetProperty("fields").GetProperty("name").GetString(),
            response.GetProperty("fields").GetProperty("size").GetString(), response.GetProperty("fields").GetProperty("createdAt").GetString(), response.GetProperty("fields").GetProperty("files").GetString()));
        Assert.Equal(2, json.GetProperty("count").GetInt32());

        // A URL that answers JSON but is no search source ends with a failed last step.
        var (_, nothing) = await host.Post("/FireFly/sources/detect", new { url = host.ServersUrl + "/tmdb/3/genre/movie/list?api_key=k" });
        Assert.Equal("fail", nothing.GetProperty("steps").EnumerateArray().Last().GetProperty("state").GetString());
    }

    [Fact]
    public async Task ImportFetchesOnlyHttpAddresses()
    {
        var (ok, text) = await host.Post("/FireFly/sources/import", new { url = host.ServersUrl + "/tmdb/3/genre/tv/list?api_key=k" });
        Assert.Equal(200, ok);
        Assert.Contains("真人秀", text.GetProperty("text").GetString());
        // A non-http scheme is refused with 400; an unreachable http address gives 502.
        Assert.Equal(400, (await host.Post("/FireFly/sources/import", new { url = "file:///etc/passwd" })).Status);
        Assert.Equal(502, (await host.Post("/FireFly/sources/import", new { url = "http://127.0.0.1:1/rules.json" })).Status);
    }

    [Fact]
    public async Task KeywordTryCountsQualityReleasesPerKeyword()
    {
        // The overlay is sent in the body, so the keyword trial runs against these rules rather
        // than only the saved ones.
        var overlay = host.Overlay(host.ServersUrl + "/tmdb");
        var (_, tried) = await host.Post("/FireFly/keywords/try", new { title = "流浪地球", category = "movie", overlay });
        // 流浪地球 and 流浪地球2 in 2160p; the cam copy does not count.
        Assert.Equal(2, tried.GetProperty("preferred").GetInt32());
        // The keywords are searched in this order, and each result reports its keyword.
        Assert.Equal(["2160p", "1080p", "中字"], Strings(tried.GetProperty("searchedKeywords"), "keyword"));
        Assert.Equal(2, tried.GetProperty("sourcesConsulted").GetInt32());
        // An empty title is rejected with 400.
        Assert.Equal(400, (await host.Post("/FireFly/keywords/try", new { title = "" })).Status);
    }

    /// <summary>
    /// Each bundled asset is paired with the media type it must be served with.
    /// </summary>
    [Theory]
    [InlineData("firefly.js", "application/javascript"), InlineData("firefly-i18n.js", "application/javascript"), InlineData("firefly-drawer.js", "application/javascript"),
     InlineData("firefly-hot.js", "application/javascript"), InlineData("firefly-detail.js", "application/javascript"), InlineData("firefly.css", "text/css")]
    public async Task WebFilesAreServedWithTheirContentType(string name, string type)
    {
        var response = await host.Client.GetAsync("/FireFly/web/" + name);
        Assert.Equal(type, response.Content.Headers.ContentType?.MediaType);
        // The 100-byte floor catches an asset that was served empty or cut short.
        Assert.True((await response.Content.ReadAsByteArrayAsync()).Length > 100);
    }

    [Fact]
    public async Task UnknownAssetIsNotFoundAndThePagesExist()
    {
        // An encoded parent-directory segment and an unlisted name both give 404.
        Assert.Equal(HttpStatusCode.NotFound, (await host.Client.GetAsync("/FireFly/web/..%2Fsecret.js")).StatusCode);
        Assert.Equal(HttpStatusCode.NotFound, (await host.Client.GetAsync("/FireFly/web/other.js")).StatusCode);
        // Every page the plugin lists must resolve to an embedded resource in its own assembly.
        Assert.All(Plugin.Instance!.GetPages(), p => Assert.NotNull(typeof(Plugin).Assembly.GetManifestResourceStream(p.EmbeddedResourcePath)));
    }
}
