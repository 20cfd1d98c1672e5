/*
 * Stores byte blobs as files named by the lowercase SHA-256 hex of the key plus the configured
 * extension. Get judges age by write time and touches access time on a hit. Set writes through a
 * temp file and counts successful writes; about every PruneEvery writes it runs Prune, which
 * evicts least-recently-accessed files down to 80% of the budget. The injectable clock stamps both
 * times, so age checks follow it.
 */
using System.Security.Cryptography;
using System.Text;

namespace FireFly.Core.Storage;

/// <summary>
/// 响应缓存：每条记录落成一个文件，键用 SHA-256 折叠成文件名，扩展名由构造时给定。
/// 新鲜度看文件的修改时间，超过期限的记录直接当没有。超过预算时按最近访问时间淘汰，腾到 80%。
/// 异常一律回落到「没有这条」或「别写了」：缓存只是优化，不能影响应用的逻辑。
/// </summary>
public sealed class DiskCache
{
    private readonly string _dir;
    private readonly string _extension;
    private readonly long _maxBytes;
    private readonly Func<DateTimeOffset> _now;
    /// <summary>
    /// Shared across threads through Interlocked and reset to 0 before each prune.
    /// </summary>
    private int _writesSincePrune;

    /// <summary>写这么多次才做一次(全目录扫描的)体积检查</summary>
    public const int PruneEvery = 50;

    public DiskCache(string dir, string extension, long maxBytes,
        Func<DateTimeOffset>? now = null)
    {
        _dir = dir;
        _extension = extension;
        _maxBytes = maxBytes;
        _now = now ?? (() => DateTimeOffset.UtcNow);
        Directory.CreateDirectory(dir);
    }

    /// <summary>没有、过期或读失败时返回 null；命中时顺便刷新访问时间</summary>
    public (byte[] Data, TimeSpan Age)? Get(string key, TimeSpan? maxAge = null)
    {
        var path = PathFor(key);
        try
        {
            var info = new FileInfo(path);
            if (!info.Exists) return null;
            // File times are read as UTC, so age doesn't depend on the local time zone.
            var age = _now() - new DateTimeOffset(info.LastWriteTimeUtc, TimeSpan.Zero);
            if (maxAge is { } m && age > m) return null;
            var data = File.ReadAllBytes(path);
            // Refreshing access time on a hit moves the entry later in Prune's eviction order.
            File.SetLastAccessTimeUtc(path, _now().UtcDateTime);
            return (data, age);
        }
        catch (IOException) { return null; }
        catch (UnauthorizedAccessException) { return null; }
    }

    /// <summary>写到临时文件再换名：读者永远看不见写了一半的内容</summary>
    public void Set(string key, byte[] data)
    {
        var path = PathFor(key);
        // A unique temp name keeps concurrent writers of the same key off each other's partial
        // files; the last Move wins.
        var tmp = path + "." + Guid.NewGuid().ToString("N") + ".tmp";
        try
        {
            File.WriteAllBytes(tmp, data);
            var stamp = _now().UtcDateTime;
            // Stamping with _now rather than the system clock keeps Get's age arithmetic in line
            // with an injected clock.
            File.SetLastWriteTimeUtc(tmp, stamp);
            File.SetLastAccessTimeUtc(tmp, stamp);
            File.Move(tmp, path, overwrite: true);
        }
        catch (IOException) { TryDelete(tmp); return; }
        catch (UnauthorizedAccessException) { TryDelete(tmp); return; }
        // Failed writes return earlier and don't count toward the prune cadence.
        if (Interlocked.Increment(ref _writesSincePrune) >= PruneEvery)
        {
            Interlocked.Exchange(ref _writesSincePrune, 0);
            Prune();
        }
    }

    public long SizeBytes() => Files().Sum(f => f.Length);

    /// <summary>超过预算就按最近访问时间从旧删起，腾到 80%</summary>
    public void Prune()
    {
        var files = Files().ToList();
        var total = files.Sum(f => f.Length);
        if (total <= _maxBytes) return;
        // With a 100 MB budget and 130 MB on disk, files are deleted from the oldest access onward
        // until at most 80 MB remain.
        var target = _maxBytes * 8 / 10;
        foreach (var f in files.OrderBy(f => f.LastAccessTimeUtc))
        {
            if (total <= target) break;
            total -= f.Length;
            TryDelete(f.FullName);
        }
    }

    public void Clear()
    {
        foreach (var f in Files())
            TryDelete(f.FullName);
    }
    private IEnumerable<FileInfo> Files()
    {
        // Only files ending in the configured extension are counted; a missing directory counts as
        // empty.
        try { return new DirectoryInfo(_dir).EnumerateFiles("*" + _extension).ToList(); }
        catch (DirectoryNotFoundException) { return []; }
    }

    private string PathFor(string key) =>
        Path.Combine(_dir, Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(key))).ToLowerInvariant() + _extension);

    private static void TryDelete(string path)
    {
        try { File.Delete(path); }
        catch (IOException) { }
        catch (UnauthorizedAccessException) { }
    }
}
