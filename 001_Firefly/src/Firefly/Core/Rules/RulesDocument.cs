using System.IO;
using System.Text.Json;
using System.Text.Json.Serialization;
using FireFly.Core.Models;

namespace FireFly.Core.Rules;

/// <summary>
/// The client's source-specific knowledge, held as data instead of code: sources, keywords, file
/// extensions, discover options and TMDB hosts.
/// </summary>
public sealed class RulesDocument
{
    /// <summary>The rules format this client understands.</summary>
    public const int SupportedFormat = 1;

    public int Format { get; set; } = SupportedFormat;

    public int Version { get; set; }

    public string? UpdatedAt { get; set; }

    /// <summary>Source names in priority order.</summary>
    public List<string> SourceOrder { get; set; } = new();

    /// <summary>
    /// When any are listed, these replace the keyword items entirely; see
    /// <see cref="EffectiveKeywords"/>.
    /// </summary>
    public List<string> PublisherKeywords { get; set; } = new();

    public List<SourceRule> Sources { get; set; } = new();

    public KeywordsRule Keywords { get; set; } = new();

    public ThunderRule Thunder { get; set; } = new();

    public List<string> VideoExtensions { get; set; } = new();

    public List<string> SubtitleExtensions { get; set; } = new();

    public DiscoverRule Discover { get; set; } = new();

    public TmdbRule Tmdb { get; set; } = new();

    public long MinVideoBytes { get; set; }

    /// <summary>Whether an override was applied to this document; not serialized.</summary>
    [JsonIgnore]
    public bool HasOverride { get; set; }

    /// <summary>Problems noticed while loading; not serialized.</summary>
    [JsonIgnore]
    public List<string> Warnings { get; set; } = new();

    /// <summary>
    /// The list every source's keyword filter actually reads.
    ///
    /// Publisher keywords, when there are any, are used <b>instead</b> of the keyword items, never
    /// merged with them. Otherwise the items are used without the disabled words, with duplicates
    /// collapsed (first wins), sorted by <see cref="KeywordsRule.Order"/>.
    /// </summary>
    public IReadOnlyList<KeywordItem> EffectiveKeywords()
    {
        // Blank publisher words are dropped and the rest are trimmed; these items carry no sources
        // or types, so they apply everywhere.
        if (PublisherKeywords.Count > 0)
            return PublisherKeywords.Where(w => !string.IsNullOrWhiteSpace(w)).Select(w => new KeywordItem { Word = w.Trim() }).ToList();

        // Disabled words match without regard to case, but against the untrimmed word, so a word
        // with stray spaces is not disabled.
        var disabled = new HashSet<string>(Keywords.Disable, StringComparer.OrdinalIgnoreCase);
        return SortByOrder(Keywords.Items
            .Where(k => !string.IsNullOrWhiteSpace(k.Word) && !disabled.Contains(k.Word))
            .GroupBy(k => k.Word.Trim(), StringComparer.OrdinalIgnoreCase)   // first wins
            .Select(g => g.First()), k => k.Word, Keywords.Order);
    }

    /// <summary>
    /// Re-sorts <paramref name="items"/> by <paramref name="order"/>: entries named there come
    /// first, in the given order, and the rest follow in their own order. The sort is stable, so
    /// items with the same rank keep the order they already have.
    /// </summary>
    public static List<T> SortByOrder<T>(IEnumerable<T> items, Func<T, string> key, IReadOnlyList<string> order)
    {
        var rank = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
        // TryAdd keeps the first rank of a word listed twice in the order.
        for (var i = 0; i < order.Count; i++) rank.TryAdd(order[i], i);
        // The original position is the tiebreaker, so unlisted items, all ranked int.MaxValue,
        // keep their input order after the listed ones.
        return items.Select((item, index) => (item, index))
            .OrderBy(x => rank.TryGetValue(key(x.item), out var r) ? r : int.MaxValue)
            .ThenBy(x => x.index)
            .Select(x => x.item)
            .ToList();
    }

    /// <summary>
    /// Matching uses the extension with its dot, so list entries need the dot; a path without an
    /// extension matches only an empty entry.
    /// </summary>
    public bool IsVideo(string path) => VideoExtensions.Contains(Path.GetExtension(path), StringComparer.OrdinalIgnoreCase);

    public bool IsSubtitle(string path) => SubtitleExtensions.Contains(Path.GetExtension(path), StringComparer.OrdinalIgnoreCase);
}

public sealed class SourceRule
{
    public string Name { get; set; } = string.Empty;

    public string Kind { get; set; } = string.Empty;

    public List<string> Types { get; set; } = new();

    public List<string> Endpoints { get; set; } = new();

    /// <summary>Results the source returns per page.</summary>
    public int PageSize { get; set; } = 10;

    /// <summary>
    /// TorznabSource clamps this to at least one page.
    /// </summary>
    public int MaxPages { get; set; } = 1;

    /// <summary>Sent as <c>apikey</c> when set.</summary>
    public string? ApiKey { get; set; }

    /// <summary>Whether the source is searched.</summary>
    public bool Enabled { get; set; } = true;

    public JsonApiRequest Request { get; set; } = new();

    public JsonApiResponse Response { get; set; } = new();
}

/// <summary>How to write a request against a site that exposes a JSON API.</summary>
public sealed class JsonApiRequest
{
    public string KeywordParam { get; set; } = "keyword";

    public string LimitParam { get; set; } = "limit";

    public string OffsetParam { get; set; } = "offset";

    /// <summary>The largest page size to request.</summary>
    public int MaxLimit { get; set; } = 10;
}

public sealed class JsonApiResponse
{
    /// <summary>Where the API keeps its own status, alongside the HTTP code.</summary>
    public string? StatusPath { get; set; }

    /// <summary>The status that means the call worked.</summary>
    public string StatusOk { get; set; } = "200";

    public string? MessagePath { get; set; }

    /// <summary>
    /// Absolute path of items on the root (<c>$…[]</c>). Kept here rather than inside
    /// <see cref="JsonApiFields"/> because it describes the envelope around the items, not any item.
    /// </summary>
    public string ItemsPath { get; set; } = string.Empty;

    /// <summary>
    /// Absolute path to the API's own statement of whether more results exist. When it is absent, a
    /// full page is taken to mean there may be another one.
    /// </summary>
    public string? HasMorePath { get; set; }

    public JsonApiFields Fields { get; set; } = new();
}

/// <summary>Item-relative paths, in which <c>[]</c> marks iteration.</summary>
public sealed class JsonApiFields
{
    public string InfoHash { get; set; } = "hash";

    public string Name { get; set; } = "name";

    /// <summary>The finished magnet, when the item carries one rather than a hash to build it from.</summary>
    public string? Magnet { get; set; }

    public string? Size { get; set; }

    public string? CreatedAt { get; set; }

    /// <summary><c>unix</c> for seconds since the epoch, otherwise a <c>DateTimeOffset</c> format string.</summary>
    public string CreatedAtFormat { get; set; } = "unix";

    public string? Files { get; set; }

    /// <summary>Paths <i>within</i> one entry of <see cref="Files"/>; the base is the entry.</summary>
    public string FilePath { get; set; } = "path";

    public string FileSize { get; set; } = "size";
}

/// <summary>
/// The title vocabulary: every word carries the source(s) and media type(s) its filter applies to.
/// A word without an explicit list means "all of them"; <see cref="KeywordItemConverter"/> reads
/// both the bare-string and the object shape.
/// </summary>
public sealed class KeywordsRule
{
    public List<KeywordItem> Items { get; set; } = new();

    /// <summary>Words to turn off without having to remove them from the items.</summary>
    public List<string> Disable { get; set; } = new();

    /// <summary>Words in priority order; words not listed here keep the order they already had.</summary>
    public List<string> Order { get; set; } = new();
}

/// <summary>
/// One entry of the title vocabulary: a word plus the sources and media types it applies to. Both
/// default to "any", so a word saying nothing constrains nothing.
/// </summary>
[JsonConverter(typeof(KeywordItemConverter))]
public sealed class KeywordItem
{
    public string Word { get; set; } = string.Empty;

    public List<string> Sources { get; set; } = new();

    public List<string> Types { get; set; } = new();

    /// <summary>
    /// A null category matches any types; an empty Sources or Types list matches everything.
    /// </summary>
    public bool AppliesTo(string source, string? category) =>
        (Sources.Count == 0 || Sources.Contains(source, StringComparer.OrdinalIgnoreCase))
        && (category is null || Types.Count == 0 || Types.Contains(category, StringComparer.OrdinalIgnoreCase));
}

/// <summary>
/// Reads both shapes a keyword entry can come in: a bare string and the
/// <c>{word, sources, types}</c> object.
/// </summary>
public sealed class KeywordItemConverter : JsonConverter<KeywordItem>
{
    public override KeywordItem Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
    {
        // The bare-string shape gives a word bound to no sources or types.
        if (reader.TokenType == JsonTokenType.String) return new KeywordItem { Word = reader.GetString() ?? string.Empty };

        // Parsing the whole value advances the reader past the object, as the converter contract
        // requires.
        using var doc = JsonDocument.ParseValue(ref reader);
        var item = new KeywordItem();
        foreach (var property in doc.RootElement.EnumerateObject())
            switch (property.Name.ToLowerInvariant())
            {
                // A non-string word becomes an empty word, which EffectiveKeywords then skips.
                case "word": item.Word = property.Value.ValueKind == JsonValueKind.String ? property.Value.GetString() ?? string.Empty : string.Empty; break;
                case "sources": item.Sources = Strings(property.Value); break;
                case "types": item.Types = Strings(property.Value); break;
            }
        return item;
    }

    public override void Write(Utf8JsonWriter writer, KeywordItem value, JsonSerializerOptions options)
    {
        // Always the object shape, so the sources and types a word is bound to stay attached to it.
        writer.WriteStartObject();
        // Names follow the serializer's naming policy, so what is written reads back through the
        // case-insensitive switch above.
        writer.WriteString(options.PropertyNamingPolicy?.ConvertName(nameof(KeywordItem.Word)) ?? nameof(KeywordItem.Word), value.Word);
        writer.WritePropertyName(options.PropertyNamingPolicy?.ConvertName(nameof(KeywordItem.Sources)) ?? nameof(KeywordItem.Sources));
        JsonSerializer.Serialize(writer, value.Sources, options);
        writer.WritePropertyName(options.PropertyNamingPolicy?.ConvertName(nameof(KeywordItem.Types)) ?? nameof(KeywordItem.Types));
        JsonSerializer.Serialize(writer, value.Types, options);
        writer.WriteEndObject();
    }

    static List<string> Strings(JsonElement e) => e.ValueKind == JsonValueKind.Array
        ? e.EnumerateArray().Where(x => x.ValueKind == JsonValueKind.String).Select(x => x.GetString()!).Where(x => x.Length > 0).ToList()
        : new();
}

/// <summary>
/// TMDB's API hosts and image CDNs, each held as an ordered list of alternatives rather than one
/// value.
/// </summary>
public sealed class TmdbRule
{
    /// <summary>Ordered API bases (<c>https://tmdb.example/3</c>).</summary>
    public List<FilterOption> ApiBases { get; set; } = new();

    /// <summary>Ordered image CDNs.</summary>
    public List<FilterOption> ImageBases { get; set; } = new();
}

/// <summary>File-name suffixes the Thunder downloader uses for unfinished downloads.</summary>
public sealed class ThunderRule
{
    public List<string> TempSuffixes { get; set; } = new();
}

public sealed class DiscoverRule
{
    public List<DiscoverCategory> Categories { get; set; } = new();

    public List<FilterOption> Regions { get; set; } = new();

    public List<FilterOption> Companies { get; set; } = new();

    public List<FilterOption> Networks { get; set; } = new();

    public string CertificationCountry { get; set; } = "US";

    public List<FilterOption> Certifications { get; set; } = new();

    public List<string> WatchRegions { get; set; } = new() { "CN", "US" };
}

/// <summary>
/// One editable discover category: a route segment plus the genre ids to include and exclude.
/// </summary>
public sealed class DiscoverCategory
{
    public string Key { get; set; } = string.Empty;

    public string Label { get; set; } = string.Empty;

    /// <summary><c>movie</c> or <c>tv</c>.</summary>
    public string Segment { get; set; } = "movie";

    public string? WithGenres { get; set; }

    public string? WithoutGenres { get; set; }

    /// <summary>
    /// Any segment other than exactly tv, including TV in another case, maps to a movie.
    /// </summary>
    public MediaKind Kind => Segment == "tv" ? MediaKind.Series : MediaKind.Movie;
}

/// <summary>One selectable option of a filter: the value to send and its label.</summary>
public sealed record FilterOption(string Value, string Label);
