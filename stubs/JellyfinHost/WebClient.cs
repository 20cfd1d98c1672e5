// The part of Jellyfin's web client and server API that a plug-in's pages use: the pages it lists in
// GetPages (at /web/configurationpage?name=…, with /web/ listing them as the dashboard and main menu do),
// ApiClient (getUrl, fetch, getPluginConfiguration, updatePluginConfiguration), Dashboard's loading and
// saved notices, the "pageshow" event, and reading and saving the plug-in's configuration.
using System.Text.Json;
using FireFly.Jellyfin.Api;

namespace JellyfinHost;

public static class WebClient
{
    private static readonly JsonSerializerOptions Json = new() { PropertyNameCaseInsensitive = true };

    /// <summary>
    /// Dashboard here only toggles a body class and sets data-saved. Jellyfin's shows a loading
    /// spinner and a saved notice.
    /// </summary>
    private const string Shell = """
        <!doctype html><html><head><meta charset="utf-8"><title>TITLE</title>
        <script>
        window.ApiClient = {
          getUrl: function (path) { return location.origin + '/' + path.replace(/^\//, ''); },
          fetch: function (request) {
            return fetch(request.url, { method: request.type || 'GET', body: request.data,
                headers: request.contentType ? { 'Content-Type': request.contentType } : {} })
              .then(function (r) { if (r.status >= 400) throw r; return request.dataType === 'json' ? r.json() : r; });
          },
          getPluginConfiguration: function (id) { return this.fetch({ url: this.getUrl('Plugins/' + id + '/Configuration'), dataType: 'json' }); },
          updatePluginConfiguration: function (id, config) {
            return this.fetch({ url: this.getUrl('Plugins/' + id + '/Configuration'), type: 'POST', data: JSON.stringify(config), contentType: 'application/json' });
          }
        };
        window.Dashboard = {
          showLoadingMsg: function () { document.body.classList.add('loading'); },
          hideLoadingMsg: function () { document.body.classList.remove('loading'); },
          processPluginConfigurationUpdateResult: function () { document.body.setAttribute('data-saved', 'true'); }
        };
        </script></head><body>
        BODY
        <script>document.querySelectorAll('[data-role=page]').forEach(function (p) { p.dispatchEvent(new Event('pageshow')); });</script>
        </body></html>
        """;

    private static string Page(string title, string body) => Shell.Replace("TITLE", title).Replace("BODY", body);

    public static void Map(WebApplication app, Plugin plugin)
    {
        // Both configuration routes answer any caller without a token, unlike Jellyfin, which
        // serves them only to an authenticated administrator.
        app.MapGet("/Plugins/{id:guid}/Configuration", (Guid id) =>
            id == plugin.Id ? Results.Json(plugin.Configuration, new JsonSerializerOptions()) : Results.NotFound());
        app.MapPost("/Plugins/{id:guid}/Configuration", async (Guid id, HttpRequest request) =>
        {
            if (id != plugin.Id) return Results.NotFound();
            var config = await JsonSerializer.DeserializeAsync<PluginConfiguration>(request.Body, Json);
            if (config is null) return Results.BadRequest();
            plugin.UpdateConfiguration(config);
            return Results.NoContent();
        });
        app.MapGet("/web/", () => Results.Content(Page("Jellyfin", string.Concat(plugin.GetPages().Select(p =>
            $"<p><a href=\"configurationpage?name={p.Name}\">{(p.EnableInMainMenu ? p.DisplayName : p.Name + " (dashboard)")}</a></p>"))), "text/html"));
        app.MapGet("/web/configurationpage", (string name) =>
        {
            var page = plugin.GetPages().FirstOrDefault(p => p.Name == name);
            using var stream = page is null ? null : typeof(Plugin).Assembly.GetManifestResourceStream(page.EmbeddedResourcePath);
            if (stream is null) return Results.NotFound();
            return Results.Content(Page(name, new StreamReader(stream).ReadToEnd()), "text/html; charset=utf-8");
        });
    }
}
