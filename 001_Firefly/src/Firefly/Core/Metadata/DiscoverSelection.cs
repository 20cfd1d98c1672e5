/*
 * Optional discover filter values, each null when unset, plus a page number defaulting to 1.
 */
namespace FireFly.Core.Metadata;

public sealed record DiscoverSelection(
    string? Category = null,
    string? Genre = null,
    string? Region = null,
    string? Time = null,
    string? Company = null,
    string? Sort = null,
    string? Rating = null,
    int Page = 1);
