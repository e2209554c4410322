' Assigns a permission role to a site group on one list item, either blocking (SetRoleSync) or
' through the event-based async pattern. SetRoleAsync records an AsyncOperation keyed by a new
' Guid in userStateToLifetime and starts SetRoleWorker on a thread-pool thread. The worker calls
' the shared SetRole. SetRoleCompletionMethod then removes the map entry and posts an
' OperationCompletedEventArgs back to the caller's synchronization context, where SetRoleCompleted
' is raised. The file also holds the completed-event argument classes for the client's other async
' operations, plus private helpers for locating a file by path, driving a copy progress dialog,
' and picking local source or destination files.
Imports Microsoft.SharePoint.Client
Imports System.DirectoryServices.AccountManagement
Imports System.Windows.Forms
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Threading

Partial Public Class Client


    ''' <summary>
    ''' Returns at once. There is no user-state parameter, so the generated Guid is the only
    ''' correlation key; handlers see it as e.UserState.
    ''' </summary>
    Public Overridable Sub SetRoleAsync(ByVal ClientContext As ClientContext, ByVal List As String, ByVal ID As Integer, ByVal GroupID As Integer, ByVal Role As RoleType)
        ' The callback delegate is created on the first call and reused by every later operation
        ' on this instance.
        If Me.OnSetRoleCompletedDelegate Is Nothing Then Me.OnSetRoleCompletedDelegate = New SendOrPostCallback(AddressOf Me.SetRoleOperationCompleted)

        Dim taskId As Guid = Guid.NewGuid
        ' CreateOperation captures the current SynchronizationContext, for example the WinForms UI
        ' thread when called from a form, so the completion event is later raised on that thread.
        ' The Guid becomes asyncOp.UserSuppliedState.
        Dim asyncOp As AsyncOperation = AsyncOperationManager.CreateOperation(taskId)

        ' The map is locked because it is written here on the caller's thread and cleaned up in
        ' SetRoleCompletionMethod on the worker thread.
        SyncLock Me.userStateToLifetime.SyncRoot
            ' Because a fresh Guid is used, this check only enforces the one-entry-per-operation
            ' rule of the map.
            If Me.userStateToLifetime.Contains(taskId) Then Throw New ArgumentException("Task ID parameter must be unique", "taskId")

            Me.userStateToLifetime(taskId) = asyncOp
        End SyncLock


        Dim workerDelegate As New SetRoleEventHandler(AddressOf Me.SetRoleWorker)
        ' Delegate BeginInvoke runs SetRoleWorker on a thread-pool thread. No callback or state is
        ' passed, so the outcome reaches the caller only through the SetRoleCompleted event.
        workerDelegate.BeginInvoke(ClientContext, List, ID, GroupID, Role, asyncOp, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Runs on the calling thread and blocks until the server round trip ends. On success it
    ''' returns True and leaves exception untouched, so callers should start with Nothing and look
    ''' at it only when False comes back.
    ''' </summary>
    Public Shared Function SetRoleSync(ByVal ClientContext As ClientContext, ByVal List As String, ByVal ID As Integer, ByVal GroupID As Integer, ByVal Role As RoleType, ByRef exception As Exception) As Boolean
        Return Client.SetRole(ClientContext, List, ID, GroupID, Role, exception)
    End Function

    ''' <summary>
    ''' Invoked through asyncOp.PostOperationCompleted on the captured context. operationState is
    ''' the event-args object built in SetRoleCompletionMethod.
    ''' </summary>
    Private Sub SetRoleOperationCompleted(ByVal operationState As Object)
        Dim e As OperationCompletedEventArgs = CType(operationState, OperationCompletedEventArgs)
        Me.OnSetRoleCompleted(e)

    End Sub

    Protected Sub OnSetRoleCompleted(ByVal e As OperationCompletedEventArgs)
        RaiseEvent SetRoleCompleted(Me, e)
    End Sub

    ''' <summary>
    ''' Every call site in this file passes canceled = False, so the map entry is always removed.
    ''' PostOperationCompleted also ends the AsyncOperation, so it must be called exactly once per
    ''' operation.
    ''' </summary>
    Private Sub SetRoleCompletionMethod(ByVal success As Boolean, ByVal exc As Exception, ByVal canceled As Boolean, ByVal asyncOp As AsyncOperation)
        If Not (canceled) Then
            SyncLock Me.userStateToLifetime.SyncRoot
                ' UserSuppliedState is the Guid key stored by SetRoleAsync.
                Me.userStateToLifetime.Remove(asyncOp.UserSuppliedState)
            End SyncLock
        End If

        ' When exc is set, reading e.success throws a TargetInvocationException via
        ' RaiseExceptionIfNecessary, so handlers must check e.Error before reading success.
        Dim e As New OperationCompletedEventArgs(success, exc, canceled, asyncOp.UserSuppliedState)

        asyncOp.PostOperationCompleted(Me.OnSetRoleCompletedDelegate, e)

    End Sub

    ''' <summary>
    ''' The Catch covers anything thrown outside SetRole's own Try, such as building the request
    ''' objects with a null ClientContext. Those errors then arrive as e.Error instead of escaping
    ''' the thread-pool thread.
    ''' </summary>
    Private Sub SetRoleWorker(ByVal ClientContext As ClientContext, ByVal List As String, ByVal ID As Integer, ByVal GroupID As Integer, ByVal Role As RoleType, ByVal asyncOp As AsyncOperation)
        Try
            Dim success As Boolean = False
            Dim exc As Exception = Nothing

            ' exc is filled only when SetRole returns False.
            success = Client.SetRole(ClientContext, List, ID, GroupID, Role, exc)
            Me.SetRoleCompletionMethod(success, exc, False, asyncOp)
        Catch ex As Exception
            Me.SetRoleCompletionMethod(False, ex, False, asyncOp)
        End Try
    End Sub

    ''' <summary>
    ''' None of the calls before ExecuteQuery contact the server; they only queue client-object
    ''' operations. The reset, break and add are therefore sent in one batch, and a missing group,
    ''' list title or item ID surfaces as an exception from ExecuteQuery, which becomes the False
    ''' result.
    ''' </summary>
    Private Shared Function SetRole(ByVal ClientContext As ClientContext, ByVal List As String, ByVal ID As Integer, ByVal GroupID As Integer, ByVal Role As RoleType, ByRef exception As Exception) As Boolean

        Dim oSiteGroups As GroupCollection = ClientContext.Web.SiteGroups
        Dim oGroup As Group = oSiteGroups.GetById(GroupID)

        Dim colList As ListCollection = ClientContext.Web.Lists
        ' The List parameter is the list's title, not its URL.
        Dim oList As List = colList.GetByTitle(List)

        Dim oListItem As ListItem = oList.GetItemById(ID)


        Dim oRDBinding As RoleDefinitionBindingCollection = New RoleDefinitionBindingCollection(ClientContext)
        ' GetByType picks the site's role definition for the given RoleType, for example
        ' RoleType.Reader. The binding collection holds only that one definition.
        oRDBinding.Add(ClientContext.Web.RoleDefinitions.GetByType(Role))

        ' Load only queues retrieval of the item and group into the same batch as the permission
        ' changes.
        ClientContext.Load(oListItem)
        ClientContext.Load(oGroup)

        Try
            ' Resetting first discards any unique permissions left from earlier calls.
            ' BreakRoleInheritance(False, True) then starts fresh without copying the parent's
            ' assignments and clears subscopes. Repeated calls therefore replace the item's group
            ' assignment rather than add to it.
            oListItem.ResetRoleInheritance()
            oListItem.BreakRoleInheritance(False, True)
            oListItem.RoleAssignments.Add(oGroup, oRDBinding)
            ClientContext.ExecuteQuery()

            Return True
        Catch ex As Exception
            exception = ex
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Every completed-args getter in these classes calls RaiseExceptionIfNecessary. It throws
    ''' InvalidOperationException when the operation was cancelled, or TargetInvocationException
    ''' wrapping Error when it failed. Results are therefore readable only after a clean completion.
    ''' </summary>
    Public Class CreateFolderCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Private mbSuccess As Boolean = False
        Private msList As String = ""
        Private msFolderName As String = ""

        Sub New(ByVal success As Boolean, ByVal list As String, ByVal FolderName As String, ByVal ex As Exception, ByVal canceled As Boolean, ByVal state As Object)
            MyBase.New(ex, canceled, state)
            Me.mbSuccess = success
            Me.msList = list
            Me.msFolderName = FolderName
        End Sub

        Public ReadOnly Property success() As Boolean
            Get
                Me.RaiseExceptionIfNecessary()
                Return Me.mbSuccess
            End Get
        End Property

        Public ReadOnly Property list() As String
            Get
                Me.RaiseExceptionIfNecessary()
                Return Me.msList
            End Get
        End Property

        Public ReadOnly Property folderName() As String
            Get
                Me.RaiseExceptionIfNecessary()
                Return Me.msFolderName
            End Get
        End Property

    End Class

    Public Class UploadDocumentCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Private mbSuccess As Boolean = False
        Private msList As String = ""
        Private miId As Integer
        Private msDestinationFileName As String = ""

        Sub New(ByVal success As Boolean, ByVal list As String, ByVal id As Integer, ByVal destinationFileName As String, ByVal ex As Exception, ByVal canceled As Boolean, ByVal state As Object)
            MyBase.New(ex, canceled, state)
            Me.mbSuccess = success
            Me.miId = id
            Me.msList = list
            Me.msDestinationFileName = destinationFileName
        End Sub

        Public ReadOnly Property success() As Boolean
            Get
                Me.RaiseExceptionIfNecessary()
                Return Me.mbSuccess
            End Get
        End Property

        Public ReadOnly Property list() As String
            Get
                Me.RaiseExceptionIfNecessary()
                Return Me.msList
            End Get
        End Property

        Public ReadOnly Property id() As Integer
            Get
                Me.RaiseExceptionIfNecessary()
                Return Me.miId
            End Get
        End Property

        Public ReadOnly Property destinationFileName() As String
            Get
                Me.RaiseExceptionIfNecessary()
                Return Me.msDestinationFileName
            End Get
        End Property

    End Class

    Public Class DownloadDocumentCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Private mbSuccess As Boolean = False
        Private msList As String = ""
        Private miId As Integer
        Private msDestinationFileName As String = ""

        Sub New(ByVal success As Boolean, ByVal list As String, ByVal id As Integer, ByVal destinationFileName As String, ByVal ex As Exception, ByVal canceled As Boolean, ByVal state As Object)
            MyBase.New(ex, canceled, state)
            Me.mbSuccess = success
            Me.miId = id
            Me.msList = list
            Me.msDestinationFileName = destinationFileName
        End Sub

        Public ReadOnly Property success() As Boolean
            Get
                Me.RaiseExceptionIfNecessary()
                Return Me.mbSuccess
            End Get
        End Property

        Public ReadOnly Property list() As String
            Get
                Me.RaiseExceptionIfNecessary()
                Return Me.msList
            End Get
        End Property

        Public ReadOnly Property id() As Integer
            Get
                Me.RaiseExceptionIfNecessary()
                Return Me.miId
            End Get
        End Property

        Public ReadOnly Property destinationFileName() As String
            Get
                Me.RaiseExceptionIfNecessary()
                Return Me.msDestinationFileName
            End Get
        End Property

    End Class

    Public Class OperationCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Private mbSuccess As Boolean = False


        Sub New(ByVal success As Boolean, ByVal ex As Exception, ByVal canceled As Boolean, ByVal state As Object)
            MyBase.New(ex, canceled, state)
            Me.mbSuccess = success
        End Sub

        Public ReadOnly Property success() As Boolean
            Get
                Me.RaiseExceptionIfNecessary()
                Return Me.mbSuccess
            End Get
        End Property

    End Class


    Public Class ListItemCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Private mbSuccess As Boolean = False
        ''' <summary>
        ''' msList has no initializer, unlike the other list fields, so it can be Nothing if Nothing
        ''' is passed in.
        ''' </summary>
        Private msList As String 'activ list
        Private miID As Integer

        Sub New(ByVal success As Boolean, ByVal list As String, ByVal id As Integer, ByVal ex As Exception, ByVal canceled As Boolean, ByVal state As Object)
            MyBase.New(ex, canceled, state)
            Me.mbSuccess = success
            Me.msList = list
            Me.miID = id
        End Sub

        Public ReadOnly Property success() As Boolean
            Get
                Me.RaiseExceptionIfNecessary()
                Return Me.mbSuccess
            End Get
        End Property

        Public ReadOnly Property list() As String
            Get
                Me.RaiseExceptionIfNecessary()
                Return Me.msList
            End Get
        End Property

        Public ReadOnly Property id() As Integer
            Get
                Me.RaiseExceptionIfNecessary()
                Return Me.miID
            End Get
        End Property

    End Class

    Public Class GetFileVersionsCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        ''' <summary>
        ''' On failure the producing code may pass Nothing here, but the getter throws before that
        ''' value could be read.
        ''' </summary>
        Private mofileVersions As FileVersionCollection = Nothing

        Sub New(ByVal fileVersions As FileVersionCollection, ByVal ex As Exception, ByVal canceled As Boolean, ByVal state As Object)
            MyBase.New(ex, canceled, state)
            Me.mofileVersions = fileVersions
        End Sub

        Public ReadOnly Property fileVersions() As FileVersionCollection
            Get
                Me.RaiseExceptionIfNecessary()
                Return Me.mofileVersions
            End Get
        End Property
    End Class

    Public Class GetTaxonomyNodeCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Private moNodeRoot As System.Windows.Forms.TreeNode

        ''' <summary>
        ''' Friend constructors let only this assembly create these args, while handlers elsewhere
        ''' can still read them.
        ''' </summary>
        Friend Sub New(ByVal nodeRoot As System.Windows.Forms.TreeNode, ByVal ex As Exception, ByVal canceled As Boolean, ByVal state As Object)
            MyBase.New(ex, canceled, state)
            moNodeRoot = nodeRoot
        End Sub

        Public ReadOnly Property nodeRoot() As System.Windows.Forms.TreeNode
            Get
                MyBase.RaiseExceptionIfNecessary()
                Return moNodeRoot
            End Get
        End Property
    End Class

    Public Class GetTaxonomyIdentificationCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Private mbsuccess As Boolean
        Private msSspId As String
        Private msTermSetId As String

        Friend Sub New(ByVal success As Boolean, ByVal sspId As String, ByVal termSetId As String, ByVal ex As Exception, ByVal canceled As Boolean, ByVal state As Object)
            MyBase.New(ex, canceled, state)
            mbsuccess = success
            msSspId = sspId
            msTermSetId = termSetId
        End Sub

        Public ReadOnly Property success() As Boolean
            Get
                MyBase.RaiseExceptionIfNecessary()
                Return mbsuccess
            End Get
        End Property

        Public ReadOnly Property sspId() As String
            Get
                MyBase.RaiseExceptionIfNecessary()
                Return msSspId
            End Get
        End Property

        Public ReadOnly Property termSetId() As String
            Get
                MyBase.RaiseExceptionIfNecessary()
                Return msTermSetId
            End Get
        End Property
    End Class


    Public Class GetChoicesCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Private moFieldChoice As FieldChoice = Nothing

        Friend Sub New(ByVal fieldChoice As FieldChoice, ByVal ex As Exception, ByVal canceled As Boolean, ByVal state As Object)
            MyBase.New(ex, canceled, state)
            moFieldChoice = fieldChoice
        End Sub

        Public ReadOnly Property fieldChoice() As FieldChoice
            Get
                MyBase.RaiseExceptionIfNecessary()
                Return moFieldChoice
            End Get
        End Property


    End Class

    Public Class GetLookupCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Private moFieldLookup As FieldLookup = Nothing

        Friend Sub New(ByVal fieldLookup As FieldLookup, ByVal ex As Exception, ByVal canceled As Boolean, ByVal state As Object)
            MyBase.New(ex, canceled, state)
            moFieldLookup = fieldLookup
        End Sub

        Public ReadOnly Property fieldLookup() As FieldLookup
            Get
                MyBase.RaiseExceptionIfNecessary()
                Return moFieldLookup
            End Get
        End Property
    End Class

    Public Class GetGroupsCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Private moGroupCollection As GroupCollection

        Friend Sub New(ByVal groupCollection As GroupCollection, ByVal ex As Exception, ByVal canceled As Boolean, ByVal state As Object)
            MyBase.New(ex, canceled, state)
            Me.moGroupCollection = groupCollection
        End Sub

        Public ReadOnly Property groupCollection() As GroupCollection
            Get
                MyBase.RaiseExceptionIfNecessary()
                Return moGroupCollection
            End Get
        End Property

    End Class

    Public Class GetFieldsCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Private moFields As FieldCollection
        Private mbFieldsForColumns As Boolean = False

        Friend Sub New(ByVal fields As FieldCollection, ByVal FieldsForColumns As Boolean, ByVal ex As Exception, ByVal canceled As Boolean, ByVal state As Object)
            MyBase.New(ex, canceled, state)
            Me.moFields = fields
            Me.mbFieldsForColumns = FieldsForColumns
        End Sub

        Public ReadOnly Property fields() As FieldCollection
            Get
                MyBase.RaiseExceptionIfNecessary()
                Return moFields
            End Get
        End Property

        ''' <summary>
        ''' This getter skips RaiseExceptionIfNecessary, so a handler can still tell which kind of
        ''' field request failed even when e.Error is set.
        ''' </summary>
        Public ReadOnly Property fieldsForColumns() As Boolean
            Get
                Return Me.mbFieldsForColumns
            End Get
        End Property
    End Class


    Public Class GetListItemsCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Private moListItems As ListItemCollection

        Friend Sub New(ByVal listItems As ListItemCollection, ByVal ex As Exception, ByVal canceled As Boolean, ByVal state As Object)
            MyBase.New(ex, canceled, state)
            Me.moListItems = listItems
        End Sub

        Public ReadOnly Property listItems() As ListItemCollection
            Get
                MyBase.RaiseExceptionIfNecessary()
                Return Me.moListItems
            End Get
        End Property
    End Class

    Public Class QueryListItemsCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Private moDataSet As Data.DataSet
        Private msSearchString As String

        Friend Sub New(ByVal SearchString As String, ByVal dataSet As Data.DataSet, ByVal ex As Exception, ByVal canceled As Boolean, ByVal state As Object)
            MyBase.New(ex, canceled, state)
            moDataSet = dataSet
            msSearchString = SearchString
        End Sub

        Public ReadOnly Property dataSet() As Data.DataSet
            Get
                MyBase.RaiseExceptionIfNecessary()
                Return moDataSet
            End Get
        End Property

        ''' <summary>
        ''' Like fieldsForColumns, this stays readable after a failure, so a handler can match the
        ''' error to the search that caused it.
        ''' </summary>
        Public ReadOnly Property SearchString() As String
            Get
                Return msSearchString
            End Get
        End Property

    End Class


    Public Class GetListCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Private moList As List = Nothing

        Public Sub New(ByVal list As List, ByVal ex As Exception, ByVal canceled As Boolean, ByVal state As Object)
            MyBase.New(ex, canceled, state)
            moList = list
        End Sub

        Public ReadOnly Property List() As List
            Get
                MyBase.RaiseExceptionIfNecessary()
                Return moList
            End Get
        End Property

    End Class

    Public Class GetListItemCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Private moListItem As ListItem = Nothing

        Public Sub New(ByVal listItem As ListItem, ByVal ex As Exception, ByVal canceled As Boolean, ByVal state As Object)
            MyBase.New(ex, canceled, state)
            moListItem = listItem
        End Sub

        Public ReadOnly Property ListItem() As ListItem
            Get
                MyBase.RaiseExceptionIfNecessary()
                Return moListItem
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Inputs (DocumentName, List, ClientContext) must be set before FindFile is called. Results
    ''' come back through ListItem and Exception because the method takes no arguments and returns
    ''' nothing.
    ''' </summary>
    Private Class FindFile
        Public Property DocumentName As String
        Public Property List As String
        Public Property ClientContext As ClientContext
        Public Property ListItem As ListItem
        Public Property Exception As Exception

        Public Sub FindFile()
            Dim ex As Exception = Nothing

            Dim oCamlQuery As New CamlQuery
            Dim DocUrl As String = ""
            ' For example, List "Docs" and DocumentName "sub/a.txt" give "/Docs/sub/a.txt", which
            ' is compared against each item's FileRef.
            DocUrl = "/" + List + "/" + DocumentName


            ' RecursiveAll searches every subfolder, and the Neq on FSObjType 1 excludes folder
            ' items so only files match. SecurityElement.Escape encodes &, <, >, quotes and
            ' apostrophes, so a name such as "A&B.doc" cannot break the XML.
            oCamlQuery.ViewXml = "<View Scope='RecursiveAll'><Query><Where><And><Neq><FieldRef Name='FSObjType' />" +
                                "<Value Type='Integer'>1</Value></Neq><Eq><FieldRef Name='FileRef' /><Value Type='String'>" + System.Security.SecurityElement.Escape(DocUrl) + "</Value></Eq></And></Where></Query></View>"


            ' Any error from the lookup is returned through ex and copied into Exception; the
            ' caller must check it alongside ListItem.
            ListItem = Client.GetListItem(ClientContext, List, 0, oCamlQuery, ex)
            Exception = ex
        End Sub
    End Class

    Private Class CopyFile

        ''' <summary>
        ''' The dialog is created together with this object, so the cross-thread setters below can
        ''' target it as soon as ShowDialog has created its handle.
        ''' </summary>
        Public WithEvents moCopyDialog As New CopyDialog
        Property sourceDocumentName As String
        ''' <summary>
        ''' m_Progress reads this later on the dialog thread. Setting ticksElapsed before
        ''' ticksEstimated, whose setter triggers the refresh, makes the bar show the current value.
        ''' </summary>
        Property ticksElapsed As Long
        WriteOnly Property ticksEstimated As Long
            Set(value As Long)
                moTicksEstimated = value
                ' BeginInvoke marshals the update onto the dialog's own thread, because these
                ' setters are called from the copying thread. It needs the dialog handle to exist,
                ' which is only true once ShowDialog has shown the dialog.
                Try
                    moCopyDialog.BeginInvoke(New Action(Of Boolean)(AddressOf m_Progress), True)
                Catch ex As Exception

                End Try
            End Set
        End Property
        ''' <summary>
        ''' Read directly from the copying thread to poll whether the user pressed cancel in the
        ''' dialog.
        ''' </summary>
        ReadOnly Property Canceled As Boolean
            Get
                Return moCopyDialog.Canceled
            End Get
        End Property
        Private moTicksEstimated As Long

        ''' <summary>
        ''' ShowDialog blocks its thread in a modal message loop until the dialog closes, making
        ''' that thread the dialog's UI thread. It therefore has to run on a different thread from
        ''' the one doing the copy and calling the setters.
        ''' </summary>
        Public Sub ShowDialog()
            Try

                moCopyDialog.ShowDialog(ObvaVo.SharePoint.CopyDialog.CopyDialogType.Download, sourceDocumentName, "")

            Catch ex As Exception

            End Try
        End Sub

        Public Sub CloseForm()
            Try
                ' CloseForm is marshalled like the setters. If the handle does not exist yet, the
                ' Catch swallows the error and the dialog is not closed.
                moCopyDialog.BeginInvoke(New Action(Of Boolean)(AddressOf m_CloseForm), True)
            Catch ex As Exception

            End Try
        End Sub

        WriteOnly Property timeRemaining As String
            Set(value As String)
                Try
                    moCopyDialog.BeginInvoke(New Action(Of String)(AddressOf m_SetTime), value)
                Catch ex As Exception

                End Try
            End Set
        End Property

        WriteOnly Property destinationDocumentName As String
            Set(value As String)
                Try
                    moCopyDialog.BeginInvoke(New Action(Of String)(AddressOf m_SetDocumentName), value)
                Catch ex As Exception

                End Try
            End Set
        End Property

        WriteOnly Property fileSize As String
            Set(value As String)
                Try
                    moCopyDialog.BeginInvoke(New Action(Of String)(AddressOf m_SetFileSize), value)
                Catch ex As Exception

                End Try
            End Set
        End Property

        ''' <summary>
        ''' The Boolean parameter is ignored; it exists only so the method fits Action(Of Boolean)
        ''' for BeginInvoke.
        ''' </summary>
        Private Sub m_Progress(ByVal Empty As Boolean)
            Try
                moCopyDialog.pro.Minimum = 0
                ' The bar spans the full Integer range, so Long tick counts are scaled
                ' proportionally instead of being assigned directly. For example, estimated 200
                ' and elapsed 50 give factor ≈ 10,737,418.2 and a value of about 536,870,911, a
                ' quarter of the bar.
                moCopyDialog.pro.Maximum = Integer.MaxValue

                ' With moTicksEstimated = 0 the Double division gives Infinity, and CInt then
                ' throws an OverflowException. Elapsed above estimated pushes Value past Maximum
                ' and throws. Both cases are caught and leave the bar unchanged.
                Dim factor As Double = Integer.MaxValue / moTicksEstimated
                moCopyDialog.pro.Value = CInt(factor * ticksElapsed)

            Catch ex As Exception

            End Try
        End Sub

        Private Sub m_SetTime(ByVal Time As String)
            Try
                ' The label is assigned only when the text actually changes, so repeated identical
                ' times cause no update.
                If moCopyDialog.lblTime.Text = Time Then
                Else
                    moCopyDialog.lblTime.Text = Time
                End If
            Catch ex As Exception

            End Try

        End Sub

        Private Sub m_SetDocumentName(ByVal Name As String)
            Try
                moCopyDialog.lblFrom.Text = Name
            Catch ex As Exception

            End Try
        End Sub

        Private Sub m_SetFileSize(ByVal Size As String)
            Try
                ' Size arrives as a byte count string and is rounded up to whole kilobytes plus
                ' one. "1536" gives 1536\1024 + 1 = 2, shown as "2 KB"; "0" gives "1 KB";
                ' "1234567" gives 1206, shown with the current culture's group separator.
                ' Non-numeric input, or input beyond the Integer range, makes CInt throw, and the
                ' title stays as it was.
                Size = Format(CInt(Size) \ 1024 + 1, "#,##0 KB")
                moCopyDialog.lblTitle.Text = "Herunterladen einer Datei (" + Size + ")"
            Catch ex As Exception

            End Try
        End Sub

        Private Sub m_CloseForm(ByVal Close As Boolean)
            Try
                moCopyDialog.CloseForm()

            Catch ex As Exception

            End Try
        End Sub
    End Class

    Private Class OpenFile
        Property sourceDocumentName As String

        ''' <summary>
        ''' The Catch makes cancel and any dialog failure, such as calling from a non-STA thread,
        ''' end the same way: sourceDocumentName becomes "". Callers detect an aborted choice by
        ''' that empty string, and the exception message is discarded.
        ''' </summary>
        Public Sub ChooseSource()
            Try
                Dim oOpenFileDialog As New OpenFileDialog
                oOpenFileDialog.FileName = sourceDocumentName
                oOpenFileDialog.Filter = "Alle Dateien|*.*"
                If oOpenFileDialog.ShowDialog() = DialogResult.OK Then
                    sourceDocumentName = oOpenFileDialog.FileName
                Else
                    ' Throwing here only routes the cancel case into the Catch, which clears the
                    ' name.
                    Throw New Exception("Upload wurde vom Benutzer abgebrochen.")
                End If
            Catch ex As Exception
                sourceDocumentName = ""
            End Try
        End Sub
    End Class

    Private Class SaveFile
        Property destinationDocumentName As String
        Property extension As String

        ''' <summary>
        ''' Works like OpenFile.ChooseSource: a confirmed choice replaces destinationDocumentName,
        ''' and cancel or any error leaves it as "".
        ''' </summary>
        Public Sub ChooseDestination()
            Try
                Dim oSaveFileDialog As New SaveFileDialog
                oSaveFileDialog.FileName = destinationDocumentName
                oSaveFileDialog.DefaultExt = extension
                ' For extension "pdf" the filter is "pdf|*.pdf|Alle Dateien|*.*", so the first
                ' entry is preselected and an all-files choice follows it.
                oSaveFileDialog.Filter = extension + "|*." + extension + "|Alle Dateien|*.*"
                If oSaveFileDialog.ShowDialog() = DialogResult.OK Then
                    destinationDocumentName = oSaveFileDialog.FileName
                Else
                    Throw New Exception("Download wurde vom Benutzer abgebrochen.")
                End If
            Catch ex As Exception
                destinationDocumentName = ""
            End Try
        End Sub

    End Class


End Class
