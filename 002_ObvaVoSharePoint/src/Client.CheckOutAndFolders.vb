' Wraps SharePoint client object model operations on list items and folders (check-out, undo
' check-out, delete, folder creation, file versions, taxonomy ids) in two forms: a blocking Sync
' call and an event-based Async call. Each Async method creates an AsyncOperation keyed by a new
' Guid and records it in the shared userStateToLifetime table under its SyncRoot lock. It then
' starts a worker through delegate BeginInvoke on a pool thread. The worker calls a shared
' implementation that reports failure through a False or Nothing result plus a ByRef exception
' rather than by throwing. A completion method then removes the Guid from the table and posts
' event args through the AsyncOperation, so the Completed event is raised on the context captured
' when the call started.
Imports System.Collections.Generic
Imports System.Linq
Imports System.ComponentModel
Imports Microsoft.SharePoint.Client

Partial Public Class Client


    ''' <summary>
    ''' Ends a check-out run on the worker thread. It releases the operation's table entry, packs
    ''' the outcome into ListItemCompletedEventArgs and posts it. PostOperationCompleted also ends
    ''' the AsyncOperation, so it has to be the last use of asyncOp.
    ''' </summary>
    Private Sub CheckOutCompletionMethod(ByVal success As Boolean, ByVal list As String, ByVal id As Integer,
                                         ByVal exc As System.Exception, ByVal canceled As Boolean,
                                         ByVal asyncOp As AsyncOperation)

        ' CheckOutWorker passes False for canceled on both of its paths, so on those paths the
        ' entry is always removed and the table does not grow with finished operations.
        If Not (canceled) Then
            ' The table is shared by every operation kind in this class and is touched from pool
            ' threads and from the calling thread, so each access goes through SyncRoot.
            SyncLock Me.userStateToLifetime.SyncRoot
                Me.userStateToLifetime.Remove(asyncOp.UserSuppliedState)
            End SyncLock
        End If

        ' UserSuppliedState is the Guid the operation was created with, which lets a handler tell
        ' concurrent calls apart.
        Dim e As New ListItemCompletedEventArgs(success, list, id, exc,
          canceled, asyncOp.UserSuppliedState)

        ' Marshals e to the synchronization context captured by
        ' AsyncOperationManager.CreateOperation, for example a UI thread, where the delegate casts
        ' it back and raises the event.
        asyncOp.PostOperationCompleted(Me.OnCheckOutCompletedDelegate, e)

    End Sub

    ''' <summary>
    ''' Runs on a pool thread. An exception escaping CheckOut is still routed into the completion
    ''' method with success False, so the event fires and the table entry is released in every case.
    ''' </summary>
    Private Sub CheckOutWorker(ByVal ClientContext As ClientContext, ByVal List As String, ByVal ID As Integer,
                               ByVal asyncOp As AsyncOperation)
        Try
            Dim bRet As Boolean
            Dim oEx As System.Exception = Nothing
            bRet = Client.CheckOut(ClientContext, List, ID, oEx)

            Me.CheckOutCompletionMethod(bRet, List, ID, oEx, False, asyncOp)
        Catch ex As System.Exception
            Me.CheckOutCompletionMethod(False, List, ID, ex, False, asyncOp)
        End Try

    End Sub

    ''' <summary>
    ''' Checks out the file behind item ID in the list titled List. moGetFile spends one round trip
    ''' loading the list, item and file, then CheckOut is queued and a second ExecuteQuery sends it.
    ''' Returns True only when that second query succeeds. Any failure ends in one of the two Catch
    ''' blocks with False and the error in exception. ID is ByRef but is never changed here.
    ''' </summary>
    Private Shared Function CheckOut(ByVal ClientContext As ClientContext, ByVal List As String,
                              ByRef ID As Integer, ByRef exception As System.Exception) As Boolean
        Try
            Dim oFile As File = Nothing

            oFile = moGetFile(ClientContext, List, ID, exception)
            oFile.CheckOut()
            Try
                ClientContext.ExecuteQuery()
                Return True
            Catch eq As Exception
                exception = eq
                Return False
            End Try

        Catch ex As System.Exception
            exception = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Starts an undo check-out in the background and returns at once; the outcome arrives only
    ''' through the UndoCheckOutCompleted event. The completion delegate is bound lazily on the
    ''' first call and reused afterwards.
    ''' </summary>
    Public Overloads Overridable Sub UndoCheckOutAsync(ByVal ClientContext As ClientContext, ByVal List As String,
                                                            ByVal ID As Integer)

        If (Me.OnUndoCheckOutCompletedDelegate Is Nothing) Then
            Me.OnUndoCheckOutCompletedDelegate =
              AddressOf Me.UndoCheckOutOperationCompleted
        End If

        ' The new Guid is both the task id and the user state. The Contains check keeps one table
        ' entry per pending operation; a duplicate throws ArgumentException before any worker is
        ' started.
        Dim taskId As Guid = Guid.NewGuid()
        Dim asyncOp As AsyncOperation = AsyncOperationManager.CreateOperation(taskId)

        SyncLock Me.userStateToLifetime.SyncRoot
            If (Me.userStateToLifetime.Contains(taskId)) Then
                Throw New ArgumentException("Task ID parameter must be unique", "taskId")
            End If

            Me.userStateToLifetime(taskId) = asyncOp
        End SyncLock

        ' BeginInvoke runs the worker on the thread pool. Its IAsyncResult is discarded, so the
        ' caller learns the result only through the completion method.
        Dim workerDelegate As New UndoCheckOutEventHandler(AddressOf UndoCheckOutWorker)
        workerDelegate.BeginInvoke(ClientContext, List, ID, asyncOp, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Blocking counterpart of UndoCheckOutAsync that uses the same shared implementation: True on
    ''' success, otherwise False with the error left in exception.
    ''' </summary>
    Public Shared Function UndoCheckOutSync(ByVal ClientContext As ClientContext, ByVal List As String,
                                            ByRef ID As Integer, ByRef exception As System.Exception) As Boolean

        Return Client.UndoCheckOut(ClientContext, List, ID, exception)

    End Function

    ''' <summary>
    ''' Runs on the captured context; the state is the ListItemCompletedEventArgs built by
    ''' UndoCheckOutCompletionMethod.
    ''' </summary>
    Private Sub UndoCheckOutOperationCompleted(ByVal operationState As Object)
        Dim e As ListItemCompletedEventArgs = CType(operationState, ListItemCompletedEventArgs)
        Me.OnUndoCheckOutCompleted(e)
    End Sub

    Protected Sub OnUndoCheckOutCompleted(ByVal e As ListItemCompletedEventArgs)
        RaiseEvent UndoCheckOutCompleted(Me, e)
    End Sub

    ''' <summary>
    ''' Same release-then-post sequence as the check-out completion. It posts to
    ''' OnUndoCheckOutCompletedDelegate, which UndoCheckOutAsync has bound before any worker can
    ''' reach this point.
    ''' </summary>
    Private Sub UndoCheckOutCompletionMethod(ByVal success As Boolean, ByVal list As String, ByVal id As Integer,
                                             ByVal exc As System.Exception, ByVal canceled As Boolean,
                                             ByVal asyncOp As AsyncOperation)

        If Not (canceled) Then
            SyncLock Me.userStateToLifetime.SyncRoot
                Me.userStateToLifetime.Remove(asyncOp.UserSuppliedState)
            End SyncLock
        End If

        Dim e As New ListItemCompletedEventArgs(success, list, id, exc,
          canceled, asyncOp.UserSuppliedState)

        asyncOp.PostOperationCompleted(Me.OnUndoCheckOutCompletedDelegate, e)

    End Sub

    ''' <summary>
    ''' Any exception escaping UndoCheckOut is still reported as a False result, so the event is
    ''' raised and the Guid is removed from the table.
    ''' </summary>
    Private Sub UndoCheckOutWorker(ByVal ClientContext As ClientContext, ByVal List As String, ByVal ID As Integer,
                                   ByVal asyncOp As AsyncOperation)
        Try
            Dim bRet As Boolean
            Dim oEx As System.Exception = Nothing
            bRet = Client.UndoCheckOut(ClientContext, List, ID, oEx)

            Me.UndoCheckOutCompletionMethod(bRet, List, ID, oEx, False, asyncOp)
        Catch ex As System.Exception
            Me.UndoCheckOutCompletionMethod(False, List, ID, ex, False, asyncOp)
        End Try

    End Sub

    ''' <summary>
    ''' Mirrors CheckOut: one round trip in moGetFile, then UndoCheckOut is queued and sent by a
    ''' second ExecuteQuery. True means the server accepted the request.
    ''' </summary>
    Private Shared Function UndoCheckOut(ByVal ClientContext As ClientContext, ByVal List As String,
                          ByRef ID As Integer, ByRef exception As System.Exception) As Boolean
        Try
            Dim oFile As File = Nothing

            oFile = moGetFile(ClientContext, List, ID, exception)
            oFile.UndoCheckOut()
            Try
                ClientContext.ExecuteQuery()
                Return True
            Catch eq As Exception
                exception = eq
                Return False
            End Try

        Catch ex As System.Exception
            exception = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Background delete of one list item, reported through DeleteItemCompleted with the list title
    ''' and ID echoed back in the event args.
    ''' </summary>
    Public Overloads Overridable Sub DeleteItemAsync(ByVal ClientContext As ClientContext, ByVal List As String,
                                                      ByVal ID As Integer)

        If (Me.OnDeleteItemCompletedDelegate Is Nothing) Then
            Me.OnDeleteItemCompletedDelegate =
              AddressOf Me.DeleteItemOperationCompleted
        End If

        ' Same uniqueness guard and table registration as the other Async entry points; the worker
        ' must not start before the entry exists, because its completion method removes it.
        Dim taskId As Guid = Guid.NewGuid()
        Dim asyncOp As AsyncOperation = AsyncOperationManager.CreateOperation(taskId)

        SyncLock Me.userStateToLifetime.SyncRoot
            If (Me.userStateToLifetime.Contains(taskId)) Then
                Throw New ArgumentException("Task ID parameter must be unique", "taskId")
            End If

            Me.userStateToLifetime(taskId) = asyncOp
        End SyncLock

        Dim workerDelegate As New DeleteItemEventHandler(AddressOf Me.DeleteItemWorker)
        workerDelegate.BeginInvoke(ClientContext, List, ID, asyncOp, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Blocking delete: returns True only after the server has run the delete, otherwise False with
    ''' the cause in exception.
    ''' </summary>
    Public Overloads Shared Function DeleteItemSync(ByVal ClientContext As ClientContext, ByVal List As String,
                                                    ByVal ID As Integer, ByRef exception As System.Exception) As Boolean

        Return Client.DeleteItem(ClientContext, List, ID, exception)

    End Function

    ''' <summary>
    ''' The state is the ListItemCompletedEventArgs built by DeleteItemCompletionMethod.
    ''' </summary>
    Private Sub DeleteItemOperationCompleted(ByVal operationState As Object)
        Dim e As ListItemCompletedEventArgs = CType(operationState, ListItemCompletedEventArgs)
        Me.OnDeleteItemCompleted(e)
    End Sub

    Protected Sub OnDeleteItemCompleted(ByVal e As ListItemCompletedEventArgs)
        RaiseEvent DeleteItemCompleted(Me, e)
    End Sub

    ''' <summary>
    ''' Releases the table entry unless canceled, then posts the result to
    ''' OnDeleteItemCompletedDelegate on the captured context.
    ''' </summary>
    Private Sub DeleteItemCompletionMethod(ByVal success As Boolean, ByVal list As String, ByVal id As Integer,
                                           ByVal exc As System.Exception, ByVal canceled As Boolean,
                                           ByVal asyncOp As AsyncOperation)

        If Not (canceled) Then
            SyncLock Me.userStateToLifetime.SyncRoot
                Me.userStateToLifetime.Remove(asyncOp.UserSuppliedState)
            End SyncLock
        End If

        Dim e As New ListItemCompletedEventArgs(success, list, id, exc,
          canceled, asyncOp.UserSuppliedState)

        asyncOp.PostOperationCompleted(Me.OnDeleteItemCompletedDelegate, e)

    End Sub

    ''' <summary>
    ''' Pool-thread body of DeleteItemAsync; an exception escaping DeleteItem is turned into a False
    ''' result so the event still fires.
    ''' </summary>
    Private Sub DeleteItemWorker(ByVal ClientContext As ClientContext, ByVal List As String, ByVal ID As Integer,
                                 ByVal asyncOp As AsyncOperation)
        Try
            Dim bRet As Boolean
            Dim oEx As System.Exception = Nothing
            bRet = Client.DeleteItem(ClientContext, List, ID, oEx)

            Me.DeleteItemCompletionMethod(bRet, List, ID, oEx, False, asyncOp)
        Catch ex As System.Exception
            Me.DeleteItemCompletionMethod(False, List, ID, ex, False, asyncOp)
        End Try

    End Sub

    ''' <summary>
    ''' Needs no file lookup. GetByTitle, GetItemById and DeleteObject only build requests, so a
    ''' wrong title or ID shows up only when ExecuteQuery runs, in a single round trip. True is
    ''' returned only after that query succeeds.
    ''' </summary>
    Private Shared Function DeleteItem(ByVal ClientContext As ClientContext, ByVal List As String,
                                       ByVal ID As Integer, ByRef exception As System.Exception) As Boolean
        Try

            Dim oL As List = ClientContext.Web.Lists.GetByTitle(List)
            Dim oListItem As ListItem = oL.GetItemById(ID)
            oListItem.DeleteObject()
            Try
                ClientContext.ExecuteQuery()
            Catch ex As System.Exception
                exception = ex
                Return False
            End Try
            Return True
        Catch ex As System.Exception
            exception = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Background folder creation, reported through CreateFolderCompleted with the list and folder
    ''' name echoed back in CreateFolderCompletedEventArgs.
    ''' </summary>
    Public Overloads Overridable Sub CreateFolderAsync(ByVal ClientContext As ClientContext, ByVal List As String,
                                                        ByVal FolderName As String)

        If (Me.OnCreateFolderCompletedDelegate Is Nothing) Then
            Me.OnCreateFolderCompletedDelegate =
              AddressOf Me.CreateFolderOperationCompleted
        End If

        Dim taskId As Guid = Guid.NewGuid()
        Dim asyncOp As AsyncOperation = AsyncOperationManager.CreateOperation(taskId)

        SyncLock Me.userStateToLifetime.SyncRoot
            If (Me.userStateToLifetime.Contains(taskId)) Then
                Throw New ArgumentException("Task ID parameter must be unique", "taskId")
            End If

            Me.userStateToLifetime(taskId) = asyncOp
        End SyncLock

        Dim workerDelegate As New CreateFolderEventHandler(AddressOf Me.CreateFolderWorker)
        workerDelegate.BeginInvoke(ClientContext, List, FolderName, asyncOp, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Blocking form: True when the folder already exists or was created, otherwise False with the
    ''' error in exception.
    ''' </summary>
    Public Overloads Shared Function CreateFolderSync(ByVal ClientContext As ClientContext, ByVal List As String,
                                                   ByVal FolderName As String, ByRef exception As System.Exception) As Boolean

        Return Client.CreateFolder(ClientContext, List, FolderName, exception)

    End Function

    ''' <summary>
    ''' The state is the CreateFolderCompletedEventArgs built by CreateFolderCompletionMethod.
    ''' </summary>
    Private Sub CreateFolderOperationCompleted(ByVal operationState As Object)
        Dim e As CreateFolderCompletedEventArgs = CType(operationState, CreateFolderCompletedEventArgs)
        Me.OnCreateFolderCompleted(e)
    End Sub

    Protected Sub OnCreateFolderCompleted(ByVal e As CreateFolderCompletedEventArgs)
        RaiseEvent CreateFolderCompleted(Me, e)
    End Sub

    ''' <summary>
    ''' Same pattern as the item completions, but it carries the folder name instead of an item ID.
    ''' </summary>
    Private Sub CreateFolderCompletionMethod(ByVal success As Boolean, ByVal list As String,
                                             ByVal folderName As String, ByVal ex As System.Exception,
                                             ByVal canceled As Boolean, ByVal asyncOp As AsyncOperation)

        If Not (canceled) Then
            SyncLock Me.userStateToLifetime.SyncRoot
                Me.userStateToLifetime.Remove(asyncOp.UserSuppliedState)
            End SyncLock
        End If

        Dim e As New CreateFolderCompletedEventArgs(success, list, folderName, ex,
          canceled, asyncOp.UserSuppliedState)

        asyncOp.PostOperationCompleted(Me.OnCreateFolderCompletedDelegate, e)

    End Sub

    ''' <summary>
    ''' Any exception escaping CreateFolder is reported as a failed result carrying that exception.
    ''' </summary>
    Private Sub CreateFolderWorker(ByVal ClientContext As ClientContext, ByVal List As String,
                                    ByVal FolderName As String, ByVal asyncOp As AsyncOperation)
        Try
            Dim bRet As Boolean
            Dim oEx As System.Exception = Nothing
            bRet = Client.CreateFolder(ClientContext, List, FolderName, oEx)

            Me.CreateFolderCompletionMethod(bRet, List, FolderName, oEx, False, asyncOp)
        Catch ex As System.Exception
            Me.CreateFolderCompletionMethod(False, List, FolderName, ex, False, asyncOp)
        End Try

    End Sub

    ''' <summary>
    ''' Creating a folder is treated as done if it already exists: when FindFolder returns True,
    ''' nothing is sent and True is returned. Otherwise the list is fetched through GetList and a
    ''' folder item is added. For example, List "Docs" and FolderName "Reports" first probe
    ''' "/Docs/Reports"; if that load fails, an item with leaf name and title "Reports" is created
    ''' in the Docs list.
    ''' </summary>
    Private Shared Function CreateFolder(ByVal ClientContext As ClientContext, ByVal List As String,
                                          ByVal FolderName As String, ByRef exception As System.Exception) As Boolean
        Try
            Dim oEx As System.Exception = Nothing

            ' FindFolder returns False both when the folder is missing and when its query fails
            ' for any other reason, so every such failure leads to a create attempt. oEx is then
            ' reused for GetList.
            If FindFolder(ClientContext, List, FolderName, oEx) = False Then
                Dim oTmpList As List = Nothing
                ' Exceptions from GetList are swallowed here; a Nothing list falls through to the
                ' Else branch, which reports whatever GetList left in oEx.
                Try
                    oTmpList = Client.GetList(ClientContext, List, oEx)
                Catch exTmp As System.Exception
                End Try
                If Not oTmpList Is Nothing Then


                    Dim sContentTypeid As String = "0x0120"

                    ' UnderlyingObjectType Folder together with LeafName makes AddItem create a
                    ' folder item named FolderName. The item stays a local request until
                    ' ExecuteQuery runs.
                    Dim createItem As New ListItemCreationInformation()
                    createItem.UnderlyingObjectType = FileSystemObjectType.Folder
                    createItem.LeafName = FolderName
                    Dim newItem As ListItem = oTmpList.AddItem(createItem)

                    ' ContentTypeId and Title are set before Update, so they go to the server with
                    ' the creation in the same ExecuteQuery.
                    newItem("ContentTypeId") = sContentTypeid
                    newItem("Title") = FolderName
                    newItem.Update()

                    Try
                        ClientContext.ExecuteQuery()
                        Return True
                    Catch exTmp As System.Exception
                        exception = exTmp
                        Return False
                    End Try
                Else
                    ' GetList returns Nothing for an unknown or inaccessible list and names the error.
                    exception = oEx
                    Return False
                End If

            Else
                Return True
            End If
        Catch ex As System.Exception
            exception = ex
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tests for a folder by loading the server-relative URL "/" &amp; List &amp; "/" &amp;
    ''' FolderName. Here List is used as a path segment, not as a list title. Any failure of the
    ''' query, not only "not found", gives False, and in that case exception is left untouched; only
    ''' errors raised before the query set it.
    ''' </summary>
    Public Shared Function FindFolder(ByVal ClientContext As ClientContext, ByVal List As String,
                                      ByVal FolderName As String, ByRef exception As System.Exception) As Boolean
        Try

            Dim sUrl As String = ""
            sUrl = "/" & List & "/" & FolderName
            Dim oFolder As Folder = ClientContext.Web.GetFolderByServerRelativeUrl(sUrl)
            ClientContext.Load(oFolder)
            Try
                ClientContext.ExecuteQuery()
                Return True
            Catch exTmp As System.Exception
                Return False
            End Try
        Catch ex As System.Exception
            exception = ex
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the first content type of the list whose name is "Folder" or "Ordner". It returns
    ''' Nothing when there is no match, when GetList yields no list, or when an error occurs; only
    ''' the error cases set exception.
    ''' </summary>
    Public Shared Function FolderContentTypeID(ByVal ClientContext As ClientContext, ByVal List As String,
                                               ByRef exception As System.Exception) As ContentType

        Dim oRet As ContentType = Nothing

        Try
            Dim oList As List = Nothing
            Try
                oList = GetList(ClientContext, List, exception)
            Catch ex As System.Exception
                exception = ex
                Return Nothing
            End Try
            If Not oList Is Nothing Then

                Try
                    For Each oCT As ContentType In oList.ContentTypes
                        ' The match is on the display name alone, so a list whose folder content
                        ' type carries any other name gives Nothing.
                        If oCT.Name = "Folder" Or oCT.Name = "Ordner" Then
                            oRet = oCT
                            Exit For
                        End If
                    Next
                Catch ex As System.Exception
                    exception = ex
                    Return Nothing
                End Try
            End If
        Catch ex As System.Exception
            exception = ex
            Return Nothing
        End Try

        Return oRet
    End Function

    ''' <summary>
    ''' Queues loads of the list, the item and the item's file and runs them in one round trip, then
    ''' returns the file object. A failed query is recorded only in exception; the file object is
    ''' still returned, so callers such as CheckOut find out through their own later ExecuteQuery.
    ''' If an exception occurs before oRet is assigned, Nothing is returned.
    ''' </summary>
    Private Shared Function moGetFile(ByVal ClientContext As ClientContext, ByVal List As String,
                         ByVal ID As Integer, ByRef exception As System.Exception) As File
        Dim oRet As File = Nothing
        Try
            Dim oL As List = ClientContext.Web.Lists.GetByTitle(List)
            Dim oItem As ListItem = oL.GetItemById(ID)
            oRet = oItem.File

            ClientContext.Load(oL)
            ClientContext.Load(oItem)
            ClientContext.Load(oRet)

            Try
                ClientContext.ExecuteQuery()
            Catch ex As System.Exception
                exception = ex
            End Try
        Catch ex As System.Exception
            exception = ex
        End Try
        Return oRet
    End Function

    ''' <summary>
    ''' Background fetch of an item's file versions, reported through GetFileVersionsCompleted.
    ''' </summary>
    Public Overloads Overridable Sub GetFileVersionsAsync(ByVal ClientContext As ClientContext, ByVal List As String,
                                                           ByVal ID As Integer)

        If (Me.OnGetFileVersionsCompletedDelegate Is Nothing) Then
            Me.OnGetFileVersionsCompletedDelegate =
              AddressOf Me.GetFileVersionsOperationCompleted
        End If

        Dim taskId As Guid = Guid.NewGuid()
        Dim asyncOp As AsyncOperation = AsyncOperationManager.CreateOperation(taskId)

        SyncLock Me.userStateToLifetime.SyncRoot
            If (Me.userStateToLifetime.Contains(taskId)) Then
                Throw New ArgumentException("Task ID parameter must be unique", "taskId")
            End If

            Me.userStateToLifetime(taskId) = asyncOp
        End SyncLock

        Dim workerDelegate As New GetFileVersionsEventHandler(AddressOf Me.GetFileVersionsWorker)
        workerDelegate.BeginInvoke(ClientContext, List, ID, asyncOp, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Blocking form that returns the collection straight from GetFileVersions, with any error in
    ''' exception.
    ''' </summary>
    Public Overloads Shared Function GetFileVersionsSync(ByVal ClientContext As ClientContext, ByVal List As String,
                                                   ByVal ID As Integer, ByRef exception As System.Exception) As FileVersionCollection

        Return Client.GetFileVersions(ClientContext, List, ID, exception)

    End Function

    ''' <summary>
    ''' The state is the GetFileVersionsCompletedEventArgs built by GetFileVersionsCompletionMethod.
    ''' </summary>
    Private Sub GetFileVersionsOperationCompleted(ByVal operationState As Object)
        Dim e As GetFileVersionsCompletedEventArgs = CType(operationState, GetFileVersionsCompletedEventArgs)
        Me.OnGetFileVersionsCompleted(e)
    End Sub

    Protected Sub OnGetFileVersionsCompleted(ByVal e As GetFileVersionsCompletedEventArgs)
        RaiseEvent GetFileVersionsCompleted(Me, e)
    End Sub

    ''' <summary>
    ''' Unlike the other completions, this one has no success flag: the handler gets only the
    ''' collection and the exception. The exception path of the worker passes Nothing for the
    ''' collection.
    ''' </summary>
    Private Sub GetFileVersionsCompletionMethod(ByVal voFileVersions As FileVersionCollection,
                                                    ByVal exc As System.Exception,
                                                    ByVal canceled As Boolean, ByVal asyncOp As AsyncOperation)

        If Not (canceled) Then
            SyncLock Me.userStateToLifetime.SyncRoot
                Me.userStateToLifetime.Remove(asyncOp.UserSuppliedState)
            End SyncLock
        End If

        Dim e As New GetFileVersionsCompletedEventArgs(voFileVersions, exc,
          canceled, asyncOp.UserSuppliedState)

        asyncOp.PostOperationCompleted(Me.OnGetFileVersionsCompletedDelegate, e)

    End Sub

    ''' <summary>
    ''' Pool-thread body of GetFileVersionsAsync. A thrown exception becomes a Nothing collection
    ''' plus that exception.
    ''' </summary>
    Private Sub GetFileVersionsWorker(ByVal ClientContext As ClientContext, ByVal List As String, ByVal ID As Integer, ByVal asyncOp As AsyncOperation)
        Try
            Dim oeEx As System.Exception = Nothing
            Dim oFileVersions As FileVersionCollection = Client.GetFileVersions(ClientContext, List, ID, oeEx)

            Me.GetFileVersionsCompletionMethod(oFileVersions, oeEx, False, asyncOp)
        Catch ex As System.Exception
            Me.GetFileVersionsCompletionMethod(Nothing, ex, False, asyncOp)
        End Try

    End Sub


    ''' <summary>
    ''' Background lookup of the two taxonomy identifiers for a field of a list, reported through
    ''' GetTaxonomyIdentificationCompleted.
    ''' </summary>
    Public Overloads Overridable Sub GetTaxonomyIdentificationAsync(ByVal ClientContext As ClientContext, ByVal List As String, ByVal Field As String)

        If (Me.OnGetTaxonomyIdentificationCompletedDelegate Is Nothing) Then
            Me.OnGetTaxonomyIdentificationCompletedDelegate =
              AddressOf Me.GetTaxonomyIdentificationOperationCompleted
        End If

        Dim taskId As Guid = Guid.NewGuid()
        Dim asyncOp As AsyncOperation = AsyncOperationManager.CreateOperation(taskId)

        SyncLock Me.userStateToLifetime.SyncRoot
            If (Me.userStateToLifetime.Contains(taskId)) Then
                Throw New ArgumentException("Task ID parameter must be unique", "taskId")
            End If

            Me.userStateToLifetime(taskId) = asyncOp
        End SyncLock

        Dim workerDelegate As New GetTaxonomyIdentificationEventHandler(AddressOf Me.GetTaxonomyIdentificationWorker)
        workerDelegate.BeginInvoke(ClientContext, List, Field, asyncOp, Nothing, Nothing)

    End Sub


    ''' <summary>
    ''' Blocking form: SspId and TermSetId are filled through ByRef and the Boolean reports success.
    ''' </summary>
    Public Overloads Shared Function GetTaxonomyIdentificationSync(ByVal ClientContext As ClientContext,
                                                                   ByVal List As String, ByVal Field As String,
                                                                   ByRef SspId As String, ByRef TermSetId As String,
                                                                   ByRef exception As System.Exception) As Boolean

        Return Client.GetTaxonomyIdentification(ClientContext, List, Field, SspId, TermSetId, exception)

    End Function

    ''' <summary>
    ''' The state is the GetTaxonomyIdentificationCompletedEventArgs built by
    ''' GetTaxonomyIdentificationCompletionMethod.
    ''' </summary>
    Private Sub GetTaxonomyIdentificationOperationCompleted(ByVal operationState As Object)
        Dim e As GetTaxonomyIdentificationCompletedEventArgs = CType(operationState, GetTaxonomyIdentificationCompletedEventArgs)
        Me.OnGetTaxonomyIdentificationCompleted(e)
    End Sub

    Protected Sub OnGetTaxonomyIdentificationCompleted(ByVal e As GetTaxonomyIdentificationCompletedEventArgs)
        RaiseEvent GetTaxonomyIdentificationCompleted(Me, e)
    End Sub

    ''' <summary>
    ''' Releases the table entry unless canceled and posts both identifiers to the captured context
    ''' together with the success flag.
    ''' </summary>
    Private Sub GetTaxonomyIdentificationCompletionMethod(ByVal success As Boolean, ByVal sspId As String,
                                                          ByVal termSetId As String, ByVal exc As System.Exception,
                                                          ByVal canceled As Boolean, ByVal asyncOp As AsyncOperation)

        If Not (canceled) Then
            SyncLock Me.userStateToLifetime.SyncRoot
                Me.userStateToLifetime.Remove(asyncOp.UserSuppliedState)
            End SyncLock
        End If

        Dim e As New GetTaxonomyIdentificationCompletedEventArgs(success, sspId, termSetId, exc,
          canceled, asyncOp.UserSuppliedState)

        asyncOp.PostOperationCompleted(Me.OnGetTaxonomyIdentificationCompletedDelegate, e)

    End Sub

    ''' <summary>
    ''' sspId and termSetId start as empty strings and are filled by reference. The exception path
    ''' passes empty strings too, so a handler should rely on the identifiers only when success is
    ''' True.
    ''' </summary>
    Private Sub GetTaxonomyIdentificationWorker(ByVal ClientContext As ClientContext, ByVal List As String,
                                    ByVal Field As String, ByVal asyncOp As AsyncOperation)
        Try
            Dim bRet As Boolean
            Dim oEx As System.Exception = Nothing
            Dim sspId As String = ""
            Dim termSetId As String = ""
            bRet = Client.GetTaxonomyIdentification(ClientContext, List, Field, sspId, termSetId, oEx)

            Me.GetTaxonomyIdentificationCompletionMethod(bRet, sspId, termSetId, oEx, False, asyncOp)
        Catch ex As System.Exception
            Me.GetTaxonomyIdentificationCompletionMethod(False, "", "", ex, False, asyncOp)
        End Try
    End Sub

End Class
