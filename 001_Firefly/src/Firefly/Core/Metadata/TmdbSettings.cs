namespace FireFly.Core.Metadata;

/// <summary>
/// Resolved Metadata configuration — the API key, language and base URLs.
/// </summary>
public sealed record TmdbSettings(
    string ApiKey,
    string Language,
    string? ApiBase = null,
    string? ImageBase = null)
{
    public const string DefaultApiBase = "https://api.tmdb.org/3";
    public const string DefaultImageBase = "https://image.tmdb.org/t/p";

    public string Api => string.IsNullOrWhiteSpace(ApiBase) ? DefaultApiBase : ApiBase.Trim().TrimEnd('/');
    /// <summary>
    /// Same normalisation as Api, applied to ImageBase.
    /// </summary>
    public string Images => string.IsNullOrWhiteSpace(ImageBase) ? DefaultImageBase : ImageBase.Trim().TrimEnd('/');
}

/// <summary>
/// Connectivity check outcome — whether the API answered and whether one
/// sample poster could be downloaded, with a human hint for the UI.
/// </summary>
public sealed record TmdbCheck(
    bool ApiOk,
    string ApiMessage,
    bool ImageOk,
    string ImageMessage,
    string? SamplePosterUrl);
