// Stand-in for the Jellyfin server, which can't be had here. It does Jellyfin's part for the FireFly
// plug-in and no more: application paths under one folder (--root), an XML serializer for the plug-in's
// configuration, a small library over movie and series folders on disk (--movies, --series), the
// plug-in's own Plugin and service registrator, its controllers, and a RequiresElevation policy that
// every caller passes. Bind it to 127.0.0.1 with --urls.
using FireFly.Jellyfin.Api;
using JellyfinHost;

var builder = WebApplication.CreateBuilder(args);
var app = JellyfinHost.Host.Build(builder, builder.Configuration["root"] ?? Path.Combine(Path.GetTempPath(), "firefly-jellyfin"),
    builder.Configuration["movies"], builder.Configuration["series"]);
app.Run();

namespace JellyfinHost
{
    using MediaBrowser.Controller.Library;

    public static class Host
    {
        public static WebApplication Build(WebApplicationBuilder builder, string root, string? movies, string? series)
        {
            var paths = Stubs.ApplicationPaths(Path.GetFullPath(root));
            var plugin = new Plugin(paths, new XmlSerializer());
            var library = new Library(movies, series);
            builder.Services.AddSingleton(plugin);
            builder.Services.AddSingleton(library);
            builder.Services.AddSingleton<ILibraryManager>(library.Manager);
            new PluginServiceRegistrator().RegisterServices(builder.Services, null!);
            builder.Services.AddAuthorization(o => o.AddPolicy("RequiresElevation", p => p.RequireAssertion(_ => true)));
            builder.Services.AddControllers().AddApplicationPart(typeof(Plugin).Assembly);
            var app = builder.Build();
            app.UseAuthorization();
            app.MapControllers();
            WebClient.Map(app, plugin);
            return app;
        }
    }
}
