using FireFly.Core.Models;

namespace FireFly.Jellyfin.Api;

/// <summary>Send a picked release to a download client.</summary>
public sealed record SubmitRequest(MediaQuery Query, string ReleaseId);
