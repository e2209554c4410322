Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Text
Imports System.ComponentModel
Imports System.Threading
Imports System.Collections.Specialized
Imports System.Runtime.InteropServices
Imports Microsoft.SharePoint.Client

Partial Public Class Client

    ' Keeps track of all current asynchronous operations.
    ' Each operation is stored under its own task ID.

    ' This SendOrPostCallback is called when the operation completes, causing the 
    ' GetFieldsCompleted event to be raised on the correct thread.

    ' This SendOrPostCallback is called when the operation completes, causing the 
    ' UpdateItemCompleted event to be raised on the correct thread.

    ' This SendOrPostCallback is called when the operation completes, causing the 
    ' GetListItemsCompleted event to be raised on the correct thread.

    ' This SendOrPostCallback is called when the operation completes, causing the 
    ' GetListItemCompleted event to be raised on the correct thread.

    ' This SendOrPostCallback is called when the operation completes, causing the 
    ' QueryListItemsCompleted event to be raised on the correct thread.

    ' This SendOrPostCallback is called when the operation completes, causing the 
    ' GetGroupsCompleted event to be raised on the correct thread.

#Region "Helper CSOM:Many functions can use some generic data fetching"
    ''' <summary>
    ''' This runs on a pool thread. Both success and failure end in GetLookupCompletionMethod, so
    ''' the caller gets exactly one completion.
    ''' </summary>
    Private Sub GetLookupWorker(ByVal ClientContext As ClientContext, ByVal List As String, ByVal Field As String,
              ByVal asyncOp As AsyncOperation)
        Try
            Dim exc As Exception = Nothing
            Dim voLookup As FieldLookup = GetLookup(ClientContext, List, Field, exc)
            GetLookupCompletionMethod(voLookup, exc, False, asyncOp)
        Catch ex As Exception
            GetLookupCompletionMethod(Nothing, ex, False, asyncOp)
        End Try
    End Sub
    ''' <summary>
    ''' The list and the field are loaded together in one ExecuteQuery. On any failure the method
    ''' returns Nothing and sets exception.
    ''' </summary>
    Private Shared Function GetLookup(ByVal ClientContext As ClientContext, ByVal List As String, ByVal Field As String,
                        <Out()> ByRef exception As Exception) As FieldLookup
        Try
            Dim voList As List = ClientContext.Web.Lists.GetByTitle(List)
            Dim oField As Field = voList.Fields.GetByInternalNameOrTitle(Field)
            ' CastTo only retypes the client-side proxy and sends nothing to the server. Whether
            ' the field really is a lookup is known only after ExecuteQuery, which is why
            ' FieldTypeKind is checked below.
            Dim voFieldLookup As FieldLookup = ClientContext.CastTo(Of FieldLookup)(oField)
            ClientContext.Load(voList)
            ClientContext.Load(voFieldLookup)
            Try
                ClientContext.ExecuteQuery()
                ' Any other field kind makes the method return Nothing and set exception, so
                ' callers never receive a FieldLookup for a non-lookup field.
                If (voFieldLookup.FieldTypeKind = FieldType.Lookup) Then
                    Return voFieldLookup
                End If
                exception = New Exception("Das Feld " & voFieldLookup.InternalName & " ist kein Nachschlagefeld [FieldLookup]")
                Return Nothing
            Catch ex As Exception
                exception = ex
                Return Nothing
            End Try
        Catch ex As Exception
            exception = ex
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' GetFieldsAsync
    ''' </summary>
    ''' <param name="ClientContext">ClientContext</param>
    ''' <param name="List">Listen-Titel</param>
    ''' <param name="FieldsForColumns">Felder für Spalten</param>
    Public Overridable Sub GetFieldsAsync(ByVal ClientContext As ClientContext, ByVal List As String,
               ByVal FieldsForColumns As Boolean)
        ' The callback is created once and reused for every later call on this instance. It is
        ' bound to this instance's OnGetFieldsCompleted.
        If (Me.OnGetFieldsCompletedDelegate Is Nothing) Then
            Me.OnGetFieldsCompletedDelegate = New SendOrPostCallback(AddressOf GetFieldsOperationCompleted)
        End If

        ' Create an AsyncOperation for taskId.
        Dim taskId As Guid = Guid.NewGuid
        ' CreateOperation captures the SynchronizationContext of the calling thread. Call this
        ' method from the UI thread so that GetFieldsCompleted is raised there and not on the pool
        ' thread.
        Dim asyncOp As AsyncOperation = AsyncOperationManager.CreateOperation(taskId)

        ' Multiple threads will access the task dictionary, 
        ' so it must be locked to serialize access.
        ' SyncLock careful to lock as short time as possible.
        SyncLock Me.userStateToLifetime.SyncRoot
            ' taskId is a freshly generated Guid, so this check only guards the one-entry-per-task
            ' rule of the dictionary.
            If Me.userStateToLifetime.Contains(taskId) Then
                Throw New ArgumentException("Task ID parameter must be unique", "taskId")
            End If

            ' userStateToLifetime must already be non-Nothing here, or the SyncLock on its
            ' SyncRoot throws before any task starts. The entry is removed again in
            ' GetFieldsCompletionMethod.
            Me.userStateToLifetime(taskId) = asyncOp
        End SyncLock

        ' Start the asynchronous operation.
        Dim evWorker As New GetFieldsEventHandler(AddressOf GetFieldsWorker)
        ' BeginInvoke runs GetFieldsWorker on a thread-pool thread and returns at once. The worker
        ' catches every exception, so a failure comes back to the caller only through the event's
        ' error, never from this call.
        evWorker.BeginInvoke(ClientContext, List, FieldsForColumns, asyncOp, Nothing, Nothing)

    End Sub
    ''' <summary>
    ''' GetFieldsSync
    ''' </summary>
    ''' <param name="ClientContext">ClientContext</param>
    ''' <param name="List">Listen-Titel</param>
    ''' <param name="exception">Allfällige Fehlemeldung</param>
    ''' <returns>FieldsCollection</returns>
    Public Shared Function GetFieldsSync(ByVal ClientContext As ClientContext,
                                         ByVal List As String,
                                         <Out()> ByRef exception As Exception) As FieldCollection
        ' Sync variants block the caller for the full server round trip. They use neither the task
        ' dictionary nor the completion events. On success exception is left unchanged, so callers
        ' should set it to Nothing before the call.
        Return GetFields(ClientContext, List, exception)
    End Function
    Private Sub GetFieldsOperationCompleted(ByVal operationState As Object)
        ' operationState is always the GetFieldsCompletedEventArgs built in
        ' GetFieldsCompletionMethod.
        Dim e As GetFieldsCompletedEventArgs = CType(operationState, GetFieldsCompletedEventArgs)
        Me.OnGetFieldsCompleted(e)
    End Sub
    ''' <summary>
    ''' Raises the GetFieldsCompleted event.
    ''' </summary>
    ''' <param name="e">The result of the operation and the user-supplied token.</param>
    Protected Sub OnGetFieldsCompleted(ByVal e As GetFieldsCompletedEventArgs)
        RaiseEvent GetFieldsCompleted(Me, e)
    End Sub
    Private Sub GetFieldsCompletionMethod(ByVal voFields As FieldCollection, ByVal FieldsForColumns As Boolean,
                ByVal exc As Exception, ByVal canceled As Boolean, ByVal asyncOp As AsyncOperation)

        ' If the task was not previously canceled,
        ' remove the task from the lifetime collection.
        If (canceled = False) Then
            SyncLock Me.userStateToLifetime.SyncRoot
                ' The key is the taskId Guid, which was passed to CreateOperation as
                ' UserSuppliedState. Every shown caller passes canceled = False, so the entry is
                ' always removed here.
                Me.userStateToLifetime.Remove(asyncOp.UserSuppliedState)
            End SyncLock
        End If

        ' Raise the appropriate completion event.  
        ' Note that the event handler raises the event on the 
        ' thread that the SendOrPostCallback delegate was obtained on.
        Dim e As New GetFieldsCompletedEventArgs(voFields, FieldsForColumns, exc, canceled, asyncOp.UserSuppliedState)
        ' PostOperationCompleted ends the AsyncOperation, and a second call on the same asyncOp
        ' throws. Each task must therefore reach exactly one completion call.
        asyncOp.PostOperationCompleted(Me.OnGetFieldsCompletedDelegate, e)
    End Sub

    'Get Fields for List
    Private Sub GetFieldsWorker(ByVal ClientContext As ClientContext, ByVal List As String, ByVal FieldsForColumns As Boolean,
        ByVal asyncOp As AsyncOperation)

        Try
            ' exc starts as Nothing because GetFields sets it only on failure. A non-Nothing value
            ' in the event args therefore always means the call failed.
            Dim exc As Exception = Nothing
            Dim voFields As FieldCollection = GetFields(ClientContext, List, exc)
            ' GetFields does not use FieldsForColumns. The flag only passes through to the event
            ' args so handlers can tell what the fields were requested for.
            GetFieldsCompletionMethod(voFields, FieldsForColumns, exc, False, asyncOp)
        Catch ex As Exception
            GetFieldsCompletionMethod(Nothing, FieldsForColumns, ex, False, asyncOp)
        End Try
    End Sub
    'Get Fields for List
    Private Shared Function GetFields(ByVal ClientContext As ClientContext, ByVal List As String, <Out()> ByRef exception As Exception) As FieldCollection
        Try
            ' Only this method checks for a missing context. The other helpers fail with a
            ' NullReferenceException, which is caught and returned through exception.
            If (ClientContext Is Nothing) Then
                Throw New Exception("Es wurde kein gültige ClientContext festgelegt.")
            End If

            Dim voList As List = ClientContext.Web.Lists.GetByTitle(List)
            Dim voFields As FieldCollection = voList.Fields
            ' Only the field collection is loaded, with its default properties, in a single round
            ' trip. The list object itself is not loaded.
            ClientContext.Load(voFields)

            Try
                ClientContext.ExecuteQuery()
                Return voFields
            Catch ex As Exception
                exception = ex
                Return Nothing
            End Try

        Catch ex As Exception
            exception = ex
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' UpdateItemAsync
    ''' </summary>
    ''' <param name="ClientContext">ClientContext</param>
    ''' <param name="List">Listen-Titel</param>
    ''' <param name="ID">Item ID</param>
    ''' <param name="FieldValues">FieldValue-Array mit Feldern und Werten</param>
    Public Overridable Sub UpdateItemAsync(ByVal ClientContext As ClientContext,
                ByVal List As String,
                ByVal ID As Integer,
                ByVal FieldValues() As FieldValue)

        ' The callback is created once and reused for every later update on this instance.
        If (Me.OnUpdateItemCompletedDelegate Is Nothing) Then
            Me.OnUpdateItemCompletedDelegate = New SendOrPostCallback(AddressOf UpdateItemOperationCompleted)
        End If

        ' Create an AsyncOperation for taskId.
        Dim taskId As Guid = Guid.NewGuid
        ' The operation captures the calling thread's SynchronizationContext. UpdateItemCompleted
        ' is raised on that thread.
        Dim asyncOp As AsyncOperation = AsyncOperationManager.CreateOperation(taskId)

        ' Multiple threads will access the task dictionary, 
        ' so it must be locked to serialize access.
        ' SyncLock careful to lock as short time as possible.
        SyncLock Me.userStateToLifetime.SyncRoot
            If Me.userStateToLifetime.Contains(taskId) Then
                Throw New ArgumentException("Task ID parameter must be unique", "taskId")
            End If

            Me.userStateToLifetime(taskId) = asyncOp
        End SyncLock

        ' Start the asynchronous operation.
        Dim evWorker As New UpdateItemEventHandler(AddressOf UpdateItemWorker)
        evWorker.BeginInvoke(ClientContext, List, ID, FieldValues, asyncOp, Nothing, Nothing)

    End Sub
    ''' <summary>
    ''' UpdateItemSync
    ''' </summary>
    ''' <param name="ClientContext">SPM ClientOM Clientcontext</param>
    ''' <param name="List">List where item will be updated</param>
    ''' <param name="ID">ID of the item</param>
    ''' <param name="FieldValues">field/value-pairs to be inserted</param>
    ''' <param name="exception">possible exception</param>
    Public Shared Function UpdateItemSync(ByVal ClientContext As ClientContext,
                                          ByVal List As String,
                                          ByVal ID As Integer,
                                          ByVal FieldValues() As FieldValue,
                                          <Out()> ByRef exception As Exception) As Boolean
        Return UpdateItem(ClientContext, List, ID, FieldValues, exception)
    End Function
    Private Sub UpdateItemOperationCompleted(ByVal operationState As Object)
        Dim e As ListItemCompletedEventArgs = CType(operationState, ListItemCompletedEventArgs)
        Me.OnUpdateItemCompleted(e)
    End Sub
    ''' <summary>
    ''' Raises the UpdateItemCompleted event.
    ''' </summary>
    ''' <param name="e">The result of the operation and the user-supplied token.</param>
    Protected Sub OnUpdateItemCompleted(ByVal e As ListItemCompletedEventArgs)
        RaiseEvent UpdateItemCompleted(Me, e)
    End Sub
    Private Sub UpdateItemCompletionMethod(ByVal success As Boolean, ByVal list As String, ByVal id As Integer,
                ByVal exc As Exception, ByVal canceled As Boolean, ByVal asyncOp As AsyncOperation)

        ' If the task was not previously canceled,
        ' remove the task from the lifetime collection.
        If (canceled = False) Then
            SyncLock Me.userStateToLifetime.SyncRoot
                Me.userStateToLifetime.Remove(asyncOp.UserSuppliedState)
            End SyncLock
        End If

        ' Raise the appropriate completion event.  
        ' Note that the event handler raises the event on the 
        ' thread that the SendOrPostCallback delegate was obtained on.
        Dim e As New ListItemCompletedEventArgs(success, list, id, exc, canceled, asyncOp.UserSuppliedState)
        ' This ends asyncOp, so each update task must reach this method only once.
        asyncOp.PostOperationCompleted(Me.OnUpdateItemCompletedDelegate, e)
    End Sub
    Private Sub UpdateItemWorker(ByVal ClientContext As ClientContext,
                                          ByVal List As String,
                                          ByVal ID As Integer,
                                          ByVal FieldValues() As FieldValue,
                                          ByVal asyncOp As AsyncOperation)

        Try
            Dim exc As Exception = Nothing
            Dim success As Boolean = UpdateItem(ClientContext, List, ID, FieldValues, exc)
            ' The list title and ID pass through to the event args so a handler can tell which
            ' item the result belongs to, even when several updates are pending.
            UpdateItemCompletionMethod(success, List, ID, exc, False, asyncOp)
        Catch ex As Exception
            UpdateItemCompletionMethod(False, List, ID, ex, False, asyncOp)
        End Try

    End Sub

    ''' <summary>
    ''' UpdateItem where data gets inserted to
    ''' </summary>
    ''' <param name="ClientContext">SPM ClientOM Clientcontext</param>
    ''' <param name="List">List where item will be updated</param>
    ''' <param name="ID">ID of the item</param>
    ''' <param name="FieldValues">field/value-pairs to be inserted</param>
    ''' <param name="exception">possible exception</param>
    Private Shared Function UpdateItem(ByVal ClientContext As ClientContext,
                                          ByVal List As String,
                                          ByVal ID As Integer,
                                          ByVal FieldValues() As FieldValue,
                                          <Out()> ByRef exception As Exception) As Boolean
        Try
            Dim voList As List = ClientContext.Web.Lists.GetByTitle(List)
            Dim voItem As ListItem = voList.GetItemById(ID)

            ' Assignments are queued on the client and nothing is sent yet. A Nothing FieldValues
            ' array throws, and the method then returns False. An empty array still sends an
            ' Update with no field changes.
            For Each FieldValue As FieldValue In FieldValues
                voItem(FieldValue.Field) = FieldValue.Value
            Next

            ' Update only queues the change. All field assignments and the update travel in the
            ' one ExecuteQuery request below, and any failure there is returned as False with
            ' exception set.
            voItem.Update()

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


    ''' <summary>
    ''' GetListItemsAsync
    ''' </summary>
    ''' <param name="ClientContext">SPM ClientOM Clientcontext</param>
    ''' <param name="List">List to lookup</param>
    ''' <param name="Fields">Fields for SPQuery</param>
    ''' <param name="Query">SPQuery</param>
    Public Overridable Sub GetListItemsAsync(ByVal ClientContext As ClientContext, ByVal List As String,
              ByVal Fields() As String, ByVal Query As CamlQuery)
        If (Me.OnGetListItemsCompletedDelegate Is Nothing) Then
            Me.OnGetListItemsCompletedDelegate = New SendOrPostCallback(AddressOf GetListItemsOperationCompleted)
        End If

        ' Create an AsyncOperation for taskId.
        Dim taskId As Guid = Guid.NewGuid
        ' The operation captures the calling thread's SynchronizationContext.
        ' GetListItemsCompleted is raised on that thread.
        Dim asyncOp As AsyncOperation = AsyncOperationManager.CreateOperation(taskId)

        ' Multiple threads will access the task dictionary, 
        ' so it must be locked to serialize access.
        ' SyncLock careful to lock as short time as possible.
        SyncLock Me.userStateToLifetime.SyncRoot
            If Me.userStateToLifetime.Contains(taskId) Then
                Throw New ArgumentException("Task ID parameter must be unique", "taskId")
            End If

            Me.userStateToLifetime(taskId) = asyncOp
        End SyncLock

        ' Start the asynchronous operation.
        Dim evWorker As New GetListItemsEventHandler(AddressOf GetListItemsWorker)
        evWorker.BeginInvoke(ClientContext, List, Fields, Query, asyncOp, Nothing, Nothing)

    End Sub
    ''' <summary>
    ''' GetListItemsSync
    ''' </summary>
    ''' <param name="ClientContext">SPM ClientOM Clientcontext</param>
    ''' <param name="List">List to lookup</param>
    ''' <param name="Fields">Fields for SPQuery</param>
    ''' <param name="Query">SPQuery</param>
    ''' <param name="exception">possible exception</param>
    ''' <returns>List</returns>
    Public Shared Function GetListItemsSync(ByVal ClientContext As ClientContext, ByVal List As String,
                      ByVal Fields() As String, ByVal Query As CamlQuery,
                      <Out()> ByRef exception As Exception) As ListItemCollection
        Return GetListItems(ClientContext, List, Fields, Query, exception)
    End Function
    Private Sub GetListItemsOperationCompleted(ByVal operationState As Object)
        Dim e As GetListItemsCompletedEventArgs = CType(operationState, GetListItemsCompletedEventArgs)
        Me.OnGetListItemsCompleted(e)
    End Sub
    ''' <summary>
    ''' Raises the GetListItemsCompleted event.
    ''' </summary>
    ''' <param name="e">The result of the operation and the user-supplied token.</param>
    Protected Sub OnGetListItemsCompleted(ByVal e As GetListItemsCompletedEventArgs)
        RaiseEvent GetListItemsCompleted(Me, e)
    End Sub
    Private Sub GetListItemsCompletionMethod(ByVal voItems As ListItemCollection,
                ByVal exc As Exception, ByVal canceled As Boolean, ByVal asyncOp As AsyncOperation)

        ' If the task was not previously canceled,
        ' remove the task from the lifetime collection.
        If (canceled = False) Then
            SyncLock Me.userStateToLifetime.SyncRoot
                Me.userStateToLifetime.Remove(asyncOp.UserSuppliedState)
            End SyncLock
        End If

        ' Raise the appropriate completion event.  
        ' Note that the event handler raises the event on the 
        ' thread that the SendOrPostCallback delegate was obtained on.
        Dim e As New GetListItemsCompletedEventArgs(voItems, exc, canceled, asyncOp.UserSuppliedState)
        ' This ends asyncOp, so each task must reach this method only once.
        asyncOp.PostOperationCompleted(Me.OnGetListItemsCompletedDelegate, e)
    End Sub
    Private Sub GetListItemsWorker(ByVal ClientContext As ClientContext, ByVal List As String,
                                    ByVal Fields() As String, ByVal Query As CamlQuery,
                                    ByVal asyncOp As AsyncOperation)

        Try
            Dim exc As Exception = Nothing
            Dim voItems As ListItemCollection = GetListItems(ClientContext, List, Fields, Query, exc)
            GetListItemsCompletionMethod(voItems, exc, False, asyncOp)
        Catch ex As Exception
            GetListItemsCompletionMethod(Nothing, ex, False, asyncOp)
        End Try

    End Sub


    ''' <summary>
    ''' This returns True for any string the Guid constructor accepts, for example with or without
    ''' braces and hyphens. It returns False for Nothing or malformed input, because the
    ''' constructor's exception is caught.
    ''' </summary>
    Private Shared Function mbIsGuid(ByVal Value As String) As Boolean
        Try
            Dim foGuid As New System.Guid(Value)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' GetListItemAsync
    ''' </summary>
    ''' <param name="ClientContext">SPM ClientOM Clientcontext</param>
    ''' <param name="List">List to lookup</param>
    ''' <param name="ID">ID</param>
    ''' <param name="Query">CamlQuery</param>
    Public Overridable Sub GetListItemAsync(ByVal ClientContext As ClientContext,
                                            ByVal List As String,
                                            ByVal ID As Integer,
                                            ByVal Query As CamlQuery)

        If (Me.OnGetListItemCompletedDelegate Is Nothing) Then
            Me.OnGetListItemCompletedDelegate = New SendOrPostCallback(AddressOf GetListItemOperationCompleted)
        End If

        ' Create an AsyncOperation for taskId.
        Dim taskId As Guid = Guid.NewGuid
        ' The operation captures the calling thread's SynchronizationContext. GetListItemCompleted
        ' is raised on that thread.
        Dim asyncOp As AsyncOperation = AsyncOperationManager.CreateOperation(taskId)

        ' Multiple threads will access the task dictionary, 
        ' so it must be locked to serialize access.
        ' SyncLock careful to lock as short time as possible.
        SyncLock Me.userStateToLifetime.SyncRoot
            If Me.userStateToLifetime.Contains(taskId) Then
                Throw New ArgumentException("Task ID parameter must be unique", "taskId")
            End If

            Me.userStateToLifetime(taskId) = asyncOp
        End SyncLock

        ' Start the asynchronous operation.
        Dim evWorker As New GetListItemEventHandler(AddressOf GetListItemWorker)
        evWorker.BeginInvoke(ClientContext, List, ID, Query, asyncOp, Nothing, Nothing)

    End Sub
    ''' <summary>
    ''' GetListItemSync
    ''' </summary>
    ''' <param name="ClientContext">SPM ClientOM Clientcontext</param>
    ''' <param name="List">List to lookup</param>
    ''' <param name="Query">CamlQuery</param>
    ''' <param name="exception">Allfällige Fehlemeldung</param>
    ''' <returns>List</returns>
    Public Shared Function GetListItemSync(ByVal ClientContext As ClientContext,
                      ByVal List As String,
                      ByVal ID As Integer,
                      ByVal Query As CamlQuery,
                      <Out()> ByRef exception As Exception) As ListItem
        Return GetListItem(ClientContext, List, ID, Query, exception)
    End Function
    Private Sub GetListItemOperationCompleted(ByVal operationState As Object)
        Dim e As GetListItemCompletedEventArgs = CType(operationState, GetListItemCompletedEventArgs)
        Me.OnGetListItemCompleted(e)
    End Sub
    ''' <summary>
    ''' Raises the GetListItemCompleted event.
    ''' </summary>
    ''' <param name="e">The result of the operation and the user-supplied token.</param>
    Protected Sub OnGetListItemCompleted(ByVal e As GetListItemCompletedEventArgs)
        RaiseEvent GetListItemCompleted(Me, e)
    End Sub
    Private Sub GetListItemCompletionMethod(ByVal voItem As ListItem, ByVal exc As Exception,
                                             ByVal canceled As Boolean, ByVal asyncOp As AsyncOperation)

        ' If the task was not previously canceled,
        ' remove the task from the lifetime collection.
        If (canceled = False) Then
            SyncLock Me.userStateToLifetime.SyncRoot
                Me.userStateToLifetime.Remove(asyncOp.UserSuppliedState)
            End SyncLock
        End If

        ' Raise the appropriate completion event.  
        ' Note that the event handler raises the event on the 
        ' thread that the SendOrPostCallback delegate was obtained on.
        Dim e As New GetListItemCompletedEventArgs(voItem, exc, canceled, asyncOp.UserSuppliedState)
        ' This ends asyncOp, so each task must reach this method only once.
        asyncOp.PostOperationCompleted(Me.OnGetListItemCompletedDelegate, e)
    End Sub
    Private Sub GetListItemWorker(ByVal ClientContext As ClientContext, ByVal List As String, ByVal ID As Integer,
                                  ByVal Query As CamlQuery, ByVal asyncOp As AsyncOperation)
        Try
            Dim exc As Exception = Nothing
            Dim voItem As ListItem = GetListItem(ClientContext, List, ID, Query, exc)
            GetListItemCompletionMethod(voItem, exc, False, asyncOp)
        Catch ex As Exception
            GetListItemCompletionMethod(Nothing, ex, False, asyncOp)
        End Try

    End Sub

    ''' <summary>
    ''' Query where data gets extracted from
    ''' </summary>
    ''' <param name="Query">Querystring content</param>
    Public Overridable Sub QueryListItemsAsync(ByVal ClientContext As ClientContext, ByVal Query As String)
        If (Me.OnQueryListItemsCompletedDelegate Is Nothing) Then
            Me.OnQueryListItemsCompletedDelegate = New SendOrPostCallback(AddressOf QueryListItemsOperationCompleted)
        End If

        ' Create an AsyncOperation for taskId.
        Dim taskId As Guid = Guid.NewGuid
        ' The operation captures the calling thread's SynchronizationContext.
        ' QueryListItemsCompleted is raised on that thread.
        Dim asyncOp As AsyncOperation = AsyncOperationManager.CreateOperation(taskId)

        ' Multiple threads will access the task dictionary, 
        ' so it must be locked to serialize access.
        ' SyncLock careful to lock as short time as possible.
        SyncLock Me.userStateToLifetime.SyncRoot
            If Me.userStateToLifetime.Contains(taskId) Then
                Throw New ArgumentException("Task ID parameter must be unique", "taskId")
            End If

            Me.userStateToLifetime(taskId) = asyncOp
        End SyncLock

        ' Start the asynchronous operation.
        Dim evWorker As New QueryListItemsEventHandler(AddressOf QueryListItemsWorker)
        evWorker.BeginInvoke(ClientContext, Query, asyncOp, Nothing, Nothing)

    End Sub
    ''' <summary>
    ''' Query where data gets extracted from
    ''' </summary>
    ''' <param name="Query">Querystring content</param>
    Public Shared Function QueryListItemsSync(ByVal ClientContext As ClientContext, ByVal Query As String,
                                             <Out()> ByRef exception As Exception) As DataSet
        Return QueryListItems(ClientContext, Query, exception)
    End Function
    Private Sub QueryListItemsOperationCompleted(ByVal operationState As Object)
        Dim e As QueryListItemsCompletedEventArgs = CType(operationState, QueryListItemsCompletedEventArgs)
        Me.OnQueryListItemsCompleted(e)
    End Sub
    ''' <summary>
    ''' Raises the QueryListItemsCompleted event.
    ''' </summary>
    ''' <param name="e">The result of the operation and the user-supplied token.</param>
    Protected Sub OnQueryListItemsCompleted(ByVal e As QueryListItemsCompletedEventArgs)
        RaiseEvent QueryListItemsCompleted(Me, e)
    End Sub


    Private Sub QueryListItemsCompletionMethod(ByVal SearchString As String, ByVal voDataSet As DataSet,
                                               ByVal exc As Exception, ByVal canceled As Boolean, ByVal asyncOp As AsyncOperation)

        ' If the task was not previously canceled,
        ' remove the task from the lifetime collection.
        If (canceled = False) Then
            SyncLock Me.userStateToLifetime.SyncRoot
                Me.userStateToLifetime.Remove(asyncOp.UserSuppliedState)
            End SyncLock
        End If

        ' Raise the appropriate completion event.  
        ' Note that the event handler raises the event on the 
        ' thread that the SendOrPostCallback delegate was obtained on.
        Dim e As New QueryListItemsCompletedEventArgs(SearchString, voDataSet, exc, canceled, asyncOp.UserSuppliedState)
        ' This ends asyncOp, so each search task must reach this method only once.
        asyncOp.PostOperationCompleted(Me.OnQueryListItemsCompletedDelegate, e)
    End Sub

    Private Sub QueryListItemsWorker(ByVal ClientContext As ClientContext, ByVal Query As String,
                                   ByVal asyncOp As AsyncOperation)
        Try
            Dim exc As Exception = Nothing
            Dim voDataSet As DataSet = QueryListItems(ClientContext, Query, exc)
            ' The search text passes through as SearchString so handlers can match each result to
            ' the query that produced it.
            QueryListItemsCompletionMethod(Query, voDataSet, exc, False, asyncOp)
        Catch ex As Exception
            QueryListItemsCompletionMethod(Query, Nothing, ex, False, asyncOp)
        End Try

    End Sub


#End Region

    ''' <summary>
    ''' QueryListItems where data gets extracted from
    ''' </summary>
    ''' <param name="Query">Querystring content</param>
    Private Shared Function QueryListItems(ByVal ClientContext As ClientContext, ByVal Query As String,
                                            <Out()> ByRef exception As Exception) As DataSet
        Try

            Dim searchService As New ObvaVo.SharePoint.QueryWS.QueryService

            ' The search web service reuses the credentials of the client context, so the search
            ' runs as the same user as the client object model calls. A Nothing ClientContext
            ' throws here and comes back through exception.
            searchService.Credentials = ClientContext.Credentials
            searchService.Url = ClientContext.Url & "/_vti_bin/search.asmx"
            ' QueryEx returns the search results as a DataSet. A failing request is caught below
            ' and returned as Nothing with exception set.
            Return searchService.QueryEx(msGetXMLQueryString(Query))

        Catch ex As Exception
            exception = ex
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' msGetXMLQueryString
    ''' </summary>
    ''' <param name="vsQuery">search word(s)</param>
    ''' <returns>string with result</returns>
    ''' <remarks>
    ''' Builds a query in XML format that is suitable for search service query. 
    ''' </remarks>
    Private Shared Function msGetXMLQueryString(ByVal vsQuery As String) As String

        Dim foStringBuilder As System.Text.StringBuilder
        Dim fsTemp As String = ""

        Try
            'build xml string to query
            foStringBuilder = New System.Text.StringBuilder("<QueryPacket xmlns='urn:Microsoft.Search.Query'>" _
                & "<Query><SupportedFormats><Format revision='1'>" & _
                " urn:Microsoft.Search.Response.Document:Document</Format></SupportedFormats>" _
                & "<Context><QueryText language='de-CH' type='STRING'>")
            ' Escape replaces &, <, >, " and ' with entities, so search words cannot break the XML
            ' packet. For example "a<b" becomes "a&lt;b". A Nothing query escapes to Nothing,
            ' Append adds nothing, and the QueryText element is sent empty.
            foStringBuilder.Append(System.Security.SecurityElement.Escape(vsQuery))
            foStringBuilder.Append("</QueryText></Context></Query></QueryPacket>")
            fsTemp = foStringBuilder.ToString
        Catch ex As Exception
        End Try

        Return fsTemp
    End Function


    ''' <summary>
    ''' GetGroupsAsync
    ''' </summary>
    ''' <param name="ClientContext">ClientContext</param>
    Public Overridable Sub GetGroupsAsync(ByVal ClientContext As ClientContext)
        If (Me.OnGetGroupsCompletedDelegate Is Nothing) Then
            Me.OnGetGroupsCompletedDelegate = New SendOrPostCallback(AddressOf GetGroupsOperationCompleted)
        End If

        ' Create an AsyncOperation for taskId.
        Dim taskId As Guid = Guid.NewGuid
        ' The operation captures the calling thread's SynchronizationContext. GetGroupsCompleted
        ' is raised on that thread.
        Dim asyncOp As AsyncOperation = AsyncOperationManager.CreateOperation(taskId)

        ' Multiple threads will access the task dictionary, 
        ' so it must be locked to serialize access.
        ' SyncLock careful to lock as short time as possible.
        SyncLock Me.userStateToLifetime.SyncRoot
            If Me.userStateToLifetime.Contains(taskId) Then
                Throw New ArgumentException("Task ID parameter must be unique", "taskId")
            End If

            Me.userStateToLifetime(taskId) = asyncOp
        End SyncLock

        ' Start the asynchronous operation.
        Dim evWorker As New GetGroupsEventHandler(AddressOf GetGroupsWorker)
        evWorker.BeginInvoke(ClientContext, asyncOp, Nothing, Nothing)

    End Sub
    ''' <summary>
    ''' GetGroupsSync
    ''' </summary>
    ''' <param name="ClientContext">ClientContext</param>
    ''' <returns>GroupCollection</returns>
    Public Shared Function GetGroupsSync(ByVal ClientContext As ClientContext, <Out()> ByRef exception As Exception) As GroupCollection
        Return GetGroups(ClientContext, exception)
    End Function
    Private Sub GetGroupsOperationCompleted(ByVal operationState As Object)
        Dim e As GetGroupsCompletedEventArgs = CType(operationState, GetGroupsCompletedEventArgs)
        Me.OnGetGroupsCompleted(e)
    End Sub
    ''' <summary>
    ''' Raises the GetGroupsCompleted event.
    ''' </summary>
    ''' <param name="e">The result of the operation and the user-supplied token.</param>
    Protected Sub OnGetGroupsCompleted(ByVal e As GetGroupsCompletedEventArgs)
        RaiseEvent GetGroupsCompleted(Me, e)
    End Sub
    Private Sub GetGroupsCompletionMethod(ByVal voGroups As GroupCollection,
                ByVal exc As Exception, ByVal canceled As Boolean, ByVal asyncOp As AsyncOperation)

        ' If the task was not previously canceled,
        ' remove the task from the lifetime collection.
        If (canceled = False) Then
            SyncLock Me.userStateToLifetime.SyncRoot
                Me.userStateToLifetime.Remove(asyncOp.UserSuppliedState)
            End SyncLock
        End If

        ' Raise the appropriate completion event.  
        ' Note that the event handler raises the event on the 
        ' thread that the SendOrPostCallback delegate was obtained on.
        Dim e As New GetGroupsCompletedEventArgs(voGroups, exc, canceled, asyncOp.UserSuppliedState)
        ' This ends asyncOp, so each task must reach this method only once.
        asyncOp.PostOperationCompleted(Me.OnGetGroupsCompletedDelegate, e)
    End Sub
    Private Sub GetGroupsWorker(ByVal ClientContext As ClientContext, ByVal asyncOp As AsyncOperation)
        Try
            Dim exc As Exception = Nothing
            ' exc stays Nothing unless GetGroups fails, so a non-Nothing error in the event args
            ' always means failure.
            Dim voGroups As GroupCollection = GetGroups(ClientContext, exc)
            GetGroupsCompletionMethod(voGroups, exc, False, asyncOp)
        Catch ex As Exception
            GetGroupsCompletionMethod(Nothing, ex, False, asyncOp)
        End Try

    End Sub


    ''' <summary>
    ''' GetGroups
    ''' </summary>
    ''' <param name="ClientContext">ClientContext</param>
    ''' <returns>Gruppensammlung GroupCollection</returns>
    ''' <remarks>Gruppensammlung</remarks>
    Private Shared Function GetGroups(ByVal ClientContext As ClientContext, <Out()> ByRef exception As Exception) As GroupCollection

        Try
            ' SiteGroups holds the groups of the whole site collection, not only the groups used
            ' by this web. It is loaded with default properties in one round trip.
            Dim oGroups As GroupCollection = ClientContext.Web.SiteGroups
            ClientContext.Load(oGroups)

            Try
                ClientContext.ExecuteQuery()
                Return oGroups
            Catch ex As Exception
                exception = ex
                Return Nothing
            End Try
        Catch ex As Exception
            exception = ex
            Return Nothing
        End Try

    End Function

End Class
