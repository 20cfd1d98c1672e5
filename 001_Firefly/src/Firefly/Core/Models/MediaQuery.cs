/*
 * Describes a media item to be looked up and derives the site category and key used for it.
 * MediaQuery holds the identifying fields. EffectiveCategory falls back from Category to movie or
 * tv by Kind, and TitleKey joins kind, TMDB id or title, year, season and that category into one
 * string. MediaCategories.Of maps TMDB genre ids to one of the five category strings, and IsKnown
 * checks a string against that same list.
 */
namespace FireFly.Core.Models;

/// <summary>
/// 识别指纹——服务端 bot 逻辑的输入。
/// </summary>
/// <remarks>
/// SeasonEpisodes：该季集数。Category：爬虫分类（anime/variety/documentary），
/// 为空时按 Kind 取 movie/tv。
/// </remarks>
public sealed record MediaQuery
{
    public MediaKind Kind { get; init; }
    public string Title { get; init; } = string.Empty;
    public string? OriginalTitle { get; init; }
    /// <summary>爬取到的别名/AKA（主标题或原名之外的简中/繁中片名），用于 CN 本土标题优先匹配。</summary>
    public IReadOnlyList<string> AlternateTitles { get; init; } = Array.Empty<string>();
    /// <summary>
    /// A null Year leaves an empty slot in TitleKey, as in "movie:Foo::movie".
    /// </summary>
    public int? Year { get; init; }
    /// <summary>
    /// A null Season counts as season 1 in TitleKey. For example, series "Foo", year 2020, no
    /// TmdbId and no Category gives "series:Foo:2020:s1:tv".
    /// </summary>
    public int? Season { get; init; }
    public string? TmdbId { get; init; }
    public int? SeasonEpisodes { get; init; }
    public string? Category { get; init; }

    /// <summary>实际用于查询的分类（含默认）：未指定时电影取 movie，其余取 tv。</summary>
    public string EffectiveCategory => Category ?? (Kind == MediaKind.Movie ? MediaCategories.Movie : MediaCategories.Tv);

    /// <summary>条目键——按类型、TMDB ID（无则标题）、年份、季与实际分类区分。</summary>
    public string TitleKey => (Kind == MediaKind.Movie
        ? $"movie:{TmdbId ?? Title}:{Year}"
        : $"series:{TmdbId ?? Title}:{Year}:s{Season ?? 1}") + ":" + EffectiveCategory;
}

/// <summary>
/// TMDB 按 genre 推出的站点分类。动画（16）与纪录片（99）优先，
/// 剧集的真人秀/脱口秀（10764/10767）归为综艺，其余按类型取 movie/tv。
/// </summary>
public static class MediaCategories
{
    public const string Movie = "movie";
    public const string Tv = "tv";
    public const string Anime = "anime";
    public const string Variety = "variety";
    public const string Documentary = "documentary";

    public static readonly IReadOnlyList<string> All =
        [Movie, Tv, Anime, Variety, Documentary];

    /// <summary>genre 表取值——kind 为 TMDB mediaType（movie/tv）。</summary>
    public static string Of(MediaKind kind, IEnumerable<int> genres)
    {
        // Checks run in a fixed order, so [16, 99] yields anime. A series with [10764] yields
        // variety, but a movie with the same list yields movie.
        var set = genres.ToHashSet();
        if (set.Contains(16)) return Anime;
        if (set.Contains(99)) return Documentary;
        // variety/reality 只对剧集生效——电影里 reality 指拍摄风格，会误判。
        if (kind == MediaKind.Series && (set.Contains(10764) || set.Contains(10767))) return Variety;
        return kind == MediaKind.Movie ? Movie : Tv;
    }

    /// <summary>
    /// All.Contains compares ordinally and case-sensitively, so "Movie" is not known, and null
    /// returns false.
    /// </summary>
    public static bool IsKnown(string? category) => category != null && All.Contains(category);
}

/// <summary>种子文件条目（path 相对种子根目录，'/' 分隔）。</summary>
public sealed record ReleaseFile(string Path, long Size);
