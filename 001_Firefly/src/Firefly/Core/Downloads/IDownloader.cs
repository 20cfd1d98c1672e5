/*
 * A downloader accepts a release and then reports progress for its task from its download
 * directory.
 */
using FireFly.Core.Models;

namespace FireFly.Core.Downloads;
public interface IDownloader
{
    string Name { get; }
    string DownloadDir { get; }
    Task SubmitAsync(Release release, CancellationToken ct);
    DownloadProgress Probe(DownloadTask task);
}
