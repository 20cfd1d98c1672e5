/*
 * Adapts Jellyfin's library manager to IMediaHost. It flattens virtual folders into one row per
 * path, picks the first movies path and the first tvshows path as targets, queues scans, and
 * checks whether a title is already in the library.
 */
using FireFly.Core.Library;
using FireFly.Core.Models;
using Jellyfin.Data.Enums;
using MediaBrowser.Controller.Entities;
using MediaBrowser.Controller.Library;
using MediaBrowser.Model.Entities;

namespace FireFly.Jellyfin.Api;

/// <summary>媒体库的一个目录：路径、所属库的 ID 与库的类型。</summary>
public sealed record LibraryLocation(string Location, string LibraryId, string Service);

/// <summary>媒体服务器入口在 Jellyfin 上的实现：电影库与剧集库的目录、扫库、按 TMDb ID 或片名年份查条目。</summary>
public sealed class JellyfinMediaHost(ILibraryManager library) : IMediaHost
{
    public LibraryPaths GetLibraryPaths()
    {
        var locations = AllLocations();
        // With no location of a type, that path is an empty string.
        return new LibraryPaths(
            locations.FirstOrDefault(l => l.Service == nameof(CollectionTypeOptions.movies))?.Location ?? string.Empty,
            locations.FirstOrDefault(l => l.Service == nameof(CollectionTypeOptions.tvshows))?.Location ?? string.Empty);
    }

    /// <summary>
    /// A folder with several paths yields one row per path, all sharing one library id; a folder
    /// without a collection type is labelled "mixed".
    /// </summary>
    public IReadOnlyList<LibraryLocation> AllLocations() => library.GetVirtualFolders()
        .SelectMany(f => f.Locations.Select(l => new LibraryLocation(l, f.ItemId, f.CollectionType?.ToString() ?? "mixed")))
        .ToList();

    public void RequestRefresh() => library.QueueLibraryScan();

    public bool Contains(MediaQuery query)
    {
        // Loads every movie, or every series, in the library on each call.
        var items = library.GetItemList(new InternalItemsQuery
        {
            IncludeItemTypes = [query.Kind == MediaKind.Movie ? BaseItemKind.Movie : BaseItemKind.Series],
            Recursive = true,
        });
        // A TMDB id match is checked first. Otherwise the name is compared case-insensitively, and
        // the year only when the query has one, so a query without a year matches any production
        // year.
        if (!string.IsNullOrEmpty(query.TmdbId) && items.Any(i => i.GetProviderId(MetadataProvider.Tmdb) == query.TmdbId))
            return true;
        return items.Any(i => string.Equals(i.Name, query.Title, StringComparison.OrdinalIgnoreCase)
                              && (query.Year is null || i.ProductionYear == query.Year));
    }
}
