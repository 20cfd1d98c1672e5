/*
 * Builds search sources from rules. Create walks the enabled rules and keeps each one TryCreate
 * accepts; for each rejected rule it adds the problem text to the document's Warnings, so one bad
 * entry doesn't stop the rest. TryCreate checks name, then endpoints, then kind, and jsonApi also
 * needs an items path.
 */
using FireFly.Core.Rules;

namespace FireFly.Core.Sources;

/// <summary>
/// 把搜索源规则变成搜索源实例。坏掉的那一条只记一个警告、跳过，别的照常搜——
/// 一个写错的地址不该让整个应用开不了口。
/// </summary>
public static class SourceFactory
{
    /// <summary>
    /// Kind values as written in rule files, matched ignoring case.
    /// </summary>
    public const string JsonApi = "jsonApi";
    public const string Torznab = "torznab";

    public static IReadOnlyList<IResourceSource> Create(RulesDocument rules, HttpClient http)
    {
        var sources = new List<IResourceSource>();
        foreach (var rule in rules.Sources.Where(s => s.Enabled))
        {
            // source is non-null whenever TryCreate returns true.
            if (TryCreate(rule, http, out var source, out var problem))
                sources.Add(source!);
            else
                rules.Warnings.Add(problem);
        }
        return sources;
    }

    public static bool TryCreate(SourceRule rule, HttpClient http, out IResourceSource? source, out string problem)
    {
        source = null;
        problem = string.Empty;
        if (string.IsNullOrWhiteSpace(rule.Name))
        {
            problem = "搜索源缺少 name，已跳过";
            return false;
        }
        if (rule.Endpoints.Count == 0)
        {
            problem = $"搜索源 {rule.Name} 缺少地址（endpoints），已跳过";
            return false;
        }
        if (string.Equals(rule.Kind, JsonApi, StringComparison.OrdinalIgnoreCase))
        {
            if (string.IsNullOrEmpty(rule.Response.ItemsPath))
            {
                problem = $"搜索源 {rule.Name} 缺少结果列表路径（response.itemsPath），已跳过";
                return false;
            }
            source = new JsonApiSource(rule, http);
            return true;
        }
        // Torznab rules need no items path here.
        if (string.Equals(rule.Kind, Torznab, StringComparison.OrdinalIgnoreCase))
        {
            source = new TorznabSource(rule, http);
            return true;
        }
        // Empty or unknown kinds end up here.
        problem = $"搜索源 {rule.Name} 的类型 {rule.Kind} 不受支持，已跳过";
        return false;
    }
}
