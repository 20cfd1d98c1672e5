/*
 * Serves HTTP on a free loopback port. A background loop records each request's path and query,
 * then writes the handler's status and its UTF-8 encoded body. The loop ends when Dispose closes
 * the listener.
 */
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace FireFly.Core.Tests;

/// <summary>An HTTP listener on 127.0.0.1 that answers each request through a handler.</summary>
public sealed class LoopbackServer : IDisposable
{
    private readonly HttpListener _listener = new();
    public string Url { get; }
    public List<string> Requests { get; } = new();

    public LoopbackServer(Func<HttpListenerRequest, (int Status, string Body)> handle)
    {
        // Binding a TcpListener to port 0 lets the OS pick a free port, which is then released so
        // HttpListener can take it.
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        var port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        Url = $"http://127.0.0.1:{port}";
        _listener.Prefixes.Add(Url + "/");
        _listener.Start();
        _ = Task.Run(async () =>
        {
            while (_listener.IsListening)
            {
                HttpListenerContext context;
                // GetContextAsync throws once the listener is closed, and catching that ends the
                // loop.
                try { context = await _listener.GetContextAsync(); }
                catch (Exception) { return; }
                // Locked because the loop runs on a pool thread while tests read the list.
                lock (Requests) Requests.Add(context.Request.Url!.PathAndQuery);
                var (status, body) = handle(context.Request);
                var bytes = Encoding.UTF8.GetBytes(body);
                context.Response.StatusCode = status;
                context.Response.OutputStream.Write(bytes);
                context.Response.Close();
            }
        });
    }

    public void Dispose() => _listener.Close();
}
