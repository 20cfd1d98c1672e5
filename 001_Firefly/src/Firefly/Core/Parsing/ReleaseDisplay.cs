/*
 * Builds the display name of a release and works out which episodes of a season it covers. The
 * name is assembled from the query and the release traits and can be written into a magnet link's
 * dn parameter. Coverage trusts file names over the release name.
 */
using FireFly.Core.Models;
using FireFly.Core.Rules;

namespace FireFly.Core.Parsing;

/// <summary>一条资源覆盖的集：该季的哪些集，以及是否整季。</summary>
public sealed record ReleaseCoverage(IReadOnlyList<int> Episodes, bool FullSeason);

/// <summary>
/// 资源的显示名（提交给下载器、任务列表里看到的那个名字）与覆盖的集数。
/// </summary>
public static class ReleaseDisplay
{
    /// <summary>片名 (年份) 季号 + 资源的画质特征，例如「流浪地球 (2019) 2160p WEB-DL H.265 HDR」。</summary>
    public static string Name(MediaQuery query, Release release)
    {
        var t = release.Traits;
        var parts = new List<string?>
        {
            query.Year is { } year ? $"{query.Title} ({year})" : query.Title,
            query.Kind == MediaKind.Series ? $"S{query.Season ?? 1:00}" : null,
            t.Resolution > 0 ? $"{t.Resolution}p" : null,
            t.MediaSource, t.Codec, t.Hdr, t.Audio,
        };
        // Null or blank parts drop out; e.g. series title X, Year 2019, Season null, no traits
        // gives "X (2019) S01".
        return string.Join(' ', parts.Where(p => !string.IsNullOrWhiteSpace(p)));
    }

    /// <summary>磁力链接的 dn 换成（或加上）给定的名字。</summary>
    public static string WithDisplayName(string magnet, string name)
    {
        // A link without '?' has no query to edit and is returned unchanged.
        var at = magnet.IndexOf('?');
        if (at < 0) return magnet;
        // Every dn, in any letter case, is removed and one new dn is appended at the end; other
        // parameters keep their order, but empty ones from "&&" are dropped.
        var kept = magnet[(at + 1)..].Split('&', StringSplitOptions.RemoveEmptyEntries)
            .Where(p => !p.StartsWith("dn=", StringComparison.OrdinalIgnoreCase));
        return magnet[..(at + 1)] + string.Join('&', kept.Append("dn=" + Uri.EscapeDataString(name)));
    }

    /// <summary>
    /// 有文件清单时按达到体积下限的视频文件名数集，否则按资源名；
    /// 名字里只有季号没有集号的是整季包。
    /// </summary>
    public static ReleaseCoverage Coverage(Release release, RulesDocument rules, int? seasonEpisodes)
    {
        // Only video files at or above the size floor count, so small extras add no episodes.
        var videos = release.Files.Where(f => rules.IsVideo(f.Path) && f.Size >= rules.MinVideoBytes).ToList();
        List<int> episodes;
        // Episode numbers from file names are deduplicated and sorted, and files without one are
        // ignored. If neither files nor the name give an episode, a name with a season counts as a
        // full pack: episodes 1..seasonEpisodes, or an empty list still flagged full when the
        // count is unknown.
        if (videos.Count > 0)
            episodes = videos.Select(f => ReleaseParser.ParseEpisode(Path.GetFileNameWithoutExtension(f.Path)))
                .OfType<int>().Distinct().Order().ToList();
        else if (ReleaseParser.ParseEpisode(release.Name) is { } episode)
            episodes = [episode];
        else
            return release.Traits.Season is not null
                ? new ReleaseCoverage(seasonEpisodes is > 0 ? Enumerable.Range(1, seasonEpisodes.Value).ToList() : [], true)
                : new ReleaseCoverage([], false);
        // Full only if every episode from 1 to seasonEpisodes is present; e.g. with 10 episodes,
        // files for 1 to 9 give false. An unknown or zero count gives false.
        var full = seasonEpisodes is > 0 && Enumerable.Range(1, seasonEpisodes.Value).All(episodes.Contains);
        return new ReleaseCoverage(episodes, full);
    }
}
