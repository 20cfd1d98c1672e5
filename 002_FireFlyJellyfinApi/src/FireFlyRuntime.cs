/*
 * Wires the plugin's services around one data folder and rebuilds the rules whenever the
 * configuration changes. The constructor needs Plugin.Instance already set. It creates the HTTP
 * client, caches, TMDB client, search, favorites, task store, downloader, app and watcher, then
 * loads the rules once and subscribes to ConfigurationChanged. Components get lambdas rather than
 * values, so each use reads the current rules and settings and picks up a Reload without being
 * rebuilt.
 */
using System.Collections.Concurrent;
using FireFly.Core;
using FireFly.Core.Downloads;
using FireFly.Core.Library;
using FireFly.Core.Metadata;
using FireFly.Core.Rules;
using FireFly.Core.Sources;
using FireFly.Core.Storage;

namespace FireFly.Jellyfin.Api;

/// <summary>
/// 插件的组装处：配置、规则、TMDb、搜索、收藏、下载与归档都从这里取。
/// 规则随配置保存而重建，搜索源与 TMDb 地址跟着新规则走。
/// </summary>
public sealed class FireFlyRuntime
{
    private readonly JsonStore<TaskList> _tasks;
    private RulesDocument _rules = new();
    private IReadOnlyList<IResourceSource> _sources = [];

    public FireFlyRuntime(IMediaHost host)
    {
        Host = host;
        // Throws if constructed before Jellyfin has created the Plugin, because the data folder
        // comes from it.
        var plugin = Plugin.Instance ?? throw new InvalidOperationException("FireFly 插件尚未加载");
        DataDir = plugin.DataFolderPath;
        Directory.CreateDirectory(DataDir);
        RulesFilePath = Path.Combine(DataDir, "rules.json");
        Http = new HttpClient { Timeout = TimeSpan.FromSeconds(30) };
        // The size argument is 64 MiB here (64L << 20) and 512 MiB for images.
        MetadataCache = new DiskCache(Path.Combine(DataDir, "cache", "metadata"), ".json", 64L << 20);
        ImageCache = new DiskCache(Path.Combine(DataDir, "cache", "images"), ".img", 512L << 20);
        // TMDB uses the first API base and the first image base of the current rules, or null when
        // the rules list none.
        Tmdb = new TmdbClient(Http, () => new TmdbSettings(Config.TmdbApiKey, Config.TmdbLanguage,
            Rules.Tmdb.ApiBases.FirstOrDefault()?.Value, Rules.Tmdb.ImageBases.FirstOrDefault()?.Value), MetadataCache, ImageCache);
        // Planning uses the sources from the latest Reload; each source's report is stored in
        // Health.
        Search = new SearchService(() => Rules, category => SearchPlanner.Plan(Rules, _sources, category)) { Report = RecordHealth };
        Favorites = new Favorites(new JsonStore<FavoriteList>(Path.Combine(DataDir, "favorites.json")));
        _tasks = new JsonStore<TaskList>(Path.Combine(DataDir, "tasks.json"));
        var downloader = new MacThunderDownloader(() => DownloadDir, () => Rules);
        App = new FireFlyApp(_tasks, downloader);
        // App and Watcher share one task store and one downloader instance, so the watcher
        // advances the tasks the app creates.
        Watcher = new DownloadWatcher(_tasks, downloader, new Archiver(host, () => Rules));
        // Must run after Search exists, because Reload clears Search's cache.
        Reload();
        plugin.ConfigurationChanged += (_, _) => Reload();
    }

    /// <summary>
    /// Falls back to default settings when no plugin instance exists, so these reads do not throw.
    /// </summary>
    private static PluginConfiguration Config => Plugin.Instance?.Configuration ?? new PluginConfiguration();

    public IMediaHost Host { get; }
    public string DataDir { get; }
    public string RulesFilePath { get; }
    public HttpClient Http { get; }
    public DiskCache MetadataCache { get; }
    public DiskCache ImageCache { get; }
    public TmdbClient Tmdb { get; }
    public SearchService Search { get; }
    public Favorites Favorites { get; }
    public FireFlyApp App { get; }
    public DownloadWatcher Watcher { get; }

    /// <summary>生效的规则：下层（规则文件或内置规则）叠上配置里的覆盖片段。</summary>
    public RulesDocument Rules => _rules;
    public int SourceCount => _sources.Count;
    /// <summary>
    /// Keyed case-insensitively by source name; a newer report for a source replaces the older one.
    /// </summary>
    public ConcurrentDictionary<string, SourceReport> Health { get; } = new(StringComparer.OrdinalIgnoreCase);
    public string DownloadDir => Config.DownloadDir;
    public string TmdbLanguage => Config.TmdbLanguage;
    public bool ShowTrailers => Config.ShowTrailers;

    public void RecordHealth(SourceReport report) => Health[report.Source] = report;

    /// <summary>下层规则的 JSON：规则文件在且读得出就用它，否则用内置规则。</summary>
    public string LowerRulesJson(out IReadOnlyList<string> problems)
    {
        var list = new List<string>();
        problems = list;
        // A missing rules file adds no warning; only a read IOException is reported.
        if (!File.Exists(RulesFilePath)) return RulesLoader.BuiltIn;
        try { return File.ReadAllText(RulesFilePath); }
        catch (IOException ex)
        {
            list.Add($"规则文件读不出来，已改用内置规则：{ex.Message}");
            return RulesLoader.BuiltIn;
        }
    }

    /// <summary>用给定的覆盖片段（不保存）算出生效规则，给编辑器预览与试抓用。</summary>
    public RulesDocument PreviewRules(string? overlay)
    {
        var rules = RulesLoader.Load(LowerRulesJson(out var problems), overlay);
        // Problems reading the file are listed ahead of the loader's own warnings.
        rules.Warnings.InsertRange(0, problems);
        return rules;
    }

    private void Reload()
    {
        var rules = PreviewRules(Config.RulesOverlay);
        // Sources are built from the new rules before those rules are published. The search cache
        // is then cleared so results from the old rules are not reused.
        _sources = SourceFactory.Create(rules, Http);
        _rules = rules;
        Search.ClearCache();
    }
}
