/*
 * Moves finished video files into the movie or series library root given by the host, takes
 * matching subtitle files with them, and separately removes leftover top-level folders in the
 * download directory. Archive names targets through LibraryNamer, avoids existing names with
 * Unique, and asks the host to refresh. CleanupSources only touches directories resolved under the
 * download root. Rules come from a delegate called at each use, so changed rules apply to the next
 * call.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using FireFly.Core.Models;
using FireFly.Core.Rules;

namespace FireFly.Core.Library;

/// <summary>
/// 归档 + 收尾：入库移动、字幕随文件进库、删除下载目录残骸。
///
/// 归档成功才允许删除（这里只做
/// 去"半成品残骸"——明确是下载目录内、已空或只剩噪声文件）。
/// 路径安全：比较前统一 GetFullPath，永远不碰下载目录之外。
/// </summary>
public sealed class Archiver
{
    private readonly IMediaHost _host;
    private readonly Func<RulesDocument> _rules;

    public Archiver(IMediaHost host, Func<RulesDocument> rules)
    {
        _host = host;
        _rules = rules;
    }

    /// <summary>
    /// 归档一个任务：movies 只取体积最大的一个视频（防花絮/样片顶替正片
    /// 的兜底）；series 全收。字幕与同目录视频同名前缀。
    /// </summary>
    public IReadOnlyList<string> Archive(MediaQuery query, IReadOnlyList<string> videoFiles)
    {
        var paths = _host.GetLibraryPaths();
        var root = query.Kind == MediaKind.Movie ? paths.MovieRoot : paths.SeriesRoot;
        // Throws before any file is moved.
        if (string.IsNullOrWhiteSpace(root))
            throw new InvalidOperationException(
                query.Kind == MediaKind.Movie ? "没有配置电影库目录" : "没有配置剧集库目录");

        var rules = _rules();
        var movedTargets = new List<string>();
        // For movies, e.g. a 4 GB main file and a 300 MB sample, only the 4 GB file moves and the
        // rest stay put. Empty input moves nothing but still requests a refresh.
        var toMove = query.Kind == MediaKind.Movie
            ? videoFiles.OrderByDescending(f => new FileInfo(f).Length).Take(1).ToList()
            : videoFiles.ToList();

        foreach (var video in toMove)
        {
            var target = query.Kind == MediaKind.Movie
                ? LibraryNamer.MovieTarget(root, query, video)
                : LibraryNamer.EpisodeTarget(root, query, video);
            // The name is made unique before the move, because File.Move throws on an existing
            // target. A failure mid-loop leaves earlier moves done and skips the refresh.
            target = Unique(target);
            Directory.CreateDirectory(Path.GetDirectoryName(target)!);
            File.Move(video, target);
            movedTargets.Add(target);

            foreach (var subtitle in SidecarSubtitles(video, rules))
            {
                var suffix = SubtitleSuffix(video, subtitle);
                // Example: target ".../Film (2020)/Film (2020).mkv" with video stem
                // "Film.2020.1080p" and subtitle "Film.2020.1080p.zh.srt" gives suffix ".zh.srt"
                // and "Film (2020).zh.srt".
                var subTarget = Unique(Path.ChangeExtension(target, null) + suffix);
                File.Move(subtitle, subTarget);
                movedTargets.Add(subTarget);
            }
        }
        _host.RequestRefresh();
        return movedTargets;
    }

    /// <summary>
    /// 删除归档视频在下载目录里留下的顶层残骸目录：目录下已没有
    /// 达到体积下限的视频（只剩样片、种子、图片等噪声）才删，
    /// 仍有实质视频 → 保留，由用户决定。
    /// 路径安全：目标必须是 downloadRoot 的真子目录，符号链接不碰。
    /// </summary>
    public IReadOnlyList<string> CleanupSources(IReadOnlyList<string> videoFiles, string downloadRoot)
    {
        if (string.IsNullOrWhiteSpace(downloadRoot))
            return Array.Empty<string>();
        var baseFull = Path.GetFullPath(downloadRoot);
        // Separators are trimmed for GetRelativePath. A root of "/" trims to empty, so the full
        // path is restored.
        var baseTrim = baseFull.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
        if (baseTrim.Length == 0) baseTrim = baseFull;

        var rules = _rules();
        // 只看归档视频各自所在的顶层目录；文件就在根目录时不删根本身
        var candidates = videoFiles
            .Select(file => TopLevelDirectory(baseTrim, file))
            .Where(dir => dir != null)
            .Distinct(StringComparer.Ordinal)
            .ToList();

        var removed = new List<string>();
        foreach (var dir in candidates)
        {
            // Distinct candidates, so each directory is checked once. Directories already gone are
            // skipped.
            if (dir == null || !Directory.Exists(dir)) continue;
            var info = new DirectoryInfo(dir);
            // A non-null LinkTarget marks a link, which is never followed or deleted.
            if (info.LinkTarget != null) continue;

            // Any video at or above MinVideoBytes anywhere below the directory keeps the whole
            // directory.
            var hasVideo = Directory.EnumerateFiles(dir, "*", SearchOption.AllDirectories)
                .Any(file => rules.IsVideo(file) && new FileInfo(file).Length >= rules.MinVideoBytes);
            if (hasVideo) continue;

            Directory.Delete(dir, recursive: true);
            removed.Add(dir);
        }
        return removed;
    }

    /// <summary>与归档视频关联的字幕：同目录、同主干名前缀的字幕文件。</summary>
    internal static IEnumerable<string> SidecarSubtitles(string video, RulesDocument rules)
    {
        // Searches only the video's own directory, not subfolders. ToList fixes the set before any
        // file is moved.
        var dir = Path.GetDirectoryName(video);
        if (dir == null || !Directory.Exists(dir)) return Array.Empty<string>();
        var stem = Path.GetFileNameWithoutExtension(video);
        return Directory.EnumerateFiles(dir)
            .Where(f => rules.IsSubtitle(f)
                && Path.GetFileName(f).StartsWith(stem, StringComparison.OrdinalIgnoreCase))
            .ToList();
    }

    /// <summary>字幕 = 视频目标主干 + 字幕文件名里主干之后的部分（如 ".zh.srt"）。</summary>
    internal static string SubtitleSuffix(string video, string subtitle)
    {
        var videoStem = Path.GetFileNameWithoutExtension(video);
        var subName = Path.GetFileName(subtitle);
        // Slices by the stem's length, so it depends on the subtitle name starting with the stem,
        // as SidecarSubtitles checks case-insensitively.
        return subName[videoStem.Length..];
    }

    private static string? TopLevelDirectory(string root, string file)
    {
        // Example: root /dl and file /dl/Film/a.mkv give "Film/a.mkv", so the result is /dl/Film.
        // A file outside the root yields ".." and returns null.
        var rel = Path.GetRelativePath(root, Path.GetFullPath(file));
        if (rel == ".." || rel.StartsWith(".." + Path.DirectorySeparatorChar, StringComparison.Ordinal))
            return null;
        var first = rel.Split(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)[0];
        return string.IsNullOrEmpty(first) || rel.Length == first.Length
            ? null            // 文件就在 downloadRoot 根：不删根本身
            : Path.Combine(root, first);
    }

    private static string Unique(string path)
    {
        // If "Film (2020).mkv" exists, this tries "Film (2020) - 2.mkv", then " - 3", and so on
        // until a free name. Only files are checked.
        if (!File.Exists(path)) return path;
        var dir = Path.GetDirectoryName(path)!;
        var stem = Path.GetFileNameWithoutExtension(path);
        var ext = Path.GetExtension(path);
        for (var i = 2; ; i++)
        {
            var candidate = Path.Combine(dir, $"{stem} - {i}{ext}");
            if (!File.Exists(candidate)) return candidate;
        }
    }
}
