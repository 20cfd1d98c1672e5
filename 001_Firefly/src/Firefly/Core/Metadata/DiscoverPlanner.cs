/*
 * Turns a discover rule and a user's filter selection into filter rows and a TMDB discover query.
 * Category picks the active category with fallbacks. Rows builds the selectable rows for that
 * category. Plan resolves the same category and then fills a parameter dictionary step by step,
 * where later steps (the TV recency window and the "new" sort cap) can overwrite earlier date
 * bounds. TimeOptions emits the time values that ParseTime later reads back as year ranges.
 */
using System.Globalization;
using FireFly.Core.Models;
using FireFly.Core.Rules;

namespace FireFly.Core.Metadata;

// 一行筛选：Key 标识该行，Options 为该行可选项
public sealed record FilterRow(string Key, string Label, IReadOnlyList<FilterOption> Options);

// 一次发现查询：TMDB 路径 + 参数
public sealed record DiscoverPlan(DiscoverCategory Category, string Path,
    IReadOnlyDictionary<string, string> Parameters);

public static class DiscoverPlanner
{
    /// <summary>
    /// These keys are exactly the cases in Plan's switch; any other sort value falls through to
    /// popularity.
    /// </summary>
    public static readonly IReadOnlyList<FilterOption> Sorts = new[]
    {
        new FilterOption("hot", "最热"),
        new FilterOption("new", "最新"),
        new FilterOption("top", "高分"),
        new FilterOption("votes", "最多评价"),
    };

    // key 命中，否则首类，否则内建电影兜底——0 分类配置也能跑通
    public static DiscoverCategory Category(DiscoverRule rule, string key)
    {
        return rule.Categories.FirstOrDefault(c => c.Key == key) ?? rule.Categories.FirstOrDefault()
               ?? new DiscoverCategory { Key = "movie", Label = "电影", Segment = "movie" };
    }

    // 时间行：近 7 年逐年，再 3 个十年区间，最后“更早”
    public static IReadOnlyList<FilterOption> TimeOptions(int currentYear)
    {
        var options = new List<FilterOption>();
        for (var year = currentYear; year > currentYear - 7; year--)
        {
            var text = year.ToString(CultureInfo.InvariantCulture);
            options.Add(new FilterOption(text, text));
        }
        // With currentYear 2025 the yearly options run 2025 to 2019, the decades are 2009-2018,
        // 1999-2008 and 1989-1998, and the last option is "-1988", making 11 options in all.
        var end = currentYear - 7;
        for (var i = 0; i < 3; i++)
        {
            // Each block covers ten years inclusive and ends the year before the previous block
            // starts.
            var start = end - 9;
            options.Add(new FilterOption($"{start}-{end}", $"{start}-{end}"));
            end = start - 1;
        }
        // ParseTime reads "-N" as (null, N), so only an upper date bound is sent.
        options.Add(new FilterOption($"-{end}", "更早"));
        return options;
    }

    /// <summary>
    /// Null, empty or whitespace selections become null so Plan can skip that parameter; other
    /// values are trimmed.
    /// </summary>
    private static string? Blank(string? v) => string.IsNullOrWhiteSpace(v) ? null : v.Trim();

    /// <summary>
    /// Splits on comma or pipe, trims each entry and drops empty ones; null input yields an empty
    /// sequence.
    /// </summary>
    private static IEnumerable<string> Split(string? genres) =>
        (genres ?? string.Empty).Split(new[] { ',', '|' },
            StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries);

    // 行集：分类自带的固定类型不再出现在类型行；电影有分级配置时追加分级行
    public static IReadOnlyList<FilterRow> Rows(DiscoverRule rule, DiscoverCategory category,
        IReadOnlyList<FilterOption> genres, int currentYear)
    {
        var isMovie = category.Kind == MediaKind.Movie;
        // Genres that the category already includes or excludes are hidden from the genre row,
        // matched by option value.
        var fixedGenres = Split(category.WithGenres).Concat(Split(category.WithoutGenres)).ToHashSet();
        var rows = new List<FilterRow>
        {
            new("category", "分类", rule.Categories.Select(c => new FilterOption(c.Key, c.Label)).ToList()),
            new("genre", "类型", genres.Where(g => !fixedGenres.Contains(g.Value)).ToList()),
            new("region", "地区", rule.Regions),
            new("time", "时间", TimeOptions(currentYear)),
            new("company", "出品", isMovie ? rule.Companies : rule.Networks),
            new("sort", "推荐", Sorts),
        };
        // The rating row is appended last, and only for movies with at least one certification.
        if (isMovie && rule.Certifications.Count > 0)
            rows.Add(new FilterRow("rating", "分级", rule.Certifications));
        return rows;
    }

    // 参数组装单一职责：默认参数表 + 主分类/类型/地区/公司 + 分级 + 时间 + 排序
    public static DiscoverPlan Plan(DiscoverRule rule, DiscoverSelection s, DateOnly today)
    {
        var category = Category(rule, s.Category);
        var isMovie = category.Kind == MediaKind.Movie;
        var releaseDateSort = isMovie ? "primary_release_date" : "first_air_date";

        // The page is clamped to 1..500, so 0 becomes 1 and 900 becomes 500.
        var parameters = new Dictionary<string, string>
        {
            ["include_adult"] = "false",
            ["page"] = Math.Clamp(s.Page, 1, 500).ToString(CultureInfo.InvariantCulture),
        };

        // The category's own genres and the selected genre are joined with a comma, so "16" and
        // "35" give "16,35".
        var genres = new[] { category.WithGenres, Blank(s.Genre) }.Where(g => !string.IsNullOrEmpty(g)).ToList();
        if (genres.Count > 0) parameters["with_genres"] = string.Join(',', genres);
        if (!string.IsNullOrEmpty(category.WithoutGenres)) parameters["without_genres"] = category.WithoutGenres!;

        var region = Blank(s.Region);
        if (region != null) parameters["with_origin_country"] = region;

        var company = Blank(s.Company);
        if (company != null) parameters[isMovie ? "with_companies" : "with_networks"] = company;

        if (isMovie)
        {
            var rating = Blank(s.Rating);
            if (rating != null)
            {
                // The certification country is sent only alongside a selected rating.
                parameters["certification_country"] = rule.CertificationCountry;
                parameters["certification"] = rating;
            }
        }

        var (from, to) = ParseTime(s.Time);
        // A "1990-1999" selection gives a lower bound of 1990-01-01 and an upper bound of
        // 1999-12-31.
        if (from is int fromYear) parameters[$"{releaseDateSort}.gte"] = $"{fromYear:0000}-01-01";
        if (to is int toYear) parameters[$"{releaseDateSort}.lte"] = $"{toYear:0000}-12-31";

        var sort = Blank(s.Sort);
        // 剧集按热度且未选时间时，只看近两年开播且已开播的
        if (!isMovie && (sort is null || sort == "hot") && from == null && to == null)
        {
            // These keys are written as first_air_date directly, which matches releaseDateSort for
            // non-movies.
            parameters["first_air_date.gte"] = $"{today.Year - 2:0000}-01-01";
            parameters["first_air_date.lte"] = today.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
        }

        switch (sort)
        {
            case "new":
                parameters["sort_by"] = $"{releaseDateSort}.desc";
                var later = today.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                // Ordinal comparison is valid because both values are yyyy-MM-dd. A missing bound
                // or a bound later than today is capped at today; an earlier bound is kept.
                if (!parameters.TryGetValue($"{releaseDateSort}.lte", out var cap) || string.CompareOrdinal(cap, later) > 0)
                    parameters[$"{releaseDateSort}.lte"] = later;
                parameters["vote_count.gte"] = "5";
                break;
            case "top":
                parameters["sort_by"] = "vote_average.desc";
                // Movies need a higher vote floor than series before ranking by average.
                parameters["vote_count.gte"] = isMovie ? "300" : "150";
                break;
            case "votes":
                parameters["sort_by"] = "vote_count.desc";
                break;
            default: // "hot" / null：热度，默认
                parameters["sort_by"] = "popularity.desc";
                break;
        }

        return new DiscoverPlan(category, "/discover/" + category.Segment, parameters);
    }

    // "2020" → (2020,2020)；"1990-1999" → (1990,1999)；"-1989" → (null,1989)
    internal static (int? From, int? To) ParseTime(string? value)
    {
        // Accepts only plain digits (NumberStyles.None rejects signs) strictly between 1800 and
        // 3000; anything else gives null.
        static int? Year(string t) =>
            int.TryParse(t, NumberStyles.None, CultureInfo.InvariantCulture, out var year) && year > 1800 && year < 3000
                ? year
                : null;

        if (string.IsNullOrWhiteSpace(value)) return (null, null);
        // "-1989" splits into "" and "1989", which gives (null, 1989). More than one dash gives no
        // bounds, and an invalid part nulls only its own side.
        var parts = value.Split('-');
        return parts.Length switch
        {
            1 => (Year(parts[0]), Year(parts[0])),
            2 => (Year(parts[0]), Year(parts[1])),
            _ => (null, null),
        };
    }
}
