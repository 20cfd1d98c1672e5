/*
 * Starts two web applications for the plug-in tests: one mapping Servers over the data folder, and
 * the Jellyfin host built with the plug-in over library folders in a temporary root. Environment
 * variables and the download poll interval are set before either application starts. The plug-in
 * is then configured through its HTTP configuration route with a TMDb key, a download folder and a
 * rules overlay pointing at the first application. Tests reach the host through Client and the Get
 * and Post helpers.
 */
using System.Net.Http.Json;
using System.Text.Json;
using System.Text.Json.Nodes;
using FireFly.Jellyfin.Api;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting;

namespace FireFly.Jellyfin.Tests;

/// <summary>
/// The stand-in servers and the Jellyfin host with the plug-in, on 127.0.0.1, configured as a user
/// would: a TMDb key, the stand-in TMDb bases and two sources in the rules overlay, a download folder.
/// </summary>
public sealed class HostFixture : IAsyncLifetime
{
    public string Root { get; } = Directory.CreateTempSubdirectory("firefly-host").FullName;
    public string Movies => Path.Combine(Root, "Movies");
    public string Series => Path.Combine(Root, "Series");
    public string Downloads => Path.Combine(Root, "downloads");
    public string ServersUrl { get; private set; } = "";
    public HttpClient Client { get; private set; } = null!;
    public JellyfinHost.Library Library { get; private set; } = null!;
    private WebApplication _servers = null!, _host = null!;

    public async Task InitializeAsync()
    {
        // Puts the stubs/thunder directory first on PATH so executables there are found first;
        // environment variables are process-wide and stay set for the rest of the test run.
        var thunder = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../../stubs/thunder"));
        Environment.SetEnvironmentVariable("PATH", thunder + Path.PathSeparator + Environment.GetEnvironmentVariable("PATH"));
        Environment.SetEnvironmentVariable("THUNDER_HOME", Path.Combine(Root, "thunder"));
        Environment.SetEnvironmentVariable("THUNDER_STEPS", "1");
        Environment.SetEnvironmentVariable("FIREFLY_RELEASES", Path.Combine(AppContext.BaseDirectory, "data", "releases.tsv"));
        // DownloadService.Interval is static, so this short polling interval holds for every host
        // in the process and lets download progress show up within a test.
        DownloadService.Interval = TimeSpan.FromMilliseconds(200);
        // Creates a season folder in the series library before the host starts.
        Directory.CreateDirectory(Path.Combine(Series, "三体 (2023) [tmdbid-2001]", "Season 01"));

        var servers = WebApplication.CreateBuilder();
        // Port 0 lets the OS choose a port; the address actually bound is read from Urls after
        // StartAsync.
        servers.WebHost.UseUrls("http://127.0.0.1:0");
        _servers = servers.Build();
        Servers.Map(_servers, Path.Combine(AppContext.BaseDirectory, "data"));
        await _servers.StartAsync();
        ServersUrl = _servers.Urls.First();

        var host = WebApplication.CreateBuilder();
        host.WebHost.UseUrls("http://127.0.0.1:0");
        _host = JellyfinHost.Host.Build(host, Path.Combine(Root, "server"), Movies, Series);
        // Library is resolved from the host's service container, so tests work with the same
        // instance the host uses.
        Library = (JellyfinHost.Library)_host.Services.GetService(typeof(JellyfinHost.Library))!;
        await _host.StartAsync();
        Client = new HttpClient { BaseAddress = new Uri(_host.Urls.First()) };
        // Configuration needs the servers' address, so it runs last.
        await Configure(Overlay(ServersUrl + "/tmdb"));
    }

    /// <summary>
    /// SERVERS and KEY are placeholders in the sources JSON, replaced with the servers' address and
    /// the indexer key; tests can call this with another TMDb base to reconfigure.
    /// </summary>
    public string Overlay(string tmdb) => new JsonObject
    {
        ["tmdb"] = new JsonObject { ["apiBases"] = new JsonArray(new JsonObject { ["value"] = tmdb + "/3", ["label"] = "t" }), ["imageBases"] = new JsonArray(new JsonObject { ["value"] = tmdb + "/t/p", ["label"] = "t" }) },
        ["sources"] = JsonNode.Parse("""
            [{"name":"indexer","kind":"torznab","endpoints":["SERVERS/torznab"],"apiKey":"KEY"},
             {"name":"site","kind":"jsonApi","endpoints":["SERVERS/json/search"],
              "response":{"statusPath":"status","statusOk":"0","itemsPath":"data.items","fields":{"size":"size","createdAt":"created","files":"files"}}}]
            """.Replace("SERVERS", ServersUrl).Replace("KEY", Servers.IndexerKey)),
    }.ToJsonString();

    public async Task Configure(string overlay)
    {
        // Posts to the configuration route using the running plug-in's Id, so Plugin.Instance must
        // be non-null here.
        var response = await Client.PostAsJsonAsync($"/Plugins/{Plugin.Instance!.Id}/Configuration",
            new { TmdbApiKey = "key", TmdbLanguage = "zh-CN", DownloadDir = Downloads, ShowTrailers = true, RulesOverlay = overlay });
        response.EnsureSuccessStatusCode();
    }

    public async Task<JsonElement> Get(string path) => await Client.GetFromJsonAsync<JsonElement>(path);

    public async Task<(int Status, JsonElement Body)> Post(string path, object body)
    {
        var response = await Client.PostAsJsonAsync(path, body);
        var text = await response.Content.ReadAsStringAsync();
        // An empty body yields a default JsonElement, whose ValueKind is Undefined, instead of a
        // parse error.
        return ((int)response.StatusCode, text.Length == 0 ? default : JsonDocument.Parse(text).RootElement);
    }

    public async Task DisposeAsync()
    {
        // The host stops before the servers it calls, and then the temporary root is deleted.
        await _host.StopAsync();
        await _servers.StopAsync();
        Directory.Delete(Root, true);
    }
}

/// <summary>
/// Tests placed in the host collection share one HostFixture, initialized once and disposed after
/// the last of them.
/// </summary>
[CollectionDefinition("host")]
public sealed class HostCollection : ICollectionFixture<HostFixture>;
