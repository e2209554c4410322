// Plain stand-in of a SharePoint site (the real server cannot be had here), for 002/003 and the
// Microsoft.SharePoint.Client replacement in stubs/. Usage: SharePointServer <port> [dataFolder].
// Binds 127.0.0.1 only. The site lives at the root of its host; a list's URL is "/" + its title.
// State: <dataFolder>/site.xml (lists, fields, content types, items with their metadata, versions
// and role assignments, site groups, users, term sets; seeded from site.xml beside the program),
// file contents under <dataFolder>/<List>/..., old versions under <dataFolder>/_vti_history/.
// Endpoints: POST /_vti_bin/client.svc/ProcessQuery (the CSOM replacement's XML batch),
// /_vti_bin/lists.asmx GetList, /_vti_bin/taxonomyclientservice.asmx GetTermSets,
// /_vti_bin/search.asmx QueryEx (SOAP 1.1), GET / PUT of file URLs, GET of /_vti_history/<n>/...
// Versions: every save of an existing file and every check-in keeps the previous version (with its
// content) when the list has versioning on, and raises the major number.
using System.Data;
using System.Globalization;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml.Linq;

/// <summary>
/// One HttpListener loop hands each request to a task; Handle runs all work behind one lock,
/// dispatches by method and path, and saves site.xml after any request other than GET. CSOM batches
/// are resolved step by step from object paths into list, item and other targets, and errors become
/// HTTP status codes with an XML Error body.
/// </summary>
static class Program
{
    static XElement Site;
    static string Data;
    static readonly object Gate = new();
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    static string Base;

    static void Main(string[] args)
    {
        int port = args.Length > 0 ? int.Parse(args[0]) : 18080;
        Data = args.Length > 1 ? args[1] : "/tmp/backend-stubs/sharepoint";
        Directory.CreateDirectory(Data);
        var state = Path.Combine(Data, "site.xml");
        Site = XElement.Load(File.Exists(state) ? state : Path.Combine(AppContext.BaseDirectory, "site.xml"));
        Base = "http://127.0.0.1:" + port;
        var listener = new HttpListener();
        listener.Prefixes.Add(Base + "/");
        listener.Start();
        Console.WriteLine("SharePoint site stand-in on " + Base + ", data in " + Data);
        while (true)
        {
            var ctx = listener.GetContext();
            Task.Run(() => Handle(ctx));
        }
    }

    class SpError : Exception
    {
        public int Status;
        public SpError(string m, int status = 500) : base(m) { Status = status; }
    }

    static void Handle(HttpListenerContext ctx)
    {
        var req = ctx.Request; var resp = ctx.Response;
        byte[] body; string type = "text/xml; charset=utf-8"; int status = 200;
        try
        {
            // The user is whatever the X-SP-User header names, with no authentication, unlike a
            // real site.
            var user = req.Headers["X-SP-User"] ?? "SHAREPOINT\\system";
            var path = Uri.UnescapeDataString(req.Url.AbsolutePath);
            byte[] input; using (var ms = new MemoryStream()) { req.InputStream.CopyTo(ms); input = ms.ToArray(); }
            lock (Gate)
            {
                if (req.HttpMethod == "POST" && path.EndsWith("/_vti_bin/client.svc/ProcessQuery", StringComparison.OrdinalIgnoreCase))
                    body = Utf8(Batch(XElement.Parse(Encoding.UTF8.GetString(input)), user).ToString(SaveOptions.DisableFormatting));
                else if (req.HttpMethod == "POST" && path.EndsWith(".asmx", StringComparison.OrdinalIgnoreCase))
                    body = Utf8(Soap(path, XElement.Parse(Encoding.UTF8.GetString(input)), out status));
                else if (req.HttpMethod == "PUT")
                { Put(path, input, req.Headers["Overwrite"] != "F", user); body = Array.Empty<byte>(); status = 201; }
                else if (req.HttpMethod == "GET")
                { body = Get(path); type = "application/octet-stream"; }
                else throw new SpError("Not supported", 405);
                if (req.HttpMethod != "GET") Save();
            }
        }
        catch (Exception ex)
        {
            status = ex is SpError se ? se.Status : 500;
            body = Utf8(new XElement("Error", ex.Message).ToString());
        }
        resp.StatusCode = status; resp.ContentType = type; resp.ContentLength64 = body.Length;
        resp.OutputStream.Write(body); resp.Close();
    }

    static byte[] Utf8(string s) => Encoding.UTF8.GetBytes(s);
    static void Save() => Site.Save(Path.Combine(Data, "site.xml"));

    // ---------------- model helpers ----------------
    static string A(XElement e, string n, string d = "") => (string)e.Attribute(n) ?? d;
    static IEnumerable<XElement> Lists => Site.Elements("List");
    static XElement ListByTitle(string t) => Lists.FirstOrDefault(l => string.Equals(A(l, "Title"), t, StringComparison.OrdinalIgnoreCase))
        ?? throw new SpError($"List '{t}' does not exist at site with URL '{Base}'.", 404);
    static XElement ListById(string id) => Lists.FirstOrDefault(l => Guid.Parse(A(l, "Id")) == Guid.Parse(id))
        ?? throw new SpError($"List '{id}' does not exist at site with URL '{Base}'.", 404);
    static bool IsLibrary(XElement list) => A(list, "BaseType") == "1";
    static bool IsFolder(XElement item) => A(item, "Folder") == "true";
    static string ListUrl(XElement list) => "/" + A(list, "Title");
    static string DirUrl(XElement list, XElement item) => ListUrl(list) + (A(item, "Dir") == "" ? "" : "/" + A(item, "Dir"));
    static string FileRef(XElement list, XElement item) => DirUrl(list, item) + "/" + A(item, "Leaf");
    static string RelPath(XElement item) => (A(item, "Dir") == "" ? "" : A(item, "Dir") + "/") + A(item, "Leaf");
    static string ContentPath(XElement list, XElement item) => Path.Combine(Data, A(list, "Title"), RelPath(item));
    static string VersionPath(XElement list, XElement item, string label) => Path.Combine(Data, "_vti_history", A(list, "Id"), A(item, "Id"), label);
    static string Now() => DateTime.Now.ToString("s", Inv);

    static XElement Item(XElement list, int id) => list.Elements("Item").FirstOrDefault(i => A(i, "Id") == id.ToString(Inv))
        ?? throw new SpError("Item does not exist. It may have been deleted by another user.", 404);

    /// <summary>Finds a file or folder by its server-relative URL ("/List/dir/name").</summary>
    static (XElement list, XElement item) ByUrl(string url)
    {
        var parts = url.Trim('/').Split('/');
        var list = Lists.FirstOrDefault(l => string.Equals(A(l, "Title"), parts[0], StringComparison.OrdinalIgnoreCase));
        if (list == null) return (null, null);
        var rel = string.Join("/", parts.Skip(1));
        return (list, rel == "" ? null : list.Elements("Item").FirstOrDefault(i => string.Equals(RelPath(i), rel, StringComparison.OrdinalIgnoreCase)));
    }

    static int UserId(string login)
    {
        var users = Site.Element("Users") ?? new XElement("Users");
        if (users.Parent == null) Site.Add(users);
        var u = users.Elements("User").FirstOrDefault(x => string.Equals(A(x, "Login"), login, StringComparison.OrdinalIgnoreCase));
        if (u == null) users.Add(u = new XElement("User", new XAttribute("Id", 100 + users.Elements().Count()), new XAttribute("Login", login)));
        return int.Parse(A(u, "Id"));
    }

    static int NextId(XElement list)
    {
        int id = int.Parse(A(list, "NextId", "1"));
        list.SetAttributeValue("NextId", id + 1);
        return id;
    }

    static XElement NewItem(XElement list, string dir, string leaf, bool folder, string user)
    {
        var id = NextId(list);
        var ct = folder ? "0x0120" : (list.Elements("ContentType").Select(c => A(c, "Id")).FirstOrDefault(c => !c.StartsWith("0x0120")) ?? "0x01");
        var item = new XElement("Item", new XAttribute("Id", id), new XAttribute("Dir", dir), new XAttribute("Leaf", leaf ?? id + "_.000"),
            new XAttribute("Folder", folder ? "true" : "false"), new XAttribute("Ct", ct), new XAttribute("Created", Now()), new XAttribute("Modified", Now()),
            new XAttribute("Author", user), new XAttribute("Editor", user), new XAttribute("Version", "1.0"));
        list.Add(item);
        return item;
    }

    // System columns every list has: name, title, type, hidden, read-only.
    static readonly (string n, string t, string type, bool hidden, bool ro)[] SystemFields =
    {
        ("ID", "ID", "Counter", false, true), ("Title", "Titel", "Text", false, false),
        ("ContentTypeId", "Inhaltstyp-ID", "ContentTypeId", true, false),
        ("Created", "Erstellt", "DateTime", false, true), ("Modified", "Geändert", "DateTime", false, true),
        ("Author", "Erstellt von", "User", false, true), ("Editor", "Geändert von", "User", false, true),
        ("FileRef", "URL-Pfad", "Lookup", true, true), ("FileLeafRef", "Name", "File", false, false),
        ("FileDirRef", "Pfad", "Lookup", true, true), ("FSObjType", "Elementtyp", "Lookup", true, true),
        ("File_x0020_Type", "Dateityp", "Text", true, true), ("File_x0020_Size", "Dateigröße", "Lookup", true, true),
        ("CheckoutUser", "Ausgecheckt von", "User", false, true), ("CheckedOutUserId", "ID des Benutzers, der das Element ausgecheckt hat", "Lookup", true, true),
        ("_UIVersionString", "Version", "Text", false, true),
    };

    static readonly Dictionary<string, int> Kinds = new()
    {
        ["Integer"] = 1, ["Text"] = 2, ["Note"] = 3, ["DateTime"] = 4, ["Counter"] = 5, ["Choice"] = 6, ["Lookup"] = 7,
        ["Boolean"] = 8, ["Number"] = 9, ["Currency"] = 10, ["URL"] = 11, ["MultiChoice"] = 15, ["File"] = 18, ["User"] = 20, ["ContentTypeId"] = 25,
    };

    static IEnumerable<XElement> AllFields(XElement list) =>
        SystemFields.Select(f => new XElement("Field", new XAttribute("Name", f.n), new XAttribute("Title", f.t), new XAttribute("Type", f.type),
            new XAttribute("Hidden", f.hidden ? "true" : "false"), new XAttribute("ReadOnly", f.ro ? "true" : "false"), new XAttribute("System", "true")))
        .Concat(list.Elements("Field"));

    static XElement FieldDef(XElement list, string name) =>
        AllFields(list).FirstOrDefault(f => string.Equals(A(f, "Name"), name, StringComparison.OrdinalIgnoreCase))
        ?? AllFields(list).FirstOrDefault(f => string.Equals(A(f, "Title", A(f, "Name")), name, StringComparison.OrdinalIgnoreCase))
        ?? throw new SpError($"Column '{name}' does not exist. It may have been deleted by another user.", 404);

    /// <summary>The stored or computed value of a column as text (null when empty).</summary>
    static string Raw(XElement list, XElement item, string field)
    {
        switch (field)
        {
            case "ID": return A(item, "Id");
            case "ContentTypeId": return A(item, "Ct");
            case "Created": return A(item, "Created");
            case "Modified": return A(item, "Modified");
            case "Author": return A(item, "Author");
            case "Editor": return A(item, "Editor");
            case "FileRef": return FileRef(list, item);
            case "FileLeafRef": return A(item, "Leaf");
            case "FileDirRef": return DirUrl(list, item);
            case "FSObjType": return IsFolder(item) ? "1" : "0";
            case "File_x0020_Type": return !IsLibrary(list) || IsFolder(item) ? null : Path.GetExtension(A(item, "Leaf")).TrimStart('.');
            case "File_x0020_Size": return !IsLibrary(list) || IsFolder(item) ? null : A(item, "Size", "0");
            case "CheckoutUser": case "CheckedOutUserId": var c = A(item, "CheckoutUser"); return c == "" ? null : c;
            case "_UIVersionString": return A(item, "Version");
        }
        var v = item.Elements("V").FirstOrDefault(x => A(x, "n") == field);
        return v == null || v.Value == "" ? null : v.Value;
    }

    static XElement LookupTarget(XElement field) =>
        Lists.FirstOrDefault(l => Guid.TryParse(A(field, "List"), out var g) && Guid.Parse(A(l, "Id")) == g)
        ?? Lists.FirstOrDefault(l => A(l, "Title") == A(field, "List"));

    static (int id, string text) Lookup(XElement field, string raw)
    {
        var p = raw.Split(";#");
        int.TryParse(p[0], out var id);
        if (p.Length > 1) return (id, p[1]);
        var target = LookupTarget(field);
        var ti = target?.Elements("Item").FirstOrDefault(i => A(i, "Id") == id.ToString(Inv));
        return (id, ti == null ? "" : Raw(target, ti, A(field, "ShowField", "Title")) ?? "");
    }

    /// <summary>A column's value typed for FieldValues (element v) and as text (element x).</summary>
    static (XElement v, XElement x) Value(XElement list, XElement item, XElement field)
    {
        string n = A(field, "Name"), raw = Raw(list, item, n), type = A(field, "Type");
        XElement V(string t, object val, params object[] more) => new("v", new XAttribute("n", n), new XAttribute("t", t), more, val);
        XElement X(string s) => new("x", new XAttribute("n", n), s ?? "");
        if (raw == null) return (V("n", null), X(""));
        switch (n == "CheckedOutUserId" ? "CheckedOut" : type)
        {
            case "Counter": case "Integer": return (V("i", raw), X(raw));
            case "Number": case "Currency":
                var d = double.Parse(raw, Inv); return (V("d", d.ToString("R", Inv)), X(d.ToString(Inv)));
            case "Boolean": var b = raw == "1" || raw.Equals("true", StringComparison.OrdinalIgnoreCase); return (V("b", b ? "true" : "false"), X(b ? "Ja" : "Nein"));
            case "DateTime":
                var dt = DateTime.Parse(raw, Inv); return (V("dt", dt.ToString("s", Inv)), X(dt.ToString("dd.MM.yyyy HH:mm", Inv)));
            case "User": return (V("u", raw, new XAttribute("id", UserId(raw))), X(raw));
            case "CheckedOut": var uid = UserId(raw).ToString(Inv); return (V("l", uid, new XAttribute("id", uid)), X(uid));
            case "Lookup":
                if (A(field, "System") == "true") return (V("s", raw), X(raw));
                if (A(field, "Mult") == "true")
                {
                    var vals = raw.Split(',', StringSplitOptions.RemoveEmptyEntries).Select(r => Lookup(field, r.Trim())).ToList();
                    return (V("lm", vals.Select(l => new XElement("v", new XAttribute("id", l.id), l.text))), X(string.Join("; ", vals.Select(l => l.text))));
                }
                var lk = Lookup(field, raw); return (V("l", lk.text, new XAttribute("id", lk.id)), X(lk.text));
            case "MultiChoice":
                var ch = raw.Split(";#", StringSplitOptions.RemoveEmptyEntries); return (V("ms", ch.Select(c => new XElement("v", c))), X(string.Join("; ", ch)));
            case "URL": return (V("url", raw.Split(", ")[0]), X(raw));
            default: return (V("s", raw), X(raw));
        }
    }

    // ---------------- serialisation for the CSOM replacement ----------------
    static XElement ListXml(XElement list, string name = "O") => new(name, new XAttribute("k", "list"), new XAttribute("id", "{" + A(list, "Id") + "}"),
        new XAttribute("title", A(list, "Title")), new XAttribute("basetype", A(list, "BaseType", "0")),
        new XAttribute("versioning", A(list, "EnableVersioning", "false")), new XAttribute("forcecheckout", A(list, "ForceCheckout", "false")),
        new XAttribute("allowct", A(list, "AllowContentTypes", "true")), new XAttribute("count", list.Elements("Item").Count()),
        new XAttribute("image", A(list, "ImageUrl", IsLibrary(list) ? "/_layouts/images/itdl.png" : "/_layouts/images/itgen.png")));

    static XElement CtXml(XElement list, string id, string name = "O")
    {
        var ct = list.Elements("ContentType").FirstOrDefault(c => A(c, "Id") == id);
        return new XElement(name, new XAttribute("id", id), new XAttribute("name", ct == null ? (id.StartsWith("0x0120") ? "Ordner" : "Element") : A(ct, "Name")),
            new XAttribute("description", ct == null ? "" : A(ct, "Description")));
    }

    static XElement ItemXml(XElement list, XElement item, ISet<string> viewFields = null)
    {
        var o = new XElement("O", new XAttribute("k", "item"), new XAttribute("id", A(item, "Id")));
        foreach (var f in AllFields(list))
        {
            if (viewFields != null && A(f, "System") != "true" && !viewFields.Contains(A(f, "Name"))) continue;
            var (v, x) = Value(list, item, f);
            o.Add(v, x);
        }
        o.Add(CtXml(list, A(item, "Ct"), "ct"), ListXml(list, "list"));
        return o;
    }

    static XElement FieldXml(XElement f)
    {
        var type = A(f, "Type");
        if (type == "Lookup" && A(f, "Mult") == "true") type = "LookupMulti";
        var target = type.StartsWith("Lookup") && A(f, "System") != "true" ? LookupTarget(f) : null;
        var o = new XElement("O", new XAttribute("k", "field"), new XAttribute("name", A(f, "Name")), new XAttribute("title", A(f, "Title", A(f, "Name"))),
            new XAttribute("type", type), new XAttribute("kind", Kinds.GetValueOrDefault(A(f, "Type"), 0)), new XAttribute("typename", A(f, "Type")),
            new XAttribute("hidden", A(f, "Hidden", "false")), new XAttribute("readonly", A(f, "ReadOnly", "false")),
            new XAttribute("candelete", A(f, "System") == "true" ? "false" : "true"), new XAttribute("description", A(f, "Description")),
            f.Elements("Choice").Select(c => new XElement("choice", c.Value)));
        if (f.Attribute("Default") != null) o.Add(new XAttribute("default", A(f, "Default")));
        if (target != null) o.Add(new XAttribute("lookuplist", "{" + A(target, "Id") + "}"), new XAttribute("lookupfield", A(f, "ShowField", "Title")));
        return o;
    }

    static XElement VersionsXml(XElement list, XElement item) => new("O", item.Elements("Ver").Select(v =>
    {
        var label = A(v, "Label").Split('.');
        var n = int.Parse(label[0]) * 512 + int.Parse(label[1]);
        return new XElement("O", new XAttribute("vid", n), new XAttribute("label", A(v, "Label")), new XAttribute("created", A(v, "Created")), new XAttribute("login", A(v, "By")),
            new XAttribute("id", UserId(A(v, "By"))), new XAttribute("comment", A(v, "Comment")), new XAttribute("url", $"_vti_history/{n}{FileRef(list, item)}"));
    }));

    // ---------------- CSOM batch ----------------
    record Target(string Kind, XElement List = null, XElement Item = null, XElement Other = null, string Arg = null);

    static Target Resolve(XElement p)
    {
        Target t = new("root");
        foreach (var s in p.Elements("S"))
        {
            string k = A(s, "k"), a = A(s, "a");
            t = k switch
            {
                "web" => new Target("web"),
                "lists" => new Target("lists"),
                "parentweb" => new Target("web"),
                "groups" => new Target("groups"),
                "roledefs" => new Target("roledefs"),
                "list" => new Target("list", ListByTitle(a)),
                "listid" => new Target("list", ListById(a.Trim('{', '}'))),
                "group" => new Target("group", Other: Group(a)),
                "roledef" => new Target("roledef", Arg: a),
                "folder" => new Target("folder", Arg: a),
                "item" => new Target("item", t.List, Item(t.List, int.Parse(a))),
                "new" => new Target("new", t.List),
                "items" => new Target("items", t.List, Arg: a),
                "fields" => new Target("fields", t.List),
                "field" => new Target("field", t.List, Other: FieldDef(t.List, a)),
                "cts" => new Target("cts", t.List),
                "ct" => new Target("ct", t.List, t.Item),
                "file" => IsLibrary(t.List) && !IsFolder(t.Item) ? new Target("file", t.List, t.Item) : throw new SpError("File Not Found.", 404),
                "versions" => new Target("versions", t.List, t.Item),
                "roleassignments" => new Target("roleassignments", t.List, t.Item),
                _ => throw new SpError("Unknown object path step " + k, 400),
            };
        }
        return t;
    }

    static XElement Group(string id) => Site.Element("Groups").Elements("Group").FirstOrDefault(g => A(g, "Id") == id)
        ?? throw new SpError("Group cannot be found.", 404);

    static XElement Batch(XElement batch, string user)
    {
        var results = new XElement("Results");
        foreach (var op in batch.Elements())
        {
            var t = Resolve(op.Element("P"));
            var r = new XElement("R");
            switch (op.Name.LocalName)
            {
                case "Load": r.Add(Load(t)); break;
                case "Update": r.Add(Update(t, op, user)); break;
                case "Call": Call(t, A(op, "m"), op.Elements("A").ToList(), user); break;
            }
            results.Add(r);
        }
        return results;
    }

    static XElement Load(Target t)
    {
        switch (t.Kind)
        {
            case "web": return new XElement("O", new XAttribute("title", A(Site, "Title")));
            case "list": return ListXml(t.List);
            case "item": return ItemXml(t.List, t.Item);
            case "file": return new XElement("O", new XAttribute("name", A(t.Item, "Leaf")), new XAttribute("url", FileRef(t.List, t.Item)));
            case "versions": return VersionsXml(t.List, t.Item);
            case "fields": return new XElement("O", AllFields(t.List).Select(FieldXml));
            case "field": return FieldXml(t.Other);
            case "cts": return new XElement("O", t.List.Elements("ContentType").Select(c => CtXml(t.List, A(c, "Id"))));
            case "ct": return CtXml(t.List, A(t.Item, "Ct"));
            case "groups": return new XElement("O", Site.Element("Groups").Elements("Group").Select(GroupXml));
            case "group": return GroupXml(t.Other);
            case "items": return Query(t.List, t.Arg);
            case "folder":
                var (list, item) = ByUrl(t.Arg);
                if (list == null || (t.Arg.Trim('/').Contains('/') && (item == null || !IsFolder(item)))) throw new SpError("File Not Found.", 404);
                return new XElement("O");
            default: return new XElement("O");
        }
    }

    static XElement GroupXml(XElement g) => new("O", new XAttribute("k", "group"), new XAttribute("id", A(g, "Id")), new XAttribute("login", A(g, "Name")), new XAttribute("description", A(g, "Description")));

    static XElement Update(Target t, XElement op, string user)
    {
        var list = t.List; var item = t.Item;
        if (t.Kind == "new")
        {
            bool folder = A(op, "folder") == "true";
            string leaf = A(op, "leaf");
            if (folder && list.Elements("Item").Any(i => string.Equals(RelPath(i), leaf, StringComparison.OrdinalIgnoreCase)))
                throw new SpError($"A file or folder with the name {ListUrl(list)}/{leaf} already exists.", 409);
            item = NewItem(list, "", folder ? leaf : null, folder, user);
        }
        else if (t.Kind != "item") throw new SpError("Update is not supported on " + t.Kind, 400);
        foreach (var v in op.Elements("V"))
        {
            var name = A(v, "n");
            if (name == "ContentTypeId") { item.SetAttributeValue("Ct", v.Value); continue; }
            var f = FieldDef(list, name);
            if (A(f, "ReadOnly") == "true") throw new SpError($"Column '{name}' is read-only.", 400);
            if (A(f, "Name") == "FileLeafRef") { Rename(list, item, v.Value); continue; }
            item.Elements("V").Where(x => A(x, "n") == A(f, "Name")).Remove();
            item.Add(new XElement("V", new XAttribute("n", A(f, "Name")), v.Value));
        }
        item.SetAttributeValue("Modified", Now()); item.SetAttributeValue("Editor", user);
        return ItemXml(list, item);
    }

    static void Rename(XElement list, XElement item, string leaf)
    {
        var from = ContentPath(list, item);
        item.SetAttributeValue("Leaf", leaf);
        if (File.Exists(from)) File.Move(from, ContentPath(list, item));
    }

    static void Call(Target t, string m, List<XElement> args, string user)
    {
        XElement list = t.List, item = t.Item;
        string checkedOut = item == null ? "" : A(item, "CheckoutUser");
        switch (m)
        {
            case "CheckOut":
                if (checkedOut != "") throw new SpError($"The file \"{FileRef(list, item)}\" is checked out for editing by {checkedOut}.", 423);
                item.SetAttributeValue("CheckoutUser", user); break;
            case "UndoCheckOut":
                if (checkedOut == "") throw new SpError($"The file \"{FileRef(list, item)}\" is not checked out.", 400);
                item.SetAttributeValue("CheckoutUser", null); break;
            case "CheckIn":
                if (checkedOut == "") throw new SpError($"The file \"{FileRef(list, item)}\" is not checked out.", 400);
                if (!string.Equals(checkedOut, user, StringComparison.OrdinalIgnoreCase)) throw new SpError($"The file \"{FileRef(list, item)}\" is checked out for editing by {checkedOut}.", 423);
                NewVersion(list, item, user);
                // The check-in type argument is never read here, so a minor or overwrite check-in
                // is handled like a major one, which a real site treats differently.
                item.SetAttributeValue("Comment", args[0].Value);
                item.SetAttributeValue("CheckoutUser", null); break;
            case "DeleteObject":
                foreach (var i in list.Elements("Item").Where(i => i == item || (IsFolder(item) && (A(i, "Dir") + "/").StartsWith(RelPath(item) + "/"))).ToList())
                {
                    if (File.Exists(ContentPath(list, i))) File.Delete(ContentPath(list, i));
                    i.Remove();
                }
                break;
            case "MoveTo": case "CopyTo":
                // For MoveTo the flags argument is not read.
                CopyOrMove(list, item, args[0].Value, m == "MoveTo", m == "CopyTo" && args[1].Value == "true", user); break;
            case "ResetRoleInheritance":
                item.Elements("Role").Remove(); item.SetAttributeValue("UniquePerms", null); break;
            case "BreakRoleInheritance":
                if (args[0].Value != "true") item.Elements("Role").Remove();
                item.SetAttributeValue("UniquePerms", "true"); break;
            case "AddRoleAssignment":
                var principal = Resolve(args[0].Element("P"));
                foreach (var rd in args[1].Elements("P"))
                    item.Add(new XElement("Role", new XAttribute("Principal", A(principal.Other, "Id")), new XAttribute("Type", Resolve(rd).Arg)));
                break;
            default: throw new SpError("Unknown method " + m, 400);
        }
    }

    /// <summary>Keeps the current version (content included) when versioning is on, and raises the major number.</summary>
    static void NewVersion(XElement list, XElement item, string user)
    {
        if (A(list, "EnableVersioning") == "true")
        {
            var label = A(item, "Version");
            item.Add(new XElement("Ver", new XAttribute("Label", label), new XAttribute("Created", A(item, "Modified")),
                new XAttribute("By", A(item, "Editor")), new XAttribute("Comment", A(item, "Comment"))));
            var vp = VersionPath(list, item, label);
            Directory.CreateDirectory(Path.GetDirectoryName(vp));
            if (File.Exists(ContentPath(list, item))) File.Copy(ContentPath(list, item), vp, true);
            // Only major versions exist here: 1.0 becomes 2.0, never 1.1, whereas a real list can
            // also keep minor versions.
            item.SetAttributeValue("Version", (int.Parse(label.Split('.')[0]) + 1) + ".0");
        }
        item.SetAttributeValue("Modified", Now()); item.SetAttributeValue("Editor", user);
    }

    static void CopyOrMove(XElement list, XElement item, string newUrl, bool move, bool overwrite, string user)
    {
        if (!newUrl.StartsWith("/")) newUrl = "/" + newUrl;
        var (dstList, existing) = ByUrl(newUrl);
        if (dstList == null || !IsLibrary(dstList)) throw new SpError($"List does not exist for {newUrl}.", 404);
        var rel = newUrl.Trim('/').Split('/').Skip(1).ToArray();
        var dir = string.Join("/", rel.Take(rel.Length - 1));
        if (dir != "" && !dstList.Elements("Item").Any(i => IsFolder(i) && RelPath(i) == dir)) throw new SpError($"Folder not found: {dir}", 404);
        if (existing != null && !overwrite) throw new SpError($"A file with the name {newUrl} already exists.", 409);
        if (existing == item) return;
        if (move && existing == null && dstList == list)   // a move inside the library keeps the item and its ID
        {
            var from = ContentPath(list, item);
            item.SetAttributeValue("Dir", dir); item.SetAttributeValue("Leaf", rel[^1]);
            Directory.CreateDirectory(Path.GetDirectoryName(ContentPath(list, item)));
            if (File.Exists(from)) File.Move(from, ContentPath(list, item));
            return;
        }
        var content = File.Exists(ContentPath(list, item)) ? File.ReadAllBytes(ContentPath(list, item)) : Array.Empty<byte>();
        XElement target = existing;
        if (target == null)
        {
            target = NewItem(dstList, dir, rel[^1], false, user);
            target.SetAttributeValue("Ct", A(item, "Ct"));
            target.Add(item.Elements("V").Select(v => new XElement(v)));
        }
        else NewVersion(dstList, target, user);
        target.SetAttributeValue("Size", content.Length);
        Directory.CreateDirectory(Path.GetDirectoryName(ContentPath(dstList, target)));
        File.WriteAllBytes(ContentPath(dstList, target), content);
        if (move) Call(new Target("item", list, item), "DeleteObject", null, user);
    }

    // ---------------- CAML ----------------
    static XElement Query(XElement list, string viewXml)
    {
        var view = string.IsNullOrWhiteSpace(viewXml) ? new XElement("View") : XElement.Parse(viewXml);
        var scope = A(view, "Scope");
        var items = list.Elements("Item").Where(i => scope == "RecursiveAll" || (scope == "Recursive" ? !IsFolder(i) : A(i, "Dir") == ""));
        var where = view.DescendantsAndSelf("Where").FirstOrDefault();
        if (where != null && where.Elements().Any()) items = items.Where(i => Match(list, i, where.Elements().First()));
        IOrderedEnumerable<XElement> ordered = null;
        foreach (var f in view.DescendantsAndSelf("OrderBy").Elements("FieldRef"))
        {
            var name = A(f, "Name"); var desc = A(f, "Ascending").Equals("FALSE", StringComparison.OrdinalIgnoreCase);
            Func<XElement, IComparable> key = i => SortKey(list, i, name);
            ordered = ordered == null ? (desc ? items.OrderByDescending(key) : items.OrderBy(key)) : (desc ? ordered.ThenByDescending(key) : ordered.ThenBy(key));
        }
        var result = (ordered ?? items.OrderBy(i => int.Parse(A(i, "Id")))).AsEnumerable();
        var limit = view.DescendantsAndSelf("RowLimit").FirstOrDefault();
        if (limit != null) result = result.Take(int.Parse(limit.Value));
        var vf = view.DescendantsAndSelf("ViewFields").Elements("FieldRef").Select(f => A(f, "Name")).ToHashSet(StringComparer.OrdinalIgnoreCase);
        return new XElement("O", result.ToList().Select(i => ItemXml(list, i, vf.Count > 0 ? vf : null)));
    }

    static IComparable SortKey(XElement list, XElement item, string field)
    {
        var raw = Raw(list, item, field) ?? "";
        return double.TryParse(raw, NumberStyles.Float, Inv, out var d) ? d : raw.ToLowerInvariant();
    }

    static bool Match(XElement list, XElement item, XElement cond)
    {
        var op = cond.Name.LocalName;
        if (op == "And") return cond.Elements().All(c => Match(list, item, c));
        if (op == "Or") return cond.Elements().Any(c => Match(list, item, c));
        var fr = cond.Element("FieldRef");
        var field = FieldDef(list, A(fr, "Name"));
        var raw = Raw(list, item, A(field, "Name"));
        if (raw != null && A(field, "Type") == "Lookup" && A(field, "System") != "true")
            raw = A(fr, "LookupId").Equals("TRUE", StringComparison.OrdinalIgnoreCase) ? Lookup(field, raw).id.ToString(Inv) : Lookup(field, raw).text;
        if (op == "IsNull") return raw == null;
        if (op == "IsNotNull") return raw != null;
        var values = op == "In" ? cond.Element("Values").Elements("Value").Select(v => v.Value).ToList() : new List<string> { cond.Element("Value")?.Value ?? "" };
        if (op == "In") return raw != null && values.Any(v => Compare(raw, v, cond) == 0);
        if (raw == null) return op == "Neq";
        var c = Compare(raw, values[0], cond);
        // Only And, Or, IsNull, IsNotNull, In, Eq, Neq, Gt, Geq, Lt, Leq, Contains and BeginsWith
        // are understood; other CAML elements a real site accepts, such as Includes or
        // DateRangesOverlap, are refused here with 400.
        return op switch
        {
            "Eq" => c == 0, "Neq" => c != 0, "Gt" => c > 0, "Geq" => c >= 0, "Lt" => c < 0, "Leq" => c <= 0,
            "Contains" => raw.Contains(values[0], StringComparison.OrdinalIgnoreCase),
            "BeginsWith" => raw.StartsWith(values[0], StringComparison.OrdinalIgnoreCase),
            _ => throw new SpError("Unsupported CAML element " + op, 400),
        };
    }

    static int Compare(string raw, string value, XElement cond)
    {
        var type = A(cond.Descendants("Value").FirstOrDefault() ?? cond, "Type");
        if (type is "Integer" or "Counter" or "Number" or "Currency" && double.TryParse(raw, NumberStyles.Float, Inv, out var a) && double.TryParse(value, NumberStyles.Float, Inv, out var b))
            return a.CompareTo(b);
        if (type == "DateTime" && DateTime.TryParse(raw, Inv, DateTimeStyles.None, out var da) && DateTime.TryParse(value, Inv, DateTimeStyles.None, out var db))
            return da.CompareTo(db);
        if (type == "Boolean") return (raw is "1" or "true" or "True").CompareTo(value is "1" or "true" or "TRUE");
        return string.Compare(raw, value, StringComparison.OrdinalIgnoreCase);
    }

    // ---------------- files ----------------
    static void Put(string url, byte[] content, bool overwrite, string user)
    {
        var (list, item) = ByUrl(url);
        if (list == null || !IsLibrary(list)) throw new SpError("Die Bibliothek für " + url + " ist nicht vorhanden.", 404);
        var rel = url.Trim('/').Split('/').Skip(1).ToArray();
        if (rel.Length == 0) throw new SpError("Kein Dateiname in " + url, 400);
        var dir = string.Join("/", rel.Take(rel.Length - 1));
        if (dir != "" && !list.Elements("Item").Any(i => IsFolder(i) && RelPath(i) == dir)) throw new SpError("Der Ordner " + dir + " ist nicht vorhanden.", 409);
        if (item != null)
        {
            if (IsFolder(item)) throw new SpError("Unter " + url + " steht ein Ordner.", 409);
            if (!overwrite) throw new SpError($"Die Datei {url} ist bereits vorhanden.", 412);
            var co = A(item, "CheckoutUser");
            if (co != "" && !string.Equals(co, user, StringComparison.OrdinalIgnoreCase)) throw new SpError($"Die Datei {url} ist von {co} ausgecheckt.", 423);
            if (co == "" && A(list, "ForceCheckout") == "true") throw new SpError($"Die Datei {url} muss zuerst ausgecheckt werden.", 423);
            if (co == "") NewVersion(list, item, user); else { item.SetAttributeValue("Modified", Now()); item.SetAttributeValue("Editor", user); }
        }
        else item = NewItem(list, dir, rel[^1], false, user);
        item.SetAttributeValue("Size", content.Length);
        Directory.CreateDirectory(Path.GetDirectoryName(ContentPath(list, item)));
        File.WriteAllBytes(ContentPath(list, item), content);
    }

    static byte[] Get(string url)
    {
        if (url.StartsWith("/_layouts/", StringComparison.OrdinalIgnoreCase))   // list and file icons: a blank 1x1 GIF
            return Convert.FromBase64String("R0lGODlhAQABAIAAAP///wAAACH5BAEAAAAALAAAAAABAAEAAAICRAEAOw==");
        var parts = url.Trim('/').Split('/');
        if (parts[0] == "_vti_history" && parts.Length > 2)
        {
            var (vl, vi) = ByUrl("/" + string.Join("/", parts.Skip(2)));
            int n = int.Parse(parts[1]);
            var p = vl == null || vi == null ? null : VersionPath(vl, vi, (n / 512) + "." + (n % 512));
            if (p != null && File.Exists(p)) return File.ReadAllBytes(p);
            throw new SpError("File Not Found.", 404);
        }
        var (list, item) = ByUrl(url);
        if (item == null || !File.Exists(ContentPath(list, item))) throw new SpError("File Not Found.", 404);
        return File.ReadAllBytes(ContentPath(list, item));
    }

    // ---------------- SOAP web services ----------------
    static readonly XNamespace SoapNs = "http://schemas.xmlsoap.org/soap/envelope/";
    static readonly XNamespace ListsNs = "http://schemas.microsoft.com/sharepoint/soap/";
    static readonly XNamespace TaxNs = "http://schemas.microsoft.com/sharepoint/taxonomy/soap/";
    static readonly XNamespace SearchNs = "urn:Microsoft.Search";

    static string Soap(string path, XElement envelope, out int status)
    {
        status = 200;
        var call = envelope.Element(SoapNs + "Body").Elements().First();
        string Arg(string n) => call.Elements().FirstOrDefault(e => e.Name.LocalName == n)?.Value ?? "";
        XElement result;
        try
        {
            switch (call.Name.LocalName)
            {
                case "GetList": result = GetList(Arg("listName")); break;
                case "GetTermSets": result = GetTermSets(Arg("sharedServiceIds"), Arg("termSetIds")); break;
                case "QueryEx": result = QueryEx(Arg("queryXml")); break;
                default: throw new SpError("Unknown operation " + call.Name.LocalName, 500);
            }
        }
        catch (Exception ex)
        {
            status = 500;
            result = new XElement(SoapNs + "Fault", new XElement("faultcode", "soap:Server"), new XElement("faultstring", ex.Message));
        }
        return new XElement(SoapNs + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", SoapNs), new XElement(SoapNs + "Body", result)).ToString(SaveOptions.DisableFormatting);
    }

    static XElement GetList(string listName)
    {
        var list = Guid.TryParse(listName, out _) ? ListById(listName.Trim('{', '}')) : ListByTitle(listName);
        XElement Prop(string n, string v) => new(ListsNs + "Property", new XElement(ListsNs + "Name", n), new XElement(ListsNs + "Value", v));
        var fields = AllFields(list).Select(f =>
        {
            var e = new XElement(ListsNs + "Field", new XAttribute("Name", A(f, "Name")), new XAttribute("DisplayName", A(f, "Title", A(f, "Name"))), new XAttribute("Type", A(f, "Type")));
            if (A(f, "Type") == "TaxonomyFieldType")
            {
                var ts = Site.Elements("TermSet").FirstOrDefault(s => A(s, "Name") == A(f, "TermSet") || A(s, "Id") == A(f, "TermSet"));
                if (ts != null) e.Add(new XElement(ListsNs + "Customization", new XElement(ListsNs + "ArrayOfProperty", Prop("SspId", A(ts, "SspId")), Prop("TermSetId", A(ts, "Id")))));
            }
            return e;
        });
        // The answer carries only the list's ID and title and each field's name, display name and
        // type, far fewer attributes than a real site returns.
        return new XElement(ListsNs + "GetListResponse", new XElement(ListsNs + "GetListResult",
            new XElement(ListsNs + "List", new XAttribute("ID", "{" + A(list, "Id") + "}"), new XAttribute("Title", A(list, "Title")), new XElement(ListsNs + "Fields", fields))));
    }

    /// <summary>The term set in the client's shape: TS (a12 name), and per term T (a9 id) with its
    /// label LS/TL (a32 label, a31 default) and TMS/TM (a40, a25 parent id for child terms).</summary>
    static XElement GetTermSets(string sspIds, string termSetIds)
    {
        var ssp = XElement.Parse(sspIds).Descendants("sspId").Select(s => s.Value).FirstOrDefault();
        var id = XElement.Parse(termSetIds).Descendants("termSetId").Select(s => s.Value).FirstOrDefault();
        var ts = Site.Elements("TermSet").FirstOrDefault(s => Guid.TryParse(id, out var g) && Guid.Parse(A(s, "Id")) == g && Guid.TryParse(ssp, out var sg) && Guid.Parse(A(s, "SspId")) == sg);
        string text = "";
        if (ts != null)
        {
            var store = new XElement("TermStore", new XElement("TS", new XAttribute("a9", A(ts, "Id")), new XAttribute("a12", A(ts, "Name"))));
            foreach (var t in ts.Descendants("Term"))
            {
                var tm = new XElement("TM", new XAttribute("a24", A(ts, "Id")), new XAttribute("a40", ""));
                if (t.Parent.Name == "Term") tm.Add(new XAttribute("a25", A(t.Parent, "Id")));
                store.Add(new XElement("T", new XAttribute("a9", A(t, "Id")),
                    new XElement("LS", new XElement("TL", new XAttribute("a32", A(t, "Label")), new XAttribute("a31", "true"))), new XElement("TMS", tm)));
            }
            text = new XElement("Container", store).ToString(SaveOptions.DisableFormatting);
        }
        return new XElement(TaxNs + "GetTermSetsResponse", new XElement(TaxNs + "GetTermSetsResult", text),
            new XElement(TaxNs + "serverTermSetTimeStampXml", "<timeStamps><timeStamp>" + DateTime.Now.Ticks + "</timeStamp></timeStamps>"));
    }

    /// <summary>Full-text search over every list: an item matches when each word occurs in its
    /// name, its values or (for files) its content; SITE:"url" keeps the items whose URL begins with url.
    /// The answer is a DataSet "Results" with table RelevantResults, written as schema plus diffgram.</summary>
    static XElement QueryEx(string queryXml)
    {
        var packet = XElement.Parse(queryXml);
        var query = packet.Descendants().FirstOrDefault(e => e.Name.LocalName == "QueryText")?.Value ?? "";
        var site = Regex.Match(query, "SITE:\"([^\"]*)\"", RegexOptions.IgnoreCase);
        // Only plain words and one SITE:"url" restriction are understood; any other query syntax
        // is matched as literal words, unlike a real search.
        var words = query.Remove(site.Index, site.Length).Split(' ', StringSplitOptions.RemoveEmptyEntries);
        var ds = new DataSet("Results");
        var tbl = ds.Tables.Add("RelevantResults");
        tbl.Columns.Add("WorkId", typeof(long)); tbl.Columns.Add("Rank", typeof(int)); tbl.Columns.Add("Title", typeof(string));
        tbl.Columns.Add("Author", typeof(string)); tbl.Columns.Add("Size", typeof(long)); tbl.Columns.Add("Path", typeof(string));
        tbl.Columns.Add("Write", typeof(DateTime)); tbl.Columns.Add("HitHighlightedSummary", typeof(string));
        tbl.Columns.Add("HitHighlightedProperties", typeof(string)); tbl.Columns.Add("IsDocument", typeof(bool));
        foreach (var list in Lists)
            foreach (var item in list.Elements("Item").Where(i => !IsFolder(i)))
            {
                var text = string.Join(" ", AllFields(list).Select(f => Value(list, item, f).x.Value));
                if (IsLibrary(list) && File.Exists(ContentPath(list, item))) text += " " + Encoding.UTF8.GetString(File.ReadAllBytes(ContentPath(list, item)));
                if (words.Length == 0 || !words.All(w => text.Contains(w, StringComparison.OrdinalIgnoreCase))) continue;
                var title = Raw(list, item, "Title") ?? A(item, "Leaf");
                var url = Base + (IsLibrary(list) ? FileRef(list, item) : ListUrl(list) + "/DispForm.aspx?ID=" + A(item, "Id"));
                if (site.Success && !url.StartsWith(site.Groups[1].Value, StringComparison.OrdinalIgnoreCase)) continue;
                var summary = string.Join(" ... ", words.Select(w => Snippet(text, w)));
                // Every hit gets the same rank 1000 and results keep list and item order, where a
                // real search ranks by relevance.
                tbl.Rows.Add(long.Parse(A(item, "Id")), 1000, title, A(item, "Author"), long.Parse(A(item, "Size", "0")), url,
                    DateTime.Parse(A(item, "Modified"), Inv), summary, "<HHTitle>" + title + "</HHTitle><HHUrl>" + url + "</HHUrl>", IsLibrary(list));
            }
        var schema = new StringWriter();
        ds.WriteXmlSchema(schema);
        var diffgram = new StringWriter();
        ds.WriteXml(diffgram, XmlWriteMode.DiffGram);
        return new XElement(SearchNs + "QueryExResponse", new XElement(SearchNs + "QueryExResult", XElement.Parse(schema.ToString()), XElement.Parse(diffgram.ToString())));
    }

    static string Snippet(string text, string word)
    {
        int i = text.IndexOf(word, StringComparison.OrdinalIgnoreCase);
        int start = Math.Max(0, i - 40), end = Math.Min(text.Length, i + word.Length + 40);
        return text.Substring(start, i - start) + "<c0>" + text.Substring(i, word.Length) + "</c0>" + text.Substring(i + word.Length, end - i - word.Length);
    }
}
