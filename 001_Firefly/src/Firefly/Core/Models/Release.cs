/*
 * Immutable records describing a release and its traits, set through init-only properties;
 * non-nullable strings and the file list default to empty values, not null.
 */
using System;
using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace FireFly.Core.Models;

public sealed record Release
{
    public string InfoHash { get; init; } = string.Empty;
    public string Name { get; init; } = string.Empty;
    public string Magnet { get; init; } = string.Empty;
    public long SizeBytes { get; init; }
    /// <summary>
    /// Defaults to an empty array, so callers can enumerate Files without a null check.
    /// </summary>
    public IReadOnlyList<ReleaseFile> Files { get; init; } = Array.Empty<ReleaseFile>();
    public DateTimeOffset? CreatedAt { get; init; }
    public string Source { get; init; } = string.Empty;
    /// <summary>
    /// Defaults to a new traits record with nothing set, so Traits is not null by default.
    /// </summary>
    public ReleaseTraits Traits { get; init; } = new();
    public string? DisplayName { get; init; }
    /// <summary>Seeders the indexer reported, when it reports them.</summary>
    public int? Seeders { get; init; }

    /// <summary>Internal ranking metadata; never serialized.</summary>
    [JsonIgnore]
    public int? KeywordRank { get; init; }
}

public sealed record ReleaseTraits
{
    /// <summary>
    /// A plain int, so a release with no resolution set reads as zero.
    /// </summary>
    public int Resolution { get; init; }
    public string? Codec { get; init; }
    public string? Hdr { get; init; }
    public string? MediaSource { get; init; }
    public string? Audio { get; init; }
    public string? Subtitles { get; init; }
    public int? Year { get; init; }
    public int? Season { get; init; }
    public string? Publisher { get; init; }
    public bool ForeignOnly { get; init; }
}
