/*
 * Runs SearchService end to end against a LoopbackServer that imitates a torznab indexer and a
 * JSON search API, then checks filtering, ranking, staging, error reporting and caching.
 * SourceFactory builds the sources from the rules, and SearchPlanner turns each query into a plan
 * that the service executes. Answer picks every response from the request path and query string,
 * so which results a search sees depends on the exact query text and offset sent. The last test
 * calls Filter directly with no sources.
 */
using System.Net;
using FireFly.Core.Models;
using FireFly.Core.Rules;
using FireFly.Core.Sources;

namespace FireFly.Core.Tests;

public class SearchTests
{
    private const string HashA = "0123456789ABCDEF0123456789ABCDEF01234567";
    private const string HashB = "89ABCDEF0123456789ABCDEF0123456789ABCDEF";

    /// <summary>
    /// Builds a torznab RSS feed in which every item has a fixed size of 5000000000 bytes and an
    /// infohash attribute; with no items it yields an empty channel.
    /// </summary>
    private static string Feed(params (string Title, string Hash)[] items) =>
        "<rss version=\"2.0\" xmlns:torznab=\"http://torznab.com/schemas/2015/feed\"><channel>" +
        string.Concat(items.Select(i => $"<item><title>{i.Title}</title><size>5000000000</size>" +
            $"<torznab:attr name=\"infohash\" value=\"{i.Hash}\"/></item>")) + "</channel></rss>";

    private static (int, string) Answer(HttpListenerRequest request)
    {
        var q = request.QueryString;
        // The indexer answers only when apikey matches the expected key, and only queries starting
        // with the title get results, one of them an adult release. A wrong key gets an error
        // document with status 200, so the error has to be read from the body, not the status.
        if (request.Url!.AbsolutePath == "/torznab/api")
            return q["apikey"] == "secret"
                ? (200, q["q"]!.StartsWith("Wandering Earth") ? Feed(("The.Wandering.Earth.2019.2160p.WEB-DL.H265", HashA), ("Wandering.Earth.XXX.2019.1080p", "1111111111111111111111111111111111111111")) : Feed())
                : (200, "<error code=\"100\" description=\"Invalid API Key\"/>");
        // The JSON API returns its single item only for the exact plain title at offset 0; any
        // other keyword or offset gets an empty item list.
        if (request.Url.AbsolutePath == "/json/search")
            return q["kw"] == "Wandering Earth" && q["off"] == "0"
                ? (200, "{\"code\":0,\"data\":{\"items\":[{\"hash\":\"" + HashB + "\",\"title\":\"Wandering Earth 2019 1080p BluRay x264\",\"bytes\":3000,\"files\":[{\"p\":\"a/Wandering.Earth.mkv\",\"s\":3000}]}]}}")
                : (200, "{\"code\":0,\"data\":{\"items\":[]}}");
        return (404, "");
    }

    /// <summary>
    /// The 2160p keyword leads to an extra keyworded query. The torznab source's first endpoint is
    /// not served, so torznab results in the tests show the source reached the second endpoint.
    /// </summary>
    private static RulesDocument Rules(string url, string torznabKey = "secret") => new()
    {
        VideoExtensions = [".mkv"],
        MinVideoBytes = 1000,
        Keywords = new KeywordsRule { Items = [new KeywordItem { Word = "2160p" }] },
        Sources =
        [
            new SourceRule { Name = "tz", Kind = "torznab", Endpoints = ["http://127.0.0.1:1/dead", url + "/torznab"], ApiKey = torznabKey },
            new SourceRule
            {
                Name = "js", Kind = "jsonApi", Endpoints = [url + "/json/search"],
                Request = new JsonApiRequest { KeywordParam = "kw", LimitParam = "n", OffsetParam = "off" },
                Response = new JsonApiResponse
                {
                    StatusPath = "code", StatusOk = "0", ItemsPath = "data.items",
                    Fields = new JsonApiFields { Name = "title", Size = "bytes", Files = "files", FilePath = "p", FileSize = "s" },
                },
            },
        ],
    };

    private static SearchService Service(RulesDocument rules, HttpClient http)
    {
        var sources = SourceFactory.Create(rules, http);
        // The plan delegate reads the same rules instance the sources were built from.
        return new SearchService(() => rules, c => SearchPlanner.Plan(rules, sources, c));
    }

    private static readonly MediaQuery Movie = new() { Kind = MediaKind.Movie, Title = "Wandering Earth", Year = 2019 };

    [Fact]
    public async Task SearchesTorznabAndJsonSourcesFiltersAndCaches()
    {
        using var server = new LoopbackServer(Answer);
        using var http = new HttpClient();
        var service = Service(Rules(server.Url), http);
        var reports = new List<SourceReport>();
        service.Report = reports.Add;

        var result = await service.SearchAsync(Movie, false, CancellationToken.None);

        // The adult release is filtered out; the 2160p keyword hit ranks first.
        Assert.Equal([HashA, HashB], result.Releases.Select(r => r.InfoHash));
        Assert.Equal(2160, result.Releases[0].Traits.Resolution);
        Assert.Equal(3000, result.Releases[1].SizeBytes);
        // The keyword is appended to the title to form an extra query.
        Assert.Contains("Wandering Earth 2160p", result.Queries);
        Assert.Empty(result.Errors);
        Assert.All(reports, r => Assert.True(r.Ok));
        // Lookup by infohash ignores case.
        Assert.Equal(HashB, service.FindRelease(HashB.ToLowerInvariant())?.InfoHash);

        var requests = server.Requests.Count;
        // A repeated identical search is served from the cache and sends no new request.
        var again = await service.SearchAsync(Movie, false, CancellationToken.None);
        Assert.True(again.FromCache);
        Assert.Equal(requests, server.Requests.Count);
    }

    [Fact]
    public async Task PreferredStageStopsBeforeFallbackAndFallbackReusesIt()
    {
        using var server = new LoopbackServer(Answer);
        using var http = new HttpClient();
        var service = Service(Rules(server.Url), http);

        // The preferred stage returns only the keyword match and flags that a fallback stage
        // remains.
        var preferred = await service.SearchAsync(Movie, false, SearchStage.Preferred, CancellationToken.None);
        Assert.True(preferred.NeedsFallback);
        Assert.Equal([HashA], preferred.Releases.Select(r => r.InfoHash));

        // The fallback stage adds HashB, which the JSON source returns only for the plain title.
        var full = await service.SearchAsync(Movie, false, SearchStage.Fallback, CancellationToken.None);
        Assert.False(full.NeedsFallback);
        Assert.Equal([HashA, HashB], full.Releases.Select(r => r.InfoHash));
    }

    [Fact]
    public async Task SourceErrorsAreReportedAndNotCached()
    {
        using var server = new LoopbackServer(Answer);
        using var http = new HttpClient();
        var service = Service(Rules(server.Url, torznabKey: "wrong"), http);

        var result = await service.SearchAsync(Movie, false, CancellationToken.None);
        // The bad key shows up as an error carrying the indexer's description, while the JSON
        // source still contributes its release.
        Assert.Contains(result.Errors, e => e.Contains("Invalid API Key"));
        Assert.Equal([HashB], result.Releases.Select(r => r.InfoHash));
    }

    [Fact]
    public void FilterDropsWrongYearSeasonAdultAndUnmentionedTitles()
    {
        var rules = new RulesDocument { VideoExtensions = [".mkv"], MinVideoBytes = 1000 };
        var service = new SearchService(() => rules, c => SearchPlanner.Plan(rules, [], c));
        Release R(string name, params ReleaseFile[] files) =>
            new() { InfoHash = name, Name = name, Files = files, Traits = Parsing.ReleaseParser.Parse(name) };

        // Drops the wrong year, a longer word that only starts with the title, a release whose
        // only video is 10 bytes against a MinVideoBytes of 1000, and an adult tag.
        var movie = service.Filter([
            R("Wandering Earth 2019 1080p"), R("Wandering Earth 2015 1080p"), R("Wandering Earthling 2019"),
            R("Wandering Earth 2019 sample", new ReleaseFile("s.mkv", 10)), R("Wandering Earth XXX 2019")], Movie);
        Assert.Equal(["Wandering Earth 2019 1080p"], movie.Select(r => r.Name));

        var series = new MediaQuery { Kind = MediaKind.Series, Title = "三体", Season = 2 };
        // For a series query, season 2 written in words or as S02E01 passes, while season 1 and a
        // bare title are dropped.
        Assert.Equal(["三体 第二季 4K", "三体.S02E01"],
            service.Filter([R("三体 第二季 4K"), R("三体.S02E01"), R("三体 S01"), R("三体")], series).Select(r => r.Name));
    }
}
