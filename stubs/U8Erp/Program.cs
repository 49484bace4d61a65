// Stand-in for the organization's back system (the ERP). The ERP is a host program that is not rebuilt
// here: this is a plain stand-in that lets the head office's jobs that go through it run. It listens on
// the address and port of settings.json beside it, where the head office's connparam ServerName points,
// and answers what the head office posts: the ERP's EAI import (POST /U8eai/import.asp, one <ufinterface>
// document, told apart by its roottag and proc) and the e-invoice service's token
// (/TIService/TI_Service.asmx/UpGetToken_VatInovice_One). Its data (credit customers and their limits,
// orders, stocks, what is uploaded to it and the states sent) is its own database U8Erp on the SQL
// Server stand-in, made by its start script from the scripts in Data/.
// Each request goes to the first ErpHandler (any class of this assembly deriving from it) that handles it;
// a handler is added in a file of its own, with no change here.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using Newtonsoft.Json.Linq;
using System.Threading;
using System.Web;
using System.Xml;

namespace U8ErpStandIn
{
    public static class Program
    {
        private static List<ErpHandler> handlers;

        public static int Main(string[] args)
        {
            JObject settings = JObject.Parse(File.ReadAllText(args.Length > 0 ? args[0] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "stubs", "U8Erp", "settings.json")));
            Erp.ConnectionString = (string)settings["ConnectionString"];
            handlers = typeof(ErpHandler).Assembly.GetTypes()
                .Where(t => t.IsSubclassOf(typeof(ErpHandler)) && !t.IsAbstract)
                .Select(t => (ErpHandler)Activator.CreateInstance(t)).ToList();
            HttpListener listener = new HttpListener();
            listener.Prefixes.Add(string.Format("http://{0}:{1}/", settings["Address"], settings["Port"]));
            listener.Start();
            Console.WriteLine("ERP stand-in listening on " + listener.Prefixes.First());
            while (true)
            {
                HttpListenerContext context = listener.GetContext();
                ThreadPool.QueueUserWorkItem(_ => Serve(context));
            }
        }

        private static void Serve(HttpListenerContext context)
        {
            string answer;
            int status = 200;
            try
            {
                ErpRequest request = new ErpRequest(context.Request);
                Console.WriteLine(DateTime.Now.ToString("HH:mm:ss") + " " + request.Path + " " + request.RootTag + " " + request.Proc);
                ErpHandler handler = handlers.FirstOrDefault(h => h.Handles(request));
                if (handler != null) answer = handler.Answer(request);
                else if (request.Document != null) answer = ErpHandler.Return(request, "", "-1", "不支持的业务：" + request.RootTag + " " + request.Proc);
                else { status = 404; answer = "not found"; }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex);
                status = 500;
                answer = ex.Message;
            }
            byte[] bytes = Encoding.UTF8.GetBytes(answer ?? "");
            context.Response.StatusCode = status;
            context.Response.ContentType = "text/xml; charset=utf-8";
            context.Response.ContentLength64 = bytes.Length;
            context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            context.Response.Close();
        }
    }

    /// <summary>One request: its path, its query string, its body and, for the EAI, its ufinterface document.</summary>
    public class ErpRequest
    {
        public string Path;
        public NameValueCollection Query;
        public string Body;
        public XmlElement Document;

        public ErpRequest(HttpListenerRequest request)
        {
            Path = request.Url.AbsolutePath;
            Query = HttpUtility.ParseQueryString(request.Url.Query);
            using (StreamReader reader = new StreamReader(request.InputStream, Encoding.UTF8))
            {
                Body = reader.ReadToEnd();
            }
            if (Path.Equals("/U8eai/import.asp", StringComparison.OrdinalIgnoreCase) && Body.TrimStart().StartsWith("<"))
            {
                XmlDocument xml = new XmlDocument();
                xml.LoadXml(Body);
                Document = xml.DocumentElement;
            }
        }

        public string RootTag { get { return Document == null ? null : Document.GetAttribute("roottag"); } }

        public string Proc { get { return Document == null ? null : Document.GetAttribute("proc"); } }

        /// <summary>Whether this is an EAI document of that roottag (and proc, where one is given).</summary>
        public bool IsEai(string rootTag, string proc = null)
        {
            return Document != null && string.Equals(RootTag, rootTag, StringComparison.OrdinalIgnoreCase)
                && (proc == null || string.Equals(Proc, proc, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>A field of a form body (name=value&amp;...), as the e-invoice posts send it; the value unescaped.</summary>
        public string Form(string name)
        {
            foreach (string pair in Body.Split('&'))
            {
                int i = pair.IndexOf('=');
                if (i > 0 && pair.Substring(0, i) == name) return HttpUtility.UrlDecode(pair.Substring(i + 1));
            }
            return null;
        }
    }

    public abstract class ErpHandler
    {
        public abstract bool Handles(ErpRequest request);

        public abstract string Answer(ErpRequest request);

        /// <summary>
        /// The EAI's answer to a document: roottag return with one item (succeed 0 is done, else dsc says why);
        /// the state is kept in EAI_TRACE under the business key, as the head office's status query reads it.
        /// </summary>
        public static string Return(ErpRequest request, string key, string succeed, string dsc)
        {
            XmlDocument xml = new XmlDocument();
            XmlElement root = xml.CreateElement("ufinterface");
            xml.AppendChild(root);
            root.SetAttribute("sender", "u8");
            root.SetAttribute("receiver", request.Document.GetAttribute("sender"));
            root.SetAttribute("roottag", "return");
            root.SetAttribute("docid", request.Document.GetAttribute("docid"));
            root.SetAttribute("proc", request.Proc);
            XmlElement item = xml.CreateElement("item");
            root.AppendChild(item);
            item.SetAttribute("key", key);
            item.SetAttribute("succeed", succeed);
            item.SetAttribute("dsc", dsc);
            Erp.Execute("INSERT INTO EAI_TRACE (BizDataKey, cRootTag, cProc, cSender, EventResult, EventTime) VALUES (@p0, @p1, @p2, @p3, @p4, GETDATE())",
                key, request.RootTag, request.Proc, request.Document.GetAttribute("sender"), item.OuterXml);
            return "<?xml version=\"1.0\" encoding=\"utf-8\"?>" + root.OuterXml;
        }
    }

    /// <summary>The stand-in's own database, U8Erp (settings.json ConnectionString).</summary>
    public static class Erp
    {
        public static string ConnectionString;

        public static DataTable Query(string sql, params object[] args)
        {
            using (SqlConnection connection = new SqlConnection(ConnectionString))
            using (SqlDataAdapter adapter = new SqlDataAdapter(Command(connection, sql, args)))
            {
                DataTable table = new DataTable("Table");
                adapter.Fill(table);
                return table;
            }
        }

        public static int Execute(string sql, params object[] args)
        {
            using (SqlConnection connection = new SqlConnection(ConnectionString))
            {
                connection.Open();
                return Command(connection, sql, args).ExecuteNonQuery();
            }
        }

        private static SqlCommand Command(SqlConnection connection, string sql, object[] args)
        {
            SqlCommand command = new SqlCommand(sql, connection);
            for (int i = 0; i < args.Length; i++) command.Parameters.AddWithValue("@p" + i, args[i] ?? DBNull.Value);
            return command;
        }
    }
}
