using FireFly.Core.Models;
using FireFly.Core.Sources;

namespace FireFly.Jellyfin.Api;

/// <summary>Search request for a library item or TMDB id.</summary>
public sealed record SearchRequest(
    string ItemId,
    string? Title,
    string? OriginalTitle,
    int? Year,
    MediaKind? Kind,
    int? Season,
    string? TmdbId,
    bool Refresh,
    SearchStage? Stage = null,
    string? Category = null);
