using FireFly.Core.Models;

namespace FireFly.Core.Library;

/// <summary>对"媒体服务器"的一切访问的唯一入口。这里只有形状，具体实现在别处。</summary>
public interface IMediaHost
{
    /// <summary>库目录。Mac 本机部署时三个目录共用同一值。</summary>
    LibraryPaths GetLibraryPaths();

    /// <summary>通知宿主扫库。尽力而为、不等待扫完——扫库轮次只认库内容。</summary>
    void RequestRefresh();

    /// <summary>
    /// 宿主是否报出了与查询相符的条目。同步、不做网络——实现可以且应当从它读入的条目
    /// 建一份按（种类, 语言, 年, 集号）排好的只读对照表。
    /// </summary>
    bool Contains(MediaQuery query);
}
