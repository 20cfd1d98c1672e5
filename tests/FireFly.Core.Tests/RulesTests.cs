/*
 * Checks the pure rule helpers: release-name parsing, season coverage, display names, magnet
 * renaming, TMDb discover parameters and keyword merging. Each test builds its inputs inline and
 * calls static helpers or RulesDocument methods, with no files and no network.
 */
using FireFly.Core.Metadata;
using FireFly.Core.Models;
using FireFly.Core.Parsing;
using FireFly.Core.Rules;

namespace FireFly.Core.Tests;

public class RulesTests
{
    [Fact]
    public void ParsesReleaseTraits()
    {
        // One noisy title yields every trait at once, including the publisher tag from the
        // bracketed prefix and season 2 from the season words.
        var t = ReleaseParser.Parse("【高清剧集网发布 www.BTHDTV.com】三体 第二季 2023 2160p WEB-DL H265 DV HDR DDP5.1 [中文字幕]");
        Assert.Equal((2160, "H.265", "杜比视界+HDR", "WEB-DL", "DDP", "中文字幕", 2023, 2, "BTHDTV"),
            (t.Resolution, t.Codec, t.Hdr, t.MediaSource, t.Audio, t.Subtitles, t.Year, t.Season, t.Publisher));
        // A French-only tag marks the release as foreign-only and maps HDCAM to its own source
        // label; adding ENG lifts the foreign-only flag.
        Assert.True(ReleaseParser.Parse("Film.2020.1080p.HDCAM.FRENCH").ForeignOnly);
        Assert.Equal("枪版", ReleaseParser.Parse("Film.2020.1080p.HDCAM.FRENCH").MediaSource);
        Assert.False(ReleaseParser.Parse("Film.2020.FRENCH.ENG.1080p").ForeignOnly);
        Assert.Null(ReleaseParser.Parse("Film.2019.720p.HDRip.x264").Hdr);
        // Episode numbers are read from SxxEyy and from the episode marker with ASCII or
        // full-width digits; the result is null when no episode is named.
        Assert.Equal([5, 12, 5, null], new[] { "Show.S01E05.mkv", "第12集", "第０５集", "Show.2020.1080p" }.Select(ReleaseParser.ParseEpisode));
    }

    [Fact]
    public void CoverageCountsVideoFilesThenTheName()
    {
        var rules = new RulesDocument { VideoExtensions = [".mkv"], MinVideoBytes = 100 };
        Release R(string name, params ReleaseFile[] files) => new() { Name = name, Files = files, Traits = ReleaseParser.Parse(name) };

        // The 5-byte sample is below the MinVideoBytes of 100 and is ignored. That leaves episodes
        // 1 and 2, which meets the third argument of 2, so the pack counts as a full season.
        var pack = ReleaseDisplay.Coverage(R("Show S01", new ReleaseFile("S01E01.mkv", 200), new("S01E02.mkv", 200), new("S01E03.sample.mkv", 5)), rules, 2);
        Assert.Equal([1, 2], pack.Episodes);
        Assert.True(pack.FullSeason);
        var partial = ReleaseDisplay.Coverage(R("Show S01", new ReleaseFile("S01E01.mkv", 200)), rules, 2);
        Assert.False(partial.FullSeason);
        // With no files, coverage falls back to the name: a season tag alone counts as a full
        // season, and an episode tag gives just that episode.
        Assert.True(ReleaseDisplay.Coverage(R("Show S01 1080p"), rules, 3).FullSeason);
        Assert.Equal([4], ReleaseDisplay.Coverage(R("Show S01E04 1080p"), rules, 3).Episodes);
    }

    [Fact]
    public void DisplayNameComesFromTheQueryAndTraitsAndReplacesTheMagnetName()
    {
        var query = new MediaQuery { Kind = MediaKind.Series, Title = "三体", Year = 2023, Season = 2 };
        var release = new Release { Traits = ReleaseParser.Parse("x 2160p WEB-DL H265") };
        // The parts come in this order: title, year, zero-padded season, then resolution, source
        // and codec.
        Assert.Equal("三体 (2023) S02 2160p WEB-DL H.265", ReleaseDisplay.Name(query, release));
        // The old dn is dropped, the other parameters keep their order, and the new dn goes last
        // with its space encoded.
        Assert.Equal("magnet:?xt=urn:btih:AB&tr=t&dn=A%20B", ReleaseDisplay.WithDisplayName("magnet:?xt=urn:btih:AB&dn=old&tr=t", "A B"));
    }

    [Fact]
    public void DiscoverPlanBuildsTmdbParametersPerKindAndSort()
    {
        var rule = new DiscoverRule
        {
            CertificationCountry = "US",
            Categories = [new DiscoverCategory { Key = "anime", Segment = "tv", WithGenres = "16" }, new DiscoverCategory { Key = "movie", Segment = "movie" }],
        };
        var today = new DateOnly(2026, 6, 10);

        // The category's own genre is joined with the selected one, and for a tv segment the
        // company becomes with_networks; with no sort chosen, the sort is by popularity.
        var tv = DiscoverPlanner.Plan(rule, new DiscoverSelection("anime", Genre: "18", Company: "213"), today);
        Assert.Equal("/discover/tv", tv.Path);
        Assert.Equal(("16,18", "213", "2024-01-01", "2026-06-10", "popularity.desc"),
            (tv.Parameters["with_genres"], tv.Parameters["with_networks"], tv.Parameters["first_air_date.gte"], tv.Parameters["first_air_date.lte"], tv.Parameters["sort_by"]));

        // A time range reaching past today ends at today, sort new becomes primary release date
        // descending, and page 900 is capped at 500.
        var movie = DiscoverPlanner.Plan(rule, new DiscoverSelection("movie", Time: "2009-2030", Sort: "new", Rating: "PG-13", Company: "1", Page: 900), today);
        Assert.Equal(("2009-01-01", "2026-06-10", "primary_release_date.desc", "US", "1", "500"),
            (movie.Parameters["primary_release_date.gte"], movie.Parameters["primary_release_date.lte"], movie.Parameters["sort_by"],
             movie.Parameters["certification_country"], movie.Parameters["with_companies"], movie.Parameters["page"]));

        // An unknown category key still plans a tv discover, and sort top adds a minimum vote
        // count of 150.
        var top = DiscoverPlanner.Plan(rule, new DiscoverSelection("unknown", Sort: "top"), today);
        Assert.Equal(("/discover/tv", "150"), (top.Path, top.Parameters["vote_count.gte"]));
    }

    [Fact]
    public void PublisherKeywordsReplaceItemsAndOrderSortsTheRest()
    {
        var rules = new RulesDocument
        {
            Keywords = new KeywordsRule { Items = [new() { Word = "a" }, new() { Word = "b" }, new() { Word = "c" }, new() { Word = "A" }], Disable = ["c"], Order = ["b"] },
        };
        // Disable removes c, A is dropped as the same word as a, and Order moves b ahead of a.
        Assert.Equal(["b", "a"], rules.EffectiveKeywords().Select(k => k.Word));
        // Non-empty publisher keywords replace the items outright; entries are trimmed and blank
        // ones are dropped.
        rules.PublisherKeywords = [" p ", ""];
        Assert.Equal(["p"], rules.EffectiveKeywords().Select(k => k.Word));
    }
}
