using System;
using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace FireFly.Core.Models;

/// <summary>
/// State of a single download task.
/// </summary>
public sealed class DownloadTask
{
    /// <summary>
    /// A fresh GUID as 32 hex digits without hyphens, so each new task gets its own id.
    /// </summary>
    public string Id { get; set; } = Guid.NewGuid().ToString("N");
    public MediaQuery Query { get; set; } = new();
    public Release Release { get; set; } = new();
    public TaskState State { get; set; }
    public long BytesDone { get; set; }
    public long BytesTotal { get; set; }
    public double SpeedBps { get; set; }
    /// <summary>
    /// Both timestamps start at creation time in UTC.
    /// </summary>
    public DateTimeOffset SubmittedAt { get; set; } = DateTimeOffset.UtcNow;
    public DateTimeOffset UpdatedAt { get; set; } = DateTimeOffset.UtcNow;
    public DateTimeOffset? LastProgressAt { get; set; }
    public int StableChecks { get; set; }
    public string? Message { get; set; }
    public List<string> ArchivedPaths { get; set; } = new();

    /// <summary>
    /// Not serialized; derived from State, true until the task is Done or Failed.
    /// </summary>
    [JsonIgnore]
    public bool IsActive => State is not (TaskState.Done or TaskState.Failed);
}

public sealed record DownloadProgress(long BytesDone, long BytesTotal, bool Complete, IReadOnlyList<string> CompletedFiles);
