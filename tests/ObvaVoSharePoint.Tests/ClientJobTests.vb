Imports ObvaVo.SharePoint

''' <summary>The SharePointClient component's Sync jobs as the ERP calls them.</summary>
Public Class ClientJobTests
    ''' <summary>
    ''' xUnit creates a new test class instance for each test, so every test starts with a fresh
    ''' component.
    ''' </summary>
    Private ReadOnly sp As SharePointClient = NewClient()
    ''' <summary>
    ''' Filled by each job through ByRef. Successful jobs leave it as an empty string, and it
    ''' doubles as the assertion message.
    ''' </summary>
    Private err As String

    <Fact>
    Public Sub Upload_Download_GivesTheSameBytes()
        Dim name As String = Nothing
        ' The uploaded file's name comes back in name. The document's content is the given text.
        Dim id = Upload(sp, name, "Offerte 4711")
        Dim dest = IO.Path.Combine(IO.Path.GetTempPath(), name)
        Dim canceled As Boolean
        Assert.True(sp.DownloadDocumentSync(Library, id, dest, canceled, err), err)
        Assert.Equal("Offerte 4711", IO.File.ReadAllText(dest))
    End Sub

    <Fact>
    Public Sub GetList_GetFields_GetChoices_DescribeTheLibrary()
        Dim list = sp.GetListSync(Library, err)
        ' An empty string, not Nothing, signals success.
        Assert.Equal("", err)
        Assert.Equal(Library, list.Title)
        Assert.True(list.EnableVersioning)
        Assert.Contains("Ordner", Items(Of SharePointContentType)(list.ContentTypes).Select(Function(c) c.Name))
        Dim fields = sp.GetFieldsSync(Library, err)
        Assert.Equal("Kategorie", fields.Item("Kategorie").Title)
        Assert.Equal({"Offen", "Erledigt", "Archiv"}, sp.GetChoicesSync(Library, "Kategorie", err).Choices)
    End Sub

    <Fact>
    Public Sub GetListItems_Query_FindsTheDocument_AndItsValues()
        Dim name As String = Nothing
        Dim id = Upload(sp, name)
        Dim items = sp.GetListItemsSync(Library, "<View><Query><Where><Eq><FieldRef Name='FileLeafRef'/><Value Type='Text'>" & name & "</Value></Eq></Where></Query></View>", err)
        ' The collection is 1-based: with Count 1 the only item is Item(1).
        Assert.Equal(1, items.Count())
        Assert.Equal(id, items.Item(1).Id)
        Assert.Equal(name, sp.GetListItemSync(Library, id, err).Item("FileLeafRef").Value)
    End Sub

    <Fact>
    Public Sub CheckOut_CheckIn_UndoCheckOut_SetTheCheckoutUser()
        Dim name As String = Nothing
        Dim id = Upload(sp, name)
        Assert.True(sp.CheckOutSync(Library, id, err), err)
        Assert.NotEqual("", Value(sp, id, "CheckoutUser"))
        Assert.True(sp.CheckInSync(Library, id, err), err)
        Assert.Equal("", Value(sp, id, "CheckoutUser"))
        ' The check-in raises the version to 2.0, and undoing a later checkout leaves it
        ' unchanged.
        Assert.Equal("2.0", Value(sp, id, "_UIVersionString"))
        Assert.True(sp.CheckOutSync(Library, id, err), err)
        Assert.True(sp.UndoCheckOutSync(Library, id, err), err)
        Assert.Equal("", Value(sp, id, "CheckoutUser"))
        Assert.Equal("2.0", Value(sp, id, "_UIVersionString"))
    End Sub

    <Fact>
    Public Sub UpdateItem_WritesTheFieldValue()
        Dim name As String = Nothing
        Dim id = Upload(sp, name)
        Dim values As New SharePointFieldCollection
        ' The field is added under its own name as the key.
        values.Add(New SharePointField("Kategorie", "Erledigt"), "Kategorie")
        Assert.True(sp.UpdateItemSync(Library, id, values, err), err)
        Assert.Equal("Erledigt", Value(sp, id, "Kategorie"))
    End Sub

    <Fact>
    Public Sub CreateFolder_Copy_Move_Delete()
        Dim name As String = Nothing
        Dim id = Upload(sp, name)
        ' The folder name takes six characters of the uploaded name, so it changes with each
        ' upload.
        Dim folder = "Ordner-" & name.Substring(3, 6)
        Assert.True(sp.CreateFolderSync(Library, folder, err), err)
        Assert.True(sp.CopyDocumentSync(Library, id, "/" & Library & "/" & folder & "/Kopie.txt", err), err)
        Assert.True(sp.MoveDocumentSync(Library, id, "/" & Library & "/" & folder & "/" & name, err), err)
        Dim inFolder = sp.GetListItemsSync(Library, "<View Scope='RecursiveAll'><Query><Where><Eq><FieldRef Name='FileDirRef'/><Value Type='Text'>/" & Library & "/" & folder & "</Value></Eq></Where></Query></View>", err)
        ' Names are sorted so the comparison does not depend on the order the query returns.
        Dim names = Items(Of SharePointListItem)(inFolder).Select(Function(i) i.Fields.Item("FileLeafRef").Value).OrderBy(Function(n) n).ToArray()
        Assert.Equal({"Kopie.txt", name}, names)
        Dim copyId = Items(Of SharePointListItem)(inFolder).First(Function(i) i.Fields.Item("FileLeafRef").Value = "Kopie.txt").Id
        Assert.True(sp.DeleteItemSync(Library, copyId, err), err)
        ' Deleting an item that is already gone fails and fills err.
        Assert.False(sp.DeleteItemSync(Library, copyId, err))
        Assert.NotEqual("", err)
    End Sub

    <Fact>
    Public Sub GetGroups_SetRole_GivesOneGroupTheItem()
        Dim name As String = Nothing
        Dim id = Upload(sp, name)
        Dim groups = sp.GetGroupsSync(err)
        Assert.Equal({"Besitzer", "Mitglieder", "Besucher"}, Items(Of SharePointGroup)(groups).Select(Function(g) g.LoginName))
        ' The groups are 1-based, so Item(2) is the second listed group, Mitglieder.
        Assert.True(sp.SetRoleSync(Library, id, groups.Item(2).Id, SharePointGroupCollection.RoleType.Contributor, err), err)
        Assert.False(sp.SetRoleSync(Library, id, 999, SharePointGroupCollection.RoleType.Reader, err))
        Assert.NotEqual("", err)
    End Sub

    <Fact>
    Public Sub QueryListItems_ShowsTheHitsInTheSearchForm()
        Dim name As String = Nothing
        Upload(sp, name, "Rahmenvertrag Zebrafink")
        Dim rows As String() = Nothing
        ' The job shows its hits in a search result form. The row texts are read from that form's
        ' ListView named lvw.
        WithDialog(Of frmSharePointSearchResult)(
            Sub() Assert.True(sp.QueryListItemsSync("Zebrafink", err), err),
            Function(f) True,
            Sub(f) rows = Find(Of ListView)(f, "lvw").Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).ToArray())
        ' Rows are matched on the name without extension, so the test does not depend on how the
        ' row shows the file type.
        Assert.Contains(rows, Function(r) r.Contains(IO.Path.GetFileNameWithoutExtension(name)))
    End Sub

    <Fact>
    Public Sub Jobs_OnAMissingListOrItem_ReportTheError()
        ' A missing list makes the Sync form return Nothing and fill err.
        Assert.Null(sp.GetListItemsSync("Fehlt", "<View/>", err))
        Assert.NotEqual("", err)
        Dim reported As String = Nothing
        ' The Async form reports through this event with a success flag, the items and a message.
        ' A failure therefore starts with "False ".
        AddHandler sp.GetListItemsCompleted, Sub(ok, items, msg) reported = ok & " " & msg
        sp.GetListItemsAsync("Fehlt", "<View/>")
        WaitFor(Function() reported IsNot Nothing)
        Assert.StartsWith("False ", reported)
        Assert.False(sp.CheckOutSync(Library, 987654, err))
        Assert.NotEqual("", err)
        ' After Url is changed, later jobs use the new address, so CheckIn fails and err is
        ' filled.
        sp.Url = "http://127.0.0.1:1"
        Assert.False(sp.CheckInSync(Library, 1, err))
        Assert.NotEqual("", err)
    End Sub
End Class
