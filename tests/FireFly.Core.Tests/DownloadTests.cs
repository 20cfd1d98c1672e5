/*
 * Drives a download task from submission to library archiving by wiring FireFlyApp, a
 * MacThunderDownloader whose open and save-path callbacks only record, an Archiver over a counting
 * media host, and a DownloadWatcher that reads a settable clock. Each test writes files by hand
 * under the downloads folder and calls Tick so the watcher observes them, which means progress
 * advances only when a test ticks. Tasks live in a JsonStore file inside a per-test temporary
 * root, and Dispose deletes that root.
 */
using FireFly.Core.Downloads;
using FireFly.Core.Library;
using FireFly.Core.Models;
using FireFly.Core.Rules;
using FireFly.Core.Storage;

namespace FireFly.Core.Tests;

public sealed class DownloadTests : IDisposable
{
    /// <summary>
    /// xUnit builds a new instance for each test, so each test gets its own temporary directory and
    /// no test sees another's files.
    /// </summary>
    private readonly string _root = Directory.CreateTempSubdirectory("firefly-dl").FullName;
    /// <summary>
    /// A file counts as video only if it ends in .mkv and has at least 1000 bytes; the .xltd suffix
    /// marks a partial download, and the first test shows such a file counting toward BytesDone.
    /// </summary>
    private readonly RulesDocument _rules = new() { VideoExtensions = [".mkv"], SubtitleExtensions = [".srt"], MinVideoBytes = 1000, Thunder = new ThunderRule { TempSuffixes = [".xltd"] } };
    /// <summary>
    /// A mutable clock handed to the watcher, so a test can move time forward without waiting.
    /// </summary>
    private DateTimeOffset _now = DateTimeOffset.UtcNow;

    public void Dispose() => Directory.Delete(_root, true);

    /// <summary>
    /// Counts refresh requests and reports that nothing is already in the library.
    /// </summary>
    private sealed class Host(LibraryPaths paths) : IMediaHost
    {
        public int Refreshes;
        public LibraryPaths GetLibraryPaths() => paths;
        public void RequestRefresh() => Refreshes++;
        public bool Contains(MediaQuery query) => false;
    }

    /// <summary>
    /// Its two files total 2010 bytes, the BytesTotal the first test expects, and their folder
    /// prefix matches where Write puts files.
    /// </summary>
    private static readonly Release Release = new()
    {
        InfoHash = "0123456789ABCDEF0123456789ABCDEF01234567",
        Name = "Wandering.Earth.2019.2160p",
        Magnet = "magnet:?xt=urn:btih:0123456789ABCDEF0123456789ABCDEF01234567&dn=old",
        Files = [new ReleaseFile("Wandering.Earth.2019.2160p/Wandering.Earth.2019.2160p.mkv", 2000), new ReleaseFile("Wandering.Earth.2019.2160p/Wandering.Earth.2019.2160p.zh.srt", 10)],
    };

    private static readonly MediaQuery Query = new() { Kind = MediaKind.Movie, Title = "Wandering Earth", Year = 2019, TmdbId = "535167" };

    /// <summary>
    /// The open callback records the magnet instead of launching anything and returns 0. The app
    /// and the watcher share one store and one downloader, so the watcher sees the tasks the app
    /// submits.
    /// </summary>
    private (FireFlyApp App, DownloadWatcher Watcher, Host Host, List<string> Opened) Setup(string movieRoot)
    {
        var store = new JsonStore<TaskList>(Path.Combine(_root, "tasks.json"));
        var downloads = Path.Combine(_root, "downloads");
        var opened = new List<string>();
        var downloader = new MacThunderDownloader(() => downloads, () => _rules,
            open: (magnet, _) => { opened.Add(magnet); return Task.FromResult(0); },
            setSavePath: (_, _) => Task.CompletedTask);
        var host = new Host(new LibraryPaths(movieRoot, Path.Combine(_root, "Series")));
        var watcher = new DownloadWatcher(store, downloader, new Archiver(host, () => _rules), now: () => _now);
        return (new FireFlyApp(store, downloader), watcher, host, opened);
    }

    /// <summary>
    /// Writes a zero-filled file of the given size inside the release's folder under downloads,
    /// mirroring the release's relative file paths.
    /// </summary>
    private string Write(string name, int bytes)
    {
        var path = Path.Combine(_root, "downloads", "Wandering.Earth.2019.2160p", name);
        Directory.CreateDirectory(Path.GetDirectoryName(path)!);
        File.WriteAllBytes(path, new byte[bytes]);
        return path;
    }

    [Fact]
    public async Task SubmittedReleaseIsFollowedUntilArchivedIntoTheLibrary()
    {
        var (app, watcher, host, opened) = Setup(Path.Combine(_root, "Movies"));
        var task = await app.SubmitAsync(Query, Release, CancellationToken.None);
        Assert.Equal("Wandering Earth (2019)", task.Release.DisplayName);
        // The magnet's old dn is replaced with the URL-encoded display name: spaces become %20 and
        // the parentheses become %28 and %29.
        Assert.EndsWith("&dn=Wandering%20Earth%20%282019%29", Assert.Single(opened));
        // Submitting the same release again returns the existing task object.
        Assert.Same(task, await app.SubmitAsync(Query, Release, CancellationToken.None));
        Assert.True(watcher.HasActiveDownloads);

        // A 500-byte temp-suffixed file counts as 500 bytes done against the 2010-byte total.
        var partial = Write("Wandering.Earth.2019.2160p.mkv.xltd", 500);
        watcher.Tick();
        Assert.Equal((TaskState.Downloading, 500L, 2010L), app.ListTasks().Select(t => (t.State, t.BytesDone, t.BytesTotal)).Single());

        File.Delete(partial);
        Write("Wandering.Earth.2019.2160p.mkv", 2000);
        Write("Wandering.Earth.2019.2160p.zh.srt", 10);
        // The first tick that sees every file complete still reports Downloading; the archive and
        // the Done state come with the next tick.
        watcher.Tick();
        Assert.Equal(TaskState.Downloading, app.ListTasks()[0].State);
        watcher.Tick();

        var done = app.ListTasks()[0];
        Assert.Equal(TaskState.Done, done.State);
        var movie = Path.Combine(_root, "Movies", "Wandering Earth (2019)", "Wandering Earth (2019).mkv");
        // The movie goes to Title (Year)/Title (Year).mkv, and the subtitle sits beside it with
        // its language tag kept.
        Assert.Equal([movie, Path.ChangeExtension(movie, ".zh.srt")], done.ArchivedPaths);
        Assert.True(File.Exists(movie));
        Assert.False(Directory.Exists(Path.Combine(_root, "downloads", "Wandering.Earth.2019.2160p")));
        Assert.Equal(1, host.Refreshes);
        Assert.False(watcher.HasActiveDownloads);
        Assert.True(app.Dismiss(done.Id));
        Assert.Empty(app.ListTasks());
    }

    [Fact]
    public async Task MissingLibraryFolderFailsTheTaskWithTheReason()
    {
        // An empty movie root means no movie library folder is configured.
        var (app, watcher, _, _) = Setup("");
        await app.SubmitAsync(Query, Release, CancellationToken.None);
        Write("Wandering.Earth.2019.2160p.mkv", 2000);
        watcher.Tick();
        watcher.Tick();

        // Archiving fails, the reason is stored in Message, and the task is no longer active.
        var task = app.ListTasks()[0];
        Assert.Equal(TaskState.Failed, task.State);
        Assert.Contains("没有配置电影库目录", task.Message);
        Assert.False(task.IsActive);
    }

    [Fact]
    public async Task NoBytesStallsTheTaskAndLaterBytesResumeIt()
    {
        var (app, watcher, _, _) = Setup(Path.Combine(_root, "Movies"));
        await app.SubmitAsync(Query, Release, CancellationToken.None);
        // Eleven minutes pass with nothing on disk before the first tick.
        _now += TimeSpan.FromMinutes(11);
        watcher.Tick();
        Assert.Equal(TaskState.Stalled, app.ListTasks()[0].State);

        Write("Wandering.Earth.2019.2160p.mkv.xltd", 100);
        watcher.Tick();
        Assert.Equal(TaskState.Downloading, app.ListTasks()[0].State);
        // Resuming also clears the stall message.
        Assert.Null(app.ListTasks()[0].Message);
    }

    [Fact]
    public void ArchivingTaskCannotBeDismissed()
    {
        var store = new JsonStore<TaskList>(Path.Combine(_root, "tasks.json"));
        // Tasks are seeded directly into the store, bypassing submission, so each one starts in
        // the state under test.
        store.Update(l => { l.Tasks.Add(new DownloadTask { Id = "a", State = TaskState.Archiving }); l.Tasks.Add(new DownloadTask { Id = "b", State = TaskState.Failed }); return 0; });
        var app = new FireFlyApp(store, new MacThunderDownloader(() => _root, () => _rules));
        // A task in Archiving refuses dismissal, while a Failed task is removed.
        Assert.False(app.Dismiss("a"));
        Assert.True(app.Dismiss("b"));
        Assert.Equal(["a"], app.ListTasks().Select(t => t.Id));
    }
}
