' Wraps SharePoint client object model calls (building a ClientContext, loading a list, checking
' files in and out) so each can be called two ways: a shared Sync function that blocks and hands
' back its error through a ByRef exception, or an event-based Async method. On the async path,
' XxxAsync creates an AsyncOperation keyed by a fresh Guid, stores it in userStateToLifetime and
' starts a worker delegate on a thread pool thread with BeginInvoke. The worker calls the same
' shared core function the Sync variant uses, then a CompletionMethod removes the dictionary entry
' and posts event args through the AsyncOperation. The AsyncOperation marshals the post to the
' synchronization context captured at the Async call, where an OperationCompleted handler raises
' the public event. Errors do not leave the workers as exceptions; they travel in the exception
' passed to the event args.
Imports System.Net
Imports System.ComponentModel
Imports Microsoft.SharePoint.Client
Imports System.Linq.Expressions

Partial Public Class Client
    ''' <summary>
    ''' Holds each outstanding async call's AsyncOperation under its task Guid. Thread pool workers
    ''' remove entries while callers add them, so every access locks SyncRoot.
    ''' </summary>
    Private userStateToLifetime As New System.Collections.Specialized.HybridDictionary()

    ''' <summary>
    ''' These callbacks are created lazily on the first matching Async call and reused afterwards;
    ''' each one is what PostOperationCompleted invokes on the caller's synchronization context.
    ''' </summary>
    Private OnGetListCompletedDelegate As System.Threading.SendOrPostCallback
    Private OnCheckInCompletedDelegate As System.Threading.SendOrPostCallback
    Private OnCheckOutCompletedDelegate As System.Threading.SendOrPostCallback
    Private OnUndoCheckOutCompletedDelegate As System.Threading.SendOrPostCallback
    Private OnDeleteItemCompletedDelegate As System.Threading.SendOrPostCallback
    Private OnCreateFolderCompletedDelegate As System.Threading.SendOrPostCallback
    Private OnGetFileVersionsCompletedDelegate As System.Threading.SendOrPostCallback
    Private OnGetTaxonomyIdentificationCompletedDelegate As System.Threading.SendOrPostCallback
    Private OnGetTaxonomyNodeCompletedDelegate As System.Threading.SendOrPostCallback
    Private OnUploadDocumentCompletedDelegate As System.Threading.SendOrPostCallback
    Private OnDownloadDocumentCompletedDelegate As System.Threading.SendOrPostCallback
    Private OnMoveDocumentCompletedDelegate As System.Threading.SendOrPostCallback
    Private OnCopyDocumentCompletedDelegate As System.Threading.SendOrPostCallback
    Private OnGetChoicesCompletedDelegate As System.Threading.SendOrPostCallback
    Private OnGetLookupCompletedDelegate As System.Threading.SendOrPostCallback
    Private OnGetFieldsCompletedDelegate As System.Threading.SendOrPostCallback
    Private OnUpdateItemCompletedDelegate As System.Threading.SendOrPostCallback
    Private OnGetListItemsCompletedDelegate As System.Threading.SendOrPostCallback
    Private OnGetListItemCompletedDelegate As System.Threading.SendOrPostCallback
    Private OnQueryListItemsCompletedDelegate As System.Threading.SendOrPostCallback
    Private OnGetGroupsCompletedDelegate As System.Threading.SendOrPostCallback
    Private OnSetRoleCompletedDelegate As System.Threading.SendOrPostCallback

    ''' <summary>
    ''' Handlers for these events run on the synchronization context that was current when the
    ''' matching Async method was called, not on the worker thread.
    ''' </summary>
    Public Event CreateFolderCompleted As CreateFolderCompletedEventHandler
    Public Event CheckInCompleted As ListItemCompletedEventHandler
    Public Event CheckOutCompleted As ListItemCompletedEventHandler
    Public Event UndoCheckOutCompleted As ListItemCompletedEventHandler
    Public Event DeleteItemCompleted As ListItemCompletedEventHandler
    Public Event GetFileVersionsCompleted As GetFileVersionsCompletedEventHandler
    Public Event GetTaxonomyNodeCompleted As GetTaxonomyNodeCompletedEventHandler
    Public Event GetTaxonomyIdentificationCompleted As GetTaxonomyIdentificationCompletedEventHandler
    Public Event DownloadDocumentCompleted As DownloadDocumentCompletedEventHandler
    Public Event UploadDocumentCompleted As UploadDocumentCompletedEventHandler
    Public Event MoveDocumentCompleted As ListItemCompletedEventHandler
    Public Event CopyDocumentCompleted As ListItemCompletedEventHandler
    Public Event GetChoicesCompleted As GetChoicesCompletedEventHandler
    Public Event GetLookupCompleted As GetLookupCompletedEventHandler
    Public Event UpdateItemCompleted As ListItemCompletedEventHandler
    Public Event GetGroupsCompleted As GetGroupsCompletedEventHandler
    Public Event SetRoleCompleted As OperationCompletedEventHandler
    Public Event GetFieldsCompleted As GetFieldsCompletedEventHandler
    Public Event GetListItemsCompleted As GetListItemsCompletedEventHandler
    Public Event QueryListItemsCompleted As QueryListItemsCompletedEventHandler
    Public Event GetListCompleted As GetListCompletedEventHandler
    Public Event GetListItemCompleted As GetListItemCompletedEventHandler

#Region " ClientContext "
    ''' <summary>
    ''' Convenience overload that discards the exception; on failure the caller gets Nothing with no
    ''' reason attached.
    ''' </summary>
    Public Shared Function ClientContext(ByVal Url As String, ByVal Credentials As NetworkCredential) As Microsoft.SharePoint.Client.ClientContext
        Dim oListException As Exception = Nothing
        Return moCallClientContext(Url, Credentials, oListException)
    End Function
    ''' <summary>
    ''' Never throws. Failures come back as Nothing plus the caught exception, and a successful call
    ''' resets exception to Nothing.
    ''' </summary>
    Private Shared Function moCallClientContext(ByVal Url As String, ByVal Credentials As NetworkCredential, ByRef exception As Exception) As Microsoft.SharePoint.Client.ClientContext
        Try
            exception = Nothing
            ' In VB a Nothing string compares equal to "", so both a missing and an empty URL end
            ' up in the Catch below.
            If (Url = "") Then
                Throw New System.Exception("Für den ClientContext wurde keine gültige URL festgelegt.")
            End If
            Dim oClientcontext As Microsoft.SharePoint.Client.ClientContext = New Microsoft.SharePoint.Client.ClientContext(Url)
            If (Credentials Is Nothing) Then
                ' Without explicit credentials, the Windows identity of the running process is
                ' used.
                Credentials = CredentialCache.DefaultNetworkCredentials
            End If
            oClientcontext.AuthenticationMode = Microsoft.SharePoint.Client.ClientAuthenticationMode.Default
            oClientcontext.Credentials = Credentials
            Return oClientcontext
        Catch ex As Exception
            exception = ex
            Return Nothing
        End Try
    End Function
#End Region

#Region " List "
    ''' <summary>
    ''' Returns immediately; the loaded list arrives later through the GetListCompleted event.
    ''' </summary>
    Public Overridable Sub GetListAsync(ByVal ClientContext As Microsoft.SharePoint.Client.ClientContext, ByVal List As String)
        If OnGetListCompletedDelegate Is Nothing Then
            OnGetListCompletedDelegate = AddressOf GetListOperationCompleted
        End If
        ' The Guid is both the dictionary key and the UserSuppliedState that comes back in the
        ' event args, which lets handlers tell concurrent calls apart.
        Dim taskId As System.Guid = System.Guid.NewGuid()

        ' create asyncOp and add to dictionary
        Dim operationState As System.ComponentModel.AsyncOperation = System.ComponentModel.AsyncOperationManager.CreateOperation(taskId)
        SyncLock userStateToLifetime.SyncRoot
            ' A freshly generated Guid should not collide, but if it did, ArgumentException would
            ' be thrown synchronously to the Async caller.
            If userStateToLifetime.Contains(taskId) = True Then Throw New System.ArgumentException("Task ID parameter must be unique", "taskId")
            userStateToLifetime(taskId) = operationState
        End SyncLock
        Dim oInvoker As New GetListEventHandler(AddressOf GetListWorker)
        ' The worker runs on a thread pool thread. The IAsyncResult is not kept and EndInvoke is
        ' not called, so results return only through operationState.
        oInvoker.BeginInvoke(ClientContext, List, operationState, Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Blocks the calling thread for the whole server round trip.
    ''' </summary>
    Public Shared Function GetListSync(ByVal ClientContext As Microsoft.SharePoint.Client.ClientContext, ByVal List As String, ByRef exception As Exception) As Microsoft.SharePoint.Client.List
        Return GetList(ClientContext, List, exception)
    End Function
    ''' <summary>
    ''' Runs on the captured synchronization context. The Object parameter is the event args built
    ''' in GetListCompletionMethod.
    ''' </summary>
    Private Sub GetListOperationCompleted(operationState As Object)
        'Diese Ereignishandlerprozedur ist die Empfängermethode, in welcher der fertig gestellte asynchrone Vorgang verarbeitet wird.
        'Diese Methode wird als ein plattformeigener threadgesicherter Call unter Verwendung der ursprünglichen AsyncOperation auf den Empfänger aufgerufen. 
        Dim e As GetListCompletedEventArgs = operationState
        OnGetListCompleted(e)
    End Sub
    ''' <summary>
    ''' Protected so that derived classes can raise GetListCompleted themselves.
    ''' </summary>
    Protected Sub OnGetListCompleted(e As GetListCompletedEventArgs)
        'Diese Methode ermöglicht die Wiedergabe des Ereignisses "Abgeschlossen" an der Ereignishandlergruppe der abgeleiteten Klassen. 
        RaiseEvent GetListCompleted(Me, e)
    End Sub
    ''' <summary>
    ''' The worker always passes canceled = False, so on the paths shown the dictionary entry is
    ''' always removed before the event is posted.
    ''' </summary>
    Private Sub GetListCompletionMethod(ByVal voList As Microsoft.SharePoint.Client.List, ByVal exc As Exception, ByVal canceled As Boolean, ByVal asyncOp As AsyncOperation)
        If Not canceled Then
            SyncLock userStateToLifetime.SyncRoot
                userStateToLifetime.Remove(asyncOp.UserSuppliedState)
            End SyncLock
        End If
        Dim e As New GetListCompletedEventArgs(voList, exc, canceled, asyncOp.UserSuppliedState)

        ' End the task. The asyncOp object is responsible 
        ' for marshaling the call.
        asyncOp.PostOperationCompleted(OnGetListCompletedDelegate, e)
    End Sub
    ''' <summary>
    ''' The Catch guarantees a completion is posted even if GetList throws. Without it, the
    ''' exception would be held for an EndInvoke that never comes, and GetListCompleted would never
    ''' fire.
    ''' </summary>
    Private Sub GetListWorker(ByVal ClientContext As Microsoft.SharePoint.Client.ClientContext, ByVal List As String, ByVal asyncOp As System.ComponentModel.AsyncOperation)
        Try
            Dim voList As Microsoft.SharePoint.Client.List
            Dim exception As Exception = Nothing
            voList = GetList(ClientContext, List, exception)
            GetListCompletionMethod(voList, exception, False, asyncOp)
        Catch ex As Exception
            GetListCompletionMethod(Nothing, ex, False, asyncOp)
        End Try
    End Sub
    ''' <summary>
    ''' Queues loads of the list, its parent web and its content types, then fetches them in a
    ''' single ExecuteQuery round trip. GetByTitle does not contact the server, so an unknown title
    ''' only fails at ExecuteQuery.
    ''' </summary>
    Private Shared Function GetList(ByVal ClientContext As Microsoft.SharePoint.Client.ClientContext, ByVal List As String, ByRef exception As Exception) As Microsoft.SharePoint.Client.List
        Try
            Dim oList As Microsoft.SharePoint.Client.List = ClientContext.Web.Lists.GetByTitle(List)
            ClientContext.Load(oList)
            ClientContext.Load(oList.ParentWeb)
            ClientContext.Load(oList.ContentTypes)
            Try
                ClientContext.ExecuteQuery()
                exception = Nothing
                Return oList
            Catch ex As Exception
                exception = ex
                Return Nothing
            End Try
        Catch ex As Exception
            exception = ex
            Return Nothing
        End Try
    End Function
#End Region


#Region " Checkin "
    ''' <summary>
    ''' Same async pattern as GetListAsync; the result comes back through CheckInCompleted.
    ''' </summary>
    Public Overridable Sub CheckInAsync(ByVal ClientContext As Microsoft.SharePoint.Client.ClientContext, ByVal List As String, ByVal ID As Integer)
        If OnCheckInCompletedDelegate Is Nothing Then
            OnCheckInCompletedDelegate = AddressOf CheckInOperationCompleted
        End If

        Dim taskId As System.Guid = System.Guid.NewGuid()

        ' create asyncOp and add to dictionary
        Dim operationState As System.ComponentModel.AsyncOperation = System.ComponentModel.AsyncOperationManager.CreateOperation(taskId)
        SyncLock userStateToLifetime.SyncRoot
            If userStateToLifetime.Contains(taskId) = True Then Throw New System.ArgumentException("Task ID parameter must be unique", "taskId")
            userStateToLifetime(taskId) = operationState
        End SyncLock

        Dim oInvoker As New CheckInEventHandler(AddressOf CheckInWorker)
        oInvoker.BeginInvoke(ClientContext, List, ID, operationState, Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Blocks the caller until the check-in has been sent. The Boolean result is True only when
    ''' ExecuteQuery succeeded.
    ''' </summary>
    Public Shared Function CheckInSync(ByVal ClientContext As Microsoft.SharePoint.Client.ClientContext, ByVal List As String, ByRef ID As Integer, ByRef exception As Exception) As Boolean
        Return CheckIn(ClientContext, List, ID, exception)
    End Function
    Private Sub CheckInOperationCompleted(operationState As Object)
        'Diese Ereignishandlerprozedur ist die Empfängermethode, in welcher der fertig gestellte asynchrone Vorgang verarbeitet wird.
        'Diese Methode wird als ein plattformeigener threadgesicherter Call unter Verwendung der ursprünglichen AsyncOperation auf den Empfänger aufgerufen. 
        Dim e As ListItemCompletedEventArgs = operationState
        OnCheckInCompleted(e)
    End Sub
    Protected Sub OnCheckInCompleted(e As ListItemCompletedEventArgs)
        'Diese Methode ermöglicht die Wiedergabe des Ereignisses "Abgeschlossen" an der Ereignishandlergruppe der abgeleiteten Klassen. 
        RaiseEvent CheckInCompleted(Me, e)
    End Sub
    ''' <summary>
    ''' List and id are copied into the event args, so CheckInCompleted handlers can tell which item
    ''' finished without tracking the task Guid.
    ''' </summary>
    Private Sub CheckInCompletionMethod(ByVal success As Boolean, ByVal list As String, ByVal id As Integer, ByVal exc As Exception, ByVal canceled As Boolean, ByVal asyncOp As AsyncOperation)
        If Not canceled Then
            SyncLock userStateToLifetime.SyncRoot
                userStateToLifetime.Remove(asyncOp.UserSuppliedState)
            End SyncLock
        End If

        Dim e As New ListItemCompletedEventArgs(success, list, id, exc, canceled, asyncOp.UserSuppliedState)
        ' End the task. The asyncOp object is responsible 
        ' for marshaling the call.
        asyncOp.PostOperationCompleted(OnCheckInCompletedDelegate, e)

    End Sub
    ''' <summary>
    ''' As with GetListWorker, the Catch ensures CheckInCompleted is always posted, reporting False
    ''' with the exception.
    ''' </summary>
    Private Sub CheckInWorker(ByVal ClientContext As Microsoft.SharePoint.Client.ClientContext, ByVal List As String, ByVal ID As Integer, ByVal asyncOp As System.ComponentModel.AsyncOperation)
        Try
            Dim voidResult As Boolean
            Dim exception As Exception = Nothing
            voidResult = CheckIn(ClientContext, List, ID, exception)
            CheckInCompletionMethod(voidResult, List, ID, exception, False, asyncOp)
        Catch ex As Exception
            CheckInCompletionMethod(False, List, ID, ex, False, asyncOp)
        End Try
    End Sub
    ''' <summary>
    ''' Resolves the file behind list item ID with moGetFile and queues a major check-in with an
    ''' empty comment. Only ExecuteQuery actually sends the request to the server.
    ''' </summary>
    Private Shared Function CheckIn(ByVal ClientContext As Microsoft.SharePoint.Client.ClientContext, ByVal List As String, ByRef ID As Integer, ByRef exception As Exception) As Boolean
        Try
            ' If moGetFile throws, or returns Nothing so that the CheckIn call fails, the outer
            ' Catch reports False with that exception.
            moGetFile(ClientContext, List, ID, exception).CheckIn("", Microsoft.SharePoint.Client.CheckinType.MajorCheckIn)
            Try
                ClientContext.ExecuteQuery()
                Return True
            Catch ex As Exception
                exception = ex
                Return False
            End Try
        Catch ex As Exception
            exception = ex
            Return False
        End Try
    End Function
#End Region

#Region " CheckOut "
    ''' <summary>
    ''' Same async pattern as CheckInAsync; the worker's outcome is reported through
    ''' CheckOutCompleted.
    ''' </summary>
    Public Overridable Sub CheckOutAsync(ByVal ClientContext As Microsoft.SharePoint.Client.ClientContext, ByVal List As String, ByVal ID As Integer)
        If OnCheckOutCompletedDelegate Is Nothing Then
            OnCheckOutCompletedDelegate = AddressOf CheckOutOperationCompleted
        End If
        Dim taskId As System.Guid = System.Guid.NewGuid()

        ' create asyncOp and add to dictionary
        Dim operationState As System.ComponentModel.AsyncOperation = System.ComponentModel.AsyncOperationManager.CreateOperation(taskId)
        SyncLock userStateToLifetime.SyncRoot
            If userStateToLifetime.Contains(taskId) = True Then Throw New System.ArgumentException("Task ID parameter must be unique", "taskId")
            userStateToLifetime(taskId) = operationState
        End SyncLock
        Dim oInvoker As New CheckOutEventHandler(AddressOf CheckOutWorker)
        oInvoker.BeginInvoke(ClientContext, List, ID, operationState, Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Synchronous counterpart; it runs CheckOut on the calling thread and blocks until it returns.
    ''' </summary>
    Public Shared Function CheckOutSync(ByVal ClientContext As Microsoft.SharePoint.Client.ClientContext, ByVal List As String, ByRef ID As Integer, ByRef exception As Exception) As Boolean
        Return CheckOut(ClientContext, List, ID, exception)
    End Function
    ''' <summary>
    ''' Runs on the captured synchronization context and forwards the posted
    ''' ListItemCompletedEventArgs to OnCheckOutCompleted.
    ''' </summary>
    Private Sub CheckOutOperationCompleted(operationState As Object)
        'Diese Ereignishandlerprozedur ist die Empfängermethode, in welcher der fertig gestellte asynchrone Vorgang verarbeitet wird.
        'Diese Methode wird als ein plattformeigener threadgesicherter Call unter Verwendung der ursprünglichen AsyncOperation auf den Empfänger aufgerufen. 
        Dim e As ListItemCompletedEventArgs = operationState
        OnCheckOutCompleted(e)
    End Sub
    ''' <summary>
    ''' Protected so that derived classes can raise CheckOutCompleted with their own event args.
    ''' </summary>
    Protected Sub OnCheckOutCompleted(e As ListItemCompletedEventArgs)
        'Diese Methode ermöglicht die Wiedergabe des Ereignisses "Abgeschlossen" an der Ereignishandlergruppe der abgeleiteten Klassen. 
        RaiseEvent CheckOutCompleted(Me, e)
    End Sub
#End Region

End Class
