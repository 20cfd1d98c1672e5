/*
 * Finishes a task whose files are complete. It re-reads the task by id, has the archiver move the
 * files into the library and clear their leftovers in the download folder, then saves the task as
 * Done with the new paths, or as Failed with the reason.
 */
using FireFly.Core.Models;

namespace FireFly.Core.Downloads;

public sealed partial class DownloadWatcher
{
    /// <summary>
    /// 移入媒体库，再清掉下载目录里的残骸。成功记下入库路径并结束为 Done；
    /// 没有库目录或读写出错则结束为 Failed，原因写进提示。
    /// </summary>
    private void Archive(string id, IReadOnlyList<string> completedFiles)
    {
        var task = _store.Read(l => l.Tasks.FirstOrDefault(t => t.Id == id));
        if (task == null) return;
        try
        {
            var archived = _archiver.Archive(task.Query, completedFiles);
            _archiver.CleanupSources(completedFiles, _downloader.DownloadDir);
            Save(id, t =>
            {
                t.ArchivedPaths = archived.ToList();
                t.State = TaskState.Done;
                t.Message = "已移入媒体库";
            });
        }
        catch (Exception ex) when (ex is IOException or InvalidOperationException or UnauthorizedAccessException)
        {
            // Cleanup errors land here too, so files that were already moved can still leave the
            // task Failed. Other exception types propagate unchanged.
            Save(id, t =>
            {
                t.State = TaskState.Failed;
                t.Message = "移入媒体库失败：" + ex.Message;
            });
        }
    }
}
