/*
 * Polls active download tasks, asks the downloader how far each has got, and writes speed,
 * progress, state and user-facing messages back into the shared task store. Tick snapshots task
 * ids, then Step handles each one: it probes, applies one Save that changes the task inside the
 * store update, and calls Archive with the probe's completed files only if that change moved the
 * task to Archiving. Save skips tasks deleted in the meantime and stamps UpdatedAt on each write.
 */
using System;
using System.Linq;
using FireFly.Core.Library;
using FireFly.Core.Models;
using FireFly.Core.Storage;

namespace FireFly.Core.Downloads;

/// <summary>
/// Thresholds read by Step on every probe. The properties are init-only, so they stay fixed once
/// the watcher holds them.
/// </summary>
public sealed class WatcherOptions
{
    /// <summary>提交后一直没有任何已下载数据 → 认为没在下载。</summary>
    public TimeSpan NoFileTimeout { get; init; } = TimeSpan.FromMinutes(10);

    /// <summary>提交后有过文件但久无增长 → 疑似被截流。</summary>
    public TimeSpan NoProgressTimeout { get; init; } = TimeSpan.FromMinutes(30);

    /// <summary>连续几轮大小不变且报告完成才认为真的下完，防暂停造成的伪完成。</summary>
    public int StableChecksRequired { get; init; } = 2;
}

/// <summary>
/// 把"下载 → 归档"这条线推完到底，并把每一步诚实地写进任务
/// （要么成功，要么把为什么失败摆给用户看）。
///
/// 它只写任务的进度心跳（BytesDone/LastProgressAt/SpeedBps）与状态、提示，
/// 共享同一个任务存储：绝不另开一间下载任务，也不在这里碰界面。
/// </summary>
public sealed partial class DownloadWatcher
{
    private readonly JsonStore<TaskList> _store;
    private readonly IDownloader _downloader;
    private readonly Archiver _archiver;
    private readonly WatcherOptions _options;
    private readonly Func<DateTimeOffset> _now;

    public DownloadWatcher(JsonStore<TaskList> store, IDownloader downloader, Archiver archiver,
                           WatcherOptions? options = null, Func<DateTimeOffset>? now = null)
    {
        _store = store;
        _downloader = downloader;
        _archiver = archiver;
        _options = options ?? new WatcherOptions();
        // The clock can be injected, so timeout and speed results can be traced with fixed times.
        // It defaults to UTC.
        _now = now ?? (() => DateTimeOffset.UtcNow);
    }

    /// <summary>有没有任何进行中的下载需要守护（决定后台线程该不该睡下去）。</summary>
    public bool HasActiveDownloads =>
        _store.Read(l => l.Tasks.Any(t => t.State is TaskState.Submitted or TaskState.Downloading));

    public void Tick()
    {
        // Archiving tasks are left out, so a task already handed to Archive is not probed again
        // while it is being archived.
        var ids = _store.Read(l => l.Tasks
            .Where(t => t.IsActive && t.State != TaskState.Archiving)
            .Select(t => t.Id).ToList());

        foreach (var id in ids)
            Step(id);
    }

    private void Step(string id)
    {
        // Null means the task was removed after Tick took its snapshot.
        var task = _store.Read(l => l.Tasks.FirstOrDefault(t => t.Id == id));
        if (task == null) return;

        DownloadProgress progress;
        try
        {
            // Only IOException is absorbed here. Any other exception from Probe leaves Step and
            // ends the rest of this Tick's loop.
            progress = _downloader.Probe(task);
        }
        catch (Exception ex) when (ex is System.IO.IOException)
        {
            // 磁盘/共享盘暂时不可用：不判失败，下一轮再试
            Save(id, t => t.Message = $"读取下载目录失败：{ex.Message}");
            return;
        }

        var now = _now();
        // Set inside the Save lambda but acted on after Update returns, so archiving happens
        // outside the store update.
        var readyToArchive = false;

        Save(id, t =>
        {
            var previous = t.BytesDone;
            // 进度可能倒退——只许上、不许下——否则
            // StableChecks 永远到不了要求轮数，永久假死在下载中
            if (progress.BytesDone > previous)
            {
                // Elapsed time is clamped to at least 1 second. The first growth, when there is no
                // LastProgressAt yet, gives speed 0. Example: 1,000,000 to 3,000,000 bytes with 4
                // seconds since the last progress gives 500,000 B/s.
                var elapsed = t.LastProgressAt is { } lastAt ? Math.Max(1d, (now - lastAt).TotalSeconds) : 0;
                var rate = elapsed > 0 ? (progress.BytesDone - previous) / elapsed : 0;
                t.SpeedBps = rate;
                t.LastProgressAt = now;
                t.BytesDone = progress.BytesDone;
                t.StableChecks = 0;
                if (t.State is TaskState.Submitted or TaskState.Stalled)
                {
                    t.State = TaskState.Downloading;
                    t.Message = null;
                }
            }
            else
            {
                t.SpeedBps = 0;   // 没文件或暂停中：不给虚假速度
            }
            // The total never shrinks, even if a later probe reports less.
            t.BytesTotal = Math.Max(progress.BytesTotal, t.BytesTotal);

            if (progress.Complete)
            {
                // With the default of 2: a complete probe that grew sets 1 (reset to 0 above, then
                // 1), and the next complete probe with equal bytes makes 2, which moves the task
                // to Archiving. A drop in bytes also restarts the count at 1.
                t.StableChecks = progress.BytesDone == previous ? t.StableChecks + 1 : 1;
                if (t.StableChecks >= _options.StableChecksRequired)
                {
                    t.State = TaskState.Archiving;
                    t.Message = "正在移入媒体库";
                    readyToArchive = true;
                }
                else if (t.State != TaskState.Downloading)
                {
                    // Complete but not yet stable counts as Downloading, even from Submitted or
                    // Stalled. The return below skips the timeout checks.
                    t.State = TaskState.Downloading;
                }
                return;
            }

            // 还没完成：看看是不是没在下
            if (t.State == TaskState.Submitted && progress.BytesDone == 0
                && now - t.SubmittedAt > _options.NoFileTimeout)
            {
                // Only a Submitted task that still has zero bytes, once NoFileTimeout (10 minutes
                // by default) has passed since SubmittedAt, becomes Stalled.
                t.State = TaskState.Stalled;
                t.Message = "迅雷还没有开始下载：请确认迅雷已接收任务、下载目录与 FireFly 设置一致；也可以换一个版本";
            }
            else if (t.State == TaskState.Downloading && t.LastProgressAt is { } last
                     && now - last > _options.NoProgressTimeout)
            {
                // Requires LastProgressAt, so a Downloading task that never grew is not stalled
                // here. A stalled task returns to Downloading once its bytes grow.
                t.State = TaskState.Stalled;
                t.Message = "下载长时间没有进展（可能缺少做种或被迅雷拦截），可以继续等待或换一个版本";
            }
        });

        if (readyToArchive)
            Archive(id, progress.CompletedFiles);
    }

    private void Save(string id, Action<DownloadTask> change) => _store.Update(l =>
    {
        var task = l.Tasks.FirstOrDefault(x => x.Id == id);
        // A missing task is left alone. Returning here adds nothing back to the list.
        if (task == null) return 0;   // 用户可能已删除任务：守护线程不可复活
        change(task);
        // 渲染层用它判定"被谁改过"——系守护线程自己的写入，必须保持新鲜，
        // 否则界面会把自身心跳当成"外部变化"扔掉、永远显示不到进度
        task.UpdatedAt = _now();
        return 0;
    });
}
