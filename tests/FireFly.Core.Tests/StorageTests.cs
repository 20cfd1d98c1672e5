/*
 * Exercises the file-backed stores inside a per-test temporary folder. It covers Favorites over a
 * JsonStore reloaded from the same path, JsonStore recovery from a damaged file, and DiskCache
 * expiry, pruning and clearing driven by a settable clock.
 */
using FireFly.Core.Models;
using FireFly.Core.Storage;

namespace FireFly.Core.Tests;

public sealed class StorageTests : IDisposable
{
    private readonly string _dir = Directory.CreateTempSubdirectory("firefly-store").FullName;

    public void Dispose() => Directory.Delete(_dir, true);

    [Fact]
    public void FavoritesAreKeptNewestFirstAcrossReloads()
    {
        var path = Path.Combine(_dir, "favorites.json");
        var favorites = new Favorites(new JsonStore<FavoriteList>(path));
        favorites.Add(new FavoriteItem { Kind = MediaKind.Movie, TmdbId = "1", Title = "A" });
        favorites.Add(new FavoriteItem { Kind = MediaKind.Series, TmdbId = "1", Title = "B" });
        // Same kind and id as the first add, so it replaces A and moves to the front; the series
        // with id 1 stays a separate entry.
        favorites.Add(new FavoriteItem { Kind = MediaKind.Movie, TmdbId = "1", Title = "A2" });
        // This item has no Title, and the add throws.
        Assert.Throws<InvalidOperationException>(() => favorites.Add(new FavoriteItem { Kind = MediaKind.Movie, TmdbId = "2" }));

        var reloaded = new Favorites(new JsonStore<FavoriteList>(path));
        Assert.Equal(["A2", "B"], reloaded.List().Select(f => f.Title));
        // Kinds are saved by name, not by number.
        Assert.Contains("\"Series\"", File.ReadAllText(path));
        Assert.True(reloaded.Remove(MediaKind.Series, "1"));
        Assert.False(reloaded.Contains(MediaKind.Series, "1"));
        Assert.True(reloaded.Contains(MediaKind.Movie, "1"));
    }

    [Fact]
    public void CorruptStoreStartsEmptyAndKeepsACopy()
    {
        var path = Path.Combine(_dir, "tasks.json");
        // Unparseable content makes the store start empty and keep the bad file under a .corrupt
        // suffix.
        File.WriteAllText(path, "{not json");
        Assert.Empty(new JsonStore<TaskList>(path).Read(l => l.Tasks));
        Assert.True(File.Exists(path + ".corrupt"));
    }

    [Fact]
    public void DiskCacheExpiresByAgeAndPrunesLeastRecentlyReadToEightyPercent()
    {
        var now = DateTimeOffset.UtcNow;
        // A 1000-byte limit, with a clock that the loop advances by one minute after each 300-byte
        // write.
        var cache = new DiskCache(Path.Combine(_dir, "cache"), ".bin", 1000, () => now);
        for (var i = 0; i < 5; i++)
        {
            cache.Set("k" + i, new byte[300]);
            now += TimeSpan.FromMinutes(1);
        }
        // k0 is five minutes old, within the ten-minute limit, and reading it makes it the most
        // recently read entry.
        Assert.Equal(300, cache.Get("k0", TimeSpan.FromMinutes(10))!.Value.Data.Length);
        // k1 is four minutes old, past the two-minute limit.
        Assert.Null(cache.Get("k1", TimeSpan.FromMinutes(2)));

        cache.Prune();
        // Pruning goes down to 80% of the limit, 800 bytes, so at most two of the 300-byte entries
        // remain, and the just-read k0 is among them.
        Assert.True(cache.SizeBytes() <= 800);
        Assert.NotNull(cache.Get("k0"));
        Assert.Null(cache.Get("k1"));
        cache.Clear();
        Assert.Equal(0, cache.SizeBytes());
    }
}
