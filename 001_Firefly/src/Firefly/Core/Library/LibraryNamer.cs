/*
 * Builds library target paths from a MediaQuery and the source file name, cleaning titles into
 * folder and file names with the year, season and episode in fixed formats.
 */
using System.IO;
using System.Linq;
using FireFly.Core.Models;
using FireFly.Core.Parsing;

namespace FireFly.Core.Library;

/// <summary>
/// 整理命名（默认模板，对标文件整理器）：
///   movies：  Movies/片名 (年份)/片名 (年份).ext
///   series：  Series/剧名 (年份)/Season 01/剧名 S01E01.ext
/// 舍去"极空间自带的官搜"这一步——统一用 TMDB 给的标准名，不再搜官方
/// 命名后再搜媒体信息，两步合一步。
/// </summary>
public static class LibraryNamer
{
    /// <summary>
    /// Adds the reserved characters to the platform's own list, so they are replaced even where the
    /// platform allows them.
    /// </summary>
    private static readonly char[] Invalid = Path.GetInvalidFileNameChars()
        .Concat(new[] { ':', '/', '\\', '?', '*', '"', '<', '>', '|' }).Distinct().ToArray();

    public static string SafeName(string name)
    {
        var cleaned = new string(name.Select(c => Invalid.Contains(c) ? ' ' : c).ToArray());
        // Example: "Alien: Covenant?" becomes "Alien  Covenant ", then "Alien Covenant". Trailing
        // dots go too, and an empty result becomes "Unknown".
        cleaned = string.Join(' ', cleaned.Split(' ', System.StringSplitOptions.RemoveEmptyEntries)).Trim().TrimEnd('.');
        return cleaned.Length == 0 ? "Unknown" : cleaned;
    }

    public static string FolderName(MediaQuery q) =>
        q.Year is { } year ? $"{SafeName(q.Title)} ({year})" : SafeName(q.Title);

    public static string MovieTarget(string root, MediaQuery q, string sourceFile)
    {
        var folder = FolderName(q);
        return Path.Combine(root, folder, folder + Path.GetExtension(sourceFile).ToLowerInvariant());
    }

    public static string EpisodeTarget(string root, MediaQuery q, string sourceFile)
    {
        // Season defaults to 1 and is padded to two digits, e.g. "Season 01".
        var season = q.Season ?? 1;
        var folder = Path.Combine(root, FolderName(q), $"Season {season:00}");
        var episode = ReleaseParser.ParseEpisode(Path.GetFileNameWithoutExtension(sourceFile));
        // Title "Show", season 2, parsed episode 5 and ".MKV" give "Show S02E05.mkv". If no
        // episode is parsed, the original file name is kept.
        var file = episode is { } ep
            ? $"{SafeName(q.Title)} S{season:00}E{ep:00}{Path.GetExtension(sourceFile).ToLowerInvariant()}"
            : Path.GetFileName(sourceFile);
        return Path.Combine(folder, file);
    }
}
