/*
 * Tests TmdbClient against a LoopbackServer that answers TMDb-shaped search and image requests. A
 * _down switch makes every request fail with 503, and a settable clock drives the disk caches.
 * Each Client call builds a new client over the same cache folders, so only what the disk caches
 * hold carries over between calls.
 */
using System.Net;
using FireFly.Core.Metadata;
using FireFly.Core.Models;
using FireFly.Core.Storage;

namespace FireFly.Core.Tests;

public sealed class TmdbTests : IDisposable
{
    private readonly string _dir = Directory.CreateTempSubdirectory("firefly-tmdb").FullName;
    private bool _down;
    private DateTimeOffset _now = DateTimeOffset.UtcNow;

    public void Dispose() => Directory.Delete(_dir, true);

    /// <summary>
    /// Search results echo the query back as the movie title and include a person entry that should
    /// not appear in the client's items.
    /// </summary>
    private (int, string) Answer(HttpListenerRequest request)
    {
        if (_down) return (503, "");
        if (request.Url!.AbsolutePath.StartsWith("/t/p/w342/")) return (200, "PNG");
        if (request.QueryString["api_key"] != "key") return (401, "{}");
        return request.Url.AbsolutePath switch
        {
            "/3/search/multi" => (200, "{\"page\":1,\"total_pages\":1,\"total_results\":6,\"results\":[" +
                "{\"id\":535167,\"media_type\":\"movie\",\"title\":\"" + request.QueryString["query"] + "\",\"release_date\":\"2019-02-05\",\"poster_path\":\"/p.jpg\"}," +
                "{\"id\":1,\"media_type\":\"person\",\"name\":\"Someone\"}," +
                "{\"id\":2,\"media_type\":\"tv\",\"name\":\"Three-Body\",\"first_air_date\":\"2023-01-15\"}]}"),
            _ => (404, "{}"),
        };
    }

    /// <summary>
    /// Metadata and images get separate disk caches of 1 &lt;&lt; 20 bytes, which is 1,048,576, and
    /// both read the test clock.
    /// </summary>
    private TmdbClient Client(string url, HttpClient http) => new(http,
        () => new TmdbSettings("key", "zh-CN", url + "/3/", url + "/t/p"),
        new DiskCache(Path.Combine(_dir, "meta"), ".json", 1 << 20, () => _now),
        new DiskCache(Path.Combine(_dir, "img"), ".img", 1 << 20, () => _now));

    [Fact]
    public async Task SearchesTitlesAndFallsBackToAStaleDiskEntryWhenTmdbFails()
    {
        using var server = new LoopbackServer(Answer);
        using var http = new HttpClient();
        // The padded query is trimmed before use, which is why the later unpadded query finds the
        // same cache entry.
        var result = await Client(server.Url, http).SearchAsync(" Wandering Earth ", 1, CancellationToken.None);

        // Only the movie and tv results remain, mapped to Movie and Series, with years taken from
        // their dates.
        Assert.Equal([("535167", MediaKind.Movie, 2019), ("2", MediaKind.Series, 2023)], result.Items.Select(i => (i.TmdbId, i.Kind, i.Year)));
        Assert.Equal(server.Url + "/t/p/w342/p.jpg", result.Items[0].PosterUrl);
        Assert.Contains("language=zh-CN", server.Requests[0]);

        _down = true;
        // Two hours later, with the server failing, the expired entry is still served, but a query
        // with nothing on disk throws.
        _now += TimeSpan.FromHours(2);
        var stale = await Client(server.Url, http).SearchAsync("Wandering Earth", 1, CancellationToken.None);
        Assert.Equal(2, stale.Items.Count);
        await Assert.ThrowsAsync<HttpRequestException>(() => Client(server.Url, http).SearchAsync("Other", 1, CancellationToken.None));
    }

    [Fact]
    public async Task ImagesAreProxiedCachedAndOnlyWhitelistedNamesAreFetched()
    {
        using var server = new LoopbackServer(Answer);
        using var http = new HttpClient();
        var client = Client(server.Url, http);

        // The first fetch reaches the server; the second, made with the server down, comes from
        // the image cache and reports image/png.
        Assert.Equal("PNG"u8.ToArray(), (await client.GetImageAsync("w342", "poster.png", CancellationToken.None))!.Value.Body);
        _down = true;
        Assert.Equal("image/png", (await client.GetImageAsync("w342", "poster.png", CancellationToken.None))!.Value.ContentType);
        // A name with a parent-directory step and an unlisted size are both refused without a
        // request, leaving one request in total.
        Assert.Null(await client.GetImageAsync("w342", "../secret.png", CancellationToken.None));
        Assert.Null(await client.GetImageAsync("w9999", "poster.png", CancellationToken.None));
        Assert.Single(server.Requests);
    }
}
