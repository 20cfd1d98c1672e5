/*
 * Immutable record for one TMDB title; every field after Title may be null, and genre ids default
 * to null.
 */
using FireFly.Core.Models;

namespace FireFly.Core.Metadata;

public sealed record TmdbItem(
    string TmdbId,
    MediaKind Kind,
    string Title,
    string? OriginalTitle,
    int? Year,
    string? Overview,
    string? PosterUrl,
    double? Rating,
    int? SeasonCount,
    IReadOnlyList<int>? GenreIds = null);
