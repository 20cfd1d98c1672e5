// Stand-in pieces of the Jellyfin server: its application paths, its XML serializer, and an
// ILibraryManager that answers only the members the FireFly plug-in calls, over folders on disk.
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using Jellyfin.Data.Enums;
using MediaBrowser.Common.Configuration;
using MediaBrowser.Controller.Entities;
using MediaBrowser.Controller.Entities.Movies;
using MediaBrowser.Controller.Entities.TV;
using MediaBrowser.Controller.Library;
using MediaBrowser.Controller.Persistence;
using MediaBrowser.Model.Entities;
using MediaBrowser.Model.Serialization;

namespace JellyfinHost;

/// <summary>An interface implemented by a handler; members it does not know throw.</summary>
public class Stub<T> : DispatchProxy where T : class
{
    private Func<MethodInfo, object?[], object?> _handler = null!;

    protected override object? Invoke(MethodInfo? method, object?[]? args) => _handler(method!, args ?? []);

    public static T Create(Func<MethodInfo, object?[], object?> handler)
    {
        var proxy = DispatchProxy.Create<T, Stub<T>>();
        ((Stub<T>)(object)proxy)._handler = handler;
        return proxy;
    }
}

public static class Stubs
{
    public static IApplicationPaths ApplicationPaths(string root) => Stub<IApplicationPaths>.Create((m, _) =>
    {
        var dir = m.Name switch
        {
            "get_ProgramDataPath" or "get_DataPath" => root,
            "get_PluginsPath" => Path.Combine(root, "plugins"),
            "get_PluginConfigurationsPath" => Path.Combine(root, "plugins", "configurations"),
            "get_CachePath" => Path.Combine(root, "cache"),
            "get_TempDirectory" => Path.Combine(root, "temp"),
            "get_ConfigurationDirectoryPath" => Path.Combine(root, "config"),
            "get_LogDirectoryPath" => Path.Combine(root, "log"),
            _ => throw new NotSupportedException("The Jellyfin stand-in has no " + m.Name),
        };
        // Each getter creates its folder before returning the path. Any other member of
        // IApplicationPaths throws NotSupportedException, whereas Jellyfin's paths answer every
        // member.
        Directory.CreateDirectory(dir);
        return dir;
    });
}

public sealed class XmlSerializer : IXmlSerializer
{
    public object? DeserializeFromStream(Type type, Stream stream) => new System.Xml.Serialization.XmlSerializer(type).Deserialize(stream);
    public void SerializeToStream(object obj, Stream stream) => new System.Xml.Serialization.XmlSerializer(obj.GetType()).Serialize(stream, obj);
    public void SerializeToFile(object obj, string file)
    {
        Directory.CreateDirectory(Path.GetDirectoryName(file)!);
        using var stream = File.Create(file);
        SerializeToStream(obj, stream);
    }
    public object? DeserializeFromFile(Type type, string file)
    {
        using var stream = File.OpenRead(file);
        return DeserializeFromStream(type, stream);
    }
    public object? DeserializeFromBytes(Type type, byte[] buffer) => DeserializeFromStream(type, new MemoryStream(buffer));
}

/// <summary>
/// Movie and series libraries over folders on disk: each folder below a root is one item, named
/// "Title (Year)" with an optional "[tmdbid-N]"; a series' "Season NN" folders are its seasons.
/// </summary>
public sealed partial class Library
{
    private readonly string? _movies, _series;
    public int Scans { get; private set; }

    public Library(string? movies, string? series)
    {
        _movies = movies is null ? null : Path.GetFullPath(movies);
        _series = series is null ? null : Path.GetFullPath(series);
        foreach (var dir in new[] { _movies, _series }.OfType<string>()) Directory.CreateDirectory(dir);
        Manager = Stub<ILibraryManager>.Create(Handle);
        // Jellyfin's entities reach the library and the item store through these statics (a folder's children).
        BaseItem.LibraryManager = Manager;
        // The item store answers only GetItemList and filters by ParentId alone, ignoring the rest
        // of the query that Jellyfin's repository applies.
        BaseItem.ItemRepository = Stub<IItemRepository>.Create((m, args) => m.Name == "GetItemList"
            ? Items().Where(i => i.ParentId == ((InternalItemsQuery)args[0]!).ParentId).ToList()
            : throw new NotSupportedException("The Jellyfin stand-in item store has no " + m));
    }

    public ILibraryManager Manager { get; }

    /// <summary>
    /// QueueLibraryScan only counts the call and scans nothing, the generic GetItemById throws, and
    /// GetItemList filters by IncludeItemTypes alone. Jellyfin starts a scan and applies the whole
    /// query.
    /// </summary>
    private object? Handle(MethodInfo method, object?[] args) => method.Name switch
    {
        "GetVirtualFolders" => Folders(),
        "QueueLibraryScan" => Scans++,
        "GetItemById" when !method.IsGenericMethod => Items().FirstOrDefault(i => i.Id == (Guid)args[0]!),
        "GetItemList" when args.Length == 1 => Items().Where(i => ((InternalItemsQuery)args[0]!).IncludeItemTypes is not { Length: > 0 } kinds || kinds.Contains(i.GetBaseItemKind())).ToList(),
        _ => throw new NotSupportedException("The Jellyfin stand-in library has no " + method),
    };

    private List<VirtualFolderInfo> Folders() =>
    [
        .. _movies is null ? [] : new[] { new VirtualFolderInfo { Name = "电影", Locations = [_movies], CollectionType = CollectionTypeOptions.movies, ItemId = Id(_movies).ToString("N") } },
        .. _series is null ? [] : new[] { new VirtualFolderInfo { Name = "剧集", Locations = [_series], CollectionType = CollectionTypeOptions.tvshows, ItemId = Id(_series).ToString("N") } },
    ];

    /// <summary>
    /// Items are read from disk again on every call rather than from a database. Series get seasons
    /// but never episodes.
    /// </summary>
    public List<BaseItem> Items()
    {
        var items = new List<BaseItem>();
        foreach (var dir in List(_movies)) items.Add(Describe(new Movie(), dir));
        foreach (var dir in List(_series))
        {
            var show = (Series)Describe(new Series(), dir);
            items.Add(show);
            foreach (var seasonDir in List(dir))
                if (SeasonName().Match(Path.GetFileName(seasonDir)) is { Success: true } m)
                    items.Add(new Season { Id = Id(seasonDir), Name = Path.GetFileName(seasonDir), Path = seasonDir, IndexNumber = int.Parse(m.Groups[1].Value), SeriesId = show.Id, SeriesName = show.Name, ParentId = show.Id });
        }
        return items;
    }

    private static IEnumerable<string> List(string? dir) =>
        dir is not null && Directory.Exists(dir) ? Directory.GetDirectories(dir).Order(StringComparer.Ordinal) : [];

    private static BaseItem Describe(BaseItem item, string dir)
    {
        var m = ItemName().Match(Path.GetFileName(dir));
        item.Id = Id(dir);
        item.Path = dir;
        item.Name = m.Groups["title"].Value.Trim();
        item.ProductionYear = m.Groups["year"].Success ? int.Parse(m.Groups["year"].Value) : null;
        if (m.Groups["tmdb"].Success) item.SetProviderId(MetadataProvider.Tmdb, m.Groups["tmdb"].Value);
        return item;
    }

    private static Guid Id(string path) => new(MD5.HashData(Encoding.UTF8.GetBytes(path)));

    [GeneratedRegex(@"^(?<title>.*?)(?:\s*\((?<year>\d{4})\))?(?:\s*\[tmdbid-(?<tmdb>\d+)\])?$")]
    private static partial Regex ItemName();

    [GeneratedRegex(@"^Season (\d+)$", RegexOptions.IgnoreCase)]
    private static partial Regex SeasonName();
}
