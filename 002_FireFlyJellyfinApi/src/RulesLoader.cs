/*
 * Turns rule JSON into a RulesDocument. Load merges an optional overlay object into the lower
 * JSON; Parse then deserializes it with web defaults, which use camelCase and case-insensitive
 * names. Broken lower JSON falls back to the built-in rules and a broken overlay is skipped; each
 * such problem becomes a warning, not an exception.
 */
using System.Text.Json;
using System.Text.Json.Nodes;
using FireFly.Core.Rules;

namespace FireFly.Jellyfin.Api;

/// <summary>
/// 规则的读入：下层 JSON（规则文件或内置规则）上叠一层覆盖片段，对象逐键合并、其余整值替换。
/// 读不懂的部分记成警告，不挡启动。
/// </summary>
public static class RulesLoader
{
    private static readonly JsonSerializerOptions Options = new(JsonSerializerDefaults.Web);

    /// <summary>随插件发布的内置规则（不含任何站点地址）。</summary>
    public static string BuiltIn { get; } = ReadBuiltIn();

    public static RulesDocument Parse(string json)
    {
        try
        {
            var rules = JsonSerializer.Deserialize<RulesDocument>(json, Options) ?? new RulesDocument();
            // A newer format still loads; it only adds a warning.
            if (rules.Format > RulesDocument.SupportedFormat)
                rules.Warnings.Add($"规则格式 {rules.Format} 比插件认得的 {RulesDocument.SupportedFormat} 新，部分内容可能不生效");
            return rules;
        }
        catch (JsonException ex)
        {
            // A deserialization error yields an empty document that carries the message.
            return new RulesDocument { Warnings = { $"规则格式不对：{ex.Message}" } };
        }
    }

    public static RulesDocument Load(string lowerJson, string? overlay)
    {
        var warnings = new List<string>();
        JsonObject lower;
        try { lower = JsonNode.Parse(lowerJson) as JsonObject ?? throw new JsonException("不是 JSON 对象"); }
        catch (JsonException ex)
        {
            warnings.Add($"规则文件格式不对，已改用内置规则：{ex.Message}");
            lower = (JsonObject)JsonNode.Parse(BuiltIn)!;
        }

        var applied = false;
        if (!string.IsNullOrWhiteSpace(overlay))
        {
            try
            {
                if (JsonNode.Parse(overlay) is JsonObject top)
                {
                    Merge(lower, top);
                    applied = true;
                }
                else warnings.Add("覆盖片段不是 JSON 对象，已忽略");
            }
            catch (JsonException ex)
            {
                warnings.Add($"覆盖片段格式不对，已忽略：{ex.Message}");
            }
        }

        // The merged tree is serialized and parsed again; warnings from loading go ahead of
        // Parse's own.
        var rules = Parse(lower.ToJsonString());
        // True only when an object overlay was merged; blank, invalid or non-object overlays leave
        // it false.
        rules.HasOverride = applied;
        rules.Warnings.InsertRange(0, warnings);
        return rules;
    }

    private static void Merge(JsonObject target, JsonObject overlay)
    {
        foreach (var (key, value) in overlay.ToList())
        {
            // Keys match case-insensitively. E.g. lower {"Tmdb":{"a":1,"b":2}} with overlay
            // {"tmdb":{"b":3}} gives {"Tmdb":{"a":1,"b":3}}. Arrays and scalars replace the whole
            // value and take the overlay's key spelling.
            var existing = target.Select(p => p.Key).FirstOrDefault(k => string.Equals(k, key, StringComparison.OrdinalIgnoreCase));
            if (existing is not null && target[existing] is JsonObject inner && value is JsonObject patch)
            {
                Merge(inner, patch);
                continue;
            }
            if (existing is not null) target.Remove(existing);
            // A JsonNode can have only one parent, hence the clone; a null overlay value writes a
            // JSON null.
            target[key] = value?.DeepClone();
        }
    }

    private static string ReadBuiltIn()
    {
        // If this embedded resource is missing, the stream is null and BuiltIn fails while the
        // type initializes.
        using var stream = typeof(RulesLoader).Assembly.GetManifestResourceStream("FireFly.Jellyfin.Rules.builtin-rules.json")!;
        using var reader = new StreamReader(stream);
        return reader.ReadToEnd();
    }
}
