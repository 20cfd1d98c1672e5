/*
 * Hands magnet links to the macOS Thunder client and works out progress by scanning its download
 * directory. SubmitAsync checks the link, creates the directory, writes that directory into
 * Thunder's preferences with `defaults write`, and then runs `open` on the magnet. The preference
 * write and the open step can be replaced through the constructor. Probe lists files touched since
 * shortly before submission. If the release lists qualifying video files it matches them by file
 * name; otherwise it matches files whose path contains the release name.
 */
using System.Diagnostics;
using System.Text.Json;
using FireFly.Core.Models;
using FireFly.Core.Rules;

namespace FireFly.Core.Downloads;

/// <summary>Mac 版迅雷下载器。磁力通过系统协议（open）交给迅雷，
/// 保存位置事先写入其偏好设置，再通过监视该下载目录判断进度。</summary>
public sealed class MacThunderDownloader : IDownloader
{
    private const string ThunderPreferenceDomain = "com.xunlei.Thunder";
    private readonly Func<string> _downloadDir;
    private readonly Func<RulesDocument> _rules;
    /// <summary>
    /// When no delegate is passed, the constructor falls back to running the system `open` and
    /// `defaults` commands. This lets the process-launching steps be replaced without changing the
    /// submit logic.
    /// </summary>
    private readonly Func<string, CancellationToken, Task<int>> _open;
    private readonly Func<string, CancellationToken, Task> _setSavePath;

    public MacThunderDownloader(
        Func<string> downloadDir,
        Func<RulesDocument> rules,
        Func<string, CancellationToken, Task<int>>? open = null,
        Func<string, CancellationToken, Task>? setSavePath = null)
    {
        _downloadDir = downloadDir;
        _rules = rules;
        _open = open ?? OpenWithSystemAsync;
        _setSavePath = setSavePath ?? SetThunderSavePathAsync;
    }

    public string Name => "迅雷（macOS）";
    public string DownloadDir => _downloadDir();

    public async Task SubmitAsync(Release release, CancellationToken ct)
    {
        if (!release.Magnet.StartsWith("magnet:", StringComparison.OrdinalIgnoreCase))
            throw new InvalidOperationException("不是磁力链接");
        var dir = PrepareDownloadDirectory(_downloadDir());
        // The save path is written before the magnet is opened, so the new download uses it.
        await _setSavePath(dir, ct).ConfigureAwait(false);
        var code = await _open(release.Magnet, ct).ConfigureAwait(false);
        // Only the exit code of `open` is checked; a zero code does not show that Thunder actually
        // accepted the download.
        if (code != 0)
            throw new InvalidOperationException(
                $"无法把磁力交给迅雷（open 退出码 {code}），请确认已安装迅雷并设为磁力链接的默认打开方式");
    }

    public DownloadProgress Probe(DownloadTask task)
    {
        var dir = _downloadDir();
        if (!Directory.Exists(dir))
            return new DownloadProgress(0, ExpectedTotal(task.Release), false, []);
        var rules = _rules();
        // 文件最近写入或创建时间须晚于任务提交（减 5 分钟时钟余量）：否则目录里残留的同名旧文件，
        // 会被误判为刚下完的新任务
        var since = task.SubmittedAt.AddMinutes(-5);
        var files = SafeEnumerate(dir)
            .Select(p => new FileInfo(p))
            .Where(f => f.LastWriteTimeUtc >= since.UtcDateTime || f.CreationTimeUtc >= since.UtcDateTime)
            .ToList();
        // Only video files of at least MinVideoBytes count, so smaller or non-video files add to
        // neither done nor total.
        var expected = task.Release.Files.Where(f => rules.IsVideo(f.Path) && f.Size >= rules.MinVideoBytes).ToList();
        return expected.Count > 0
            ? ProbeByFileList(expected, files, rules)
            : ProbeByReleaseName(task.Release, files, rules);
    }

    internal static DownloadProgress ProbeByFileList(
        IReadOnlyList<ReleaseFile> expected, IReadOnlyList<FileInfo> files, RulesDocument rules)
    {
        // Names compare case-insensitively. When the same name appears in several subfolders, the
        // most recently written copy is kept.
        var byName = files
            .GroupBy(f => f.Name, StringComparer.OrdinalIgnoreCase)
            .ToDictionary(
                g => g.Key,
                g => g.OrderByDescending(f => f.LastWriteTimeUtc).First(),
                StringComparer.OrdinalIgnoreCase);
        long done = 0, total = expected.Sum(f => f.Size);
        var completed = new List<string>();
        foreach (var file in expected)
        {
            var name = Path.GetFileName(file.Path);
            // The suffixes are tried in TempSuffixes order, and the first name plus suffix found
            // in the directory is taken as the in-progress file.
            var temp = rules.Thunder.TempSuffixes.Select(s => byName.GetValueOrDefault(name + s)).FirstOrDefault(f => f != null);
            // A file is complete only when the real name exists, no temp sibling exists, and its
            // length reaches the expected size. For example, if 1000 bytes are expected and the
            // real file has 1000 bytes, done grows by 1000 and the file completes. If a 400-byte
            // temp file is present instead, done grows by 400 and the file is not complete.
            if (byName.TryGetValue(name, out var real) && temp == null)
            {
                // Math.Min caps each file at its expected size, so an oversized file cannot push
                // done past total.
                done += Math.Min(real.Length, file.Size);
                if (real.Length >= file.Size) completed.Add(real.FullName);
            }
            else if (temp != null || real != null)
                done += Math.Min((temp ?? real)!.Length, file.Size);
        }
        // The result is complete only when every expected file is in the completed list.
        return new DownloadProgress(done, total, completed.Count == expected.Count, completed);
    }

    /// <summary>无种子文件清单时的降级判据：以资源名在下载目录中找文件。</summary>
    internal static DownloadProgress ProbeByReleaseName(
        Release release, IReadOnlyList<FileInfo> files, RulesDocument rules)
    {
        // Each name gets a leading separator so it matches only where a path segment begins. For
        // example, "/Foo" matches ".../Foo/ep1.mkv" and ".../Foo.mkv", but not ".../BarFoo.mkv".
        var names = new[] { release.Name, release.DisplayName }
            .Where(n => !string.IsNullOrWhiteSpace(n))
            .Select(n => Path.DirectorySeparatorChar + n.Trim())
            .ToList();
        var matches = files
            .Where(f => names.Any(n => f.FullName.Contains(n, StringComparison.Ordinal)))
            .ToList();
        var incomplete = matches.Any(f => rules.Thunder.TempSuffixes.Any(s => f.Name.EndsWith(s, StringComparison.OrdinalIgnoreCase)));
        var videos = matches.Where(f => rules.IsVideo(f.Name) && f.Length >= rules.MinVideoBytes).ToList();
        var done = matches.Sum(f => f.Length);
        // Total is raised to at least done, so progress cannot exceed 100% when the found files
        // are bigger than SizeBytes, for instance when SizeBytes is 0.
        var total = Math.Max(release.SizeBytes, done);
        // Completion needs no temp file among the matches, at least one qualifying video, and done
        // reaching SizeBytes. Only the videos are reported as completed files.
        var completed = !incomplete && videos.Count > 0 && done >= release.SizeBytes;
        return new DownloadProgress(done, total, completed, completed ? videos.Select(v => v.FullName).ToList() : []);
    }

    private static long ExpectedTotal(Release r)
        => r.Files.Count > 0 ? r.Files.Sum(f => f.Size) : r.SizeBytes;

    private static IEnumerable<string> SafeEnumerate(string dir)
    {
        try
        {
            // ToList forces the enumeration inside the try, so IO errors raised while walking the
            // tree are caught. Inaccessible entries are skipped, and the walk stops at depth 4.
            return Directory.EnumerateFiles(dir, "*", new EnumerationOptions { RecurseSubdirectories = true, IgnoreInaccessible = true, MaxRecursionDepth = 4 }).ToList();
        }
        catch (IOException)
        {
            return [];
        }
    }

    private static string PrepareDownloadDirectory(string path)
    {
        if (string.IsNullOrWhiteSpace(path))
            throw new InvalidOperationException("未配置迅雷下载目录");
        var resolved = Path.GetFullPath(path);
        try
        {
            Directory.CreateDirectory(resolved);
        }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
        {
            throw new InvalidOperationException("无法创建迅雷下载目录：" + resolved, ex);
        }
        // The result ends in exactly one separator; for example "/a/b" and "/a/b/" both become
        // "/a/b/".
        return resolved.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
    }

    private static async Task SetThunderSavePathAsync(string path, CancellationToken ct)
    {
        // Two preference keys are written in turn, and if either fails an exception is thrown
        // before the magnet is opened.
        await RunDefaultsAsync("specifySavePath", path, ct).ConfigureAwait(false);
        await RunDefaultsAsync("LastSavePath", path, ct).ConfigureAwait(false);
    }

    private static async Task RunDefaultsAsync(string key, string value, CancellationToken ct)
    {
        using var process = Process.Start(new ProcessStartInfo("defaults",
            [
                "write", ThunderPreferenceDomain, key, "-string", value,
            ])
        { UseShellExecute = false, RedirectStandardError = true })
            ?? throw new InvalidOperationException("无法启动 defaults");
        // Stderr is read to the end before waiting, so the child cannot stall on a full pipe.
        var stderr = await process.StandardError.ReadToEndAsync(ct).ConfigureAwait(false);
        await process.WaitForExitAsync(ct).ConfigureAwait(false);
        if (process.ExitCode != 0)
            throw new InvalidOperationException(
                $"无法设置迅雷下载目录（defaults {key} 退出码 {process.ExitCode}）：{stderr.Trim()}");
    }

    private static async Task<int> OpenWithSystemAsync(string url, CancellationToken ct)
    {
        using var process = Process.Start(new ProcessStartInfo("open", [url])
        { UseShellExecute = false, RedirectStandardError = true })
            ?? throw new InvalidOperationException("无法启动 open");
        // The exit code is returned rather than thrown, so SubmitAsync can build a message that
        // explains the failure.
        await process.WaitForExitAsync(ct).ConfigureAwait(false);
        return process.ExitCode;
    }
}
