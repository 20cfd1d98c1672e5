/*
 * Carries one title's full detail as an immutable positional record: scalar facts, lists of
 * people, videos, logos and seasons, plus a provider set, compared by value rather than by
 * reference.
 */
using System.Collections.Generic;
using FireFly.Core.Models;

namespace FireFly.Core.Metadata;

/// <summary>
/// Nullable numbers mark values that may be absent; CurrentSeason and GenreIds default to null, so
/// callers can leave out the last two arguments.
/// </summary>
public sealed record TmdbDetail(
    string TmdbId,
    MediaKind Kind,
    string Title,
    string OriginalTitle,
    string OriginalLanguage,
    int? Year,
    string ReleaseDate,
    string Overview,
    string Tagline,
    string PosterUrl,
    string BackdropUrl,
    double? Rating,
    int VoteCount,
    int? Runtime,
    string Status,
    IReadOnlyList<string> Genres,
    string Certification,
    int? SeasonCount,
    int? EpisodeCount,
    long? Budget,
    long? Revenue,
    string Homepage,
    IReadOnlyList<string> Countries,
    IReadOnlyList<TmdbPerson> Directors,
    IReadOnlyList<TmdbPerson> Cast,
    IReadOnlyList<TmdbVideo> Videos,
    IReadOnlyList<TmdbLogo> Companies,
    IReadOnlyList<TmdbLogo> Networks,
    TmdbWatchProviders Providers,
    IReadOnlyList<TmdbSeason> Seasons,
    int? CurrentSeason = null,
    IReadOnlyList<int> GenreIds = null);
