' A Windows Forms user control, exposed to COM, that shows the items of one SharePoint list in a
' details list view and lets the user open, download, upload, check in or out, delete and inspect
' them. All server work goes through the SharePointClient held in Client: the control starts
' requests such as FillColumnsAsync, FillListItemsAsync and m_RefreshListItem, and the client's
' completion events, handled further down, fill or update the rows. Each row's Tag holds its
' SharePoint ListItem, and each column header's Tag holds a SharePointColumnHeaderTag with type
' and format, which sorting, layout saving and cell formatting all read. Client must be set before
' loading, and columns should be filled before rows, because rows are built cell by cell from the
' columns present and fall back to a bare name list without them. The context menu is rebuilt on
' every opening, and its captions are the keys m_MnuClick dispatches on.
Imports System.ComponentModel
Imports System.Text

Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.IO
Imports System.Globalization.CultureInfo
Imports System.Environment
Imports System.Collections.Specialized
Imports System.Threading

Imports Microsoft.SharePoint.Client
Imports System.Net
Imports System.Xml

<ComClass(SharePointView.ClassId, SharePointView.InterfaceId, SharePointView.EventsId), _
      ToolboxBitmap(GetType(SharePointView))> _
Partial Public Class SharePointView
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' These three GUIDs, passed to ComClass, fix the COM identities of the class, its interface
    ''' and its event interface; registered COM hosts find the control by them, so changing any one
    ''' makes it a different control to those hosts.
    ''' </summary>
    Public Const ClassId = "5629ee49-0c16-4032-9693-03d6a614d42b"
    Public Const InterfaceId = "8a4df7e7-9368-4c72-9af1-130ba2a56afc"
    Public Const EventsId = "bd51f792-9e73-430e-b707-24c42f50494d"


#Region " ComRegisterFunction "

    ''' <summary>
    ''' Runs when the assembly is registered for COM; all of the work, including the meaning of the
    ''' second argument, is left to ComRegistration.RegisterControl.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never), _
        ComRegisterFunction()> _
    Private Shared Sub Register(ByVal t As Type)

        ComRegistration.RegisterControl(t, "101")

    End Sub
    '
    ' Cleanup any resources being used by the control & removes the appropriate 
    ' key from the registry.
    '
    ' ** Do not change this method **
    <EditorBrowsable(EditorBrowsableState.Never), _
    ComUnregisterFunction()> _
    Private Shared Sub Unregister(ByVal t As Type)
        ComRegistration.UnregisterControl(t)

    End Sub


#End Region ' /ComRegisterFunction

#Region " Events "

    ''' <summary>
    ''' The delegate types themselves are hidden from COM; only the events declared with them below
    ''' belong to the control's public surface.
    ''' </summary>
    <ComVisible(False)> _
    Public Delegate Sub ClickEventHandler()
    <ComVisible(False)> _
    Public Delegate Sub GeneralOperationCompletedEventHandler(ByVal success As Boolean, ByVal errorMessage As String)
    <ComVisible(False)> _
    Public Delegate Sub GetListItemsCompletedEventHandler(ByVal success As Boolean, ByVal ListItems As SharePointListItemCollection, ByVal errorMessage As String)
    <ComVisible(False)> _
    Public Delegate Sub LayoutResetCompletedEventHandler()
    <ComVisible(False)> _
    Public Delegate Sub LayoutSaveCompletedEventHandler(ByVal LayoutXML As String)

    ''' <summary>
    ''' Click is forwarded from the list view. FillColumnsCompleted and GetListItemsCompleted report
    ''' the outcome of the two asynchronous loads. LayoutSave and LayoutReset pass the context-menu
    ''' layout commands on, leaving storage of the XML to whoever handles the event.
    ''' </summary>
    Public Event Click As ClickEventHandler
    Public Event FillColumnsCompleted As GeneralOperationCompletedEventHandler
    Public Event GetListItemsCompleted As GetListItemsCompletedEventHandler
    Public Event LayoutSave As LayoutSaveCompletedEventHandler
    Public Event LayoutReset As LayoutResetCompletedEventHandler
#End Region ' /Events

#Region "Felder Deklaration"
    ''' <summary>
    ''' Full path in the user's temp folder that a row dragged out of the list is downloaded to; set
    ''' in lvw_ItemDrag and read when the drop happens in lvw_QueryContinueDrag.
    ''' </summary>
    Private msTempFile As String = ""
    ''' <summary>
    ''' False while the pointer is over the list view and True once it has left it; a drag is only
    ''' downloaded when it ends outside, so dropping back onto the list does nothing.
    ''' </summary>
    Private mbCanDrop As Boolean = False
    ''' <summary>
    ''' Maps a content type name to its ListViewGroup; rebuilt by m_DisplayGroups and read by
    ''' m_SetItemGroup, and Nothing until the first grouping run.
    ''' </summary>
    Private moGroupTable As Hashtable
    Private moColumnHeaderCollection As SharePointViewColumnHeaderCollection
    ''' <summary>
    ''' Row that was selected when Refresh started, kept so the reload handler can reselect the row
    ''' whose list item has the same Id; cleared after that use.
    ''' </summary>
    Private moSelectedItem As ListViewItem = Nothing
    ''' <summary>
    ''' WithEvents ties every Handles clause below to whichever client is assigned through Client,
    ''' so replacing the client moves all completion handlers to the new instance.
    ''' </summary>
    Private WithEvents moSharePointClient As SharePointClient
    ''' <summary>
    ''' List name used by every server call; it is set only through FillColumnsAsync and
    ''' FillListItemsAsync because the List property is read-only.
    ''' </summary>
    Private msList As String = ""
    Private msQuery As String = ""
    ''' <summary>
    ''' Optional slash-separated folder path inside the list under which mbUpload places uploaded
    ''' files.
    ''' </summary>
    Private msPath As String = ""
    Private msSearchFilter As String = ""
    Private mbShowGroups As Boolean = True
#End Region

    Private Sub lvw_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvw.Click
        RaiseEvent Click()

    End Sub

    ''' <summary>
    ''' Double-click opens the first selected row; with nothing selected it returns at once.
    ''' </summary>
    Private Sub lvw_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvw.DoubleClick
        If lvw.SelectedItems.Count = 0 Then Exit Sub
        m_OpenDocument(lvw.SelectedItems(0).Tag)

    End Sub
    Private Sub m_OpenDocument(ByVal voListItem As ListItem)
        ' Any failure while building the URL or opening the document is swallowed, so a row whose
        ' item lacks FileRef simply does nothing.
        Try
            ' Example: with a context URL whose path is /sites/a and a FileRef of
            ' /sites/a/Docs/x.docx, the combined URL keeps the context's scheme and host and takes
            ' the path /sites/a/Docs/x.docx.
            If voListItem Is Nothing = False Then
                ' FileRef is server-relative, so it replaces the site's path.
                Dim msPath As String = New Uri(New Uri(voListItem.Context.Url), voListItem("FileRef").ToString).ToString

                SharePointHelpers.OpenDocumentForEdit(msPath)

            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub lvw_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles lvw.ColumnClick
        ' The sorter only exists after a list load has completed, so header clicks before that do
        ' nothing.
        If lvw.ListViewItemSorter Is Nothing Then Exit Sub

        Dim msType As String = ""
        Try
            ' A header without a SharePointColumnHeaderTag leaves the type empty, which falls
            ' through to alphabetical sorting.
            msType = DirectCast(lvw.Columns(e.Column).Tag, SharePointColumnHeaderTag).Type

        Catch ex As Exception

        End Try

        ' Both sides are lowercased so SharePoint type names match regardless of case; FileSize is
        ' the type that ListViewItemFromListItem gives the File_x0020_Size column.
        Select Case msType.ToLower()
            Case "DateTime".ToLower() : DirectCast(lvw.ListViewItemSorter, ListViewColumnSorter).SortType = ListViewColumnSorter.enumSortType.DateSort
            Case "Number".ToLower(), _
                  "Counter".ToLower(), _
                  "Integer".ToLower() : DirectCast(lvw.ListViewItemSorter, ListViewColumnSorter).SortType = ListViewColumnSorter.enumSortType.NumericSort

            Case "FileSize".ToLower() : DirectCast(lvw.ListViewItemSorter, ListViewColumnSorter).SortType = ListViewColumnSorter.enumSortType.NumericSort
            Case Else
                DirectCast(lvw.ListViewItemSorter, ListViewColumnSorter).SortType = ListViewColumnSorter.enumSortType.AlphaSort
        End Select

        ' Clicking the current sort column flips its order; clicking another column sorts it
        ' ascending. Example: sorted by column 2 ascending, a click on column 2 gives descending,
        ' a click on column 3 gives column 3 ascending.
        If e.Column = (DirectCast(lvw.ListViewItemSorter, ListViewColumnSorter)).SortColumn Then
            If (DirectCast(lvw.ListViewItemSorter, ListViewColumnSorter)).Order = SortOrder.Ascending Then
                DirectCast(lvw.ListViewItemSorter, ListViewColumnSorter).Order = SortOrder.Descending
            Else
                DirectCast(lvw.ListViewItemSorter, ListViewColumnSorter).Order = SortOrder.Ascending
            End If
        Else
            DirectCast(lvw.ListViewItemSorter, ListViewColumnSorter).SortColumn = e.Column
            DirectCast(lvw.ListViewItemSorter, ListViewColumnSorter).Order = SortOrder.Ascending
        End If
        lvw.Sort()


    End Sub

    Private Sub lvw_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles lvw.DragDrop
        Try

            ' Each dropped path is uploaded on its own in the order given; failures are reported
            ' inside mbUpload, so nothing more is done here.
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                Dim mnLength As Integer = 0
                mnLength = DirectCast(e.Data.GetData(DataFormats.FileDrop), Array).Length
                For mnI As Integer = 1 To mnLength
                    If mbUpload(DirectCast(e.Data.GetData(DataFormats.FileDrop), Array).GetValue(mnI - 1).ToString, moSharePointClient.ClientContext.Credentials) = False Then

                    End If
                Next

            End If
            ' A link dragged from a browser arrives as a memory stream holding the URL as ASCII
            ' text ended by a NUL; the text is cut at the first NUL and handed to mbUpload, where
            ' the FileInfo constructor rejects it and the download branch takes over.
            If e.Data.GetDataPresent("UniformResourceLocator") Then
                Dim msTemp As String = System.Text.Encoding.ASCII.GetString(CType(e.Data.GetData("UniformResourceLocator"), MemoryStream).ToArray)
                If InStr(msTemp, Chr(0)) > 0 Then msTemp = Microsoft.VisualBasic.Left(msTemp, InStr(msTemp, Chr(0)) - 1)

                If mbUpload(msTemp, moSharePointClient.ClientContext.Credentials) = False Then

                End If
            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub lvw_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles lvw.DragEnter
        Try
            ' Entering resets mbCanDrop, so a drag that started here and comes back over the list
            ' is not downloaded when dropped.
            mbCanDrop = False
            ' With no list chosen there is nowhere to upload to, so the drop is refused.
            If List = "" Then
                e.Effect = DragDropEffects.None
                Exit Sub

            End If

            ' Link is the effect offered for both file and link data; lvw_DragDrop then uploads.
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then e.Effect = DragDropEffects.Link
            If e.Data.GetDataPresent("UniformResourceLocator") Then e.Effect = DragDropEffects.Link


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Repeats the DragEnter checks on every move so the effect stays consistent while the pointer
    ''' is over the control.
    ''' </summary>
    Private Sub lvw_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles lvw.DragOver
        Try
            If List = "" Then
                e.Effect = DragDropEffects.None
                Exit Sub

            End If

            If e.Data.GetDataPresent(DataFormats.FileDrop) Then e.Effect = DragDropEffects.Link
            If e.Data.GetDataPresent("UniformResourceLocator") Then e.Effect = DragDropEffects.Link

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The temp path is named after the item's FileLeafRef, but nothing is written yet; the file is
    ''' only downloaded when the drop happens outside the control, in lvw_QueryContinueDrag.
    ''' </summary>
    Private Sub lvw_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles lvw.ItemDrag
        ' first get the current user temp path
        msTempFile = System.IO.Path.GetTempPath() & "\" & CType(lvw.SelectedItems(0).Tag, ListItem).FieldValues("FileLeafRef").ToString
        Dim TempFile As System.IO.FileInfo = New System.IO.FileInfo(msTempFile)
        Try
            ' The FileDrop data names the not yet existing temp file, which the drop target
            ' receives after QueryContinueDrag has filled it.
            lvw.DoDragDrop(New DataObject(DataFormats.FileDrop, New String() {msTempFile}), DragDropEffects.Move)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Runs throughout the drag loop. On the drop action, and only when the pointer has left the
    ''' control, the selected document is downloaded synchronously into msTempFile before the drop
    ''' completes, so the target finds the file in place.
    ''' </summary>
    Private Sub lvw_QueryContinueDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.QueryContinueDragEventArgs) Handles lvw.QueryContinueDrag
        If e.Action = DragAction.Drop Then
            If mbCanDrop Then
                Cursor = Cursors.WaitCursor
                Dim bCanceled As Boolean = False
                Dim sActualMessage As String = ""
                If moSharePointClient.DownloadDocumentSync(List, SelectedId, msTempFile, bCanceled, sActualMessage) = True Then

                Else
                    ' A cancelled download cancels the drag too, so the target is not handed a
                    ' missing file; other failures let the drop go on and show the message.
                    If bCanceled Then
                        e.Action = DragAction.Cancel
                    End If
                    If sActualMessage <> "" Then
                        m_DisplayError(New System.Exception(sActualMessage), True)
                    End If
                End If
            End If
            Cursor = Cursors.Default
        End If
    End Sub

    ''' <summary>
    ''' Leaving the list view arms the download for the coming drop.
    ''' </summary>
    Private Sub lvw_DragLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvw.DragLeave
        mbCanDrop = True

    End Sub
    ''' <summary>
    ''' Uploads one file into List, under Path when that is set. The source may be empty, so the
    ''' user picks a file, a local path, or a URL, which is first downloaded to a temp file that is
    ''' deleted afterwards. Folder creation, the upload and the refresh of the new row go through
    ''' Client's synchronous calls, so the UI waits under a wait cursor.
    ''' </summary>
    Private Function mbUpload(ByVal vsSourceFile As String, ByRef xoCredentials As System.Net.ICredentials) As Boolean
        Dim oSourceFile As System.IO.FileInfo = Nothing
        Dim oTempSourceFile As System.IO.FileInfo = Nothing

        ' An empty source is the add-document menu command: ask the user. Cancelling the dialog or
        ' a dialog failure leaves it empty and returns False.
        If vsSourceFile = "" Then
            Try
                Dim ofrmOpenFileDialog As OpenFileDialog = New OpenFileDialog
                ofrmOpenFileDialog.FileName = vsSourceFile
                ofrmOpenFileDialog.Filter = "Alle Dateien|*.*"

                If ofrmOpenFileDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                    vsSourceFile = ofrmOpenFileDialog.FileName

                Else
                    vsSourceFile = ""

                End If

            Catch ex As Exception
                vsSourceFile = ""

            End Try
        End If

        If vsSourceFile = "" Then
            Return False
        End If


        Cursor = Cursors.WaitCursor


        Try
            ' FileInfo accepts any local path, even one that does not exist; a URL makes the
            ' constructor throw, and that exception is what routes the source to the download
            ' branch.
            oSourceFile = New System.IO.FileInfo(vsSourceFile)

        Catch ex As Exception

            Try
                Dim offlFile As FileInfo = New FileInfo(System.IO.Path.GetTempFileName)
                ' The server's credentials go only to the server itself. A link to another host is fetched
                ' without them.
                oSourceFile = SharePointHelpers.DownLoadFile(vsSourceFile, If(Uri.Compare(New Uri(vsSourceFile), New Uri(moSharePointClient.Url), UriComponents.SchemeAndServer, UriFormat.Unescaped, StringComparison.OrdinalIgnoreCase) = 0, xoCredentials, Nothing))
                ' A failed download shows its message and leaves oSourceFile Nothing, so the
                ' upload below is skipped.
                If oSourceFile Is Nothing Then
                    Throw New Exception("Die angegebene Datei kann nicht heruntergeladen werden.")
                Else
                    ' Remembering the downloaded copy both marks that the file name must come from
                    ' the URL and lets the copy be deleted at the end.
                    oTempSourceFile = oSourceFile

                End If

            Catch exFile As Exception
                m_DisplayError(exFile, True)

            End Try

        End Try

        ' Only an existing file is uploaded; a local path that does not exist ends here without a
        ' message.
        If Not (oSourceFile Is Nothing OrElse oSourceFile.Exists = False) Then
            Dim msError As String = ""

            ' get the File name
            Dim msFileName As String = oSourceFile.Name
            ' if a temp File was created
            If Not oTempSourceFile Is Nothing Then
                ' extract the original fileName from the path
                msFileName = StrReverse(Split(StrReverse(vsSourceFile), "/")(0))
                ' Example: a source ending in /files/report.pdf&x=1 gives the name report.pdf&x=1;
                ' its text after the last dot, pdf&x=1, contains &, so that part is cut at & and
                ' the name becomes report.pdf. A name with no dot treats its whole text as the
                ' extension.
                Dim sExtension As String = StrReverse(Split(StrReverse(msFileName), ".")(0))
                If sExtension.Contains("&") Then
                    msFileName = Replace(msFileName, sExtension, Split(sExtension, "&")(0))

                End If

            End If

            Dim oFieldCollection As SharePointFieldCollection = Nothing
            Dim bCanceled As Boolean = False
            Dim lnDocId As Integer = 0

            'Dest file name
            If Path <> "" Then

                ' this is work directory at the server
                msFileName = Path & "/" & msFileName

                ' create folder
                Dim msFolderUrl As String = ""
                Dim msDirName As String = ""
                ' Each prefix of Path is created in order, parents before children. Example: Path
                ' A/B/C creates A, then A/B, then A/B/C, and the file is then uploaded as
                ' A/B/C/report.pdf.
                For Each s As String In Path.Split("/")
                    If msFolderUrl = "" Then
                        msFolderUrl &= s
                    Else
                        msFolderUrl &= "/" & s
                    End If
                    ' Called for every level on each upload, including levels that already exist;
                    ' its result is not checked.
                    Client.CreateFolderSync(List, msFolderUrl, msDirName)
                Next
            End If

            ' On success lnDocId is the new item's id and, when a field collection came back, the
            ' row is fetched again through m_RefreshListItem, which adds or updates it in
            ' GetListItemCompleted.
            If Client.UploadDocumentSync(List, oSourceFile.FullName, msFileName, False, False, False, lnDocId, oFieldCollection, bCanceled, msError) = True Then

                If Not oFieldCollection Is Nothing Then
                    m_RefreshListItem(List, lnDocId)

                End If
            Else

                ' Errors are shown even when the client is not Verbose, except when the upload was
                ' cancelled.
                If msError <> "" And bCanceled = False Then
                    m_DisplayError(New System.Exception(msError), True)
                End If

                If bCanceled Then
                    ' die Datei ist eingecheckt und es wurde keine Überschreibberechtigung eingeräumt

                End If

            End If
        End If

        Try
            If Not oTempSourceFile Is Nothing Then
                ' Only the downloaded copy is removed, a user's local source is left alone, and
                ' failures to delete are ignored.
                oTempSourceFile.Attributes = FileAttributes.Temporary
                oTempSourceFile.Delete()

            End If

        Catch exTempSource As Exception

        End Try

        Cursor = Cursors.Default
    End Function

    ''' <summary>
    ''' Streams vsURL into vsFileName in 4096-byte chunks through a default WebRequest and returns
    ''' the file, or Nothing when any step of the request or copy fails; the file stream is closed
    ''' in Finally either way.
    ''' </summary>
    Private Function moFileDownload(ByVal vsURL As String, ByVal vsFileName As String) As System.IO.FileInfo
        ' Create an instance of the Request based on a URL.
        ' This is an abstract class. The actual concrete class used
        ' will be HttpWebRequest.
        Dim ofileToDownload As System.IO.FileInfo = New System.IO.FileInfo(vsFileName)
        Dim ofilestream As FileStream = New System.IO.FileStream(ofileToDownload.FullName, FileMode.OpenOrCreate)
        Try
            Dim ohttpRequest As System.Net.WebRequest = System.Net.WebRequest.Create(New Uri(vsURL))

            ' Send the request and store the results in response.         
            Dim ohttpResponse As System.Net.WebResponse = ohttpRequest.GetResponse
            Dim oByteBuffer As Byte()

            ' Write the downloaded data into the file stream
            While True
                oByteBuffer = New Byte((4096) - 1) {}
                ' Read up to BufferSize bytes into the buffer.
                Dim bytesRead As Integer = ohttpResponse.GetResponseStream.Read(oByteBuffer, 0, 4096)
                ' If the Read method returns zero, the entire stream has been read.
                If bytesRead = 0 Then
                    Exit While
                End If
                ofilestream.Write(oByteBuffer, 0, bytesRead)
            End While

            ohttpResponse.Close()
            ohttpResponse = Nothing
            ohttpRequest = Nothing
            ofilestream.Flush()


        Catch ex As Exception
            ofileToDownload = Nothing


        Finally
            ofilestream.Close()

        End Try

        Return ofileToDownload

    End Function
    ''' <summary>
    ''' OwnerDraw is switched on in m_InitListView; these three handlers hand every header, item and
    ''' sub-item back to default drawing, and without them the list would draw nothing.
    ''' </summary>
    Private Sub lvw_DrawColumnHeader(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawListViewColumnHeaderEventArgs) Handles lvw.DrawColumnHeader
        e.DrawDefault = True

    End Sub

    Private Sub lvw_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawListViewItemEventArgs) Handles lvw.DrawItem
        e.DrawDefault = True

    End Sub

    Private Sub lvw_DrawSubItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawListViewSubItemEventArgs) Handles lvw.DrawSubItem
        e.DrawDefault = True

    End Sub

#Region "UserControl"

    ''' <summary>
    ''' Visible and Enabled are redeclared with Shadows so they are members of this class itself, as
    ''' ComClass exposes them; both pass straight through to the base control.
    ''' </summary>
    Public Shadows Property Visible() As Boolean
        Get
            Return MyBase.Visible
        End Get
        Set(ByVal value As Boolean)
            MyBase.Visible = value
        End Set
    End Property

    Public Shadows Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal value As Boolean)
            MyBase.Enabled = value

        End Set
    End Property

    ''' <summary>
    ''' The getter always reports no image and the setter always clears the base image, warning only
    ''' when a real image was passed.
    ''' </summary>
    Public Overrides Property BackgroundImage() As System.Drawing.Image
        Get
            Return Nothing
        End Get
        Set(ByVal value As System.Drawing.Image)
            If value IsNot Nothing Then MsgBox("Setting the background image of an Interop UserControl is not supported, please use a PictureBox instead.", MsgBoxStyle.Information)
            MyBase.BackgroundImage = Nothing
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Must be set before anything is loaded; the setter does not reload, it only rebinds the
    ''' WithEvents handlers to the new client.
    ''' </summary>
    <ComVisible(True)> _
    Public Property Client() As SharePointClient
        Get

            Return moSharePointClient

        End Get

        Set(ByVal Value As SharePointClient)
            moSharePointClient = Value
        End Set
    End Property

    ''' <summary>
    ''' With nothing selected, indexing SelectedItems throws and the catch returns 0, so 0 means no
    ''' selection or an unreadable ID; m_RefreshListItem treats 0 as nothing to do.
    ''' </summary>
    <ComVisible(True)> _
    Public ReadOnly Property SelectedId() As Integer
        Get
            Try
                If lvw.SelectedItems(0) Is Nothing = False Then
                    Return CType(lvw.SelectedItems(0).Tag, ListItem)("ID")

                Else
                    Return 0
                End If

            Catch ex As Exception
                Return 0

            End Try

        End Get
    End Property

    <ComVisible(True)> _
    Public ReadOnly Property ColumnHeaders() As SharePointViewColumnHeaderCollection
        Get
            Try
                Return moColumnHeaderCollection
            Catch ex As Exception
                Return Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Read-only from outside; an empty value also makes the drag handlers refuse drops.
    ''' </summary>
    <ComVisible(True)> _
    Public ReadOnly Property List() As String
        Get
            Return msList
        End Get

    End Property

    ''' <summary>
    ''' Setting Query alone does not load anything; Refresh or FillListItemsAsync does.
    ''' </summary>
    <ComVisible(True)> _
    Public Property Query() As String
        Get
            Return msQuery
        End Get

        Set(ByVal Value As String)
            msQuery = Value
        End Set
    End Property

    ''' <summary>
    ''' Used only by mbUpload; empty uploads to the list's root folder.
    ''' </summary>
    <ComVisible(True)> _
    Public Property Path() As String
        Get
            Return msPath
        End Get

        Set(ByVal Value As String)
            msPath = Value
        End Set
    End Property

    ''' <summary>
    ''' Default search text for the search window; the Suche menu entry is only offered while it is
    ''' non-empty and rows are shown.
    ''' </summary>
    <ComVisible(True)> _
    Public Property SearchFilter() As String
        Get
            Return msSearchFilter
        End Get

        Set(ByVal Value As String)
            msSearchFilter = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting the same value is a no-op. Otherwise groups are rebuilt at once if rows exist, and
    ''' the new value is stored even if regrouping fails, so the next load applies it.
    ''' </summary>
    <ComVisible(True)> _
    Public Property ShowGroups() As Boolean
        Get
            Return mbShowGroups
        End Get
        Set(ByVal value As Boolean)
            If value = mbShowGroups Then Exit Property

            Try
                If lvw.Items.Count <> 0 Then
                    m_DisplayGroups(value)

                End If

            Catch ex As Exception

            End Try

            mbShowGroups = value
        End Set
    End Property

    ''' <summary>
    ''' Reloads the rows with the last List and Query. The wait cursor set here is reset by the
    ''' list-items completion handler rather than here, because the load finishes asynchronously.
    ''' </summary>
    Public Overrides Sub Refresh()
        Try
            Cursor = Cursors.WaitCursor
            MyBase.Refresh()

            'Aktuelles ListItem
            If lvw.SelectedItems.Count <> 0 Then
                ' Saved so the reload can reselect the same item by Id.
                moSelectedItem = lvw.SelectedItems(0)
            Else
                moSelectedItem = Nothing
            End If

            'Items nur neu abrufen, wenn Query und List eingegeben wurden
            If msQuery <> "" And msList <> "" Then
                FillListItemsAsync(msList, msQuery)
            End If

        Catch ex As Exception
            Cursor = Cursors.Default

        End Try

    End Sub

    ''' <summary>
    ''' ListView.Clear removes columns as well as items, so FillColumnsAsync or SetLayout is needed
    ''' before rows show again in Details view.
    ''' </summary>
    Public Sub Clear()
        lvw.Clear()

    End Sub

#Region "Formularinitialisierung"

    Private Sub UserControl_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus
        ActiveXControlHelpers.HandleFocus(Me)
    End Sub


    ''' <summary>
    ''' m_InitListView runs first so the list view is configured and empty before
    ''' SharePointViewColumnHeaderCollection wraps its column collection; OnCreateControl is then
    ''' raised directly from the constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()

        'Add initialisation here
        m_InitListView()

        moColumnHeaderCollection = New SharePointViewColumnHeaderCollection(lvw.Columns)

        OnCreateControl()

    End Sub

    ''' <summary>
    ''' Bridges focus messages from an ActiveX host: WM_SETFOCUS raises Enter, a left or right
    ''' button press on a child raises Enter only if focus is not already inside, and WM_DESTROY
    ''' disposes the control unless disposal is under way. Every message still reaches the base
    ''' handler afterwards.
    ''' </summary>
    <System.Security.Permissions.SecurityPermission( _
        System.Security.Permissions.SecurityAction.LinkDemand, _
        Flags:=System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode)> _
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        With m
            If .Msg = CInt(WinFormsMessages.WM_SETFOCUS) Then
                OnEnter(New EventArgs)

            ElseIf .Msg = CInt(WinFormsMessages.WM_PARENTNOTIFY) AndAlso _
                    (.WParam.ToInt32 = CInt(WinFormsMessages.WM_LBUTTONDOWN) OrElse _
                    .WParam.ToInt32 = CInt(WinFormsMessages.WM_RBUTTONDOWN)) Then

                If Not Me.ContainsFocus Then OnEnter(New EventArgs)

            ElseIf .Msg = CInt(WinFormsMessages.WM_DESTROY) AndAlso _
                    Not Me.IsDisposed AndAlso Not Me.Disposing Then
                ' To solve Me.Exit problem, see:
                ' http://www.codeproject.com/KB/COM/VB6_Interops_in_NET_forms.aspx
                ' for more info
                Me.Dispose()
            End If
        End With

        MyBase.WndProc(m)
    End Sub
    ''' <summary>
    ''' Runs for every child added, so controls added later are wired to ValidationHandler as well.
    ''' </summary>
    Private Sub InteropUserControl_ControlAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlAdded

        ' Wire validation handler to the event of the specified type
        '
        ActiveXControlHelpers.WireUpHandlers(e.Control, AddressOf Me.ValidationHandler)

    End Sub

    ''' <summary>
    ''' Does nothing while focus is still inside the control; only when focus has left does it raise
    ''' Leave and, if CausesValidation is set, the validation pair by hand.
    ''' </summary>
    Friend Sub ValidationHandler(ByVal sender As Object, ByVal e As System.EventArgs)

        If Me.ContainsFocus Then Exit Sub

        ' customise this code to your application rules

        ' Windows forms requires that after the validating event the focus 
        ' remains on the control that has failed validation unless something 
        ' dramatic and drastic happens (like closing the program).  If the 
        ' focus changes then the validation error will not be shown on the 
        ' subsequent leave event.
        ' It is therefore necessary to stop that from happening

        ' Manually raise the Leave event.  Normally this will be raised 
        ' when the new control is given the focus, but validation occurs 
        ' before this so the notification comes too late for this event to 
        ' be useful.
        '
        OnLeave(e)

        ' Test to see whether validation was requested for this event
        '
        If CausesValidation Then

            Dim cea As New CancelEventArgs()

            OnValidating(cea)

            If cea.Cancel AndAlso ActiveControl IsNot Nothing Then

                ' The control is in error so keep the focus here
                ' and do not raise the subsequent active control events
                Me.ActiveControl.Focus()
            Else

                ' Any error avoidance code can go here 
                OnValidated(e)
            End If
        End If
    End Sub


#End Region ' /Formularinitialisierung


#Region "Verarbeitung von mehrfachen Aufrufen der LoadIcons Methode"
    ' http://msdn.microsoft.com/de-de/library/wewwczdw(v=vs.80).aspx
    '<summary>
    ' This event is raised whenever a worker thread 
    ' completes its work within any instance of this component.
    '</summary>
    Public Event LoadIconsCompleted As LoadIconsCompletedEventHandler

    ' This delegate enables asynchronous calls for loading the icons.
    Private Delegate Sub LoadIconsEventHandler(ByVal asyncOp As AsyncOperation)

    ''' <summary>
    ''' Maps each task's Guid to its AsyncOperation while the work runs; access is locked on
    ''' SyncRoot because the worker thread removes entries.
    ''' </summary>
    Private userStateToLifetime As New HybridDictionary()


    ''' <summary>
    ''' Created on the first LoadIconsAsync call and reused for every completion post after that.
    ''' </summary>
    Private OnLoadIconsCompletedDelegate As SendOrPostCallback

    '<summary>
    ' Defines the signature of delegates that will handle 
    ' the LoadIconsCompleted event.
    '</summary>
    <ComVisible(False)> _
    Public Delegate Sub LoadIconsCompletedEventHandler(ByVal sender As Object, ByVal e As LoadIconsCompletedEventArgs)

#Region "LoadIconsCompleted"
    '''<summary>
    ''' This method starts an asynchronous call of the LoadIcons method.
    '''</summary>
    Public Overridable Sub LoadIconsAsync()
        '"Validate" method parameters for this task.
        If OnLoadIconsCompletedDelegate Is Nothing Then
            OnLoadIconsCompletedDelegate = AddressOf LoadIconsOperationCompleted
        End If

        ' Create an asynchronous task, passing it the code to execute and the 
        ' object that should receive the events.
        Dim taskId As Guid = Guid.NewGuid()
        ' CreateOperation captures the caller's synchronization context, normally the UI thread,
        ' and stores taskId as UserSuppliedState, the key the completion method later removes. The
        ' worker then runs on a thread-pool thread through the delegate's BeginInvoke.
        Dim asyncOp As AsyncOperation = AsyncOperationManager.CreateOperation(taskId)
        SyncLock userStateToLifetime.SyncRoot
            If userStateToLifetime.Contains(taskId) Then
                Throw New ArgumentException( _
                                        "Task ID parameter must be unique", _
                                        "taskId")
            End If
            userStateToLifetime(taskId) = asyncOp
        End SyncLock

        'this call creates the worker
        Dim taskDelegate As LoadIconsEventHandler = New LoadIconsEventHandler(AddressOf LoadIconsWorker)

        ' Start the task.
        taskDelegate.BeginInvoke(asyncOp, Nothing, Nothing)

    End Sub
    '
    Public Function LoadIconsSync() As Boolean

        ' Runs LoadIcons on the caller's thread and discards any exception it caught, returning
        ' only the success flag.
        Return LoadIcons(Nothing)

    End Function
#End Region

#Region "LoadIconsOperationCompleted"
    ' This is the method that the underlying, free-threaded asynchronous 
    ' behavior will invoke.  This will happen on an arbitrary thread.
    ' State information is used in the call to maintain a reference to the 
    ' asynchronous operation to be completed.  This maps the operation
    ' with the client context that started it.
    Private Sub LoadIconsOperationCompleted(ByVal operationState As Object)
        ' Runs on the context captured by CreateOperation, so handlers of LoadIconsCompleted may
        ' touch the control directly.
        Dim e As LoadIconsCompletedEventArgs = CType(operationState, LoadIconsCompletedEventArgs)
        OnLoadIconsCompleted(e)
    End Sub

    ' This utility method raises the LoadIconsCompleted event
    ' and does so on the correct synchronization context.
    Protected Sub OnLoadIconsCompleted(ByVal e As LoadIconsCompletedEventArgs)
        RaiseEvent LoadIconsCompleted(Me, e)

    End Sub 'OnLoadIconsCompleted

#End Region

#Region "LoadIconsCompletionMethod"
    '''<summary>
    ''' All tasks terminate by calling this method.
    ''' It removes the task from the lifetime collection,
    ''' and raises the LoadIconsCompleted event.
    '''</summary>
    Private Sub LoadIconsCompletionMethod(ByVal success As Boolean, ByVal exc As Exception, ByVal canceled As Boolean, ByVal asyncOp As AsyncOperation)
        ' If the task was not previously canceled,
        ' remove the task from the lifetime collection.
        If Not canceled Then
            SyncLock userStateToLifetime.SyncRoot
                ' Removal is skipped only for a cancelled task; LoadIconsWorker always passes
                ' False, so every run removes its entry.
                userStateToLifetime.Remove(asyncOp.UserSuppliedState)
            End SyncLock
        End If

        ' Package the results of the operation in a  
        ' LoadIconsCompletedEventArgs.
        Dim e As LoadIconsCompletedEventArgs = New LoadIconsCompletedEventArgs(success, exc, canceled, asyncOp.UserSuppliedState)

        ' End the task. The asyncOp object is responsible  
        ' for marshaling the call.
        asyncOp.PostOperationCompleted(OnLoadIconsCompletedDelegate, e)

        ' Note that after the call to PostOperationCompleted, asyncOp  
        ' is destroyed, so any further calls to this object will fail.
    End Sub 'LoadIconsCompletionMethod

#End Region

#Region "LoadIconsWorker"
    ''' <summary>
    ''' All work gets done here.
    ''' </summary>
    ''' <param name="asyncOp"></param>
    ''' <remarks></remarks>
    Private Sub LoadIconsWorker(ByVal asyncOp As AsyncOperation)

        ' Call the work method.
        Try
            Dim success As Boolean
            Dim exception As System.Exception = Nothing
            success = LoadIcons(exception)
            ' Both the normal path and the exception path end in LoadIconsCompletionMethod, so
            ' each started task posts exactly one completion.
            LoadIconsCompletionMethod(success, exception, False, asyncOp)


        Catch ex As System.Exception
            LoadIconsCompletionMethod(False, ex, False, asyncOp)

        End Try

    End Sub 'LoadIconsWorker
#End Region

    ''' <summary>
    ''' Fills imgDocIcon through SharePointHelpers.LoadIcons, with imgDefault, the row height and
    ''' True as further inputs; returns that result, or False with the caught exception placed in
    ''' the ByRef argument.
    ''' </summary>
    Private Function LoadIcons(ByRef exception As Exception) As Boolean
        LoadIcons = True
        exception = Nothing
        Try

            LoadIcons = SharePointHelpers.LoadIcons(imgDocIcon, imgDefault, SmallItemHeight, True)


        Catch ex As Exception
            exception = ex
            Return False

        End Try

    End Function

#Region "LoadIconsCompletedEventArgs"
    ''' <summary>
    ''' Adds the success flag to the standard completion arguments of the event-based async pattern.
    ''' </summary>
    <ComVisible(False)> _
    Public Class LoadIconsCompletedEventArgs
        Inherits AsyncCompletedEventArgs

        Private mbSuccess As Boolean = False

        Public Sub New(ByVal success As Boolean, ByVal ex As Exception, ByVal canceled As Boolean, ByVal state As Object)
            MyBase.New(ex, canceled, state)
            mbSuccess = success
        End Sub

        Public ReadOnly Property success() As Boolean
            Get
                ' RaiseExceptionIfNecessary throws when the task failed or was cancelled, so
                ' reading success on a failed task raises instead of returning False.
                RaiseExceptionIfNecessary()
                Return mbSuccess
            End Get
        End Property
    End Class
#End Region
#End Region

    ''' <summary>
    ''' Menu für die Operation der ListView
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents moCntxMenu As ContextMenuStrip
    ''' <summary>
    ''' Semicolon-separated internal field names kept by FillColumnsAsync until the fields arrive.
    ''' </summary>
    Private msColumns As String
    ''' <summary>
    ''' Name of the last completed server action that led to a row refresh.
    ''' </summary>
    Private msAction As String
    ''' <summary>
    ''' Row height handed to SharePointHelpers.LoadIcons.
    ''' </summary>
    Dim SmallItemHeight As Integer = 24

    ''' <summary>
    ''' Serialises the current columns to XML: a layout root with one column element per header
    ''' holding name, text, width, display position, alignment as its integer value, and the header
    ''' tag's type and format. The position saved is DisplayIndex, not the collection index, so
    ''' reordering by the user is kept; SetLayout reads the same shape back.
    ''' </summary>
    Public Function GetLayout() As String
        Dim nodeDocument As New XmlDocument()
        Dim oDeclarationNode As XmlDeclaration
        oDeclarationNode = nodeDocument.CreateXmlDeclaration("1.0", "utf-8", "yes")
        nodeDocument.InsertBefore(oDeclarationNode, nodeDocument.DocumentElement)

        Dim oRootElement As XmlElement = nodeDocument.CreateElement("layout")

        For Each oColumnHeader As System.Windows.Forms.ColumnHeader In lvw.Columns
            Dim oNodeColumn As XmlElement = nodeDocument.CreateElement("column")
            oNodeColumn.AppendChild(nodeDocument.CreateElement("name")).AppendChild(nodeDocument.CreateTextNode(oColumnHeader.Name))
            oNodeColumn.AppendChild(nodeDocument.CreateElement("text")).AppendChild(nodeDocument.CreateTextNode(oColumnHeader.Text))
            oNodeColumn.AppendChild(nodeDocument.CreateElement("width")).AppendChild(nodeDocument.CreateTextNode(oColumnHeader.Width.ToString))
            oNodeColumn.AppendChild(nodeDocument.CreateElement("index")).AppendChild(nodeDocument.CreateTextNode(oColumnHeader.DisplayIndex.ToString))
            oNodeColumn.AppendChild(nodeDocument.CreateElement("align")).AppendChild(nodeDocument.CreateTextNode(CInt(oColumnHeader.TextAlign).ToString))
            oNodeColumn.AppendChild(nodeDocument.CreateElement("type")).AppendChild(nodeDocument.CreateTextNode(CType(oColumnHeader.Tag, SharePointColumnHeaderTag).Type))
            oNodeColumn.AppendChild(nodeDocument.CreateElement("format")).AppendChild(nodeDocument.CreateTextNode(CType(oColumnHeader.Tag, SharePointColumnHeaderTag).Format))
            oRootElement.AppendChild(oNodeColumn)

        Next

        nodeDocument.AppendChild(oRootElement)

        ' InnerXml includes the XML declaration as well as the layout element.
        Return nodeDocument.InnerXml

    End Function

    ''' <summary>
    ''' Rebuilds every column from a GetLayout string in three passes: the column whose saved
    ''' position is 0 first, then the rest in document order, then each column's DisplayIndex set by
    ''' name.
    ''' </summary>
    Public Sub SetLayout(ByVal vsLayoutXML As String)
        Dim nodeDocument As New XmlDocument()
        nodeDocument.LoadXml(vsLayoutXML)
        Dim oRootElement As XmlElement = nodeDocument.DocumentElement()

        Dim nodeColumns As XmlNodeList

        nodeColumns = oRootElement.SelectNodes("./column")

        lvw.Columns.Clear()

        ' Zuerst spalte erzeugen, deren Index 0 ist
        ' Die Index 0 Spalte ist in .NET und in der SharePoint Listenansicht die Titelspalte
        ' die kann daher auch nicht verschoben werden
        For Each oNodeColumn As XmlElement In nodeColumns
            ' Example: saved Title at 0, A at 2 and B at 1 are added as Title, A, B, and the last
            ' pass moves A to position 2 and B to 1. Malformed XML or a non-numeric index throws
            ' to the caller, since this method catches nothing.
            If CInt(oNodeColumn.SelectSingleNode("index").InnerXml) = 0 Then
                lvw.Columns.Add(moCreateColumnFromNode(oNodeColumn))
            End If
        Next

        ' Dann die übrigen Spalten erzeugen
        For Each oNodeColumn As XmlElement In nodeColumns
            If CInt(oNodeColumn.SelectSingleNode("index").InnerXml) <> 0 Then
                lvw.Columns.Add(moCreateColumnFromNode(oNodeColumn))
            End If

        Next
        'Jetzt die Reihung der Spalten vornehmen
        For Each oNodeColumn As XmlElement In nodeColumns
            ' Columns are found by Name, so saved columns need distinct names for their order to
            ' be restored.
            lvw.Columns(oNodeColumn.SelectSingleNode("name").InnerXml).DisplayIndex = CInt(oNodeColumn.SelectSingleNode("index").InnerXml)
        Next

    End Sub
    ''' <summary>
    ''' Width, position and alignment are each optional: a missing or bad value leaves that property
    ''' at its default. A missing name, text, type or format node makes the outer catch return the
    ''' header as far as it was built, with no Tag when type or format failed.
    ''' </summary>
    Private Function moCreateColumnFromNode(ByRef xoNodeColumn As XmlElement) As ColumnHeader
        Dim oColumnHeader As New ColumnHeader
        Try
            oColumnHeader.Name = xoNodeColumn.SelectSingleNode("name").InnerXml
            oColumnHeader.Text = xoNodeColumn.SelectSingleNode("text").InnerXml
            Try
                oColumnHeader.Width = CInt(xoNodeColumn.SelectSingleNode("width").InnerXml)

            Catch exWidth As Exception
            End Try
            Try
                oColumnHeader.DisplayIndex = CInt(xoNodeColumn.SelectSingleNode("index").InnerXml)

            Catch exIndex As Exception

            End Try
            Try
                ' The saved integer is converted straight back to HorizontalAlignment.
                oColumnHeader.TextAlign = CInt(xoNodeColumn.SelectSingleNode("align").InnerXml)

            Catch exAlign As Exception

            End Try

            Dim oColumnHeaderTag As New SharePointColumnHeaderTag(xoNodeColumn.SelectSingleNode("type").InnerXml, xoNodeColumn.SelectSingleNode("format").InnerXml)
            oColumnHeader.Tag = oColumnHeaderTag


        Catch ex As Exception

        End Try
        Return oColumnHeader

    End Function

    ''' <summary>
    ''' Ruft die Felder der Liste ab, um die angegebenen Spalten (durch ";" getrennt) zu erzeugen.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub FillColumnsAsync(ByVal List As String, ByVal Columns As String)
        ' The fields arrive in moSharePointClient_GetFieldsAsFieldCollectionCompleted, which
        ' builds the headers and raises FillColumnsCompleted; here only a missing client or a
        ' failure to start the request is reported, through the same event with False.
        Try
            If moSharePointClient Is Nothing Then Throw New Exception("Für das Objekt ist kein SharePointClient festgelegt.")

            msColumns = Columns
            msList = List
            ' Me.List reads the msList value set just above.
            moSharePointClient.GetFieldsForColumnsAsync(Me.List)

        Catch ex As Exception
            m_DisplayError(ex)
            RaiseEvent FillColumnsCompleted(False, ex.Message)

        End Try

    End Sub
    ''' <summary>
    ''' Erzeugt die Spaltenköpfe aus den abgerufenen Feldern.
    ''' </summary>
    ''' <param name="fieldCollection"></param>
    ''' <param name="errorMessage"></param>
    ''' <remarks></remarks>
    Private Sub moSharePointClient_GetFieldsAsFieldCollectionCompleted(ByVal fieldCollection As Microsoft.SharePoint.Client.FieldCollection, ByVal errorMessage As String) Handles moSharePointClient.GetFieldsAsFieldCollectionCompleted

        ' All columns are rebuilt from scratch, as m_InitListView wipes headers and rows and
        ' replaces the context menu. Requested names are matched case-insensitively against
        ' InternalName, in msColumns order, and a name with no matching field is skipped silently.
        ' Example: title;Modified;Nope with fields Title and Modified yields two headers, Title
        ' then Modified.
        Try
            If errorMessage = "" Then
                'Die vorhandenen Spaltenköpfe löschen
                m_InitListView()

                'Mögliche Inhalte der Liste "Number;DateTime;Text;Text"
                Dim asColumns() As String = msColumns.Split(";"c)

                For Each sColumn As String In asColumns
                    Dim fld As Field = Nothing

                    Try
                        For Each osubField As Field In fieldCollection
                            If osubField.InternalName.ToLower = sColumn.ToLower Then
                                fld = osubField
                                Exit For
                            End If

                        Next

                    Catch ex As Exception

                    End Try

                    If Not fld Is Nothing Then

                        Dim ch As New ColumnHeader

                        ch.Text = fld.Title
                        ch.Name = fld.InternalName
                        ' The format starts empty; a non-empty one comes only from a saved layout
                        ' or, for File_x0020_Size, from ListViewItemFromListItem.
                        Dim tag As New SharePointColumnHeaderTag(fld.TypeAsString, "")

                        ch.Tag = tag

                        ' Number fields are right-aligned here, but each row built later sets the
                        ' alignment again from its values' runtime types.
                        Select Case fld.TypeAsString.ToLower
                            Case "Number".ToLower : ch.TextAlign = HorizontalAlignment.Right
                            Case Else

                        End Select

                        lvw.Columns.Add(ch)

                    End If

                Next

                ' HeaderSize fits each column to its header text, since no rows exist yet.
                lvw.AutoResizeColumns(ColumnHeaderAutoResizeStyle.HeaderSize)
                RaiseEvent FillColumnsCompleted(True, "")


            Else
                m_DisplayError(New Exception(errorMessage))
                RaiseEvent FillColumnsCompleted(False, errorMessage)

            End If

        Catch ex As Exception
            RaiseEvent FillColumnsCompleted(False, ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Fügt für jeden beliebigen Query die Dateninformationen ein.
    ''' </summary>
    ''' <param name="List"></param>
    ''' <param name="Query"></param>
    ''' <remarks></remarks>
    Public Sub FillListItemsAsync(ByVal List As String, ByVal Query As String)

        ' Stores List and Query for later Refresh calls, clears the rows and the sorter, and
        ' suspends layout; the completion handler adds rows, recreates the sorter and resumes
        ' layout. Because the sorter is cleared here, every load comes back sorted by the first
        ' column ascending.
        Try
            msList = List
            msQuery = Query
            Dim mbShowIcon As Boolean = True

            'Initialisierung
            lvw.ListViewItemSorter = Nothing
            lvw.SuspendLayout()
            lvw.Items.Clear()

            Try
                If moSharePointClient Is Nothing Then Throw New Exception("Für das Objekt ist kein SharePointClient festgelegt.")
                moSharePointClient.GetListItemsAsync(Me.List, Query)

            Catch ex As Exception
                Cursor = Cursors.Default
                m_DisplayError(ex)
                lvw.ResumeLayout()
                ' A request that fails to start raises the event here, since no completion will
                ' arrive for it.
                RaiseEvent GetListItemsCompleted(False, Nothing, ex.Message)

            End Try

        Catch ex As Exception
            Cursor = Cursors.Default
            m_DisplayError(ex)
            RaiseEvent GetListItemsCompleted(False, Nothing, ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Shows the message only when the client is Verbose or the caller forces it. Without a client
    ''' the check itself throws, so that message appears in a box instead of the original error,
    ''' whatever Verbose is.
    ''' </summary>
    Private Sub m_DisplayError(ByRef Exception As System.Exception, Optional ByVal Verbose As Boolean = False)
        Try
            If moSharePointClient Is Nothing Then Throw New Exception("Für das Objekt für kein SharePointClient festgelegt.")

            If moSharePointClient.Verbose Or Verbose Then
                System.Windows.Forms.MessageBox.Show(Exception.Message, "ObvaVo.SharePoint.Client.Error", MessageBoxButtons.OK, MessageBoxIcon.Error)


            End If

        Catch ex As Exception

            System.Windows.Forms.MessageBox.Show(ex.Message, "ObvaVo.SharePoint.Client.Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try


    End Sub

    ''' <summary>
    ''' Resets the list view to an empty Details view with no columns, no sorter and a fresh context
    ''' menu. As moCntxMenu is WithEvents, assigning the new menu also moves the Opening handler to
    ''' it; the placeholder entry is discarded when m_CreateContextMenu clears the menu on opening.
    ''' </summary>
    Private Sub m_InitListView()
        moCntxMenu = New ContextMenuStrip
        moCntxMenu.Items.Add("leerer Eintrag", Nothing, AddressOf m_MnuClick)

        lvw.ListViewItemSorter = Nothing

        lvw.View = System.Windows.Forms.View.Details
        lvw.FullRowSelect = True
        lvw.SmallImageList = imgDocIcon
        lvw.LargeImageList = imgDocIcon
        lvw.MultiSelect = False
        lvw.HoverSelection = False
        lvw.HotTracking = False


        lvw.Font = New System.Drawing.Font("Segoe UI", 8.25F)

        ' OwnerDraw relies on the three Draw handlers above, which fall back to default drawing.
        lvw.OwnerDraw = True
        lvw.HideSelection = False
        lvw.ContextMenuStrip = moCntxMenu

        lvw.Columns.Clear()
        lvw.Items.Clear()

        ' AllowDrop enables the upload drag handlers; AllowColumnReorder lets DisplayIndex differ
        ' from the collection index, which is why GetLayout saves DisplayIndex.
        lvw.AllowDrop = True
        lvw.AllowColumnReorder = True

    End Sub

    ''' <summary>
    ''' Dispatches on the clicked item's caption compared in lower case, so each case must match a
    ''' caption created in m_CreateContextMenu. Row commands act on the first selected row and
    ''' quietly do nothing when none is selected.
    ''' </summary>
    Private Sub m_MnuClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If moSharePointClient Is Nothing Then Throw New Exception("Für das Objekt für kein SharePointClient festgelegt.")

            Dim oCntxMnuItem As ToolStripItem = CType(sender, ToolStripItem)
            Select Case oCntxMnuItem.Text.ToLower
                Case "Öffnen".ToLower
                    If lvw.SelectedItems.Count = 0 Then Exit Sub
                    Dim oListItem As ListItem = lvw.SelectedItems(0).Tag
                    Try

                        m_OpenDocument(oListItem)

                    Catch ex As Exception
                        m_DisplayError(ex)
                    End Try

                Case "Dokument hinzufügen".ToLower  'Add Document
                    Try
                        ' An empty source makes mbUpload ask the user for a file.
                        mbUpload(String.Empty, moSharePointClient.ClientContext.Credentials)

                    Catch ex As Exception
                        m_DisplayError(ex)

                    End Try

                Case "Aktualisieren".ToLower
                    Try
                        Refresh()

                    Catch ex As Exception
                        m_DisplayError(ex)

                    End Try

                Case "Herunterladen".ToLower   ' Download
                    Try
                        Dim bCanceled As Boolean = False
                        Dim sActualMessage As String = ""
                        ' Passes an empty destination name, unlike the drag path, which supplies
                        ' msTempFile.
                        If moSharePointClient.DownloadDocumentSync(List, SelectedId, "", bCanceled, sActualMessage) = True Then

                        Else
                            If sActualMessage <> "" Then
                                m_DisplayError(New System.Exception(sActualMessage))
                            End If
                        End If

                    Catch ex As Exception
                        m_DisplayError(ex)

                    End Try

                Case "Einchecken".ToLower
                    If lvw.SelectedItems.Count = 0 Then Exit Sub
                    Dim oListItem As ListItem = lvw.SelectedItems(0).Tag
                    Try
                        ' Check-in, check-out, undo and delete are started asynchronously by list
                        ' title and item id; their completion handlers refresh or remove the row.
                        moSharePointClient.CheckInAsync(oListItem.ParentList.Title, oListItem.Id)

                    Catch ex As Exception
                        m_DisplayError(ex)

                    End Try

                Case "Auschecken".ToLower
                    If lvw.SelectedItems.Count = 0 Then Exit Sub
                    Dim oListItem As ListItem = lvw.SelectedItems(0).Tag

                    Try
                        moSharePointClient.CheckOutAsync(oListItem.ParentList.Title, oListItem.Id)

                    Catch ex As Exception
                        m_DisplayError(ex)

                    End Try

                Case "Auschecken verwerfen".ToLower
                    If lvw.SelectedItems.Count = 0 Then Exit Sub
                    Dim oListItem As ListItem = lvw.SelectedItems(0).Tag

                    Try
                        moSharePointClient.UndoCheckOutAsync(oListItem.ParentList.Title, oListItem.Id)

                    Catch ex As Exception
                        m_DisplayError(ex)

                    End Try

                Case "Versionsverlauf".ToLower
                    If lvw.SelectedItems.Count = 0 Then Exit Sub
                    Dim oListItem As ListItem = lvw.SelectedItems(0).Tag
                    Try
                        Dim oImage As Image = lvw.SmallImageList.Images(lvw.SelectedItems(0).ImageKey)
                        Dim ofrmSharePointVersions As New frmSharePointVersions
                        ofrmSharePointVersions.ShowVersions(oImage, moSharePointClient.ClientContext, oListItem.ParentList.Title, oListItem.Id)

                    Catch ex As Exception
                        m_DisplayError(ex)

                    End Try

                Case "Löschen".ToLower
                    If lvw.SelectedItems.Count = 0 Then Exit Sub
                    Dim oListItem As ListItem = lvw.SelectedItems(0).Tag
                    Try
                        If MessageBox.Show("Möchten Sie diese Datei wirklich löschen?", "Löschen", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                            moSharePointClient.DeleteItemAsync(oListItem.ParentList.Title, oListItem.Id)
                            ' The wait cursor is set only after the user confirmed and stays until
                            ' moSharePointClient_DeleteItemCompleted resets it.
                            lvw.Cursor = Cursors.WaitCursor

                        End If


                    Catch ex As Exception
                        m_DisplayError(ex)

                    End Try

                Case "Inhaltstyp".ToLower

                    ' Toggling goes through the property, so groups are rebuilt at once.
                    ShowGroups = Not ShowGroups

                Case "Layout speichern".ToLower
                    ' The current layout XML goes to the host through LayoutSave; resetting is
                    ' left entirely to LayoutReset handlers.
                    RaiseEvent LayoutSave(GetLayout())
                    Exit Sub
                Case "Layout zurücksetzen".ToLower
                    RaiseEvent LayoutReset()
                    Exit Sub
                Case "Spalten".ToLower

                    Dim ofrmSharePointColumns As frmSharePointColumns = New frmSharePointColumns
                    ofrmSharePointColumns.ShowForm(Me, moSharePointClient.ClientContext, List, lvw.Columns)

                Case "Eigenschaften".ToLower   'Eigenschaften
                    If lvw.SelectedItems.Count = 0 Then Exit Sub
                    Dim oListItem As ListItem = lvw.SelectedItems(0).Tag
                    Try
                        Dim ofrmSharePointProperties As frmSharePointProperties = New frmSharePointProperties
                        ofrmSharePointProperties.ShowForm(oListItem, moSharePointClient.ClientContext, List)

                    Catch ex As Exception
                        m_DisplayError(ex)

                    End Try
                Case "Suche".ToLower
                    Dim PathName As String = ""
                    ' The search path is the client's Url with the list name appended after a
                    ' slash.
                    PathName = moSharePointClient.Url & "/" & List
                    ' Params are Search path, default search argument and the Result file
                    With New frmSharePointSearchResult
                        .SearchForm(Me.Client, PathName, msSearchFilter)
                    End With

                Case Else
            End Select

        Catch ex As Exception
            lvw.Cursor = Cursors.Default
            m_DisplayError(ex)
        End Try

    End Sub

#Region "ShowGroups"

    ''' <summary>
    ''' Rebuilds grouping by content type: one group per distinct content type name, sorted by
    ''' ListViewGroupSorter with the list view's Sorting, then every row assigned. Rows whose
    ''' content type cannot be read join no group. With False only grouping is switched off, the
    ''' groups cleared and the new table left empty.
    ''' </summary>
    Private Sub m_DisplayGroups(ByRef vbShowGroups As Boolean)
        Try
            lvw.Groups.Clear()
            moGroupTable = New Hashtable
            lvw.ShowGroups = vbShowGroups

            If vbShowGroups Then
                For Each vOItem As ListViewItem In lvw.Items
                    Try
                        Dim oListItem As ListItem = vOItem.Tag

                        Dim msContentTypeName As String = oListItem.ContentType.Name
                        Dim lvwGrp As New ListViewGroup(msContentTypeName, HorizontalAlignment.Left)

                        If moGroupTable.Contains(msContentTypeName) = False Then
                            moGroupTable.Add(msContentTypeName, lvwGrp)

                        End If

                    Catch ex As Exception

                    End Try

                Next

                ' With no groupable rows the table is empty and the array gets length 0.
                Dim lvwGroups(moGroupTable.Count - 1) As ListViewGroup
                moGroupTable.Values.CopyTo(lvwGroups, 0)
                Array.Sort(lvwGroups, New ListViewGroupSorter(lvw.Sorting))

                lvw.Groups.AddRange(lvwGroups)
                For Each voItem As ListViewItem In lvw.Items
                    m_SetItemGroup(voItem)

                Next

            End If

        Catch ex As Exception
            m_DisplayError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' A content type missing from moGroupTable yields Nothing and leaves the row ungrouped; any
    ''' failure, including a table that was never built, is swallowed by the inner catch.
    ''' </summary>
    Private Sub m_SetItemGroup(ByRef voListViewItem As ListViewItem)
        Try
            Try
                Dim oListItem As ListItem = voListViewItem.Tag
                voListViewItem.Group = moGroupTable(oListItem.ContentType.Name)

            Catch ex As Exception


            End Try

        Catch ex As Exception
            m_DisplayError(ex)

        End Try

    End Sub

#End Region 'ShowGroups

#Region "ClientEvents"

    ''' <summary>
    ''' Check-in, check-out, undo-check-out and update completions share one pattern: on success the
    ''' row is fetched again through m_RefreshListItem so its icon and values follow the server; an
    ''' error message is shown through m_DisplayError.
    ''' </summary>
    Private Sub moSharePointClient_CheckInCompleted(ByVal success As Boolean, ByVal list As String, ByVal id As Integer, ByVal errorMessage As String) Handles moSharePointClient.CheckInCompleted
        Try
            If errorMessage = "" Then
                msAction = "CheckInCompleted"
                m_RefreshListItem(list, id)
            Else
                Throw New Exception(errorMessage)
            End If

        Catch ex As Exception
            m_DisplayError(ex)
        End Try

    End Sub
    Private Sub moSharePointClient_CheckOutCompleted(ByVal success As Boolean, ByVal list As String, ByVal id As Integer, ByVal errorMessage As String) Handles moSharePointClient.CheckOutCompleted
        Try
            If errorMessage = "" Then
                msAction = "CheckOutCompleted"
                m_RefreshListItem(list, id)
            Else
                Throw New Exception(errorMessage)
            End If

        Catch ex As Exception
            m_DisplayError(ex)
        End Try

    End Sub

    Private Sub moSharePointClient_UndoCheckOutCompleted(ByVal success As Boolean, ByVal list As String, ByVal id As Integer, ByVal errorMessage As String) Handles moSharePointClient.UndoCheckOutCompleted
        Try
            If errorMessage = "" Then
                msAction = "UndoCheckOutCompleted"
                m_RefreshListItem(list, id)
            Else
                Throw New Exception(errorMessage)
            End If

        Catch ex As Exception
            m_DisplayError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The wait cursor set when deletion was confirmed is reset first, whatever the outcome. The
    ''' row with the matching item id is removed locally without a reload, and errors are always
    ''' shown.
    ''' </summary>
    Private Sub moSharePointClient_DeleteItemCompleted(ByVal success As Boolean, ByVal list As String, ByVal id As Integer, ByVal errorMessage As String) Handles moSharePointClient.DeleteItemCompleted
        Try
            lvw.Cursor = Cursors.Default

            If errorMessage = "" Then
                msAction = "DeleteItemCompleted"

                Dim oItemTemp As ListViewItem = Nothing
                Dim lnListItemID As Integer
                For Each oItem As ListViewItem In lvw.Items
                    lnListItemID = CType(oItem.Tag, ListItem).Id
                    If id = lnListItemID Then
                        oItemTemp = oItem
                        Exit For
                    End If
                Next

                If oItemTemp Is Nothing = False Then
                    lvw.Items.Remove(oItemTemp)
                End If


            Else
                Throw New Exception(errorMessage)
            End If

        Catch ex As Exception
            m_DisplayError(ex, True)

        End Try

    End Sub
    Private Sub moSharePointClient_DownloadDocumentCompleted(ByVal success As Boolean, ByVal list As String, ByVal id As Integer, ByVal destinationDocumentName As String, ByVal Canceled As Boolean, ByVal errorMessage As String) Handles moSharePointClient.DownloadDocumentCompleted
    End Sub

    Private Sub moSharePointClient_UpdateItemCompleted(ByVal success As Boolean, ByVal list As String, ByVal id As Integer, ByVal errorMessage As String) Handles moSharePointClient.UpdateItemCompleted
        Try
            If errorMessage = "" Then
                msAction = "UpdateItemCompleted"
                m_RefreshListItem(list, id)
            Else
                Throw New Exception(errorMessage)
            End If

        Catch ex As Exception
            m_DisplayError(ex)

        End Try

    End Sub

    Private Sub moSharePointClient_GetFieldsCompleted(ByVal fieldCollection As SharePointFieldCollection, ByVal errorMessage As String) Handles moSharePointClient.GetFieldsCompleted
    End Sub

    ''' <summary>
    ''' Runs when GetListItemsAsync finishes. Rows are built from the current columns, groups
    ''' applied, a default sorter on column 0 ascending created when none exists, and the row saved
    ''' by Refresh reselected by item id. Layout suspended by FillListItemsAsync is resumed and the
    ''' cursor reset whether or not the load succeeded.
    ''' </summary>
    Private Sub moSharePointClient_GetListItemsAsListItemCollectionCompleted(ByVal listItems As Microsoft.SharePoint.Client.ListItemCollection, ByVal errorMessage As String) Handles moSharePointClient.GetListItemsAsListItemCollectionCompleted
        Cursor = Cursors.WaitCursor

        lvw.SuspendLayout()

        Try
            ' Passed by reference through ListViewItemFromListItem into msImageKey, which sets it
            ' False once an item lacks a file type.
            Dim HasIcon As Boolean = True

            If errorMessage = "" Then
                ' Groups are cleared before rows are added; m_DisplayGroups rebuilds them
                ' afterwards.
                lvw.Groups.Clear()

                For Each oListViewItem As Microsoft.SharePoint.Client.ListItem In listItems
                    Dim oNewItem As ListViewItem = ListViewItemFromListItem(oListViewItem, Me.lvw, HasIcon)
                    Me.lvw.Items.Add(oNewItem)

                Next

                'Gruppierung anzeigen
                m_DisplayGroups(mbShowGroups)

                If lvw.ListViewItemSorter Is Nothing Then
                    lvw.ListViewItemSorter = New ListViewColumnSorter
                    DirectCast(lvw.ListViewItemSorter, ListViewColumnSorter).SortColumn = 0
                    DirectCast(lvw.ListViewItemSorter, ListViewColumnSorter).Order = SortOrder.Ascending

                End If

                lvw.Sort()

                Try
                    If Not moSelectedItem Is Nothing Then
                        Dim lnCount As Integer = 0
                        For Each oItem As ListViewItem In lvw.Items
                            If CType(moSelectedItem.Tag, ListItem).Id = CType(oItem.Tag, ListItem).Id Then
                                oItem.Selected = True
                                oItem.EnsureVisible()
                                Exit For
                            End If
                        Next

                        moSelectedItem = Nothing

                    End If

                Catch ex As Exception

                End Try
                ' Hosts receive the items converted to a SharePointListItemCollection.
                RaiseEvent GetListItemsCompleted(True, SharePointClient.ConvertListItemsToListItemsCollection(listItems), "")

            Else
                Throw New Exception(errorMessage)

            End If

        Catch ex As Exception
            m_DisplayError(ex)
            RaiseEvent GetListItemsCompleted(False, Nothing, ex.Message)

        End Try

        lvw.ResumeLayout()

        Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Result of m_RefreshListItem. An existing row with the same id is rewritten in place, cell
    ''' texts, image, Tag and group, keeping its position and selection; an unknown id, as after an
    ''' upload, adds a new selected row. A Nothing item does nothing.
    ''' </summary>
    Private Sub moSharePointClient_GetListItemCompleted(ByVal listItem As ListItem, ByVal errorMessage As String) Handles moSharePointClient.GetListItemCompleted
        Dim success As Boolean = True
        Dim id As Integer = 0
        If listItem Is Nothing Then

        Else
            Try
                If errorMessage = "" Then
                    Dim oListViewItem As ListViewItem = Nothing
                    For Each oItem As ListViewItem In lvw.Items
                        id = CType(oItem.Tag, ListItem).Id
                        If listItem.Id = id Then
                            oListViewItem = oItem
                            Exit For
                        End If
                    Next

                    If oListViewItem Is Nothing = False Then
                        Dim oNewListViewItem As ListViewItem = ListViewItemFromListItem(listItem, lvw, True)

                        ' Cell texts are copied by index, relying on both rows having been built
                        ' from the same columns.
                        For i As Integer = 0 To oListViewItem.SubItems.Count - 1
                            oListViewItem.SubItems(i).Text = oNewListViewItem.SubItems(i).Text
                        Next

                        oListViewItem.ImageKey = oNewListViewItem.ImageKey
                        ' The fresh ListItem replaces the old one, so later commands read current
                        ' values such as the checkout state.
                        oListViewItem.Tag = oNewListViewItem.Tag
                        m_SetItemGroup(oListViewItem)

                    Else
                        Dim oNewListViewItem As ListViewItem = ListViewItemFromListItem(listItem, lvw, True)
                        lvw.Items.Add(oNewListViewItem)
                        oNewListViewItem.Selected = True
                        m_SetItemGroup(oNewListViewItem)

                    End If

                Else
                    success = False
                    m_DisplayError(New Exception(errorMessage))

                End If

            Catch ex As Exception
                success = False
                m_DisplayError(ex)

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Builds one row from a ListItem, one cell per column in column order, using each column's
    ''' Name as the field name. As a side effect it sets each column's alignment from this item's
    ''' value types and gives File_x0020_Size its FileSize tag and KB format, so the last row built
    ''' decides the alignment. With no columns the row holds just a name and the view switches to
    ''' List. Any unhandled failure returns Nothing.
    ''' </summary>
    Private Function ListViewItemFromListItem(ByRef ListItem As ListItem, ByRef ListView As ListView, ByRef HasIcon As Boolean) As ListViewItem
        Try
            Dim liLines As New List(Of String)
            Dim sListViewString As String = ""

            Dim lvwColumns As ColumnHeader
            For Each lvwColumns In ListView.Columns
                Try

                    ' A null field gives an empty cell; a field name not loaded with the item
                    ' throws, and the catch below also leaves the cell empty.
                    If Not ListItem.FieldValues(lvwColumns.Name) Is Nothing Then
                        sListViewString = ListItem.FieldValues(lvwColumns.Name).ToString
                    Else
                        sListViewString = ""

                    End If

                    Try
                        Debug.WriteLine(lvwColumns.Name & "-" & ListItem.FieldValues(lvwColumns.Name).GetType.ToString)

                    Catch ex As Exception

                    End Try

                Catch ex As Exception
                    sListViewString = ""
                End Try

                Try
                    ' Integer, Double and Date values right-align the column, and anything else
                    ' left-aligns it.
                    If TypeOf (ListItem.FieldValues(lvwColumns.Name)) Is Integer Then
                        lvwColumns.TextAlign = HorizontalAlignment.Right

                    ElseIf TypeOf (ListItem.FieldValues(lvwColumns.Name)) Is System.Double Then
                        lvwColumns.TextAlign = HorizontalAlignment.Right

                    ElseIf TypeOf (ListItem.FieldValues(lvwColumns.Name)) Is Date Then

                        lvwColumns.TextAlign = HorizontalAlignment.Right
                    Else
                        lvwColumns.TextAlign = HorizontalAlignment.Left

                    End If

                Catch ex As Exception

                End Try

                Try
                    Select Case lvwColumns.Name.ToLower
                        Case "File_x0020_Size".ToLower
                            ' The KB format is applied only when the column has no tag or an empty
                            ' format, so a format from a saved layout is kept.
                            If (lvwColumns.Tag Is Nothing = False AndAlso CType(lvwColumns.Tag, SharePointColumnHeaderTag).Format <> "") = False Then
                                Dim oFileSizeTag As SharePointColumnHeaderTag = New SharePointColumnHeaderTag("FileSize", "#,##0 KB")
                                lvwColumns.Tag = oFileSizeTag

                            End If

                            lvwColumns.TextAlign = HorizontalAlignment.Right

                        Case Else

                    End Select

                    ' The ContentType column shows the content type's name rather than the raw
                    ' field value.
                    If lvwColumns.Name.ToLower = "ContentType".ToLower Then
                        Try
                            sListViewString = ListItem.ContentType.Name

                        Catch ex As Exception
                        End Try
                    End If

                    ' Multi-value lookups are joined with a trailing semicolon: values A and B
                    ' give A;B;.
                    If TypeOf (ListItem.FieldValues(lvwColumns.Name)) Is FieldLookupValue() Then
                        Try
                            sListViewString = ""

                            Dim lstValues() As FieldLookupValue = CType(ListItem.FieldValues(lvwColumns.Name), FieldLookupValue())

                            For Each oField As FieldLookupValue In lstValues
                                sListViewString &= oField.LookupValue & ";"

                            Next

                        Catch ex As Exception

                        End Try
                    End If

                    If TypeOf (ListItem.FieldValues(lvwColumns.Name)) Is FieldLookupValue Then
                        Try
                            sListViewString = CType(ListItem.FieldValues(lvwColumns.Name), FieldLookupValue).LookupValue

                        Catch ex As Exception

                        End Try
                    End If

                    If TypeOf (ListItem.FieldValues(lvwColumns.Name)) Is FieldUserValue Then
                        Try
                            sListViewString = CType(ListItem.FieldValues(lvwColumns.Name), FieldUserValue).LookupValue
                            ' User fields show the lookup value mapped through the client's
                            ' UserNamesHelper; if that throws, the raw lookup value stays.
                            sListViewString = Me.Client.UserNamesHelper.GetUserName(sListViewString)

                        Catch ex As Exception

                        End Try
                    End If

                    If TypeOf (ListItem.FieldValues(lvwColumns.Name)) Is FieldUrlValue Then
                        Try
                            sListViewString = CType(ListItem.FieldValues(lvwColumns.Name), FieldUrlValue).Url

                        Catch ex As Exception

                        End Try
                    End If


                    ' Taxonomy values keep only the text before the first pipe.
                    If CType(lvwColumns.Tag, SharePointColumnHeaderTag).Type.ToLower = "TaxonomyFieldType".ToLower Then
                        sListViewString = Split(sListViewString, "|")(0)
                    End If
                Catch ex As Exception

                End Try

                Select Case CType(lvwColumns.Tag, SharePointColumnHeaderTag).Format.ToLower
                    Case "#,##0 KB".ToLower
                        ' Bytes become whole kilobytes rounded down plus one: 2048 gives 3 KB, 500
                        ' gives 1 KB and 0 gives 1 KB.
                        If sListViewString <> "" Then sListViewString = Format((CInt(sListViewString) \ 1024) + 1, "#,##0 KB")

                    Case Else
                        Try
                            ' Other columns pass through the Format function with the tag's
                            ' format, converting by the value's runtime type; a failed conversion
                            ' keeps the text built above unchanged.
                            If TypeOf (ListItem.FieldValues(lvwColumns.Name)) Is Integer Then
                                sListViewString = Format(CInt(sListViewString), CType(lvwColumns.Tag, SharePointColumnHeaderTag).Format)

                            ElseIf TypeOf (ListItem.FieldValues(lvwColumns.Name)) Is System.Double Then
                                sListViewString = Format(CDbl(sListViewString), CType(lvwColumns.Tag, SharePointColumnHeaderTag).Format)

                            ElseIf TypeOf (ListItem.FieldValues(lvwColumns.Name)) Is Date Then
                                sListViewString = Format(sListViewString, CType(lvwColumns.Tag, SharePointColumnHeaderTag).Format)

                            ElseIf TypeOf (ListItem.FieldValues(lvwColumns.Name)) Is Boolean Then
                                sListViewString = Format(CBool(sListViewString), CType(lvwColumns.Tag, SharePointColumnHeaderTag).Format)

                            Else
                                sListViewString = Format(sListViewString, CType(lvwColumns.Tag, SharePointColumnHeaderTag).Format)

                            End If

                        Catch ex As Exception

                        End Try

                End Select

                liLines.Add(sListViewString)

            Next

            ' Without columns, FileLeafRef is shown, falling back to Title; if both fail the whole
            ' row becomes Nothing.
            If ListView.Columns.Count = 0 Then
                Dim sName As String = ""
                Try
                    sName = ListItem.FieldValues("FileLeafRef").ToString
                Catch ex As Exception
                    sName = ListItem.FieldValues("Title").ToString

                End Try
                liLines.Add(sName)
                ListView.View = System.Windows.Forms.View.List

            Else
                ListView.View = System.Windows.Forms.View.Details

            End If

            Dim oItem As New ListViewItem(liLines.ToArray())
            oItem.Tag = ListItem
            ' The key must name an image in imgDocIcon, which is both image lists of the list
            ' view.
            oItem.ImageKey = msImageKey(HasIcon, ListItem)

            Return oItem

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Picks the icon key: IC plus the file type plus .gif, with checkedout in front when
    ''' CheckoutUser is non-empty, falling back to the generic icon when that key is not loaded.
    ''' Example: a checked-out docx gives checkedoutICdocx.gif, or checkedoutICGEN.gif if that image
    ''' is absent. A missing file type sets xbHasIcon False and starts from ICGEN.gif.
    ''' </summary>
    Private Function msImageKey(ByRef xbHasIcon As Boolean, ByRef voListItem As ListItem) As String
        Dim lp As String = ""

        Try
            lp = "IC" & voListItem.FieldValues("File_x0020_Type").ToString & ".gif"

        Catch ex As Exception
            xbHasIcon = False
            lp = "ICGEN.gif"

        End Try

        Try
            If (voListItem("CheckoutUser").ToString <> "") Then
                lp = "checkedout" & lp

            End If

        Catch ex As Exception

        End Try

        Try
            If imgDocIcon.Images(lp) Is Nothing = False Then

            ElseIf Not (voListItem("CheckoutUser").ToString = "") Then
                lp = "checkedoutICGEN.gif"
            Else
                lp = "ICGEN.gif"

            End If

        Catch ex As Exception
            lp = "ICGEN.gif"

        End Try

        Return lp
    End Function

    ''' <summary>
    ''' Public entry for hosts to reload one row after changing its item elsewhere.
    ''' </summary>
    Public Sub RefreshItem(ByVal list As String, ByVal id As Integer)
        m_RefreshListItem(list, id)

    End Sub
    ''' <summary>
    ''' Starts the single-item fetch answered by moSharePointClient_GetListItemCompleted. Id 0,
    ''' which SelectedId returns with no selection, is ignored without a message, while an empty
    ''' list name is reported.
    ''' </summary>
    Private Sub m_RefreshListItem(ByVal list As String, ByVal id As Integer)
        Try
            If moSharePointClient Is Nothing Then Throw New Exception("Für das Objekt für kein SharePointClient festgelegt.")
            If list = "" Then Throw New Exception("Der Name der Liste des zu aktualisierenden Listenelements wurde nicht angegeben.")
            If id = 0 Then Exit Sub

            moSharePointClient.GetListItemAsync(list, id)

        Catch ex As Exception
            m_DisplayError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The menu is rebuilt from the current selection each time it opens, and an empty menu is not
    ''' shown.
    ''' </summary>
    Private Sub moCntxMenu_Opening(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles moCntxMenu.Opening
        m_CreateContextMenu()

        With moCntxMenu
            If .Items.Count = 0 Then e.Cancel = True

        End With

    End Sub

    Private Sub lvw_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvw.SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Builds the menu for the first selected row. Document library rows get Öffnen and
    ''' Herunterladen, then Einchecken with Auschecken verwerfen when checked out or Auschecken when
    ''' not, and Versionsverlauf when versioning is on; any selected row gets Löschen and
    ''' Eigenschaften. Aktualisieren, Gruppieren nach, Layout and Dokument hinzufügen always follow,
    ''' and Suche only when rows exist and SearchFilter is set. A separator precedes each block that
    ''' follows an earlier item.
    ''' </summary>
    Private Sub m_CreateContextMenu()
        Dim oList As Microsoft.SharePoint.Client.List = Nothing
        Dim oListItem As ListItem = Nothing

        Dim bCheckout As Boolean = False
        Dim bDocLib As Boolean = False
        Dim bVersioning As Boolean = False

        Try
            moCntxMenu.Items.Clear()
            If lvw.SelectedItems.Count = 0 Then
                oListItem = Nothing
            Else
                oListItem = lvw.SelectedItems(0).Tag

            End If

            If Not oListItem Is Nothing Then
                Try
                    oList = oListItem.ParentList
                    ' Reading these properties can throw when they were not loaded with the item;
                    ' a failure leaves the flag False and hides the related entries.
                    bVersioning = oList.EnableVersioning

                Catch ex As Exception

                End Try

                Try
                    If oList.BaseType = BaseType.DocumentLibrary Then
                        bDocLib = True
                    Else
                        bDocLib = False
                    End If

                Catch ex As Exception

                End Try

                Try
                    ' The item counts as checked out when CheckedOutUserId holds a lookup with a
                    ' value; a missing, null or non-lookup field leaves the flag False.
                    Dim ofieldLookUpValue As FieldLookupValue = CType(oListItem.FieldValues("CheckedOutUserId"), FieldLookupValue)
                    If Not ofieldLookUpValue.LookupValue Is Nothing Then bCheckout = True

                Catch ex As Exception

                End Try

            End If 'If Not oListItem Is Nothing Then

            'Oeffnen
            If Not oListItem Is Nothing And bDocLib Then
                With moCntxMenu
                    With .Items.Add("Öffnen", Nothing, AddressOf m_MnuClick)
                        ' Bold shows Öffnen as the default entry, matching what a double-click
                        ' does.
                        .Font = New System.Drawing.Font(.Font, FontStyle.Bold)

                    End With

                End With
            End If

            'Herunterladen
            If Not oListItem Is Nothing And bDocLib Then
                With moCntxMenu
                    .Items.Add("Herunterladen", imgCntxMnu.Images("DOWNLOAD.PNG"), AddressOf m_MnuClick)

                End With
            End If

            'Einchecken - Auschecken verwerfen
            If Not oListItem Is Nothing And bDocLib And bCheckout Then
                With moCntxMenu
                    .Items.Add("Einchecken", imgCntxMnu.Images("CHECKIN.GIF"), AddressOf m_MnuClick)
                    .Items.Add("Auschecken verwerfen", imgCntxMnu.Images("UNCHKOUT.GIF"), AddressOf m_MnuClick)

                End With
            End If

            'Auschecken
            If Not oListItem Is Nothing And bDocLib And Not bCheckout Then
                With moCntxMenu
                    .Items.Add("Auschecken", imgCntxMnu.Images("CHECKOUT.GIF"), AddressOf m_MnuClick)
                End With
            End If

            'Versionsverlauf
            If Not oListItem Is Nothing And bDocLib And bVersioning Then
                With moCntxMenu
                    If .Items.Count <> 0 Then .Items.Add("-")
                    .Items.Add("Versionsverlauf", imgCntxMnu.Images("VERSIONS.GIF"), AddressOf m_MnuClick)

                End With

            End If

            'Löschen
            If Not oListItem Is Nothing Then
                With moCntxMenu
                    If .Items.Count <> 0 Then .Items.Add("-")
                    .Items.Add("Löschen", imgCntxMnu.Images("DELITEM.GIF"), AddressOf m_MnuClick)

                End With

            End If

            If Not oListItem Is Nothing Then
                With moCntxMenu
                    If .Items.Count <> 0 Then .Items.Add("-")
                    .Items.Add("Eigenschaften", imgCntxMnu.Images("PROPERTY.PNG"), AddressOf m_MnuClick)

                End With
            End If

            With moCntxMenu
                If .Items.Count <> 0 Then .Items.Add("-")
                .Items.Add("Aktualisieren", imgCntxMnu.Images("REFRESH.PNG"), AddressOf m_MnuClick)

            End With

            With moCntxMenu
                If .Items.Count <> 0 Then .Items.Add("-")
                Dim lst As ToolStripMenuItem = New ToolStripMenuItem("Gruppieren nach")
                Dim oItem As ToolStripItem = lst.DropDownItems.Add("Inhaltstyp", Nothing, AddressOf m_MnuClick)

                Try
                    ' The check mark mirrors mbShowGroups; choosing the entry toggles ShowGroups
                    ' in m_MnuClick.
                    DirectCast(oItem, ToolStripMenuItem).Checked = mbShowGroups

                Catch ex As Exception

                End Try
                .Items.Add(lst)

            End With

            With moCntxMenu
                If .Items.Count <> 0 Then .Items.Add("-")
                Dim oItem As New ToolStripMenuItem("Layout")
                oItem.DropDownItems.Add("Layout speichern", imgCntxMnu.Images("SAVE.GIF"), AddressOf m_MnuClick)
                oItem.DropDownItems.Add("Layout zurücksetzen", imgCntxMnu.Images("RESTORE.GIF"), AddressOf m_MnuClick)
                oItem.DropDownItems.Add(New ToolStripSeparator)
                oItem.DropDownItems.Add("Spalten", imgCntxMnu.Images("COLUMNS.PNG"), AddressOf m_MnuClick)

                .Items.Add(oItem)

            End With

            If lvw.Items.Count > 0 Then

                If SearchFilter <> "" Then
                    With moCntxMenu
                        If .Items.Count <> 0 Then .Items.Add("-")
                        .Items.Add("Suche", imgCntxMnu.Images("SEARCH.PNG"), AddressOf m_MnuClick)

                    End With
                End If

            End If

            With moCntxMenu
                If .Items.Count <> 0 Then .Items.Add("-")
                .Items.Add("Dokument hinzufügen", imgCntxMnu.Images("ADDDOC.PNG"), AddressOf m_MnuClick)

            End With


        Catch ex As Exception
            m_DisplayError(ex)

        End Try

    End Sub

#End Region ' ClientEvents


#Region "Upload"

    Private Sub moSharePointClient_UploadDocumentCompleted(ByVal success As Boolean, ByVal list As String, ByVal id As Integer, ByVal destinationDocumentName As String, ByVal Canceled As Boolean, ByVal errorMessage As String) Handles moSharePointClient.UploadDocumentCompleted

    End Sub
#End Region

    Private Sub moSharePointClient_GetListItemsCompleted(ByVal success As Boolean, ByVal listItems As SharePointListItemCollection, ByVal errorMessage As String) Handles moSharePointClient.GetListItemsCompleted

    End Sub

    Private Sub moSharePointClient_QueryListItemsCompleted(ByVal searchString As String, ByVal errorMessage As String) Handles moSharePointClient.QueryListItemsCompleted

    End Sub

End Class
