/*
 * Defines a named release source with keyword search, optionally limited by maxPages. It also
 * defines SearchStage, which is serialized to JSON by member name.
 */
using System.Text.Json.Serialization;
using FireFly.Core.Models;

namespace FireFly.Core.Sources;

public interface IResourceSource
{
    string Name { get; }
    Task<IReadOnlyList<Release>> SearchAsync(string keyword, CancellationToken ct, int? maxPages = null);
}

[JsonConverter(typeof(JsonStringEnumConverter))]
public enum SearchStage { Full, Preferred, Fallback }
