/*
 * Keeps the favorites list in a JsonStore, newest first, keyed by media kind plus TMDb id. Each
 * item carries enough display data to render without another lookup. Add replaces any entry with
 * the same key and stamps AddedAt from the injectable clock. Remove reports whether anything
 * matched, and the store persists each change.
 */
using FireFly.Core.Models;

namespace FireFly.Core.Storage;

/// <summary>
/// 一条收藏。只够列表就地渲染而不去打 TMDb：标题/年份/评分/海报全在里面。
/// </summary>
public sealed class FavoriteItem
{
    public MediaKind Kind { get; set; }
    public string TmdbId { get; set; } = string.Empty;
    public string Title { get; set; } = string.Empty;
    public string? OriginalTitle { get; set; }
    public int? Year { get; set; }
    public string? PosterUrl { get; set; }
    public double? Rating { get; set; }
    public DateTimeOffset AddedAt { get; set; }
}

public sealed class FavoriteList
{
    public List<FavoriteItem> Items { get; set; } = [];
}

/// <summary>
/// 影单。查重按 媒体类型+TmdbId。
/// </summary>
public sealed class Favorites(JsonStore<FavoriteList> store, Func<DateTimeOffset>? now = null)
{
    private readonly JsonStore<FavoriteList> _store = store;
    private readonly Func<DateTimeOffset> _now = now ?? (() => DateTimeOffset.UtcNow);

    /// <summary>最新的在前面</summary>
    public IReadOnlyList<FavoriteItem> List() => _store.Read(l => l.Items.ToList());

    public bool Contains(MediaKind kind, string tmdbId) =>
        _store.Read(l => l.Items.Any(i => Same(i, kind, tmdbId)));

    /// <summary>已有同一条则挪到最前（刷新快照与时间）</summary>
    public void Add(FavoriteItem item)
    {
        // Validation runs before the store is touched, so a rejected item leaves both list and
        // file unchanged.
        if (string.IsNullOrWhiteSpace(item.TmdbId) || string.IsNullOrWhiteSpace(item.Title))
            throw new InvalidOperationException("收藏缺少 TMDb ID 或片名");
        _store.Update(l =>
        {
            // Removing first means re-adding a favorite moves it to the top instead of duplicating
            // it.
            l.Items.RemoveAll(i => Same(i, item.Kind, item.TmdbId));
            // The caller's own object is stamped and stored, not a copy.
            item.AddedAt = _now();
            l.Items.Insert(0, item);
            return 0;
        });
    }

    public bool Remove(MediaKind kind, string tmdbId) =>
        _store.Update(l => l.Items.RemoveAll(i => Same(i, kind, tmdbId)) > 0);

    /// <summary>
    /// The id match is ordinal, so ids differing only in case are different favorites.
    /// </summary>
    private static bool Same(FavoriteItem i, MediaKind kind, string tmdbId) =>
        i.Kind == kind && string.Equals(i.TmdbId, tmdbId, StringComparison.Ordinal);
}
