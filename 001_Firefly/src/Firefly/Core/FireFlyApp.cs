using FireFly.Core.Downloads;
using FireFly.Core.Models;
using FireFly.Core.Parsing;
using FireFly.Core.Storage;

namespace FireFly.Core;

/// <summary>
/// 应用逻辑的同步面。UI 与 JSON-RPC 服务都只调它，两边的状态从不分叉。
/// </summary>
public sealed class FireFlyApp(JsonStore<TaskList> tasks, IDownloader downloader)
{
    private readonly JsonStore<TaskList> _tasks = tasks;
    private readonly IDownloader _downloader = downloader;
    private readonly SemaphoreSlim _submitGate = new(1, 1);

    /// <summary>
    /// 把一条资源交给迅雷并登记任务。任务的全部数据在下这一刻就定下来——迅雷的界面
    /// 随时可能被关掉或改名，库里是我们自己的副本。
    /// 同一资源还在下载时不重复派发，直接返回已有任务。
    /// </summary>
    public async Task<DownloadTask> SubmitAsync(MediaQuery query, Release release, CancellationToken ct)
    {
        // One submit at a time, so the duplicate check below and the store both see any
        // task a concurrent submit of the same release has just added.
        await _submitGate.WaitAsync(ct).ConfigureAwait(false);
        try
        {
            // Duplicate check runs before anything is sent, matching on InfoHash case-insensitively;
            // only active tasks count, so a finished release can be submitted again.
            var existing = _tasks.Read(l => l.Tasks.FirstOrDefault(t => t.IsActive &&
                string.Equals(t.Release.InfoHash, release.InfoHash, StringComparison.OrdinalIgnoreCase)));
            if (existing is not null)
                return existing;

            var name = ReleaseDisplay.Name(query, release);
            // The display name is written into both the record and the magnet so the downloader's copy
            // and ours carry the same name.
            release = release with { DisplayName = name, Magnet = ReleaseDisplay.WithDisplayName(release.Magnet, name) };

            // The task is stored only after the downloader accepts it; if this throws, nothing is
            // recorded.
            await _downloader.SubmitAsync(release, ct).ConfigureAwait(false);

            var task = new DownloadTask
            {
                Query = query,
                Release = release,
                BytesTotal = release.Files.Count > 0 ? release.Files.Sum(f => f.Size) : release.SizeBytes,
                Message = "已交给迅雷，等待开始下载"
            };
            // Insert and write happen under the store lock.
            _tasks.Update(l =>
            {
                l.Tasks.Insert(0, task);   // 最新的在前面
                return 0;
            });
            return task;
        }
        finally
        {
            _submitGate.Release();
        }
    }

    /// <summary>整个任务队列，最新的在前面。</summary>
    public IReadOnlyList<DownloadTask> ListTasks() =>
        _tasks.Read(l => l.Tasks.ToList());

    /// <summary>
    /// 从队列里划掉一条。归档中的不允许划：那是在把文件搬进各自的目录，划掉只会让人以为
    /// 取消了，其实整理照样跑。
    /// </summary>
    public bool Dismiss(string id) =>
        _tasks.Update(l => l.Tasks.RemoveAll(t => t.Id == id && t.State != TaskState.Archiving) > 0);
}
