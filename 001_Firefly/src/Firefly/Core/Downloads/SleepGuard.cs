/*
 * Holds macOS idle sleep off by keeping a `caffeinate` child process alive while downloads run.
 * Update starts one when downloading and none is alive, and stops it otherwise; Dispose also stops
 * it. The `-w` option ties caffeinate to this process id.
 */
using System.Diagnostics;
using System.Globalization;

namespace FireFly.Core.Downloads;

/// <summary>下载期间持有 macOS 的防睡眠断言（caffeinate -i -w pid）；无任务时释放。</summary>
public sealed class SleepGuard : IDisposable
{
    private Process? _caffeinate;

    public void Update(bool downloading)
    {
        if (!OperatingSystem.IsMacOS()) return;
        if (downloading)
        {
            if (_caffeinate is null || _caffeinate.HasExited)
                try
                {
                    _caffeinate = Process.Start(new ProcessStartInfo(
                        "caffeinate", ["-i", "-w", Environment.ProcessId.ToString(CultureInfo.InvariantCulture)])
                    { UseShellExecute = false });
                }
                catch (System.ComponentModel.Win32Exception) { _caffeinate = null; }
        }
        else Stop();
    }

    public void Dispose() => Stop();

    private void Stop()
    {
        if (_caffeinate is { HasExited: false })
            _caffeinate.Kill();
        _caffeinate?.Dispose();
        _caffeinate = null;
    }
}
