// Stand-in for the maker's web-services server: a small console host that serves the .asmx web
// services of its site folder (the folder above bin/) through ASP.NET's own runtime under Mono,
// on http://127.0.0.1:<port>/ and http://localhost:<port>/.
// Start: mono stubs/WebServices/bin/WebServicesHost.exe [port (8731)] [data folder (./data)]
// The services read the data folder from Host.DataFolder.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Web;
using System.Web.Hosting;

namespace WebServicesHost
{
    public class Host : MarshalByRefObject
    {
        /// <summary>The folder given at start, where services keep their files.</summary>
        public static string DataFolder { get; private set; }

        static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 8731;
            string data = Path.GetFullPath(args.Length > 1 ? args[1] : "data");
            Directory.CreateDirectory(data);
            string site = Path.GetDirectoryName(Path.GetDirectoryName(typeof(Host).Assembly.Location));
            while (true)
            {
                var host = (Host)ApplicationHost.CreateApplicationHost(typeof(Host), "/", site);
                try { host.Run(port, data, site); return; }
                catch (AppDomainUnloadedException) { } // ASP.NET restarted the site: start it again
            }
        }

        public override object InitializeLifetimeService() => null;

        // Mono's listener answers "Expect: 100-continue" at once; with Nagle on, each reply then waits
        // about 35 ms for the client's delayed ACK. The listener keeps its socket private.
        static void NoDelay(HttpListenerContext context)
        {
            const BindingFlags any = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic;
            object connection = typeof(HttpListenerContext).GetProperty("Connection", any)?.GetValue(context);
            if (connection?.GetType().GetField("sock", any)?.GetValue(connection) is Socket socket)
                socket.NoDelay = true;
        }

        public void Run(int port, string data, string site)
        {
            DataFolder = data;
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Prefixes.Add("http://localhost:" + port + "/");
            listener.Start();
            Console.WriteLine("Serving " + site + " on http://localhost:" + port + "/");
            while (true)
            {
                HttpListenerContext context = listener.GetContext();
                NoDelay(context);
                ThreadPool.QueueUserWorkItem(_ => HttpRuntime.ProcessRequest(new WorkerRequest(context, site)));
            }
        }
    }

    /// <summary>One request of the listener handed to ASP.NET; the reply is buffered and sent whole at the end.</summary>
    class WorkerRequest : SimpleWorkerRequest
    {
        readonly HttpListenerContext context;
        readonly string site, path, filePath, pathInfo;
        readonly MemoryStream reply = new MemoryStream();

        public WorkerRequest(HttpListenerContext context, string site)
            : base("/", site, "", context.Request.Url.Query.TrimStart('?'), null)
        {
            this.context = context;
            this.site = site;
            path = Uri.UnescapeDataString(context.Request.Url.AbsolutePath);
            // The file path is the longest leading part of the path naming a file; the rest is path info.
            filePath = path;
            pathInfo = "";
            for (int i = path.IndexOf('/', 1); i > 0; i = path.IndexOf('/', i + 1))
                if (File.Exists(MapPath(path.Substring(0, i))))
                {
                    filePath = path.Substring(0, i);
                    pathInfo = path.Substring(i);
                    break;
                }
        }

        public override string GetHttpVerbName() => context.Request.HttpMethod;
        public override string GetHttpVersion() => "HTTP/" + context.Request.ProtocolVersion;
        public override string GetRawUrl() => context.Request.RawUrl;
        public override string GetUriPath() => path;
        public override string GetFilePath() => filePath;
        public override string GetPathInfo() => pathInfo;
        public override string GetFilePathTranslated() => MapPath(filePath);
        public override string GetAppPath() => "/";
        public override string GetAppPathTranslated() => site + Path.DirectorySeparatorChar;
        public override string MapPath(string virtualPath) =>
            Path.Combine(site, virtualPath.TrimStart('/').Replace('/', Path.DirectorySeparatorChar));
        public override string GetRemoteAddress() => context.Request.RemoteEndPoint.Address.ToString();
        public override int GetRemotePort() => context.Request.RemoteEndPoint.Port;
        public override string GetLocalAddress() => context.Request.LocalEndPoint.Address.ToString();
        public override int GetLocalPort() => context.Request.LocalEndPoint.Port;
        public override string GetServerName() => context.Request.Url.Host;

        public override string GetKnownRequestHeader(int index) => context.Request.Headers[GetKnownRequestHeaderName(index)];
        public override string GetUnknownRequestHeader(string name) => context.Request.Headers[name];
        public override string[][] GetUnknownRequestHeaders()
        {
            var headers = new List<string[]>();
            foreach (string name in context.Request.Headers.AllKeys)
                if (GetKnownRequestHeaderIndex(name) < 0)
                    headers.Add(new[] { name, context.Request.Headers[name] });
            return headers.ToArray();
        }

        public override int ReadEntityBody(byte[] buffer, int size) => context.Request.InputStream.Read(buffer, 0, size);
        public override int ReadEntityBody(byte[] buffer, int offset, int size) => context.Request.InputStream.Read(buffer, offset, size);

        public override void SendStatus(int statusCode, string statusDescription)
        {
            context.Response.StatusCode = statusCode;
            context.Response.StatusDescription = statusDescription;
        }

        public override void SendKnownResponseHeader(int index, string value) =>
            SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value);

        public override void SendUnknownResponseHeader(string name, string value)
        {
            switch (name.ToLowerInvariant())
            {
                case "content-length": case "transfer-encoding": case "connection": case "keep-alive": break;
                case "content-type": context.Response.ContentType = value; break;
                default: context.Response.AddHeader(name, value); break;
            }
        }

        public override void SendResponseFromMemory(byte[] data, int length) => reply.Write(data, 0, length);
        public override void SendResponseFromMemory(IntPtr data, int length)
        {
            var bytes = new byte[length];
            System.Runtime.InteropServices.Marshal.Copy(data, bytes, 0, length);
            reply.Write(bytes, 0, length);
        }

        public override void SendResponseFromFile(string filename, long offset, long length)
        {
            using (var file = File.OpenRead(filename))
            {
                file.Seek(offset, SeekOrigin.Begin);
                var bytes = new byte[length < 0 ? file.Length - offset : length];
                int n = file.Read(bytes, 0, bytes.Length);
                reply.Write(bytes, 0, n);
            }
        }

        public override void FlushResponse(bool finalFlush) { }

        public override void EndOfRequest()
        {
            try
            {
                context.Response.ContentLength64 = reply.Length;
                context.Response.OutputStream.Write(reply.GetBuffer(), 0, (int)reply.Length);
                context.Response.OutputStream.Close();
            }
            catch (HttpListenerException) { } // the client went away
        }
    }
}
