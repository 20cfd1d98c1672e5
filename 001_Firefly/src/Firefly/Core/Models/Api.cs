using System.Text.Json.Serialization;

namespace FireFly.Core.Models;

/// <summary>任务状态机。磁盘与线上是纯 JSON 字符串（"Submitted"…）。</summary>
[JsonConverter(typeof(JsonStringEnumConverter))]
public enum TaskState
{
    /// <summary>已提交 —— 已发给下载器，等它开始。</summary>
    Submitted,
    /// <summary>下载中 —— 下载器有进度在动。</summary>
    Downloading,
    /// <summary>卡住 —— 长时间没新字节，提示换资源。</summary>
    Stalled,
    /// <summary>已下完，正在归档 —— 等扫库确认入了库。</summary>
    Archiving,
    /// <summary>已入库。</summary>
    Done,
    /// <summary>归档后超时没见进库——不假装成功。</summary>
    Failed,
}

/// <summary>
/// This is serialized as a name string, not a number.
/// </summary>
[JsonConverter(typeof(JsonStringEnumConverter))]
public enum MediaKind { Movie, Series }
