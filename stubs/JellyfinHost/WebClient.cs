// The part of Jellyfin's server API that its web client uses for a plug-in: reading and saving the
// plug-in's configuration (as ApiClient.getPluginConfiguration / updatePluginConfiguration do).
using System.Text.Json;
using FireFly.Jellyfin.Api;

namespace JellyfinHost;

public static class WebClient
{
    private static readonly JsonSerializerOptions Json = new() { PropertyNameCaseInsensitive = true };

    public static void Map(WebApplication app, Plugin plugin)
    {
        app.MapGet("/Plugins/{id:guid}/Configuration", (Guid id) =>
            id == plugin.Id ? Results.Json(plugin.Configuration) : Results.NotFound());
        app.MapPost("/Plugins/{id:guid}/Configuration", async (Guid id, HttpRequest request) =>
        {
            if (id != plugin.Id) return Results.NotFound();
            var config = await JsonSerializer.DeserializeAsync<PluginConfiguration>(request.Body, Json);
            if (config is null) return Results.BadRequest();
            plugin.UpdateConfiguration(config);
            return Results.NoContent();
        });
    }
}
