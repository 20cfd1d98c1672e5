using System.Text.Json;
using FireFly.Core.Models;
using FireFly.Core.Rules;

namespace FireFly.Core.Sources;

/// <summary>一个检测步骤：标签 + 状态 + 细节。</summary>
public sealed record DetectStep(string Label, string State, string Detail);

/// <summary>响应里一条路径：路径、可选的样本值与类型。</summary>
public sealed record SamplePath(string Path, string? Sample, string Type);

/// <summary>「识别 / 构建」的完整产物：rule + 预览结果 + 发现的字段。</summary>
public sealed record DetectResult(
    IReadOnlyList<DetectStep> Steps, SourceRule Rule, bool Known,
    IReadOnlyList<Release> Preview, string ApiUrl, string KeywordParam,
    IReadOnlyList<SamplePath> Arrays, IReadOnlyList<SamplePath> Fields, string SampleJson);
