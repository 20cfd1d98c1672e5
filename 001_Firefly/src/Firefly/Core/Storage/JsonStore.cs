/*
 * Holds one T in memory, loaded at construction and written back as indented web-style JSON after
 * every Update. Read and Update run their delegate under one lock, so writes never interleave. A
 * missing file, a null document or invalid JSON gives a fresh T; invalid JSON is first copied
 * aside with a .corrupt suffix.
 */
using System.Text.Json;

namespace FireFly.Core.Storage;

/// <summary>
/// 一个落成 JSON 文件的小数据存储。状态全在内存，每次修改都整份写回磁盘；所有读写都过锁。
/// 文件缺失或损坏都从空白开始。
/// </summary>
public sealed class JsonStore<T> where T : class, new()
{
    private static readonly JsonSerializerOptions Options =
        new(JsonSerializerDefaults.Web) { WriteIndented = true };

    private readonly string _path;
    private readonly object _gate = new();
    private T _value;

    public JsonStore(string path)
    {
        _path = path;
        _value = Read();
    }

    public TResult Read<TResult>(Func<T, TResult> read)
    {
        lock (_gate) return read(_value);
    }

    public TResult Update<TResult>(Func<T, TResult> update)
    {
        lock (_gate)
        {
            // The file is rewritten even if nothing changed; the delegate's result, such as a
            // removal count, passes straight through.
            var result = update(_value);
            Write();
            return result;
        }
    }
    
    private T Read()
    {
        try
        {
            if (!File.Exists(_path))
                return new T();
            return JsonSerializer.Deserialize<T>(File.ReadAllText(_path), Options) ?? new T();
        }
        catch (JsonException)
        {
            // 损坏的文件不能挡住启动。留一份给排查，然后从空白开始
            File.Copy(_path, _path + ".corrupt", overwrite: true);
            return new T();
        }
    }

    private void Write()
    {
        var folder = Path.GetDirectoryName(_path)!;
        Directory.CreateDirectory(folder);
        var tmp = _path + ".tmp";
        File.WriteAllText(tmp, JsonSerializer.Serialize(_value, Options));
        // The old file stays whole until the finished temp file replaces it.
        File.Move(tmp, _path, overwrite: true);
    }
}

public sealed class TaskList
{
    /// <summary>最新的在前面</summary>
    public List<Models.DownloadTask> Tasks { get; set; } = [];
}
