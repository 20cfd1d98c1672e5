namespace FireFly.Core.Models;

/// <summary>Destination folders.</summary>
public sealed record LibraryPaths(string MovieRoot, string SeriesRoot);
