/*
 * Declares the Jellyfin plugin, its stored settings and its service registrations. Jellyfin
 * constructs Plugin, which publishes itself through the static Instance that FireFlyRuntime reads.
 * The registrator adds the media host, the runtime and a background service that drives the
 * download watcher.
 */
using FireFly.Core.Library;
using MediaBrowser.Common.Configuration;
using MediaBrowser.Common.Plugins;
using MediaBrowser.Controller;
using MediaBrowser.Controller.Plugins;
using MediaBrowser.Model.Plugins;
using MediaBrowser.Model.Serialization;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;

namespace FireFly.Jellyfin.Api;

/// <summary>插件入口。Jellyfin 创建它并读入配置；保存配置时运行时随之重建规则。</summary>
public sealed class Plugin : BasePlugin<PluginConfiguration>, IHasWebPages
{
    public Plugin(IApplicationPaths applicationPaths, IXmlSerializer xmlSerializer)
        : base(applicationPaths, xmlSerializer)
    {
        // Instance stays null until Jellyfin constructs the plugin; other classes reach the
        // configuration and data folder through it.
        Instance = this;
    }

    public static Plugin? Instance { get; private set; }

    public override string Name => "FireFly";

    /// <summary>
    /// Jellyfin identifies the plugin by this fixed id, so the value must stay the same.
    /// </summary>
    public override Guid Id => new("5f0c2a6e-3b8d-4a51-9c3e-7d1b2f4e8a90");

    public override string Description => "TMDb 发现、资源搜索、迅雷下载与自动入库";

    /// <summary>
    /// Both pages come from embedded resources; only the second is shown in the main menu.
    /// </summary>
    public IEnumerable<PluginPageInfo> GetPages() =>
    [
        new PluginPageInfo { Name = "FireFlyConfig", EmbeddedResourcePath = "FireFly.Jellyfin.Web.config.html" },
        new PluginPageInfo { Name = "FireFly", EmbeddedResourcePath = "FireFly.Jellyfin.Web.firefly.html", EnableInMainMenu = true, DisplayName = "FireFly" },
    ];
}

/// <summary>插件配置：Jellyfin 以 XML 存在插件配置目录里。</summary>
public sealed class PluginConfiguration : BasePluginConfiguration
{
    public string TmdbApiKey { get; set; } = string.Empty;

    public string TmdbLanguage { get; set; } = "zh-CN";

    /// <summary>迅雷的下载目录；下载器与守护线程都只看这里。</summary>
    public string DownloadDir { get; set; } = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Downloads");

    public bool ShowTrailers { get; set; } = true;

    /// <summary>叠在规则文件（或内置规则）之上的 JSON 片段。</summary>
    public string RulesOverlay { get; set; } = string.Empty;
}

/// <summary>把运行时、媒体库适配和下载守护注册进 Jellyfin 的容器。</summary>
public sealed class PluginServiceRegistrator : IPluginServiceRegistrator
{
    public void RegisterServices(IServiceCollection serviceCollection, IServerApplicationHost applicationHost)
    {
        serviceCollection.AddSingleton<JellyfinMediaHost>();
        // IMediaHost resolves to the same singleton as JellyfinMediaHost, not to a second
        // instance.
        serviceCollection.AddSingleton<IMediaHost>(s => s.GetRequiredService<JellyfinMediaHost>());
        serviceCollection.AddSingleton<FireFlyRuntime>();
        // Resolving the hosted service builds FireFlyRuntime, which in turn needs Plugin.Instance.
        serviceCollection.AddHostedService<DownloadService>();
    }
}

/// <summary>后台守护：每隔一段推一轮 DownloadWatcher（它自己只看进行中的任务），下载期间持有防睡眠断言。</summary>
public sealed class DownloadService(FireFlyRuntime runtime) : BackgroundService
{
    /// <summary>
    /// Static and settable; each loop iteration reads it again.
    /// </summary>
    public static TimeSpan Interval { get; set; } = TimeSpan.FromSeconds(2);

    protected override async Task ExecuteAsync(CancellationToken stoppingToken)
    {
        // The guard is disposed when the loop exits.
        using var guard = new FireFly.Core.Downloads.SleepGuard();
        while (!stoppingToken.IsCancellationRequested)
        {
            // Ticks run one after another on this loop and never overlap; an exception thrown by
            // Tick ends the service.
            runtime.Watcher.Tick();
            guard.Update(runtime.Watcher.HasActiveDownloads);
            // Cancellation during the pause exits quietly instead of throwing.
            try { await Task.Delay(Interval, stoppingToken).ConfigureAwait(false); }
            catch (TaskCanceledException) { return; }
        }
    }
}
