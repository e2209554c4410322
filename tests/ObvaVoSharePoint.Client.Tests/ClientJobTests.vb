' Job tests of ObvaVo.SharePoint.Client (002) through its Sync forms (and one Async form), as the
' ERP and 003 call them, against the SharePoint site stand-in on 127.0.0.1:18080 (stubs/start.sh).
' Each test uploads its own files under fresh names.
Public Module Site
    Public Const Url As String = "http://127.0.0.1:18080"
    ''' <summary>
    ''' The library every test uploads into. GetList_LoadsListWebAndContentTypes checks that the
    ''' list's Title equals this name.
    ''' </summary>
    Public Const DocLib As String = "Dokumente"

    Public Function Ctx() As ClientContext
        ' A new context on every call, so tests share no client state. The user and domain given
        ' here reappear as "TEST\tester" in the CheckoutUser and CreatedBy assertions.
        Return Client.ClientContext(Url, New NetworkCredential("tester", "pw", "TEST"))
    End Function

    Public Function TempFile(text As String, Optional name As String = Nothing) As String
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "spjobs")
        IO.Directory.CreateDirectory(dir)
        ' Without a name, a GUID-based file name keeps parallel tests apart. Passing the same name
        ' twice lets two uploads target one document, and WriteAllText replaces any earlier
        ' content.
        Dim path = IO.Path.Combine(dir, If(name, "t-" & Guid.NewGuid().ToString("N") & ".txt"))
        IO.File.WriteAllText(path, text)
        Return path
    End Function

    ''' <summary>Uploads text as a file through the upload job and returns the new item.</summary>
    Public Function Upload(text As String, Optional name As String = Nothing, Optional overwrite As Boolean = False, Optional checkOut As Boolean = False) As ListItem
        Dim item As ListItem = Nothing, canceled As Boolean, ex As Exception = Nothing
        ' The job reports through ByRef outputs: item, canceled and ex. When it fails, the
        ' assertion shows the job's exception message.
        Dim ok = New Client().UploadDocumentSync(Ctx(), DocLib, TempFile(text, name), "", True, overwrite, checkOut, item, canceled, ex)
        Assert.True(ok, If(ex Is Nothing, "", ex.Message))
        Return item
    End Function

    Public Function Item(id As Integer) As ListItem
        Dim ex As Exception = Nothing
        ' The error is dropped. Callers only see the returned item, which is Nothing for a deleted
        ' id, as DeleteItem_RemovesTheItem shows.
        Return Client.GetListItemSync(Ctx(), DocLib, id, Nothing, ex)
    End Function

    Public Function Download(id As Integer) As String
        ' The target name is unique for each call, so downloads never read a file left over from
        ' another test.
        Dim dest = IO.Path.Combine(IO.Path.GetTempPath(), "spjobs", "d-" & Guid.NewGuid().ToString("N"))
        Dim canceled As Boolean, ex As Exception = Nothing
        Assert.True(Client.DownloadDocumentSync(Ctx(), DocLib, id, dest, canceled, ex), If(ex Is Nothing, "", ex.Message))
        Return IO.File.ReadAllText(dest)
    End Function
End Module

Public Class ClientJobTests

    <Fact>
    Public Sub ClientContext_NeedsUrl()
        ' An empty URL yields no context at all.
        Assert.Null(Client.ClientContext("", Nothing))
        Dim c = Ctx()
        Assert.Equal(Url, c.Url)
        Assert.Equal("tester", CType(c.Credentials, NetworkCredential).UserName)
    End Sub

    <Fact>
    Public Sub GetList_LoadsListWebAndContentTypes()
        Dim ex As Exception = Nothing
        Dim l = Client.GetListSync(Ctx(), DocLib, ex)
        Assert.Null(ex)
        Assert.Equal(DocLib, l.Title)
        Assert.Equal(BaseType.DocumentLibrary, l.BaseType)
        Assert.True(l.EnableVersioning)
        Assert.Equal("Dokumentablage", l.ParentWeb.Title)
        Assert.Contains(l.ContentTypes, Function(c) c.Name = "Ordner" AndAlso c.Id.ToString() = "0x0120")
        ' FolderContentTypeID must return the same id as the "Ordner" content type found in the
        ' list's ContentTypes.
        Assert.Equal("0x0120", Client.FolderContentTypeID(Ctx(), DocLib, ex).Id.ToString())

        ' A missing list returns Nothing, and ex is set with a message that names the list.
        Assert.Null(Client.GetListSync(Ctx(), "Fehlt", ex))
        Assert.Contains("Fehlt", ex.Message)
    End Sub

    <Fact>
    Public Sub UploadAndDownload_RoundTripUnchanged()
        ' The GUID makes each run's content distinct, the CRLF checks that line endings survive,
        ' and 5000 extra characters make the file larger than a single line of text.
        Dim text = "Inhalt " & Guid.NewGuid().ToString() & vbCrLf & New String("x"c, 5000)
        Dim it = Upload(text)
        Assert.True(it.Id > 0)
        ' File_x0020_Type is the encoded internal name of the "File Type" column. Its value is the
        ' extension of the uploaded name.
        Assert.Equal("txt", it.FieldValues("File_x0020_Type"))
        Assert.Equal(text, Download(it.Id))
    End Sub

    <Fact>
    Public Sub UploadDocument_MissingSourceOrLibrary_Fails()
        Dim item As ListItem = Nothing, canceled As Boolean, ex As Exception = Nothing
        Assert.False(New Client().UploadDocumentSync(Ctx(), DocLib, "/tmp/fehlt-" & Guid.NewGuid().ToString(), "", True, False, False, item, canceled, ex))
        ' The job reports a missing source file with this exact German text.
        Assert.Equal("Die angegebene Datei ist nicht vorhanden.", ex.Message)
        ' Reset here, so the next NotNull can only be satisfied by the second call's own error.
        ex = Nothing
        Assert.False(New Client().UploadDocumentSync(Ctx(), "Fehlt", TempFile("a"), "", True, False, False, item, canceled, ex))
        Assert.NotNull(ex)
        Assert.Null(item)
    End Sub

    <Fact>
    Public Sub UploadDocument_ExistingWithOverwrite_ChecksOutAndReplaces()
        Dim name = "o-" & Guid.NewGuid().ToString("N") & ".txt"
        Dim first = Upload("eins", name)
        Dim second = Upload("zwei", name, overwrite:=True, checkOut:=True)
        ' Overwriting reuses the existing list item, so both uploads report the same Id. checkOut
        ' leaves that item checked out to the context's user.
        Assert.Equal(first.Id, second.Id)
        Assert.Equal("TEST\tester", second.FieldValuesAsText("CheckoutUser"))
        Assert.Equal("zwei", Download(first.Id))
    End Sub

    <Fact>
    Public Sub UploadDocument_ExistingWithoutOverwrite_AsksAndKeepsTheFileOnNo()
        Dim name = "e-" & Guid.NewGuid().ToString("N") & ".txt"
        Dim first = Upload("eins", name)
        ' answers the "replace?" question with No as soon as it shows
        Dim answer As New Threading.Thread(Sub()
                                               For k = 1 To 200
                                                   Dim f = Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().FirstOrDefault()
                                                   If f IsNot Nothing Then
                                                       f.Invoke(Sub() f.DialogResult = Windows.Forms.DialogResult.No)
                                                       Return
                                                   End If
                                                   Threading.Thread.Sleep(100)
                                               Next
                                           End Sub)
        answer.Start()
        Dim item As ListItem = Nothing, canceled As Boolean, ex As Exception = Nothing
        Assert.False(New Client().UploadDocumentSync(Ctx(), DocLib, TempFile("zwei", name), "", True, False, False, item, canceled, ex))
        ' Joined before the asserts, so the answering thread has finished before the result is
        ' checked.
        answer.Join()
        ' Answering No makes the job return False with canceled set to True, and the stored file
        ' keeps its first content.
        Assert.True(canceled)
        Assert.Equal("eins", Download(first.Id))
    End Sub

    <Fact>
    Public Sub CheckOutCheckInUndo_ChangeCheckoutStateAndVersions()
        Dim id = Upload("text").Id
        Dim ex As Exception = Nothing
        Assert.True(Client.CheckOutSync(Ctx(), DocLib, id, ex))
        Assert.Equal("TEST\tester", Item(id).FieldValuesAsText("CheckoutUser"))
        ' A second checkout fails while the item is already checked out, and ex explains why.
        Assert.False(Client.CheckOutSync(Ctx(), DocLib, id, ex))
        Assert.Contains("checked out", ex.Message)
        Assert.True(Client.UndoCheckOutSync(Ctx(), DocLib, id, ex))
        Assert.Equal("", Item(id).FieldValuesAsText("CheckoutUser"))

        ' Reset, so the "not checked out" text checked below comes from CheckIn and not from the
        ' earlier failed CheckOut.
        ex = Nothing
        Assert.False(Client.CheckInSync(Ctx(), DocLib, id, ex))
        Assert.Contains("not checked out", ex.Message)
        Assert.True(Client.CheckOutSync(Ctx(), DocLib, id, ex))
        Assert.True(Client.CheckInSync(Ctx(), DocLib, id, ex))
        Dim it = Item(id)
        Assert.Equal("", it.FieldValuesAsText("CheckoutUser"))
        ' One checkout followed by a check-in after the upload leaves the item at version 2.0.
        Assert.Equal("2.0", it.FieldValues("_UIVersionString"))

        ' An id that does not exist fails the job, and the site's message is passed through in ex.
        Assert.False(Client.CheckOutSync(Ctx(), DocLib, 999999, ex))
        Assert.Contains("Item does not exist", ex.Message)
    End Sub

    <Fact>
    Public Sub GetFileVersions_ListsEarlierVersions()
        Dim name = "v-" & Guid.NewGuid().ToString("N") & ".txt"
        Dim id = Upload("alt", name).Id
        ' The second upload to the same name with overwrite creates a new version and keeps the
        ' first one in the history.
        Upload("neu", name, overwrite:=True)
        Dim ex As Exception = Nothing
        Dim versions = Client.GetFileVersionsSync(Ctx(), DocLib, id, ex).ToList()
        Assert.Null(ex)
        Dim v = Assert.Single(versions)
        Assert.Equal("1.0", v.VersionLabel)
        Assert.Equal("TEST\tester", v.CreatedBy.LoginName)
        Using wc As New WebClient()
            ' The old version's content is fetched by plain HTTP from the context URL plus the
            ' version's Url, and it still holds the first text.
            Assert.Equal("alt", wc.DownloadString(v.Context.Url & "/" & v.Url))
        End Using
        ' An id that does not exist gives Nothing instead of an empty list.
        Assert.Null(Client.GetFileVersionsSync(Ctx(), DocLib, 999999, ex))
    End Sub

    <Fact>
    Public Sub DeleteItem_RemovesTheItem()
        Dim id = Upload("weg").Id
        Dim ex As Exception = Nothing
        Assert.True(Client.DeleteItemSync(Ctx(), DocLib, id, ex))
        ' After deletion, reading the item returns Nothing and sets ex.
        Assert.Null(Client.GetListItemSync(Ctx(), DocLib, id, Nothing, ex))
        Assert.NotNull(ex)
        ' Reset, so the following NotNull checks the error of the repeated delete.
        ex = Nothing
        Assert.False(Client.DeleteItemSync(Ctx(), DocLib, id, ex))
        Assert.NotNull(ex)
    End Sub

    <Fact>
    Public Sub CreateFolder_CreatesOnceAndFindsIt()
        Dim folder = "F" & Guid.NewGuid().ToString("N")
        Dim ex As Exception = Nothing
        Assert.False(Client.FindFolder(Ctx(), DocLib, folder, ex))
        Assert.True(Client.CreateFolderSync(Ctx(), DocLib, folder, ex))
        ' A successful first creation leaves ex unset.
        Assert.Null(ex)
        Assert.True(Client.FindFolder(Ctx(), DocLib, folder, ex))
        ' an existing folder counts as success, without an error
        Assert.True(Client.CreateFolderSync(Ctx(), DocLib, folder, ex))
        Assert.Null(ex)
        ' a missing library is an error, not a success
        Assert.False(Client.CreateFolderSync(Ctx(), "Fehlt", folder, ex))
        Assert.NotNull(ex)
    End Sub

    <Fact>
    Public Sub MoveAndCopyDocument()
        Dim id = Upload("kopie").Id
        Dim folder = "M" & Guid.NewGuid().ToString("N")
        Dim ex As Exception = Nothing
        ' Its result is not asserted here, because CreateFolder_CreatesOnceAndFindsIt covers
        ' creation.
        Client.CreateFolderSync(Ctx(), DocLib, folder, ex)
        ' A server-relative URL made of library, folder and file name.
        Dim copyUrl = "/" & DocLib & "/" & folder & "/kopie.txt"
        Assert.True(Client.CopyDocumentSync(Ctx(), DocLib, id, copyUrl, ex))
        ' Copying onto an existing target fails instead of overwriting it.
        Assert.False(Client.CopyDocumentSync(Ctx(), DocLib, id, copyUrl, ex))
        Assert.Contains("already exists", ex.Message)
        Assert.True(Client.MoveDocumentSync(Ctx(), DocLib, id, "/" & DocLib & "/" & folder & "/verschoben.txt", ex))
        ' The move keeps the item's Id, and only its FileRef changes to the new path.
        Assert.Equal("/" & DocLib & "/" & folder & "/verschoben.txt", Item(id)("FileRef"))

        ' RecursiveAll is needed to see items inside the subfolder. Ordering by FileLeafRef fixes
        ' the expected order for the comparison below.
        Dim q As New CamlQuery With {.ViewXml = "<View Scope='RecursiveAll'><Query><Where><Eq><FieldRef Name='FileDirRef'/><Value Type='Text'>/" & DocLib & "/" & folder & "</Value></Eq></Where><OrderBy><FieldRef Name='FileLeafRef'/></OrderBy></Query></View>"}
        Dim names = Client.GetListItemsSync(Ctx(), DocLib, Nothing, q, ex).Select(Function(i) i("FileLeafRef").ToString()).ToList()
        Assert.Equal({"kopie.txt", "verschoben.txt"}, names)
    End Sub

    <Fact>
    Public Sub GetChoicesAndLookup()
        Dim ex As Exception = Nothing
        Dim choice = Client.GetChoicesSync(Ctx(), DocLib, "Kategorie", ex)
        Assert.Equal({"Offen", "Erledigt", "Archiv"}, choice.Choices)
        Assert.Equal("Offen", choice.DefaultValue)
        ' A column that is not a choice field returns Nothing with the message "kein Auswahlfeld".
        Assert.Null(Client.GetChoicesSync(Ctx(), DocLib, "Betrag", ex))
        Assert.Contains("kein Auswahlfeld", ex.Message)

        ex = Nothing
        Dim lookup = Client.GetLookupSync(Ctx(), DocLib, "Kunde", ex)
        Assert.Null(ex)
        Assert.Equal("Title", lookup.LookupField)
        ' the lookup's items, as the taxonomy control asks for them (list given by its GUID)
        Dim q As New CamlQuery With {.ViewXml = "<View Scope='RecursiveAll'><Query><Where><Neq><FieldRef Name='FSObjType' /><Value Type='Integer'>1</Value></Neq></Where></Query></View>"}
        Dim items = Client.GetListItemsSync(Ctx(), lookup.LookupList, {lookup.LookupField}, q, ex).ToList()
        Assert.Equal({"Muster AG", "Beispiel GmbH"}, items.Select(Function(i) i("Title").ToString()))
        Assert.False(items(0).FieldValues.ContainsKey("Ort"))

        ' A choice column is not a lookup, and a missing column gives an error naming it.
        Assert.Null(Client.GetLookupSync(Ctx(), DocLib, "Kategorie", ex))
        Assert.Contains("kein Nachschlagefeld", ex.Message)
        Assert.Null(Client.GetLookupSync(Ctx(), DocLib, "Fehlt", ex))
        Assert.Contains("Fehlt", ex.Message)
    End Sub

    <Fact>
    Public Sub GetFields_ListsTheColumns()
        Dim ex As Exception = Nothing
        Dim fields = Client.GetFieldsSync(Ctx(), DocLib, ex).ToList()
        Assert.Contains(fields, Function(f) f.InternalName = "Kategorie" AndAlso TypeOf f Is FieldChoice AndAlso f.CanBeDeleted)
        Assert.Contains(fields, Function(f) f.InternalName = "CheckoutUser" AndAlso f.ReadOnlyField)
        ' A Nothing context returns Nothing and sets this fixed German message.
        Assert.Null(Client.GetFieldsSync(Nothing, DocLib, ex))
        Assert.Equal("Es wurde kein gültige ClientContext festgelegt.", ex.Message)
    End Sub

    <Fact>
    Public Sub UpdateItem_WritesFieldValues()
        Dim id = Upload("werte").Id
        Dim ex As Exception = Nothing
        ' Every value is given as text. The job turns "12.5" into the number 12.5 and "2" into a
        ' lookup of item 2.
        Assert.True(Client.UpdateItemSync(Ctx(), DocLib, id, {New FieldValue("Kategorie", "Erledigt"), New FieldValue("Betrag", "12.5"), New FieldValue("Kunde", "2")}, ex))
        Dim it = Item(id)
        Assert.Equal("Erledigt", it("Kategorie"))
        Assert.Equal(12.5, it("Betrag"))
        Assert.Equal("Beispiel GmbH", CType(it("Kunde"), FieldLookupValue).LookupValue)
        ' An unknown field fails the whole update, and the error names that field.
        Assert.False(Client.UpdateItemSync(Ctx(), DocLib, id, {New FieldValue("Fehlt", "x")}, ex))
        Assert.Contains("Fehlt", ex.Message)
    End Sub

    <Fact>
    Public Sub GetListItems_FiltersByCaml()
        Dim it = Upload("caml")
        Dim name = it("FileLeafRef").ToString()
        Dim ex As Exception = Nothing
        Client.UpdateItemSync(Ctx(), DocLib, it.Id, {New FieldValue("Kategorie", "Archiv")}, ex)
        ' Two conditions joined by And: the category set just above and the uploaded file's unique
        ' name. Exactly one item can match.
        Dim q As New CamlQuery With {.ViewXml = "<View><Query><Where><And><Eq><FieldRef Name='Kategorie'/><Value Type='Choice'>Archiv</Value></Eq><Eq><FieldRef Name='FileLeafRef'/><Value Type='File'>" & name & "</Value></Eq></And></Where></Query></View>"}
        Dim found = Assert.Single(Client.GetListItemsSync(Ctx(), DocLib, Nothing, q, ex))
        Assert.Equal(it.Id, found.Id)
        Assert.Equal("Dokument", found.ContentType.Name)
        Assert.Equal(DocLib, found.ParentList.Title)
        ' With id 0 the query decides which item is returned, here the same item.
        Assert.Equal(it.Id, Client.GetListItemSync(Ctx(), DocLib, 0, q, ex).Id)

        q.ViewXml = "<View><Query><Where><Eq><FieldRef Name='FileLeafRef'/><Value Type='File'>fehlt.txt</Value></Eq></Where></Query></View>"
        ex = Nothing
        ' A query with no match is not an error: the result is Nothing and ex stays unset, unlike
        ' the missing list checked below.
        Assert.Null(Client.GetListItemSync(Ctx(), DocLib, 0, q, ex))
        Assert.Null(ex)
        Assert.Null(Client.GetListItemsSync(Ctx(), "Fehlt", Nothing, q, ex))
        Assert.NotNull(ex)
    End Sub

    <Fact>
    Public Sub QueryListItems_FindsDocumentByWord()
        ' A random word, so the search can match only this upload.
        Dim word = "wort" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim name = Upload("Ein Text mit " & word & " darin.")("FileLeafRef").ToString()
        Dim ex As Exception = Nothing
        Dim ds = Client.QueryListItemsSync(Ctx(), word, ex)
        Assert.Null(ex)
        ' The result is a DataSet with one row per hit in its first table.
        Dim row = Assert.Single(ds.Tables(0).Rows.Cast(Of DataRow)())
        Assert.True(CBool(row("IsDocument")))
        Assert.EndsWith("/" & DocLib & "/" & name, row("Path").ToString())
        ' The summary marks the matched word with c0 tags.
        Assert.Contains("<c0>" & word & "</c0>", row("HitHighlightedSummary").ToString())
    End Sub

    <Fact>
    Public Sub Taxonomy_IdentificationAndTermTree()
        Dim ssp As String = "", termSet As String = "", ex As Exception = Nothing
        ' The term store and term set ids come back through the two ByRef strings.
        ' GetTaxonomyNodeSync then uses both.
        Assert.True(Client.GetTaxonomyIdentificationSync(Ctx(), DocLib, "thema", ssp, termSet, ex))
        Assert.Equal("7c1a2b3c-0d4e-4f5a-8b6c-7d8e9f0a1b2c", termSet)
        Dim root = Client.GetTaxonomyNodeSync(Ctx(), ssp, termSet, ex)
        Assert.Equal("Themen", root.Text)
        ' Child order is not asserted, so the names are sorted before they are compared.
        Assert.Equal({"Finanzen", "Personal"}, root.Nodes.Cast(Of Windows.Forms.TreeNode)().Select(Function(n) n.Text).OrderBy(Function(t) t))
        Dim fin = root.Nodes.Cast(Of Windows.Forms.TreeNode)().First(Function(n) n.Text = "Finanzen")
        Assert.Equal(2, fin.Nodes.Count)

        Assert.False(Client.GetTaxonomyIdentificationSync(Ctx(), DocLib, "Kategorie", ssp, termSet, ex))
        Assert.Contains("kein Taxonomiefeld", ex.Message)
        Assert.False(Client.GetTaxonomyIdentificationSync(Ctx(), DocLib, "Fehlt", ssp, termSet, ex))
        Assert.Contains("nicht vorhanden", ex.Message)
        ' Reset, so the check below reads the message of the node lookup for an unknown term set.
        ex = Nothing
        Assert.Null(Client.GetTaxonomyNodeSync(Ctx(), ssp, Guid.NewGuid().ToString(), ex))
        Assert.Contains("keine verwalteten Metadaten", ex.Message)
    End Sub

    <Fact>
    Public Sub GetGroupsAndSetRole()
        Dim ex As Exception = Nothing
        Dim groups = Client.GetGroupsSync(Ctx(), ex).ToList()
        Dim members = groups.First(Function(g) g.LoginName = "Mitglieder")
        Dim id = Upload("rechte").Id
        ' Gives the Mitglieder group the Contributor role on the new item.
        Assert.True(Client.SetRoleSync(Ctx(), DocLib, id, members.Id, RoleType.Contributor, ex))
        ' A group id that does not exist fails the job, with the site's message in ex.
        Assert.False(Client.SetRoleSync(Ctx(), DocLib, id, 999, RoleType.Reader, ex))
        Assert.Contains("Group cannot be found", ex.Message)
    End Sub

    <Fact>
    Public Sub DownloadDocument_MissingItem_Fails()
        Dim canceled As Boolean, ex As Exception = Nothing
        Assert.False(Client.DownloadDocumentSync(Ctx(), DocLib, 999999, "/tmp/x", canceled, ex))
        Assert.NotNull(ex)
        ' canceled stays False, so a failure can be told apart from a user's cancel.
        Assert.False(canceled)
    End Sub

    <Fact>
    Public Sub GetListAsync_RaisesCompletedWithTheList()
        Dim c As New Client()
        Dim done As New Threading.ManualResetEvent(False)
        Dim result As Client.GetListCompletedEventArgs = Nothing
        ' The handler keeps the event args and signals the wait handle, because the job completes
        ' after GetListAsync has returned.
        AddHandler c.GetListCompleted, Sub(s, e)
                                           result = e
                                           done.Set()
                                       End Sub
        c.GetListAsync(Ctx(), DocLib)
        ' The 20-second bound makes a missing Completed event fail the test instead of hanging it.
        Assert.True(done.WaitOne(20000))
        Assert.Null(result.Error)
        Assert.Equal(DocLib, result.List.Title)
    End Sub

End Class
