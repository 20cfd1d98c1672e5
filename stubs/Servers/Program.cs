// Stand-ins for the outside servers the plug-ins talk to, bound to 127.0.0.1 only:
//   /tmdb/3/...             the TMDb API paths TmdbClient calls (an api_key is required)
//   /tmdb/t/p/{size}/{file} TMDb images (a blank placeholder for every known file)
//   /torznab/api            a Torznab indexer (apikey "standin-key"); /json/search a JSON search API
//   /pachube/v2/feeds/...   Pachube/Cosm feeds as .xml, .json and .csv (X-PachubeApiKey required)
// Every answer is computed from the request and the files in data/.
using System.Globalization;
using System.Security;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;

var builder = WebApplication.CreateBuilder(args);
var app = builder.Build();
Servers.Map(app, builder.Configuration["data"] ?? Path.Combine(AppContext.BaseDirectory, "data"));
app.Run();

public static class Servers
{
    public const string IndexerKey = "standin-key";
    private static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    private static readonly byte[] Blank = Convert.FromBase64String(
        "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mNkYPhfDwAChwGA60e6kgAAAABJRU5ErkJggg==");

    public static void Map(WebApplication app, string data)
    {
        var tmdb = JsonNode.Parse(File.ReadAllText(Path.Combine(data, "tmdb.json")))!;
        var items = tmdb["items"]!.AsArray().Select(i => i!.AsObject()).ToList();
        var releases = File.ReadAllLines(Path.Combine(data, "releases.tsv")).Skip(1).Where(l => l.Length > 0).Select(l => l.Split('\t')).ToList();
        var feeds = JsonNode.Parse(File.ReadAllText(Path.Combine(data, "feeds.json")))!;

        // ---------------------------------------------------------------- TMDb
        app.Use(async (context, next) =>
        {
            var path = context.Request.Path.Value ?? "";
            // Any non-empty api_key passes, and a bearer token in the Authorization header is
            // refused. TMDb checks the key and accepts either form.
            if (path.StartsWith("/tmdb/3/") && string.IsNullOrEmpty(context.Request.Query["api_key"]))
            {
                context.Response.StatusCode = 401;
                await context.Response.WriteAsJsonAsync(new { status_code = 7, status_message = "Invalid API key: You must be granted a valid key." });
                return;
            }
            await next();
        });
        IEnumerable<JsonObject> Of(string kind) => items.Where(i => (string?)i["kind"] == kind);
        // Trending always answers page 1 and only for the week window, whereas TMDb honours the
        // page parameter.
        app.MapGet("/tmdb/3/trending/{kind}/week", (string kind) =>
            Page(Of(kind).OrderByDescending(i => (double)i["popularity"]!), 1, i => Result(i, false)));
        app.MapGet("/tmdb/3/genre/{kind}/list", (string kind) => Results.Json(new { genres = tmdb["genres"]![kind] }));
        app.MapGet("/tmdb/3/discover/{kind}", (string kind, HttpRequest r) =>
        {
            var q = r.Query;
            string? P(string name) => string.IsNullOrEmpty(q[name]) ? null : (string?)q[name];
            var dateField = kind == "movie" ? "primary_release_date" : "first_air_date";
            var found = Of(kind).Where(i =>
            {
                var genres = Ints(i["genre_ids"]);
                // Comma joins genres that must all be present; a pipe offers alternatives.
                bool With(string spec) => spec.Split(',').All(part => part.Split('|').Any(g => genres.Contains(int.Parse(g, Inv))));
                var date = (string)i["date"]!;
                var makers = (i["companies"] ?? i["networks"])?.AsArray().Select(c => ((int)c!["id"]!).ToString(Inv)).ToList() ?? [];
                return (P("with_genres") is not { } wg || With(wg)) && (P("without_genres") is not { } wo || wo.Split(',', '|').All(g => !genres.Contains(int.Parse(g, Inv))))
                    && (P("with_origin_country") is not { } c || i["origin_country"]!.AsArray().Any(o => (string?)o == c))
                    && ((P("with_companies") ?? P("with_networks")) is not { } m || m.Split(',', '|').Any(makers.Contains))
                    && (P("certification") is not { } cert || (string?)i["certification"]![P("certification_country") ?? "US"] == cert)
                    && (P(dateField + ".gte") is not { } from || string.CompareOrdinal(date, from) >= 0)
                    && (P(dateField + ".lte") is not { } to || string.CompareOrdinal(date, to) <= 0)
                    && (P("vote_count.gte") is not { } votes || (int)i["vote_count"]! >= int.Parse(votes, Inv));
            });
            // Only the field before the dot is read, so every sort is descending; TMDb also
            // honours .asc.
            var sorted = (P("sort_by") ?? "popularity.desc").Split('.')[0] switch
            {
                "vote_average" => found.OrderByDescending(i => (double)i["vote_average"]!),
                "vote_count" => found.OrderByDescending(i => (int)i["vote_count"]!),
                "primary_release_date" or "first_air_date" => found.OrderByDescending(i => (string)i["date"]!, StringComparer.Ordinal),
                _ => found.OrderByDescending(i => (double)i["popularity"]!),
            };
            return Page(sorted, int.Parse(P("page") ?? "1", Inv), i => Result(i, false));
        });
        // Search matches a case-insensitive substring of the title, original title or an
        // alternative title and never returns people, unlike TMDb's multi search.
        app.MapGet("/tmdb/3/search/multi", (string query, int? page) => Page(items.Where(i =>
                Titles(i).Any(t => t.Contains(query.Trim(), StringComparison.OrdinalIgnoreCase))), page ?? 1, i => Result(i, true)));
        app.MapGet("/tmdb/3/{kind}/{id:int}", (string kind, int id, string? append_to_response) =>
            Of(kind).FirstOrDefault(i => (int)i["id"]! == id) is { } item ? Results.Json(Detail(item, (append_to_response ?? "").Split(','), tmdb["genres"]![kind]!)) : NotFound());
        // Episodes are built from the season's episode count: each is named by its number, airs
        // seven days after the one before, and the last is marked finale. TMDb returns each
        // episode's own record.
        app.MapGet("/tmdb/3/tv/{id:int}/season/{n:int}", (int id, int n) =>
            Of("tv").FirstOrDefault(i => (int)i["id"]! == id)?["seasons"]?.AsArray().FirstOrDefault(s => (int)s!["season_number"]! == n) is { } season
                ? Results.Json(new
                {
                    season_number = n, name = (string?)season["name"],
                    episodes = Enumerable.Range(1, (int)season["episodes"]!).Select(e => new
                    {
                        episode_number = e, name = $"第 {e} 集",
                        air_date = DateOnly.ParseExact((string)season["air_date"]!, "yyyy-MM-dd", Inv).AddDays(7 * (e - 1)).ToString("yyyy-MM-dd", Inv),
                        episode_type = e == (int)season["episodes"]! ? "finale" : "standard",
                    }),
                })
                : NotFound());
        // The size segment is ignored, and the same placeholder bytes answer every known poster or
        // backdrop file.
        app.MapMethods("/tmdb/t/p/{size}/{file}", ["GET", "HEAD"], (string size, string file) =>
            items.Any(i => (string?)i["poster_path"] == "/" + file || (string?)i["backdrop_path"] == "/" + file)
                ? Results.Bytes(Blank, "image/png") : Results.NotFound());

        // ---------------------------------------------------------------- indexer
        IEnumerable<string[]> Matching(string? keyword) => releases.Where(r =>
            (keyword ?? "").Split(' ', StringSplitOptions.RemoveEmptyEntries)
                .All(w => r[1].Replace('.', ' ').Contains(w, StringComparison.OrdinalIgnoreCase)));
        // The t parameter is never read, so caps and every search function get the same search by
        // q. A Torznab indexer answers t=caps with its capabilities.
        app.MapGet("/torznab/api", (HttpRequest r) =>
        {
            if (r.Query["apikey"] != IndexerKey)
                return Results.Content("<?xml version=\"1.0\"?><error code=\"100\" description=\"Incorrect user credentials\"/>", "application/xml");
            var limit = int.TryParse(r.Query["limit"], out var l) ? l : 100;
            var offset = int.TryParse(r.Query["offset"], out var o) ? o : 0;
            var xml = new StringBuilder("<?xml version=\"1.0\" encoding=\"UTF-8\"?><rss version=\"2.0\" xmlns:torznab=\"http://torznab.com/schemas/2015/feed\"><channel><title>stand-in</title>");
            foreach (var x in Matching(r.Query["q"]).Skip(offset).Take(limit))
                xml.Append($"<item><title>{SecurityElement.Escape(x[1])}</title><guid>{x[0]}</guid><size>{x[2]}</size>")
                   .Append($"<pubDate>{DateTimeOffset.FromUnixTimeSeconds(long.Parse(x[3], Inv)):R}</pubDate>")
                   .Append($"<torznab:attr name=\"infohash\" value=\"{x[0]}\"/><torznab:attr name=\"seeders\" value=\"{x[4]}\"/>")
                   .Append($"<torznab:attr name=\"magneturl\" value=\"{SecurityElement.Escape(Magnet(x))}\"/></item>");
            return Results.Content(xml.Append("</channel></rss>").ToString(), "application/rss+xml");
        });
        app.MapGet("/json/search", (string? keyword, int? limit, int? offset) =>
        {
            var page = Matching(keyword).Skip(offset ?? 0).Take(limit ?? 10).ToList();
            return Results.Json(new
            {
                status = 0,
                data = new
                {
                    items = page.Select(x => new
                    {
                        hash = x[0], name = x[1], size = long.Parse(x[2], Inv), created = long.Parse(x[3], Inv),
                        files = x[5].Split(';', StringSplitOptions.RemoveEmptyEntries).Select(f => f.Split(':')).Select(f => new { path = f[0], size = long.Parse(f[1], Inv) }),
                    }),
                },
            });
        });

        // ---------------------------------------------------------------- Pachube / Cosm
        app.MapGet("/pachube/v2/feeds/{**rest}", (string rest, HttpRequest r) =>
        {
            if (r.Headers["X-PachubeApiKey"] != (string?)feeds["apiKey"])
                return Results.Text("You do not have permission to access this resource", statusCode: 401);
            var parts = rest.Split('/');
            var ext = Path.GetExtension(rest).TrimStart('.');
            var feed = feeds["feeds"]!.AsArray().FirstOrDefault(f => (string?)f!["id"] == Path.GetFileNameWithoutExtension(parts[0]));
            if (feed is null) return Results.NotFound();
            var streams = feed["datastreams"]!.AsArray().Select(d => d!).ToList();
            if (parts.Length >= 3 && parts[1] == "datastreams")
                streams = streams.Where(d => (string?)d["id"] == Path.GetFileNameWithoutExtension(parts[2])).ToList();
            if (streams.Count == 0) return Results.NotFound();
            // Timestamps in these answers are the time of the request, not when the values were
            // recorded.
            var at = DateTimeOffset.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ", Inv);
            if (parts[^1] == "history.csv") return Results.Text(string.Join(',', streams[0]["history"]!.AsArray().Select(v => (string?)v)), "text/csv");
            if (parts[^1] == "archive.csv")
                return Results.Text(string.Join('\n', streams[0]["archive"]!.AsArray().Select(a => (string?)a![0] + "," + (string?)a[1])), "text/csv");
            return ext switch
            {
                "csv" => Results.Text(string.Join('\n', streams.Select(d => $"{d["id"]},{at},{d["current_value"]}")), "text/csv"),
                "json" => Results.Json(new
                {
                    title = (string?)feed["title"], description = (string?)feed["description"], feed = r.Path.Value, status = "live",
                    website = (string?)feed["website"], updated = at, version = "1.0.0", creator = "stand-in", location = feed["location"],
                    datastreams = streams.Select(d => new
                    {
                        id = (string?)d["id"], at, tags = d["tags"], current_value = (string?)d["current_value"],
                        min_value = (string?)d["min_value"], max_value = (string?)d["max_value"], unit = d["unit"],
                    }),
                }),
                "xml" => Results.Content("<?xml version=\"1.0\" encoding=\"UTF-8\"?><eeml><environment id=\"" + feed["id"] + "\"><title>"
                    + SecurityElement.Escape((string?)feed["title"]) + "</title>" + string.Concat(streams.Select(d =>
                        $"<data id=\"{d["id"]}\">" + string.Concat(d["tags"]!.AsArray().Select(t => $"<tag>{SecurityElement.Escape((string?)t)}</tag>"))
                        + $"<current_value at=\"{at}\">{d["current_value"]}</current_value><max_value>{d["max_value"]}</max_value>"
                        + $"<min_value>{d["min_value"]}</min_value><unit symbol=\"{d["unit"]!["symbol"]}\">{d["unit"]!["label"]}</unit></data>"))
                    + "</environment></eeml>", "application/xml"),
                _ => Results.NotFound(),
            };
        });
    }

    /// <summary>The release's magnet as an indexer gives it: hash, name and size.</summary>
    private static string Magnet(string[] r) => $"magnet:?xt=urn:btih:{r[0]}&dn={Uri.EscapeDataString(r[1])}&xl={r[2]}";

    private static IResult NotFound() => Results.Json(new { status_code = 34, status_message = "The resource you requested could not be found." }, statusCode: 404);

    private static List<int> Ints(JsonNode? node) => node?.AsArray().Select(n => (int)n!).ToList() ?? [];

    private static IEnumerable<string> Titles(JsonObject i) =>
        new[] { (string?)i["title"], (string?)i["original_title"] }.Concat(i["aka"]!.AsArray().Select(a => (string?)a!["title"])).OfType<string>();

    private static IResult Page(IEnumerable<JsonObject> found, int page, Func<JsonObject, object> map)
    {
        var all = found.ToList();
        return Results.Json(new
        {
            page, total_results = all.Count, total_pages = Math.Max(1, (all.Count + 19) / 20),
            results = all.Skip((page - 1) * 20).Take(20).Select(map),
        });
    }

    private static Dictionary<string, object?> Result(JsonObject i, bool withType)
    {
        var movie = (string?)i["kind"] == "movie";
        var r = new Dictionary<string, object?>
        {
            ["id"] = (int)i["id"]!, [movie ? "title" : "name"] = (string?)i["title"], [movie ? "original_title" : "original_name"] = (string?)i["original_title"],
            [movie ? "release_date" : "first_air_date"] = (string?)i["date"], ["overview"] = (string?)i["overview"], ["poster_path"] = (string?)i["poster_path"],
            ["backdrop_path"] = (string?)i["backdrop_path"], ["vote_average"] = (double)i["vote_average"]!, ["vote_count"] = (int)i["vote_count"]!,
            ["popularity"] = (double)i["popularity"]!, ["genre_ids"] = Ints(i["genre_ids"]), ["origin_country"] = i["origin_country"]!.DeepClone(),
        };
        if (withType) r["media_type"] = i["kind"]!.ToString();
        if (!movie) r["number_of_seasons"] = i["seasons"]!.AsArray().Count;
        return r;
    }

    private static object Detail(JsonObject i, string[] append, JsonNode genres)
    {
        var movie = (string?)i["kind"] == "movie";
        var r = Result(i, false);
        r["genres"] = Ints(i["genre_ids"]).Select(id => new { id, name = (string?)genres.AsArray().FirstOrDefault(g => (int)g!["id"]! == id)?["name"] });
        r["status"] = (string?)i["status"];
        r["original_language"] = (string?)i["original_language"];
        // Tagline and homepage are always empty strings here, not the item's own values.
        r["tagline"] = "";
        r["homepage"] = "";
        if (movie)
        {
            r["runtime"] = (int)i["runtime"]!;
            r["production_countries"] = i["origin_country"]!.AsArray().Select(c => new { iso_3166_1 = (string?)c });
            r["production_companies"] = i["companies"]!.AsArray().Select(c => new { name = (string?)c!["name"], logo_path = (string?)null });
        }
        else
        {
            var seasons = i["seasons"]!.AsArray();
            r["episode_run_time"] = new[] { (int)i["runtime"]! };
            r["networks"] = i["networks"]!.AsArray().Select(c => new { name = (string?)c!["name"], logo_path = (string?)null });
            r["created_by"] = i["crew"]!.AsArray().Select(c => new { name = (string?)c!["name"] });
            r["number_of_episodes"] = seasons.Sum(s => (int)s!["episodes"]!);
            r["seasons"] = seasons.Select(s => new { season_number = (int)s!["season_number"]!, name = (string?)s["name"], episode_count = (int)s["episodes"]!, air_date = (string?)s["air_date"] });
        }
        var certification = i["certification"]!.AsObject().Select(c => (c.Key, Value: (string?)c.Value)).ToList();
        foreach (var part in append)
            switch (part)
            {
                case "alternative_titles":
                    r[part] = new Dictionary<string, object> { [movie ? "titles" : "results"] = i["aka"]!.DeepClone() };
                    break;
                case "videos":
                    r[part] = new { results = i["videos"]!.AsArray().Select(v => new { key = (string?)v!["key"], name = (string?)v["name"], type = (string?)v["type"], iso_639_1 = (string?)v["lang"], site = "YouTube" }) };
                    break;
                // Cast members carry empty character names, and each series cast member has one
                // role and an episode count of 1.
                case "credits" or "aggregate_credits":
                    r[part] = new
                    {
                        cast = i["cast"]!.AsArray().Select(c => movie ? (object)new { name = (string?)c, character = "" } : new { name = (string?)c, roles = new[] { new { character = "" } }, total_episode_count = 1 }),
                        crew = i["crew"]!.AsArray().Select(c => new { name = (string?)c!["name"], job = (string?)c["job"] }),
                    };
                    break;
                case "release_dates":
                    r[part] = new { results = certification.Select(c => new { iso_3166_1 = c.Key, release_dates = new[] { new { certification = c.Value } } }) };
                    break;
                case "content_ratings":
                    r[part] = new { results = certification.Select(c => new { iso_3166_1 = c.Key, rating = c.Value }) };
                    break;
                case "watch/providers":
                    r[part] = new
                    {
                        results = i["providers"]!.AsObject().ToDictionary(p => p.Key, p => p.Value!.AsObject().ToDictionary(k => k.Key,
                            k => (object)k.Value!.AsArray().Select(n => new { provider_name = (string?)n, logo_path = (string?)null })))
                    };
                    break;
            }
        return r;
    }
}
