Imports ObvaVo.SharePoint

''' <summary>SharePointView and SharePointTaxonomy as the ERP hosts them, with their dialogs.</summary>
Public Class ViewJobTests
    ''' <summary>
    ''' xUnit builds a new class instance for each test, so every test gets its own client, and
    ''' NewClient rewrites the part's config file each time.
    ''' </summary>
    Private ReadOnly sp As SharePointClient = NewClient()

    ''' <summary>
    ''' Builds a view the way the host does: icons first, then the columns, then the rows. Each
    ''' async call is awaited through WaitFor, which pumps messages so the completion handlers can
    ''' run on this thread. Rows are requested only after the columns exist.
    ''' </summary>
    Private Function FilledView(Optional columns As String = "FileLeafRef;Title;Kategorie;CheckoutUser") As SharePointView
        Dim v As SharePointView = CreateObject("ObvaVo.SharePoint.SharePointView")
        v.Client = sp
        Assert.True(v.LoadIconsSync())
        v.Dock = DockStyle.Fill
        Dim frm As New Form With {.Width = 900, .Height = 500}
        frm.Controls.Add(v)
        frm.Show()
        Dim columnsDone = False, itemsDone = False
        AddHandler v.FillColumnsCompleted, Sub(ok, msg) columnsDone = True
        AddHandler v.GetListItemsCompleted, Sub(ok, items, msg) itemsDone = True
        v.FillColumnsAsync(Library, columns)
        WaitFor(Function() columnsDone)
        ' The CAML view uses Scope='RecursiveAll', so documents inside folders are listed as well.
        v.FillListItemsAsync(Library, "<View Scope='RecursiveAll'></View>")
        WaitFor(Function() itemsDone)
        Return v
    End Function

    ''' <summary>
    ''' Matches on the item text, which is the first column. It returns Nothing when no row has that
    ''' name, which is why callers use ?. while waiting.
    ''' </summary>
    Private Shared Function Row(v As SharePointView, name As String) As ListViewItem
        Return Find(Of ListView)(v, "lvw").Items.Cast(Of ListViewItem)().FirstOrDefault(Function(i) i.Text = name)
    End Function

    ''' <summary>Selects the row and clicks the context menu entry, as the user does.</summary>
    Private Shared Sub Menu(v As SharePointView, name As String, entry As String)
        ' The row may only appear after a pending refresh, so Menu waits for it before selecting
        ' it.
        Dim lvw = Find(Of ListView)(v, "lvw")
        WaitFor(Function() Row(v, name) IsNot Nothing)
        Row(v, name).Selected = True
        ' The strip is shown at a point inside the list, as a right-click would open it. It is
        ' closed again before the click, so the entry's handler runs with the row still selected
        ' and no menu open.
        lvw.ContextMenuStrip.Show(lvw, New Drawing.Point(5, 5))
        Dim item = MenuItem(lvw.ContextMenuStrip.Items, entry)
        lvw.ContextMenuStrip.Close()
        Assert.NotNull(item)
        item.PerformClick()
    End Sub

    ''' <summary>
    ''' Searches depth-first through submenus and returns the first entry whose text matches, or
    ''' Nothing. Only ToolStripMenuItem entries are descended into.
    ''' </summary>
    Private Shared Function MenuItem(items As ToolStripItemCollection, text As String) As ToolStripItem
        For Each i As ToolStripItem In items
            If i.Text = text Then Return i
            If TypeOf i Is ToolStripMenuItem Then
                Dim inner = MenuItem(DirectCast(i, ToolStripMenuItem).DropDownItems, text)
                If inner IsNot Nothing Then Return inner
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Column 0 is each item's text and higher numbers are its subitems. It reads the list named
    ''' lvw on whichever dialog is passed in.
    ''' </summary>
    Private Shared Function Texts(f As Form, Optional column As Integer = 0) As String()
        Return Find(Of ListView)(f, "lvw").Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(column).Text).ToArray()
    End Function

    <Fact>
    Public Sub View_FilledFromTheLibrary_ShowsTheDocumentWithColumnsAndIcon()
        Dim name As String = Nothing
        Upload(sp, name)
        ' "Fehlt" is requested, but only three headers are expected, so a field the library lacks
        ' gets no column. Captions are display names, such as Titel for Title.
        Dim v = FilledView("FileLeafRef;Fehlt;Title;Kategorie")
        Dim lvw = Find(Of ListView)(v, "lvw")
        Assert.Equal({"Name", "Titel", "Kategorie"}, lvw.Columns.Cast(Of ColumnHeader)().Select(Function(c) c.Text))
        Dim r = Row(v, name)
        Assert.NotNull(r)
        Assert.Equal("ICtxt.gif", r.ImageKey)
    End Sub

    <Fact>
    Public Sub Layout_SetLayoutOfGetLayout_RestoresTheColumns()
        Dim v = FilledView()
        Dim lvw = Find(Of ListView)(v, "lvw")
        ' Width and display position are both changed, so the layout must carry them separately
        ' from the column order.
        lvw.Columns("Kategorie").Width = 77
        lvw.Columns("Kategorie").DisplayIndex = 1
        Dim layout = v.GetLayout()
        ' The layout is applied to a fresh view that has no client and was never filled. The
        ' layout string alone must rebuild the columns.
        Dim other As New SharePointView
        other.SetLayout(layout)
        Dim cols = Find(Of ListView)(other, "lvw").Columns
        Assert.Equal({"FileLeafRef", "Title", "Kategorie", "CheckoutUser"}, cols.Cast(Of ColumnHeader)().Select(Function(c) c.Name))
        Assert.Equal(77, cols("Kategorie").Width)
        Assert.Equal(1, cols("Kategorie").DisplayIndex)
        ' Reading the layout back from the copy must give the identical string.
        Assert.Equal(layout, other.GetLayout())
        ' the column wrapper's converter gives the type asked for
        Dim header = v.ColumnHeaders.Item("Kategorie")
        Dim converter = ComponentModel.TypeDescriptor.GetConverter(header)
        Assert.Same(header, converter.ConvertTo(header, GetType(SharePointViewColumnHeader)))
        Assert.IsType(Of String)(converter.ConvertTo(header, GetType(String)))
    End Sub

    <Fact>
    Public Sub ContextMenu_CheckOutAndCheckIn_RefreshTheRow()
        Dim name As String = Nothing
        Upload(sp, name)
        Dim v = FilledView()
        Menu(v, name, "Auschecken")
        WaitFor(Function() Row(v, name)?.ImageKey = "checkedoutICtxt.gif")
        ' Subitem 3 is CheckoutUser, the fourth of FilledView's default columns. It is non-empty
        ' while the file is checked out and empty after check-in.
        Assert.NotEqual("", Row(v, name).SubItems(3).Text)
        Menu(v, name, "Einchecken")
        WaitFor(Function() Row(v, name)?.ImageKey = "ICtxt.gif")
        Assert.Equal("", Row(v, name).SubItems(3).Text)
    End Sub

    <Fact>
    Public Sub ContextMenu_Versions_Properties_Columns_Search_OpenTheirForms()
        Dim name As String = Nothing, err As String = Nothing
        Dim id = Upload(sp, name)
        ' This check-out and check-in before the view is built is what the versions dialog is
        ' later expected to list as exactly one version, 1.0.
        Assert.True(sp.CheckOutSync(Library, id, err) AndAlso sp.CheckInSync(Library, id, err), err)
        Dim v = FilledView()
        v.SearchFilter = "Offerte"
        Dim versions As String() = Nothing, props As String() = Nothing, values As String() = Nothing, columns As String() = Nothing
        ' These dialogs may appear with their lists still empty, so ready waits for rows. After 20
        ' seconds act runs anyway, and the assertions then fail.
        WithDialog(Of frmSharePointVersions)(Sub() Menu(v, name, "Versionsverlauf"), Function(f) Texts(f).Length > 0, Sub(f) versions = Texts(f))
        Assert.Equal({"1.0"}, versions)
        WithDialog(Of frmSharePointProperties)(Sub() Menu(v, name, "Eigenschaften"), Function(f) Texts(f).Length > 0,
                                               Sub(f)
                                                   props = Texts(f)
                                                   values = Texts(f, 1)
                                               End Sub)
        ' Names sit in column 0 and values in column 1, matched by their index.
        Assert.Equal(name, values(Array.IndexOf(props, "Name")))
        WithDialog(Of frmSharePointColumns)(Sub() Menu(v, name, "Spalten"), Function(f) Texts(f).Length > 0, Sub(f) columns = Texts(f))
        Assert.Contains("Kategorie", columns)
        Dim searchBox = False
        ' ready is always true here, so act runs as soon as the search form is visible.
        WithDialog(Of frmSharePointSearchResult)(Sub() Menu(v, name, "Suche"), Function(f) True, Sub(f) searchBox = Find(Of TextBox)(f, "txtSearch").Visible)
        Assert.True(searchBox)
    End Sub

    <Fact>
    Public Sub View_OnAMissingList_ReportsTheError()
        ' This view is not placed on a form, has no icons loaded, and points at a list that does
        ' not exist.
        Dim v As New SharePointView With {.Client = sp}
        Dim result As String = Nothing
        AddHandler v.GetListItemsCompleted, Sub(ok, items, msg) result = ok & " " & msg
        v.FillListItemsAsync("Fehlt", "<View/>")
        WaitFor(Function() result IsNot Nothing)
        ' result is ok & " " & msg. "False " alone is 6 characters, so a length above 6 means a
        ' message came with the failure.
        Assert.StartsWith("False ", result)
        Assert.True(result.Length > 6)
        ' a file dropped on it: the failed upload's error is shown
        Dim lvw = Find(Of ListView)(v, "lvw"), shown As String = Nothing
        Dim drop As New DragEventArgs(New DataObject(DataFormats.FileDrop, {IO.Path.GetTempFileName()}), 0, 0, 0, DragDropEffects.Link, DragDropEffects.Link)
        ' OnDragDrop is protected, so the drop is simulated by invoking it through reflection on
        ' the inner list. The message box is recognised by its runtime class name, and its text is
        ' read from a private field. This depends on the WinForms implementation providing those
        ' names.
        WithDialog(Of Form)(Sub() GetType(Control).GetMethod("OnDragDrop", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lvw, {drop}),
                            Function(f) f.GetType().Name = "MessageBoxForm",
                            Sub(f) shown = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f))
        Assert.False(String.IsNullOrEmpty(shown))
    End Sub

    ''' <summary>Opens the picker with ShowTaxonomy, picks the node labelled label, returns SelectCompleted's values.</summary>
    Private Shared Function Pick(t As SharePointTaxonomy, label As String) As String()
        ' Each call adds another handler to t, so tests create a new SharePointTaxonomy before
        ' picking again.
        Dim result As String() = Nothing
        AddHandler t.SelectCompleted, Sub(canceled, value, id, msg) result = {canceled.ToString(), value, id, msg}
        WithDialog(Of frmSharePointTaxonomy)(
            Sub()
                t.ShowTaxonomy()
                ' ShowTaxonomy shows the picker modally. WithDialog's timer ticks inside that
                ' modal loop, and WaitFor then pumps until SelectCompleted has run.
                WaitFor(Function() result IsNot Nothing)
            End Sub,
            Function(f) True,
            Sub(f)
                Dim tvw = Find(Of TreeView)(f, "tvw")
                Dim all As New List(Of TreeNode)
                ' walk is declared before the lambda is assigned, so the lambda can call itself
                ' for child nodes. It collects nodes parent before children.
                Dim walk As Action(Of TreeNodeCollection) = Sub(nodes)
                                                                For Each n As TreeNode In nodes
                                                                    all.Add(n)
                                                                    walk(n.Nodes)
                                                                Next
                                                            End Sub
                walk(tvw.Nodes)
                ' First throws if no node has the label, which fails the test.
                tvw.SelectedNode = all.First(Function(n) n.Text = label)
                Find(Of Button)(f, "cmdOK").PerformClick()
            End Sub)
        Return result
    End Function

    <Fact>
    Public Sub Taxonomy_Identification_ThenPickerReturnsTheChosenTerm()
        Dim t As SharePointTaxonomy = CreateObject("ObvaVo.SharePoint.SharePointTaxonomy")
        t.Client = sp
        ' Identification for the field Thema fills SspId and TermStoreId, which are compared with
        ' the site's fixed values.
        Assert.True(t.GetTaxonomyIdentificationSync(Library, "Thema"))
        Assert.Equal("1f2e3d4c-5b6a-4978-8695-a4b3c2d1e0f9", t.SspId)
        Assert.Equal("7c1a2b3c-0d4e-4f5a-8b6c-7d8e9f0a1b2c", t.TermStoreId)
        Assert.Equal({"False", "Kreditoren", "a1000000-0000-4000-8000-000000000002", ""}, Pick(t, "Kreditoren"))
    End Sub

    <Fact>
    Public Sub Taxonomy_LookupType_PicksAnItemOfTheLookupList()
        Dim t As New SharePointTaxonomy With {.Client = sp, .List = Library, .Field = "Kunde", .TaxonomyControlType = SharePointTaxonomy.TaxonomyType.Lookup}
        ' With the Lookup type, the value is the item's shown text, the id is its list item ID,
        ' and msg is empty.
        Assert.Equal({"False", "Beispiel GmbH", "2", ""}, Pick(t, "Beispiel GmbH"))
        ' a lookup that shows another field than Title
        t = New SharePointTaxonomy With {.Client = sp, .List = "Kunden", .Field = "Standort", .TaxonomyControlType = SharePointTaxonomy.TaxonomyType.Lookup}
        ' Standort of list Kunden shows a field other than Title, and the picked value is that
        ' field's text.
        Assert.Equal({"False", "Basel", "2", ""}, Pick(t, "Basel"))
    End Sub
End Class
