// Stand-in for the xsp4 web server. Debian's mono-xsp4 4.2 does not start on Mono 6.8 (its server
// class names TLS types that Mono.Security no longer has), so this small host serves one ASP.NET
// application with System.Web's own hosting (ApplicationHost) behind an HttpListener, and starts the
// application anew when ASP.NET unloads it or when its bin/ holds a newer assembly. It takes xsp4's
// options: --address, --port, --applications /vpath:physicalpath. HTTP only, one application.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Threading;
using System.Web;
using System.Web.Hosting;

namespace Xsp4StandIn
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            string address = "127.0.0.1", port = "8080", applications = null;
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                if (args[i] == "--address") address = args[i + 1];
                else if (args[i] == "--port") port = args[i + 1];
                else if (args[i] == "--applications") applications = args[i + 1];
            }
            // With no --applications the host stops with a usage message and exit code 1, where
            // xsp4 would serve the current directory as the application at /.
            if (applications == null)
            {
                Console.Error.WriteLine("usage: Xsp4StandIn.exe [--address A] [--port P] --applications /vpath:physicalpath");
                return 1;
            }
            int colon = applications.IndexOf(':');
            string virtualPath = applications.Substring(0, colon).TrimEnd('/');
            string physicalPath = Path.GetFullPath(applications.Substring(colon + 1));
            HttpListener listener = new HttpListener();
            listener.Prefixes.Add(string.Format("http://{0}:{1}/", address, port));
            listener.Start();
            Console.WriteLine("Listening on http://{0}:{1}{2}/", address, port, virtualPath);
            Host host = null;
            DateTime loaded = DateTime.MinValue;
            object hostLock = new object();
            while (true)
            {
                HttpListenerContext context = listener.GetContext();
                ThreadPool.QueueUserWorkItem(_ =>
                {
                    try
                    {
                        Request request = new Request(context, virtualPath);
                        if (request.Path == null)
                        {
                            context.Response.StatusCode = 404;
                            context.Response.Close();
                            return;
                        }
                        Response response = null;
                        for (int attempt = 0; response == null; attempt++)
                        {
                            Host current;
                            lock (hostLock)
                            {
                                if (host != null && BinChangedSince(physicalPath, loaded))
                                {
                                    // A new build of the application's assemblies: start it anew, as xsp4 does.
                                    try { host.Unload(); } catch (Exception) { }
                                    host = null;
                                }
                                if (host == null)
                                {
                                    loaded = DateTime.UtcNow;
                                    host = (Host)ApplicationHost.CreateApplicationHost(typeof(Host), virtualPath, physicalPath);
                                }
                                current = host;
                            }
                            try
                            {
                                response = current.Process(request, virtualPath, physicalPath);
                            }
                            catch (Exception ex) when (attempt == 0 && (ex is AppDomainUnloadedException || ex is System.Runtime.Remoting.RemotingException))
                            {
                                // ASP.NET unloaded the application (its bin/ or web.config changed): start it anew.
                                lock (hostLock) { if (host == current) host = null; }
                            }
                        }
                        response.WriteTo(context.Response);
                    }
                    catch (Exception ex)
                    {
                        Console.Error.WriteLine(ex);
                        context.Response.StatusCode = 500;
                        context.Response.Close();
                    }
                });
            }
        }

        private static bool BinChangedSince(string physicalPath, DateTime loaded)
        {
            foreach (string file in Directory.GetFiles(Path.Combine(physicalPath, "bin"), "*.dll"))
            {
                if (File.GetLastWriteTimeUtc(file) > loaded) return true;
            }
            return false;
        }
    }

    /// <summary>What ASP.NET needs of an HTTP request, carried into the application's domain.</summary>
    [Serializable]
    public class Request
    {
        public string Method, RawUrl, Path, Query, Host, ProtocolVersion, RemoteAddress, LocalAddress;
        public int RemotePort, LocalPort;
        public string[][] Headers;
        public byte[] Body;

        /// <summary>The path keeps the application's own spelling of its virtual path, which a URL
        /// may spell in another case (as IIS allows); Path is null for a URL outside the application.</summary>
        public Request(HttpListenerContext context, string virtualPath)
        {
            HttpListenerRequest r = context.Request;
            Method = r.HttpMethod;
            string path = r.Url.AbsolutePath;
            bool inside = path.StartsWith(virtualPath + "/", StringComparison.OrdinalIgnoreCase) || string.Equals(path, virtualPath, StringComparison.OrdinalIgnoreCase);
            Path = inside ? virtualPath + path.Substring(virtualPath.Length) : null;
            RawUrl = inside ? virtualPath + r.RawUrl.Substring(virtualPath.Length) : r.RawUrl;
            Query = r.Url.Query.TrimStart('?');
            Host = r.Url.Host;
            ProtocolVersion = r.ProtocolVersion.ToString();
            RemoteAddress = r.RemoteEndPoint.Address.ToString();
            RemotePort = r.RemoteEndPoint.Port;
            LocalAddress = r.LocalEndPoint.Address.ToString();
            LocalPort = r.LocalEndPoint.Port;
            List<string[]> headers = new List<string[]>();
            foreach (string name in r.Headers.AllKeys) headers.Add(new[] { name, r.Headers[name] });
            Headers = headers.ToArray();
            using (MemoryStream input = new MemoryStream())
            {
                r.InputStream.CopyTo(input);
                Body = input.ToArray();
            }
        }

        public string Header(string name)
        {
            foreach (string[] header in Headers)
            {
                if (string.Equals(header[0], name, StringComparison.OrdinalIgnoreCase)) return header[1];
            }
            return null;
        }
    }

    /// <summary>ASP.NET's answer, carried back out of the application's domain.</summary>
    [Serializable]
    public class Response
    {
        public int Status = 200;
        public string StatusDescription = "OK";
        public List<string[]> Headers = new List<string[]>();
        public byte[] Body;

        public void WriteTo(HttpListenerResponse response)
        {
            response.StatusCode = Status;
            response.StatusDescription = StatusDescription;
            foreach (string[] header in Headers)
            {
                if (string.Equals(header[0], "Content-Type", StringComparison.OrdinalIgnoreCase)) response.ContentType = header[1];
                else response.AddHeader(header[0], header[1]);
            }
            response.ContentLength64 = Body.Length;
            response.OutputStream.Write(Body, 0, Body.Length);
            response.Close();
        }
    }

    /// <summary>Lives in the application's domain: runs one request through ASP.NET.</summary>
    public class Host : MarshalByRefObject
    {
        public override object InitializeLifetimeService()
        {
            return null;
        }

        public void Unload()
        {
            HttpRuntime.UnloadAppDomain();
        }

        public Response Process(Request request, string virtualPath, string physicalPath)
        {
            ListenerWorkerRequest worker = new ListenerWorkerRequest(request, virtualPath, physicalPath);
            HttpRuntime.ProcessRequest(worker);
            worker.Done.WaitOne();
            return worker.Response;
        }
    }

    /// <summary>One HTTP request, as ASP.NET reads it and writes its answer.</summary>
    public class ListenerWorkerRequest : SimpleWorkerRequest
    {
        private static readonly string[] handlerExtensions = { ".asmx", ".aspx", ".ashx", ".axd" };
        private readonly Request request;
        private readonly string virtualPath;
        private readonly string filePath;
        private readonly string pathInfo;
        private readonly byte[] body;
        private readonly MemoryStream output = new MemoryStream();
        public readonly Response Response = new Response();
        public readonly ManualResetEvent Done = new ManualResetEvent(false);

        public ListenerWorkerRequest(Request request, string virtualPath, string physicalPath)
            : base(virtualPath, physicalPath, "", request.Query, TextWriter.Null)
        {
            this.request = request;
            this.virtualPath = virtualPath;
            string path = request.Path;
            filePath = path;
            pathInfo = "";
            foreach (string extension in handlerExtensions)
            {
                int at = path.IndexOf(extension + "/", StringComparison.OrdinalIgnoreCase);
                if (at >= 0)
                {
                    filePath = path.Substring(0, at + extension.Length);
                    pathInfo = path.Substring(at + extension.Length);
                    break;
                }
            }
            body = request.Body;
        }

        public override string GetUriPath() { return request.Path; }
        public override string GetFilePath() { return filePath; }
        public override string GetPathInfo() { return pathInfo; }
        public override string GetFilePathTranslated() { return MapPath(filePath); }
        public override string GetRawUrl() { return request.RawUrl; }
        public override string GetHttpVerbName() { return request.Method; }
        public override string GetHttpVersion() { return "HTTP/" + request.ProtocolVersion; }
        public override string GetRemoteAddress() { return request.RemoteAddress; }
        public override int GetRemotePort() { return request.RemotePort; }
        public override string GetLocalAddress() { return request.LocalAddress; }
        public override int GetLocalPort() { return request.LocalPort; }
        public override string GetServerName() { return request.Host; }

        public override string MapPath(string path)
        {
            string relative = path.StartsWith(virtualPath, StringComparison.OrdinalIgnoreCase) ? path.Substring(virtualPath.Length) : path;
            return Path.Combine(GetAppPathTranslated(), relative.TrimStart('/').Replace('/', Path.DirectorySeparatorChar));
        }

        public override string GetKnownRequestHeader(int index)
        {
            return request.Header(GetKnownRequestHeaderName(index));
        }

        public override string GetUnknownRequestHeader(string name)
        {
            return request.Header(name);
        }

        public override string[][] GetUnknownRequestHeaders()
        {
            List<string[]> headers = new List<string[]>();
            foreach (string[] header in request.Headers)
            {
                if (GetKnownRequestHeaderIndex(header[0]) < 0) headers.Add(header);
            }
            return headers.ToArray();
        }

        public override byte[] GetPreloadedEntityBody() { return body; }
        public override int GetPreloadedEntityBodyLength() { return body.Length; }
        public override int GetTotalEntityBodyLength() { return body.Length; }
        public override bool IsEntireEntityBodyIsPreloaded() { return true; }
        public override int ReadEntityBody(byte[] buffer, int size) { return 0; }

        public override void SendStatus(int statusCode, string statusDescription)
        {
            Response.Status = statusCode;
            Response.StatusDescription = statusDescription;
        }

        public override void SendKnownResponseHeader(int index, string value)
        {
            SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value);
        }

        public override void SendUnknownResponseHeader(string name, string value)
        {
            if (string.Equals(name, "Content-Length", StringComparison.OrdinalIgnoreCase) || string.Equals(name, "Transfer-Encoding", StringComparison.OrdinalIgnoreCase)) return;
            Response.Headers.Add(new[] { name, value });
        }

        public override void SendResponseFromMemory(byte[] data, int length)
        {
            output.Write(data, 0, length);
        }

        public override void SendResponseFromFile(string filename, long offset, long length)
        {
            using (FileStream file = File.OpenRead(filename))
            {
                file.Seek(offset, SeekOrigin.Begin);
                byte[] data = new byte[length < 0 ? file.Length - offset : length];
                int read = file.Read(data, 0, data.Length);
                output.Write(data, 0, read);
            }
        }

        public override void SendResponseFromFile(IntPtr handle, long offset, long length)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Flushes do nothing here: the whole answer stays in memory until EndOfRequest and goes
        /// out in one piece with its length set in WriteTo, so unlike xsp4 a client gets no part of
        /// a long or streamed answer before the handler ends.
        /// </summary>
        public override void FlushResponse(bool finalFlush)
        {
        }

        public override void EndOfRequest()
        {
            Response.Body = output.ToArray();
            Done.Set();
        }
    }
}
