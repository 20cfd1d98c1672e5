using System.Collections.Generic;

namespace FireFly.Core.Metadata;

/// <summary>
/// One episode, shaped for the show-episodes grid the popup's season
/// view draws.
/// </summary>
/// <param name="Season">The season number TMDB filed this episode under.</param>
/// <param name="Episode">The episode number within that season.</param>
/// <param name="Name">The episode's own title.</param>
/// <param name="AirDate">Air date as TMDB returns it.</param>
/// <param name="IsFinale">Whether the episode is a finale.</param>
/// <param name="Aired">Whether the episode has already aired.</param>
/// <param name="AiredCount">Number of aired episodes carried with this entry.</param>
public sealed record TmdbEpisodeBrief(
    int Season,
    int Episode,
    string Name,
    string AirDate,
    bool IsFinale,
    bool Aired,
    int AiredCount);

/// <summary>
/// Where a title streams/rents/buys in one region.
/// </summary>
/// <param name="Region">Two-letter code, e.g. "US".</param>
/// <param name="Link">TMDB's per-region watch page.</param>
/// <param name="Stream">Subscription/free providers.</param>
/// <param name="Rent">Rent-per-title providers.</param>
/// <param name="Buy">Buy-per-title providers.</param>
public sealed record TmdbWatchProviders(
    string Region,
    string Link,
    IReadOnlyList<TmdbLogo> Stream,
    IReadOnlyList<TmdbLogo> Rent,
    IReadOnlyList<TmdbLogo> Buy);
