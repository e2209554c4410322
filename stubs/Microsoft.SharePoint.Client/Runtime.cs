// Replacement of Microsoft.SharePoint.Client (the SharePoint client object model), which no registry
// serves. Only the members that 002/003 call. ClientContext queues loads and operations as object
// paths; ExecuteQuery sends them as one XML batch to the site stand-in (stubs/SharePointServer,
// POST <site>/_vti_bin/client.svc/ProcessQuery) and fills the loaded objects from its answer.
// File.SaveBinaryDirect / OpenBinaryDirect are plain HTTP PUT / GET of the file's URL.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Linq.Expressions;
using System.Net;
using System.Text;
using System.Xml.Linq;

namespace Microsoft.SharePoint.Client
{
    /// <summary>
    /// ClientContext keeps the queued operations and their fill callbacks in two parallel lists;
    /// ExecuteQuery takes both under one lock, posts them as one batch, and hands the i-th result
    /// to the i-th callback. ClientAuthenticationMode has only Default here, and setting
    /// AuthenticationMode changes nothing.
    /// </summary>
    public enum ClientAuthenticationMode { Default = 0 }

    /// <summary>Thrown by SaveBinaryDirect when the file exists and overwrite is False.</summary>
    public class ClientRequestException : Exception
    {
        internal ClientRequestException(string message) : base(message) { }
    }

    public class ClientRuntimeContext
    {
        private readonly List<XElement> _ops = new List<XElement>();
        private readonly List<Action<XElement>> _fills = new List<Action<XElement>>();

        internal ClientRuntimeContext(string url) { Url = url.TrimEnd('/'); }

        public string Url { get; }
        /// <summary>
        /// Credentials are never sent for authentication here; they only name the user in the
        /// X-SP-User header, and without them the process's domain and user name are used.
        /// </summary>
        public ICredentials Credentials { get; set; }

        public void Load<T>(T clientObject, params Expression<Func<T, object>>[] retrievals) where T : ClientObject
        {
            // The retrieval expressions are ignored: the whole object is always loaded, where the
            // library loads only the properties they name.
            Queue(new XElement("Load", clientObject.PathXml()), clientObject.Fill);
        }

        public T CastTo<T>(ClientObject obj) where T : ClientObject
        {
            var t = ClientObject.Create<T>(obj.Context, obj.Path);
            if (obj.Data != null) t.Fill(obj.Data);
            return t;
        }

        internal void Queue(XElement op, Action<XElement> fill = null)
        {
            lock (_ops) { _ops.Add(op); _fills.Add(fill); }
        }

        /// <summary>Sends the queued requests; throws when the site answers with an error
        /// (missing list, item, folder, file, field or group).</summary>
        public void ExecuteQuery()
        {
            XElement[] ops; Action<XElement>[] fills;
            lock (_ops) { ops = _ops.ToArray(); fills = _fills.ToArray(); _ops.Clear(); _fills.Clear(); }
            var req = Request(Url + "/_vti_bin/client.svc/ProcessQuery", "POST");
            req.ContentType = "text/xml; charset=utf-8";
            var body = Encoding.UTF8.GetBytes(new XElement("Batch", ops).ToString(SaveOptions.DisableFormatting));
            using (var s = req.GetRequestStream()) s.Write(body, 0, body.Length);
            var results = XElement.Parse(Send(req, out _)).Elements("R").ToList();
            for (int i = 0; i < fills.Length && i < results.Count; i++)
            {
                var data = results[i].Elements().FirstOrDefault();
                if (fills[i] != null && data != null) fills[i](data);
            }
        }

        internal HttpWebRequest Request(string url, string method)
        {
            var req = (HttpWebRequest)WebRequest.Create(url);
            req.Method = method;
            req.Headers["X-SP-User"] = LoginName;
            return req;
        }

        /// <summary>The login the site stand-in records as editor or check-out user.</summary>
        internal string LoginName
        {
            get
            {
                var nc = Credentials as NetworkCredential;
                if (nc != null && !string.IsNullOrEmpty(nc.UserName))
                    return string.IsNullOrEmpty(nc.Domain) ? nc.UserName : nc.Domain + "\\" + nc.UserName;
                return Environment.UserDomainName + "\\" + Environment.UserName;
            }
        }

        /// <summary>Returns the answer's text; an HTTP error becomes an exception carrying the
        /// site's message (the status code is passed out for the caller's own choice).</summary>
        internal static string Send(HttpWebRequest req, out HttpStatusCode status)
        {
            try
            {
                using (var resp = (HttpWebResponse)req.GetResponse())
                using (var r = new StreamReader(resp.GetResponseStream(), Encoding.UTF8))
                {
                    status = resp.StatusCode;
                    return r.ReadToEnd();
                }
            }
            catch (WebException ex) when (ex.Response is HttpWebResponse resp)
            {
                string text;
                using (var r = new StreamReader(resp.GetResponseStream(), Encoding.UTF8)) text = r.ReadToEnd();
                status = resp.StatusCode;
                try { text = XElement.Parse(text).Value; } catch { }
                throw new ServerError(status, text);
            }
        }
    }

    /// <summary>
    /// Site errors surface as this InvalidOperationException, not as the library's ServerException.
    /// </summary>
    internal class ServerError : InvalidOperationException
    {
        internal readonly HttpStatusCode Status;
        internal ServerError(HttpStatusCode status, string message) : base(message) { Status = status; }
    }

    public class ClientContext : ClientRuntimeContext
    {
        private Web _web;
        public ClientContext(string webFullUrl) : base(webFullUrl) { }
        public Web Web => _web ?? (_web = ClientObject.Create<Web>(this, Path.Root.Add("web")));
        public ClientAuthenticationMode AuthenticationMode { get; set; }
    }

    /// <summary>How the site finds an object: a list of (kind, argument) steps.</summary>
    internal sealed class Path
    {
        internal static readonly Path Root = new Path(new List<KeyValuePair<string, string>>());
        internal readonly List<KeyValuePair<string, string>> Steps;
        private Path(List<KeyValuePair<string, string>> steps) { Steps = steps; }
        internal Path Add(string kind, string arg = "")
        {
            var l = new List<KeyValuePair<string, string>>(Steps) { new KeyValuePair<string, string>(kind, arg) };
            return new Path(l);
        }
        internal Path Parent() => new Path(Steps.Take(Steps.Count - 1).ToList());
        internal Path Replace(string kind, string arg) => Parent().Add(kind, arg);
        internal XElement ToXml() => new XElement("P", Steps.Select(s => new XElement("S", new XAttribute("k", s.Key), new XAttribute("a", s.Value))));
    }

    public class ClientObject
    {
        internal Path Path;
        internal XElement Data;
        public ClientRuntimeContext Context { get; internal set; }

        internal static T Create<T>(ClientRuntimeContext ctx, Path path) where T : ClientObject
        {
            var t = (T)Activator.CreateInstance(typeof(T), true);
            t.Context = ctx; t.Path = path;
            return t;
        }
        private readonly Dictionary<string, ClientObject> _children = new Dictionary<string, ClientObject>();
        /// <summary>The same child object on every call, so that what Load fills is what the caller reads.</summary>
        internal T Child<T>(string kind, string arg = "") where T : ClientObject
        {
            lock (_children)
            {
                if (!_children.TryGetValue(kind + "\u0001" + arg, out var c)) _children[kind + "\u0001" + arg] = c = Create<T>(Context, Path.Add(kind, arg));
                return (T)c;
            }
        }
        internal XElement PathXml() => Path.ToXml();
        internal void Call(string method, params object[] args)
        {
            Context.Queue(new XElement("Call", new XAttribute("m", method), PathXml(),
                args.Select(a => a is XElement x ? x : new XElement("A", a is bool b ? (b ? "true" : "false") : Convert.ToString(a)))));
        }
        internal virtual void Fill(XElement data) { Data = data; }
        /// <summary>
        /// A property read before its object is loaded gives an empty string here, and so zero or
        /// false through the callers, where the library throws
        /// PropertyOrFieldNotInitializedException.
        /// </summary>
        internal string Attr(string name) => (string)Data?.Attribute(name) ?? "";
        internal bool Flag(string name) => Attr(name) == "true";
    }

    public class ClientObjectCollection<T> : ClientObject, IEnumerable<T> where T : ClientObject
    {
        internal readonly List<T> Items = new List<T>();
        internal virtual Path ChildPath(XElement e) => Path.Add("child", (string)e.Attribute("id"));
        internal override void Fill(XElement data)
        {
            base.Fill(data);
            Items.Clear();
            foreach (var e in data.Elements("O"))
            {
                var t = (T)Activator.CreateInstance(TypeOf(e), true);
                t.Context = Context; t.Path = ChildPath(e);
                t.Fill(e);
                Items.Add(t);
            }
        }
        internal virtual Type TypeOf(XElement e) => typeof(T);
        /// <summary>
        /// An unloaded collection enumerates as empty here, where the library throws
        /// CollectionNotInitializedException.
        /// </summary>
        public IEnumerator<T> GetEnumerator() => Items.GetEnumerator();
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>Typed field values as the site sends them (t = type, v = value).</summary>
    internal static class Values
    {
        internal static object Read(XElement v)
        {
            string t = (string)v.Attribute("t"), s = v.Value;
            switch (t)
            {
                case "n": return null;
                case "i": return int.Parse(s);
                case "d": return double.Parse(s, System.Globalization.CultureInfo.InvariantCulture);
                case "b": return s == "true";
                case "dt": return DateTime.Parse(s, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.RoundtripKind);
                case "l": return new FieldLookupValue { LookupId = (int)v.Attribute("id"), LookupValue = s };
                case "u": return new FieldUserValue { LookupId = (int)v.Attribute("id"), LookupValue = s };
                case "lm": return v.Elements("v").Select(x => new FieldLookupValue { LookupId = (int)x.Attribute("id"), LookupValue = x.Value }).ToArray();
                case "url": return new FieldUrlValue { Url = s };
                case "ms": return v.Elements("v").Select(x => x.Value).ToArray();
                default: return s;
            }
        }
    }
}
