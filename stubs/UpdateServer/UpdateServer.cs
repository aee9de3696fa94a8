// Stand-in for the update web server: serves the files of one folder (hb.txt files,
// "GEOmapper Start.exe", configuration exes, datum.php) over HTTP on 127.0.0.1. A request path is
// a path below that folder; a missing file answers 404.
// Run alone: mono UpdateServer.exe <folder> [port]
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;

public sealed class UpdateServer : IDisposable
{
    readonly HttpListener listener = new HttpListener();
    readonly string root;

    /// <summary>"127.0.0.1:port", the Host that the launcher's web service provider names.</summary>
    public string Host { get; }

    public UpdateServer(string root, int port = 0)
    {
        this.root = Path.GetFullPath(root);
        if (port == 0)
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
        }
        Host = "127.0.0.1:" + port;
        listener.Prefixes.Add("http://" + Host + "/");
        listener.Start();
        Task.Run(Serve);
    }

    async Task Serve()
    {
        while (listener.IsListening)
        {
            HttpListenerContext context;
            try { context = await listener.GetContextAsync(); }
            catch (Exception) { return; }
            var file = Path.Combine(root, Uri.UnescapeDataString(context.Request.Url.AbsolutePath).TrimStart('/'));
            using (var response = context.Response)
            {
                if (!Path.GetFullPath(file).StartsWith(root) || !File.Exists(file))
                {
                    response.StatusCode = 404;
                    continue;
                }
                var content = File.ReadAllBytes(file);
                response.ContentLength64 = content.Length;
                response.OutputStream.Write(content, 0, content.Length);
            }
        }
    }

    public void Dispose() => listener.Close();

    static void Main(string[] args)
    {
        using (var server = new UpdateServer(args[0], args.Length > 1 ? int.Parse(args[1]) : 0))
        {
            Console.WriteLine("http://" + server.Host + "/");
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
