
namespace FireFly.Core.Metadata;

/// <summary>Original title, alternate titles (for matching), and TV season-episode counts.</summary>
public sealed record TmdbNames(
    string OriginalTitle,
    IReadOnlyList<string> AlternateTitles,
    IReadOnlyDictionary<int, int>? SeasonEpisodes = null)
{
    /// <summary>Genre IDs (e.g., 18=Drama, 16=Animation).</summary>
    public IReadOnlyList<int> Genres { get; init; } = [];
}

/// <summary>One page of TMDB search results with paging info.</summary>
public sealed record TmdbPageResult(
    int Page,
    int TotalPages,
    int TotalResults,
    IReadOnlyList<TmdbItem> Items);

/// <summary>One cast member or crew member.</summary>
public sealed record TmdbPerson(string Name, string Role, string? ProfileUrl, int? Episodes = null);

/// <summary>A production company logo.</summary>
public sealed record TmdbLogo(string Name, string LogoUrl);

/// <summary>A video (trailer, teaser, clip, etc.) from TMDB.</summary>
public sealed record TmdbVideo(string Key, string Name, string Type, string Language);

/// <summary>One season row from TMDB.</summary>
public sealed record TmdbSeason(
    int Number,
    string Name,
    int EpisodeCount,
    int? Year,
    string? PosterUrl,
    string? AirDate = null,
    string? Overview = null,
    double? Rating = null);
