// Replacement of Microsoft.SharePoint.Client: webs, lists, items, files, fields, content types,
// groups and role assignments (the members 002/003 call). See Runtime.cs for the transport.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Xml.Linq;

namespace Microsoft.SharePoint.Client
{
    /// <summary>
    /// Each client object holds an object path and, once loaded, the XML element the site sent;
    /// properties read attributes of that element, and methods such as CheckOut, Update or
    /// DeleteObject only queue operations for ExecuteQuery to send. Unlike the library's enums,
    /// CheckinType, MoveOperations and FileSystemObjectType carry only one member each here.
    /// </summary>
    public enum CheckinType { MajorCheckIn = 1 }
    public enum MoveOperations { None = 0 }
    public enum FileSystemObjectType { Folder = 1 }
    public enum BaseType { DocumentLibrary = 1 }
    public enum FieldType { Choice = 6, Lookup = 7 }
    public enum RoleType { None = 0, Guest = 1, Reader = 2, Contributor = 3, WebDesigner = 4, Administrator = 5 }

    public class Web : ClientObject
    {
        public string Title => Attr("title");
        public ListCollection Lists => Child<ListCollection>("lists");
        public GroupCollection SiteGroups => Child<GroupCollection>("groups");
        public RoleDefinitionCollection RoleDefinitions => Child<RoleDefinitionCollection>("roledefs");
        public Folder GetFolderByServerRelativeUrl(string serverRelativeUrl) => Child<Folder>("folder", serverRelativeUrl);
    }

    public class Folder : ClientObject { }

    public class ListCollection : ClientObject
    {
        public List GetByTitle(string title) => Create<List>(Context, Path.Root.Add("list", title));
        public List GetById(Guid id) => Create<List>(Context, Path.Root.Add("listid", id.ToString()));
    }

    public class SecurableObject : ClientObject
    {
        public void ResetRoleInheritance() => Call("ResetRoleInheritance");
        public void BreakRoleInheritance(bool copyRoleAssignments, bool clearSubscopes) => Call("BreakRoleInheritance", copyRoleAssignments, clearSubscopes);
        public RoleAssignmentCollection RoleAssignments => Child<RoleAssignmentCollection>("roleassignments");
    }

    public class List : SecurableObject
    {
        public string Title => Attr("title");
        public bool AllowContentTypes => Flag("allowct");
        public int ItemCount => int.Parse("0" + Attr("count"));
        public string ImageUrl => Attr("image");
        public bool EnableVersioning => Flag("versioning");
        public bool ForceCheckout => Flag("forcecheckout");
        public BaseType BaseType => (BaseType)int.Parse("0" + Attr("basetype"));
        public ContentTypeCollection ContentTypes => Child<ContentTypeCollection>("cts");
        public FieldCollection Fields => Child<FieldCollection>("fields");
        public Web ParentWeb => Child<Web>("parentweb");
        public ListItem GetItemById(int id) => Child<ListItem>("item", id.ToString(CultureInfo.InvariantCulture));
        public ListItemCollection GetItems(CamlQuery query) => Child<ListItemCollection>("items", query.ViewXml ?? "");

        public ListItem AddItem(ListItemCreationInformation parameters)
        {
            var item = Child<ListItem>("new", Guid.NewGuid().ToString());
            item.Creation = parameters;
            return item;
        }
    }

    public class ListItemCreationInformation
    {
        public FileSystemObjectType UnderlyingObjectType { get; set; }
        public string LeafName { get; set; }
    }

    public class ListItem : SecurableObject
    {
        internal ListItemCreationInformation Creation;
        private readonly Dictionary<string, object> _changes = new Dictionary<string, object>();
        private File _file;
        private List _parent;
        private ContentType _ct;

        public Dictionary<string, object> FieldValues { get; } = new Dictionary<string, object>();
        public FieldStringValues FieldValuesAsText { get; } = new FieldStringValues();
        public int Id => FieldValues.TryGetValue("ID", out var v) && v is int i ? i : 0;
        public File File => _file ?? (_file = Child<File>("file"));
        public List ParentList => _parent ?? (_parent = Create<List>(Context, Path.Parent()));
        public ContentType ContentType => _ct ?? (_ct = Child<ContentType>("ct"));

        public object this[string fieldName]
        {
            get => FieldValues[fieldName];
            set { FieldValues[fieldName] = value; _changes[fieldName] = value; }
        }

        public void Update()
        {
            var op = new XElement("Update", PathXml(), _changes.Select(c => new XElement("V", new XAttribute("n", c.Key), Convert.ToString(c.Value, CultureInfo.InvariantCulture))));
            if (Creation != null)
                op.Add(new XAttribute("leaf", Creation.LeafName ?? ""), new XAttribute("folder", Creation.UnderlyingObjectType == FileSystemObjectType.Folder ? "true" : "false"));
            _changes.Clear();
            Context.Queue(op, Fill);
        }

        public void DeleteObject() => Call("DeleteObject");

        internal override void Fill(XElement data)
        {
            base.Fill(data);
            Creation = null;
            Path = Path.Replace("item", Attr("id"));
            FieldValues.Clear();
            foreach (var v in data.Elements("v")) FieldValues[(string)v.Attribute("n")] = Values.Read(v);
            FieldValuesAsText.FieldValues.Clear();
            foreach (var x in data.Elements("x")) FieldValuesAsText.FieldValues[(string)x.Attribute("n")] = x.Value;
            var ct = data.Element("ct");
            if (ct != null) ContentType.Fill(ct);
            var list = data.Element("list");
            if (list != null) ParentList.Fill(list);
        }
    }

    public class FieldStringValues : ClientObject
    {
        public Dictionary<string, string> FieldValues { get; } = new Dictionary<string, string>();
        public string this[string fieldName] => FieldValues[fieldName];
    }

    public class ListItemCollection : ClientObjectCollection<ListItem>
    {
        internal override Path ChildPath(XElement e) => Path.Replace("item", (string)e.Attribute("id"));
    }

    public class File : ClientObject
    {
        public string Name => Attr("name");
        public string ServerRelativeUrl => Attr("url");
        public FileVersionCollection Versions => Child<FileVersionCollection>("versions");
        public void CheckIn(string comment, CheckinType checkInType) => Call("CheckIn", comment ?? "", (int)checkInType);
        public void CheckOut() => Call("CheckOut");
        public void UndoCheckOut() => Call("UndoCheckOut");
        public void MoveTo(string newUrl, MoveOperations flags) => Call("MoveTo", newUrl, (int)flags);
        public void CopyTo(string strNewUrl, bool bOverWrite) => Call("CopyTo", strNewUrl, bOverWrite);

        private static string Absolute(ClientRuntimeContext context, string serverRelativeUrl)
        {
            var site = new Uri(context.Url);
            return site.GetLeftPart(UriPartial.Authority) + serverRelativeUrl;
        }

        /// <summary>PUT of the stream's remaining bytes to the file's URL. The site refuses an
        /// existing file without overwrite (412): that becomes ClientRequestException.</summary>
        public static void SaveBinaryDirect(ClientContext context, string serverRelativeUrl, Stream stream, bool overwriteIfExists)
        {
            var req = context.Request(Absolute(context, serverRelativeUrl), "PUT");
            req.Headers["Overwrite"] = overwriteIfExists ? "T" : "F";
            req.AllowWriteStreamBuffering = true;
            using (var s = req.GetRequestStream()) stream.CopyTo(s);
            try { ClientRuntimeContext.Send(req, out _); }
            catch (ServerError e) when (e.Status == HttpStatusCode.PreconditionFailed) { throw new ClientRequestException(e.Message); }
        }

        public static FileInformation OpenBinaryDirect(ClientContext context, string serverRelativeUrl)
        {
            var req = context.Request(Absolute(context, serverRelativeUrl), "GET");
            var ms = new MemoryStream();
            try
            {
                using (var resp = req.GetResponse()) resp.GetResponseStream().CopyTo(ms);
            }
            catch (WebException ex) when (ex.Response is HttpWebResponse r)
            {
                throw new ServerError(r.StatusCode, "Datei nicht gefunden: " + serverRelativeUrl);
            }
            ms.Position = 0;
            return new FileInformation(ms);
        }
    }

    public class FileInformation
    {
        internal FileInformation(Stream stream) { Stream = stream; }
        public Stream Stream { get; }
    }

    public class FileVersion : ClientObject
    {
        public int ID => int.Parse(Attr("vid"), CultureInfo.InvariantCulture);
        public string VersionLabel => Attr("label");
        public DateTime Created => DateTime.Parse(Attr("created"), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind);
        public User CreatedBy { get { var u = Create<User>(Context, Path.Add("user")); u.Fill(Data); return u; } }
        public string CheckInComment => Attr("comment");
        public string Url => Attr("url");
    }

    public class FileVersionCollection : ClientObjectCollection<FileVersion> { }

    public class FieldCollection : ClientObjectCollection<Field>
    {
        public Field GetByInternalNameOrTitle(string strName) => Child<Field>("field", strName);
        internal override Path ChildPath(XElement e) => Path.Replace("field", (string)e.Attribute("name"));
        internal override Type TypeOf(XElement e)
        {
            switch ((string)e.Attribute("type"))
            {
                case "Choice": return typeof(FieldChoice);
                case "MultiChoice": return typeof(FieldMultiChoice);
                case "Lookup": return typeof(FieldLookup);
                default: return typeof(Field);
            }
        }
    }

    public class Field : ClientObject
    {
        public string InternalName => Attr("name");
        public string Title => Attr("title");
        public FieldType FieldTypeKind => (FieldType)int.Parse("0" + Attr("kind"));
        public string TypeAsString => Attr("type");
        public string TypeDisplayName => Attr("typename");
        public bool Hidden => Flag("hidden");
        public bool ReadOnlyField => Flag("readonly");
        public bool CanBeDeleted => Flag("candelete");
        public string Description => Attr("description");
        public string DefaultValue => Data?.Attribute("default") == null ? null : Attr("default");
    }

    public class FieldMultiChoice : Field
    {
        public string[] Choices => Data?.Elements("choice").Select(c => c.Value).ToArray() ?? new string[0];
    }

    public class FieldChoice : FieldMultiChoice { }

    public class FieldLookup : Field
    {
        public string LookupList => Attr("lookuplist");
        public string LookupField => Attr("lookupfield");
    }

    public class FieldLookupValue
    {
        /// <summary>
        /// In the library LookupId is public and settable; here it is internal, so calling code can
        /// read lookup values but cannot build one to write back.
        /// </summary>
        internal int LookupId { get; set; }
        public string LookupValue { get; internal set; }
    }

    public class FieldUserValue : FieldLookupValue { }

    public class FieldUrlValue
    {
        public string Url { get; internal set; }
    }

    public class ContentTypeId
    {
        private readonly string _id;
        internal ContentTypeId(string id) { _id = id; }
        public override string ToString() => _id;
    }

    public class ContentType : ClientObject
    {
        public string Name => Attr("name");
        public string Description => Attr("description");
        /// <summary>
        /// Only ToString gives the id here; the library's ContentTypeId also offers StringValue.
        /// </summary>
        public ContentTypeId Id => new ContentTypeId(Attr("id"));
    }

    public class ContentTypeCollection : ClientObjectCollection<ContentType> { }

    public class CamlQuery
    {
        public string ViewXml { get; set; }
    }

    public class Principal : ClientObject
    {
        public int Id => int.Parse("0" + Attr("id"));
        public string LoginName => Attr("login");
    }

    public class User : Principal { }

    public class Group : Principal
    {
        public string Description => Attr("description");
    }

    public class GroupCollection : ClientObjectCollection<Group>
    {
        public Group GetById(int index) => Create<Group>(Context, Path.Root.Add("group", index.ToString(CultureInfo.InvariantCulture)));
        internal override Path ChildPath(XElement e) => Path.Root.Add("group", (string)e.Attribute("id"));
    }

    public class RoleDefinition : ClientObject { }

    public class RoleDefinitionCollection : ClientObject
    {
        public RoleDefinition GetByType(RoleType roleType) => Child<RoleDefinition>("roledef", ((int)roleType).ToString(CultureInfo.InvariantCulture));
    }

    public class RoleDefinitionBindingCollection
    {
        internal readonly List<RoleDefinition> Items = new List<RoleDefinition>();
        /// <summary>
        /// The context argument is ignored in this stub.
        /// </summary>
        public RoleDefinitionBindingCollection(ClientRuntimeContext context) { }
        public void Add(RoleDefinition roleDefinition) => Items.Add(roleDefinition);
    }

    public class RoleAssignmentCollection : ClientObject
    {
        /// <summary>Grants the principal the bound roles on the object that owns this collection.</summary>
        public void Add(Principal principal, RoleDefinitionBindingCollection roleBindings)
        {
            Create<SecurableObject>(Context, Path.Parent()).Call("AddRoleAssignment",
                new XElement("A", principal.PathXml()),
                new XElement("A", roleBindings.Items.Select(r => r.PathXml())));
        }
    }
}
