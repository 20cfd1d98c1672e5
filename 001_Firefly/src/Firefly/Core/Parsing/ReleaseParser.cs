/*
 * Extracts release traits from a torrent or file name with source-generated regular expressions
 * and keeps no state between calls. Parse runs each extractor independently over the same text and
 * assembles a ReleaseTraits. Where several alternatives could match, the leftmost match in the
 * text wins, and at the same position the earlier alternative wins. ParseEpisode and IsAdult are
 * separate public helpers that Parse does not call. Season parsing falls back to ChineseNumber for
 * Chinese numerals.
 */
using System.Text.RegularExpressions;
using FireFly.Core.Models;

namespace FireFly.Core.Parsing;

/// <summary>
/// 发布名解析：从文件名抽取分辨率、编码、HDR、片源、音轨、字幕、年份、季、发布组与外语标记。
/// 纯函数，零外部依赖。
/// </summary>
public static partial class ReleaseParser
{
    public static ReleaseTraits Parse(string name)
    {
        // A null name is treated as empty, so each trait comes back empty (0, null or false)
        // instead of throwing.
        var text = name ?? string.Empty;
        // Cam detection runs before the source pattern, so a name with both WEB-DL and HDCAM
        // reports 枪版. ForeignOnly needs a foreign-language tag and no CJK character or
        // English/Chinese tag. For example, "Movie.FRENCH.1080p" is true and "Movie.FRENCH.ENG" is
        // false.
        return new ReleaseTraits
        {
            Resolution = ParseResolution(text),
            Codec = Match(text, CodecRegex(), m => m.Groups["h265"].Success ? "H.265"
                : m.Groups["h264"].Success ? "H.264" : "AV1"),
            Hdr = ParseHdr(text),
            MediaSource = CamRegex().IsMatch(text) ? CamSource
                : Match(text, SourceRegex(), m => m.Groups["remux"].Success ? "REMUX"
                    : m.Groups["bluray"].Success ? "BluRay"
                    : m.Groups["web"].Success ? "WEB-DL" : "HDTV"),
            Audio = ParseAudio(text),
            Subtitles = ParseSubtitles(text),
            Year = ParseYear(text),
            Season = ParseSeason(text),
            Publisher = ParsePublisher(text),
            ForeignOnly = ForeignRegex().IsMatch(text) && !ChineseOrEnglishRegex().IsMatch(text),
        };
    }

    /// <summary>枪版片源的 MediaSource 显示值。</summary>
    public const string CamSource = "枪版";

    /// <summary>枪版画质——HDCAM/CAMRip/HDTS/TELESYNC/TELECINE/HDTC/枪版，
    /// 以及前面不紧跟字母数字、后面跟分隔符（- . _ 空格 ] )）的 CAM/TS/TC。
    /// 片名中连写的 CAM（如 CAMERA）不算枪版。</summary>
    [GeneratedRegex(@"HDCAM|CAMRip|HDTS|TELESYNC|TELECINE|HDTC|枪版|(?<![A-Za-z0-9])(?:CAM|TS|TC)(?=[-. _\]\)][^.]*\S)")]
    private static partial Regex CamRegex();

    /// <summary>成人/色情发布。
    /// 覆盖：XXX、Porn、OnlyFans、Brazzers，以及中文成人/色情体裁词。
    /// 单词类加词边界，避免误伤词内片段。</summary>
    public static bool IsAdult(string text) => AdultRegex().IsMatch(text);

    /// <summary>
    /// The letter lookarounds reject words such as "XXXL", and IgnoreCase lets "porn" and "PORN"
    /// both match.
    /// </summary>
    [GeneratedRegex(@"(?<![A-Za-z])(?:XXX|Porn|OnlyFans|Brazzers)(?![A-Za-z])|成人(?:短剧|影片|电影|视频)|色情", RegexOptions.IgnoreCase)]
    private static partial Regex AdultRegex();

    /// <summary>
    /// The letter lookarounds keep short tags from matching inside words, so "ITALY" does not hit
    /// ITA and "Virus" does not hit rus.
    /// </summary>
    [GeneratedRegex(@"(?<![A-Za-z])(?:rus|LostFilm|Ukr|Hurtom|Subtitulado|Latino|Castellano|VOSTFR|TRUEFRENCH|FRENCH|German|iTALiAN|ITA|Esp|Dublado|Legendado|Hindi|Tamil|Telugu)(?![A-Za-z])", RegexOptions.IgnoreCase)]
    private static partial Regex ForeignRegex();

    /// <summary>中文字符 / ENG CHS CHT CHI Chinese DUAL。</summary>
    [GeneratedRegex(@"\p{IsCJKUnifiedIdeographs}|(?<![A-Za-z])(?:ENG|English|CHS|CHT|CHI|Chinese|DUAL)(?![A-Za-z])", RegexOptions.IgnoreCase)]
    private static partial Regex ChineseOrEnglishRegex();

    /// <summary>2160p/4K/UHD。</summary>
    [GeneratedRegex(@"(?<![0-9])(2160[pP]|4[kK]|UHD)(?![0-9a-zA-Z])")]
    private static partial Regex Res2160Regex();

    /// <summary>1080p/1080i/720p/720i/480p/480i（大小写归一）。</summary>
    [GeneratedRegex(@"(?<![0-9])(1080|720|480)[pPiI]")]
    private static partial Regex ResRegex();

    /// <summary>1930–2049 年份（前向无数字、后向非分辨率后缀）。</summary>
    [GeneratedRegex(@"(?<![0-9])(19[3-9][0-9]|20[0-4][0-9])(?![0-9pPiI])")]
    private static partial Regex YearRegex();

    /// <summary>S01 / S02E03 中的 1-2 位季号（前面不能紧跟字母或数字）。</summary>
    [GeneratedRegex(@"(?<![A-Za-z0-9])[Ss](\d{1,2})(?=[Ee]\d|[^A-Za-z0-9]|$)")]
    private static partial Regex SeasonSRegex();

    /// <summary>Season 01 / Season.1。</summary>
    [GeneratedRegex(@"Season[\s._]*(\d{1,2})", RegexOptions.IgnoreCase)]
    private static partial Regex SeasonWordRegex();

    /// <summary>第1季 / 第五季。</summary>
    [GeneratedRegex(@"第\s*([0-9]{1,2}|[一二三四五六七八九十]{1,3})\s*季")]
    private static partial Regex SeasonChineseRegex();

    /// <summary>S01E05 / E05 / EP5 中的集号（1-3 位）。</summary>
    [GeneratedRegex(@"(?:(?<![A-Za-z0-9])[Ss]\d{1,2}[\s._-]?[Ee][Pp]?|(?<![A-Za-z0-9])[Ee][Pp]?)(?<n>\d{1,3})(?![0-9])")]
    private static partial Regex EpisodeRegex();

    /// <summary>第05集 / 第10话 / 第０５集（全角数字）。</summary>
    [GeneratedRegex(@"第\s*([0-9０-９]{1,3})\s*[集话話]")]
    private static partial Regex EpisodeChineseRegex();

    /// <summary>【XX发布】/【XX发布组】。</summary>
    [GeneratedRegex(@"【(?<name>[^】]*?)发布[^】]*】")]
    private static partial Regex PublisherRegex();

    /// <summary>【】内 www.XX.com 形式的站点发布组。</summary>
    [GeneratedRegex(@"www\.([A-Za-z0-9-]+)\.(?:com|net|org|cc|tv|me)", RegexOptions.IgnoreCase)]
    private static partial Regex PublisherSiteRegex();

    /// <summary>x265/H.265/HEVC、x264/H.264/AVC、AV1。</summary>
    [GeneratedRegex(@"(?<h265>x265|[Hh]\.?265|HEVC)|(?<h264>x264|[Hh]\.?264|AVC)|(?<av1>(?<![A-Za-z])AV1(?![0-9]))", RegexOptions.IgnoreCase)]
    private static partial Regex CodecRegex();

    /// <summary>REMUX / BluRay / WEB-DL / HDTV。</summary>
    [GeneratedRegex(@"(?<remux>REMUX)|(?<bluray>Blu-?ray|BDRip|BluRay)|(?<web>WEB-?DL|WEBRip|(?<![A-Za-z])WEB(?![A-Za-z]))|(?<hdtv>(?<![A-Za-z])HDTV)", RegexOptions.IgnoreCase)]
    private static partial Regex SourceRegex();

    /// <summary>杜比视界：DoVi / Dolby Vision / DV。</summary>
    [GeneratedRegex(@"DoVi|Dolby[\s.]?Vision|杜比视界|(?<![A-Za-z])DV(?![A-Za-z])", RegexOptions.IgnoreCase)]
    private static partial Regex DoviRegex();

    [GeneratedRegex(@"HDR10\+|HDR10Plus", RegexOptions.IgnoreCase)]
    private static partial Regex Hdr10PlusRegex();

    /// <summary>HDR / HDR10, but not the HDRip source tag.</summary>
    [GeneratedRegex(@"HDR(?!ip)", RegexOptions.IgnoreCase)]
    private static partial Regex HdrRegex();

    [GeneratedRegex(@"Atmos|全景声", RegexOptions.IgnoreCase)]
    private static partial Regex AtmosRegex();

    /// <summary>TrueHD / DTS:X / DTS-HD MA / DTS / DDP / AAC。</summary>
    [GeneratedRegex(@"(?<truehd>TrueHD)|(?<dtsx>DTS[:\-\s]?X(?![A-Za-z]))|(?<dtshd>DTS-?HD[\s.]?MA)|(?<dts>DTS)|(?<ddp>DDP|DD\+|E-?AC-?3)|(?<aac>AAC)", RegexOptions.IgnoreCase)]
    private static partial Regex AudioRegex();

    /// <summary>[...] / 【...】 内的内容。</summary>
    [GeneratedRegex(@"[\[【]([^\]】]+)[\]】]")]
    private static partial Regex BracketRegex();

    /// <summary>括号外的字幕标注词。</summary>
    [GeneratedRegex(@"中英双字|中英字幕|简繁英?字幕|中文字幕|中字")]
    private static partial Regex SubtitleWordRegex();

    /// <summary>
    /// 2160p, 4K and UHD win wherever they appear. Otherwise the first of 1080, 720 or 480 in the
    /// text is used, so "720p.1080p" gives 720, and no tag gives 0.
    /// </summary>
    public static int ParseResolution(string text)
    {
        if (Res2160Regex().IsMatch(text))
        {
            return 2160;
        }

        var match = ResRegex().Match(text);
        // Group 1 holds only the digits, so 1080i and 1080p both give 1080.
        return match.Success ? int.Parse(match.Groups[1].Value) : 0;
    }

    /// <summary>取第一个 1930-2049 范围内的年份。</summary>
    public static int? ParseYear(string text)
    {
        // Returns inside the first iteration, so only the earliest year counts, and "1984.2020"
        // gives 1984.
        foreach (Match match in YearRegex().Matches(text))
        {
            return int.Parse(match.Value);
        }
        return null;
    }

    /// <summary>季号：依次尝试 S01、Season 01、第一季。</summary>
    public static int? ParseSeason(string text)
    {
        // The S form is tried first, so "Show.S02.Season.3" gives 2.
        var match = SeasonSRegex().Match(text);
        if (match.Success)
        {
            return int.Parse(match.Groups[1].Value);
        }

        match = SeasonWordRegex().Match(text);
        if (match.Success)
        {
            return int.Parse(match.Groups[1].Value);
        }

        match = SeasonChineseRegex().Match(text);
        if (match.Success)
        {
            var raw = match.Groups[1].Value;
            // Plain digits parse directly. Chinese numerals go to ChineseNumber, which returns
            // null for forms it rejects, so the whole result can be null even though the pattern
            // matched.
            return int.TryParse(raw, out var n) ? n : ChineseNumber(raw);
        }

        return null;
    }

    /// <summary>
    /// Traces: "五" gives 5, "十" gives 10, "十二" gives 12, "三十" gives 30 and "二十五" gives 25. "零"
    /// alone gives null because val must be positive, and several characters without 十 also give
    /// null.
    /// </summary>
    internal static int? ChineseNumber(string raw)
    {
        if (raw.Length == 0) return null;
        int idx = raw.IndexOf('十');
        if (idx < 0)
        {
            int val = "零一二三四五六七八九".IndexOf(raw[0]);
            return raw.Length == 1 && val > 0 ? val : null;
        }
        // 十/十X/X十/X十Y
        int tens = idx == 0 ? 1 : "零一二三四五六七八九".IndexOf(raw[0]);
        // The ones digit is always taken from the last character, which is Y in X十Y.
        int ones = idx == raw.Length - 1 ? 0 : "零一二三四五六七八九".IndexOf(raw[^1]);
        return tens >= 0 && ones >= 0 ? tens * 10 + ones : null;
    }

    /// <summary>从文件名解析集数（S01E05 / E05 / EP5 / 第05集）。</summary>
    public static int? ParseEpisode(string fileName)
    {
        // The bare E branch cannot match S01E05 because that E follows a digit, so the S-prefixed
        // branch covers that form. Both branches fill n, so "Show.S01E05" gives 5 and "Show.EP12"
        // gives 12.
        var match = EpisodeRegex().Match(fileName);
        if (match.Success)
        {
            return int.Parse(match.Groups["n"].Value);
        }

        // Full-width digits become ASCII ones under NFKC, which int.Parse needs.
        match = EpisodeChineseRegex().Match(fileName);
        // For example, ０５ normalizes to 05 and parses as 5.
        return match.Success ? int.Parse(match.Groups[1].Value.Normalize(System.Text.NormalizationForm.FormKC)) : null;
    }

    /// <summary>发布组：【XX发布】取 XX；括号内含 www.XX.com 时取大写的站点名。</summary>
    public static string? ParsePublisher(string text)
    {
        // The lazy name group stops at the first 发布 in the bracket, so 【XX发布组】 yields XX. Without
        // such a bracket the publisher is null.
        var bracket = PublisherRegex().Match(text);
        if (!bracket.Success)
        {
            return null;
        }

        var site = PublisherSiteRegex().Match(bracket.Value);
        return site.Success ? site.Groups[1].Value.ToUpperInvariant() : bracket.Groups["name"].Value.Trim();
    }

    private static string? ParseHdr(string text)
    {
        // Dolby Vision is tested first. HdrRegex also matches inside HDR10+, so a name carrying DV
        // and HDR10+ gives 杜比视界+HDR, not HDR10+.
        if (DoviRegex().IsMatch(text))
        {
            return HdrRegex().IsMatch(text) ? "杜比视界+HDR" : "杜比视界";
        }
        if (Hdr10PlusRegex().IsMatch(text))
        {
            return "HDR10+";
        }
        // HDR 以 HDR 或 HDR10 呈现；HDR10+ 上面已匹配为 HDR10+。
        return HdrRegex().IsMatch(text) ? "HDR" : null;
    }

    /// <summary>
    /// Atmos is reported as an extra word before the codec, so "TrueHD.Atmos" gives "Atmos TrueHD".
    /// Only the first codec match is used, and none of either gives null.
    /// </summary>
    private static string? ParseAudio(string text)
    {
        var parts = new List<string>();
        if (AtmosRegex().IsMatch(text))
        {
            parts.Add("Atmos");
        }
        // At one position the DTS:X branch is tried before DTS-HD MA. "DTS-HD" fails it because H
        // follows the dash, so DTS-HD MA is still recognized.
        var match = AudioRegex().Match(text);
        if (match.Success)
        {
            parts.Add(match.Groups["truehd"].Success ? "TrueHD"
                : match.Groups["dtsx"].Success ? "DTS:X"
                : match.Groups["dtshd"].Success ? "DTS-HD MA"
                : match.Groups["dts"].Success ? "DTS"
                : match.Groups["ddp"].Success ? "DDP" : "AAC");
        }
        return parts.Count > 0 ? string.Join(" ", parts) : null;
    }

    /// <summary>
    /// A bracket mentioning 字幕 or 中字 wins over loose words and is returned whole, so [简繁英字幕] gives
    /// 简繁英字幕. The plain-word pattern is used only when no such bracket exists.
    /// </summary>
    private static string? ParseSubtitles(string text)
    {
        foreach (Match match in BracketRegex().Matches(text))
        {
            var content = match.Groups[1].Value;
            if (content.Contains("字幕") || content.Contains("中字"))
            {
                return content.Trim();
            }
        }
        var word = SubtitleWordRegex().Match(text);
        return word.Success ? word.Value : null;
    }

    /// <summary>
    /// The mapping only sees the first match, so callers' group checks apply to that match alone.
    /// No match gives null without calling map.
    /// </summary>
    private static string? Match(string text, Regex regex, Func<Match, string> map)
    {
        var match = regex.Match(text);
        return match.Success ? map(match) : null;
    }
}
