using FireFly.Core.Models;
using FireFly.Core.Rules;

namespace FireFly.Core.Sources;

/// <summary>A completed search. NeedsFallback tells the caller to run the header fallback chain.</summary>
public sealed record SearchResult(MediaQuery Query, IReadOnlyList<Release> Releases,
    IReadOnlyList<string> Queries, IReadOnlyList<string> Errors, bool FromCache, bool NeedsFallback = false)
{
    /// <summary>The strategy decision (what was searched, with which keywords, and why),
    /// for the resource page's strategy card. Null when no planner ran.</summary>
    public SearchPlanSummary? Plan { get; init; }
}

/// <summary>Compact summary of the header strategy actually applied to a search, for the
/// resource page.</summary>
/// <param name="Category">"" = general (no smart source), or a category code.</param>
/// <param name="Sources">How many sources the strategy searched.</param>
/// <param name="Keywords">How many distinct keyword variants were used in total.</param>
/// <param name="NoSiteForCategory">True when a known category had no dedicated source and the
/// header fell back to general search.</param>
public sealed record SearchPlanSummary(string Category, int Sources, int Keywords, bool NoSiteForCategory);

/// <summary>One source in a plan: its handler and the keywords to try for it.
/// <see cref="Rank"/> is the source's order in the plan.</summary>
public sealed record SourcePlan(IResourceSource Source, IReadOnlyList<string> Keywords, int Rank);

/// <summary>
/// A routing plan: the sources to hit and the keyword order for each, given the
/// rules and the installed sources. Pure data.
/// </summary>
public sealed record SearchPlan(string Category, IReadOnlyList<SourcePlan> Sources,
    IReadOnlyList<string> KeywordOrder, bool NoSiteForCategory)
{
    /// <summary>Summarise for the resource page's strategy card (counts, no per-source detail).</summary>
    public SearchPlanSummary Summary() =>
        new(Category, Sources.Count, Sources.SelectMany(s => s.Keywords).Distinct(StringComparer.OrdinalIgnoreCase).Count(), NoSiteForCategory);
}

/// <summary>The outcome of searching one source: whether it succeeded, how long it took,
/// how many results it returned and the error, if any.</summary>
public sealed record SourceReport(string Source, bool Ok, TimeSpan Elapsed, int Count, string? Error)
{
    /// <summary>When the report was created (UTC).</summary>
    public DateTimeOffset At { get; init; } = DateTimeOffset.UtcNow;
}

/// <summary>
/// Pure and stateless: the same rules, sources and category always yield the same plan.
/// </summary>
public static class SearchPlanner
{
    /// <summary>
    /// Build the routing plan for a category over the candidate sources.
    /// Routing: restrict to sources whose declared types include the category (a source
    /// with no declared types is treated as general-capable; if none match, fall back to
    /// all candidates). Keywords: the rules' effective keywords, filtered per source by
    /// whether each applies to that source and category.
    /// </summary>
    public static SearchPlan Plan(RulesDocument rules, IReadOnlyList<IResourceSource> sources, string category)
    {
        // Rule names match source names case-insensitively; on duplicate names TryAdd keeps the
        // first rule's types, so later duplicates are ignored.
        var types = new Dictionary<string, List<string>>(StringComparer.OrdinalIgnoreCase);
        foreach (var rule in rules.Sources)
            types.TryAdd(rule.Name, rule.Types);

        // A source with no rule, or a rule with an empty type list, counts as general-capable and
        // is always picked, so category filtering only removes sources that declare other types.
        var picked = sources
            .Where(s => !types.TryGetValue(s.Name, out var t) || t.Count == 0
                        || t.Contains(category, StringComparer.OrdinalIgnoreCase))
            .ToList();
        // Only flagged when candidates exist; with no sources at all the plan is simply empty and
        // not marked as missing a site.
        var noSiteForCategory = picked.Count == 0 && sources.Count > 0;
        // Copy rather than alias the input so the plan never shares the caller's list.
        if (noSiteForCategory) picked = [.. sources];

        var keywords = rules.EffectiveKeywords();
        // Rank is the index after filtering, so with sources A, B, C where only A and C match, A
        // gets 0 and C gets 1.
        var plans = picked.Select((s, i) => new SourcePlan(s,
            keywords.Where(k => k.AppliesTo(s.Name, category))
                .Select(k => k.Word).ToList(), i)).ToList();
        // KeywordOrder lists every effective keyword unfiltered, so it can contain words that no
        // single source plan uses.
        return new SearchPlan(category, plans, keywords.Select(k => k.Word).ToList(), noSiteForCategory);
    }
}
