' Downloads a list item's file to a local path, moves or copies it on the server, and reads choice
' and lookup field definitions, each exposed as a Shared synchronous call and as an event-based
' asynchronous call. Each async entry creates an AsyncOperation keyed by a new Guid, stores it in
' userStateToLifetime under its SyncRoot lock, and starts a worker through delegate BeginInvoke.
' The worker calls the Shared core method, and a completion method removes the task entry and
' posts the result back, where the matching event is raised. The On...CompletedDelegate fields are
' created lazily on first use.
Imports System.ComponentModel
Imports System.Threading
Imports System.Collections.Specialized

Imports Microsoft.SharePoint.Client

Imports System.IO

Partial Public Class Client


    ''' <summary>
    ''' Returns at once; the download runs on a worker thread and its result arrives later through
    ''' DownloadDocumentCompleted. Passing an empty DestinationDocumentName makes the worker ask for
    ''' a target path first.
    ''' </summary>
    Public Overridable Overloads Sub DownloadDocumentAsync(ByVal ClientContext As ClientContext, ByVal List As String, ByVal ID As Integer, ByVal DestinationDocumentName As String)

        ' The callback delegate is created once and then reused by every later download on this
        ' instance.
        If (Me.OnDownloadDocumentCompletedDelegate Is Nothing) Then
            Me.OnDownloadDocumentCompletedDelegate = AddressOf Me.DownloadDocumentOperationCompleted
        End If
        ' CreateOperation captures the caller's SynchronizationContext so that
        ' PostOperationCompleted can later run the event there; the Guid is both the dictionary
        ' key and the operation's UserSuppliedState.
        Dim taskId As Guid = Guid.NewGuid()
        Dim asyncOp As AsyncOperation = AsyncOperationManager.CreateOperation(taskId)
        SyncLock Me.userStateToLifetime.SyncRoot
            ' A new Guid is not expected to collide, so this check only guards the rule that each
            ' task id maps to one live operation.
            If Me.userStateToLifetime.Contains(taskId) Then
                Throw New ArgumentException("Task ID parameter must be unique", "taskId")
            End If
            Me.userStateToLifetime(taskId) = asyncOp
        End SyncLock
        Dim workerDelegate As DownloadDocumentEventHandler = _
        AddressOf Me.DownloadDocumentWorker
        ' BeginInvoke runs the worker on a thread-pool thread with no AsyncCallback, so the
        ' outcome reaches the caller only through DownloadDocumentCompletionMethod.
        workerDelegate.BeginInvoke(ClientContext, List, ID, DestinationDocumentName, asyncOp, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Runs on the caller's thread and raises no event. DestinationDocumentName is ByRef, so a path
    ''' chosen when it was passed empty is written back; Canceled is True when no path was chosen or
    ''' the progress window was canceled.
    ''' </summary>
    Public Shared Function DownloadDocumentSync(ByVal ClientContext As ClientContext, ByVal List As String, ByVal ID As Integer, ByRef DestinationDocumentName As String, ByRef Canceled As Boolean, ByRef exception As Exception) As Boolean
        DownloadDocumentSync = DownloadDocument(ClientContext, List, ID, DestinationDocumentName, Canceled, exception)
    End Function

    Private Sub DownloadDocumentOperationCompleted(ByVal operationState As Object)
        ' The state object is the DownloadDocumentCompletedEventArgs built in
        ' DownloadDocumentCompletionMethod, and this runs on the captured context.
        Dim e As DownloadDocumentCompletedEventArgs = _
        CType(operationState, DownloadDocumentCompletedEventArgs)
        Me.OnDownloadDocumentCompleted(e)
    End Sub

    Protected Sub OnDownloadDocumentCompleted(ByVal e As DownloadDocumentCompletedEventArgs)
        RaiseEvent DownloadDocumentCompleted(Me, e)
    End Sub

    Private Sub DownloadDocumentCompletionMethod(ByVal success As Boolean, ByVal list As String, ByVal id As Integer, ByVal destinationDocumentName As String, ByVal canceled As Boolean, ByVal exc As System.Exception, ByVal asyncOp As AsyncOperation)
        ' Every completion, canceled or not, removes the task id from the dictionary.
        SyncLock Me.userStateToLifetime.SyncRoot
            Me.userStateToLifetime.Remove(asyncOp.UserSuppliedState)
        End SyncLock

        ' Invoke the event handler on the calling thread. 
        Dim e As DownloadDocumentCompletedEventArgs = _
        New DownloadDocumentCompletedEventArgs(success, list, id, destinationDocumentName, exc, canceled, asyncOp.UserSuppliedState)
        ' PostOperationCompleted also ends the AsyncOperation, so it must be the last use of
        ' asyncOp.
        asyncOp.PostOperationCompleted(Me.OnDownloadDocumentCompletedDelegate, e)
    End Sub

    Private Sub DownloadDocumentWorker(ByVal ClientContext As ClientContext, ByVal List As String, ByVal ID As Integer, ByVal DestinationDocumentName As String, ByVal asyncOp As AsyncOperation)

        ' Any exception escaping DownloadDocument is still reported as a failed, not canceled,
        ' completion, so the task entry is removed and the event fires either way.
        Try

            ' Start the asynchronous operation. 
            Dim workerException As System.Exception = Nothing
            Dim canceled As Boolean = False
            ' DownloadDocument takes DestinationDocumentName ByRef, so a path chosen during the
            ' save step replaces this parameter's value and is then reported in the completion
            ' event.
            Dim success As Boolean = Me.DownloadDocument(ClientContext, List, ID, DestinationDocumentName, canceled, workerException)

            ' Finish the asynchronous operation.
            Me.DownloadDocumentCompletionMethod(success, List, ID, DestinationDocumentName, canceled, workerException, asyncOp)
        Catch ex As Exception

            ' Finish the asynchronous operation.
            Me.DownloadDocumentCompletionMethod(False, List, ID, DestinationDocumentName, False, ex, asyncOp)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the item's file to destinationDocumentName in 2048-byte packets, first asking for a
    ''' path when the name is empty, and shows a cancellable progress window once the estimated
    ''' remaining time exceeds two seconds. Returns True only when the copy loop ends without
    ''' cancellation; errors return False with exception set instead of being thrown.
    ''' </summary>
    Private Shared Function DownloadDocument(ByVal clientContext As ClientContext, ByVal list As String, ByVal id As Integer, ByRef destinationDocumentName As String, ByRef canceled As Boolean, ByRef exception As Exception) As Boolean
        canceled = False

        Dim reader As BinaryReader = Nothing
        Dim writer As FileStream = Nothing
        Dim started As Boolean = False
        Dim progress As CopyFile = Nothing
        Try
            ' GetByTitle, GetItemById and the File property only build a client-side query;
            ' nothing is sent until ExecuteQuery.
            Dim oList As List = clientContext.Web.Lists.GetByTitle(list)

            Dim oListItem As ListItem = oList.GetItemById(id)
            Dim oItemFile As Microsoft.SharePoint.Client.File = oListItem.File
            ' Both the item and its file are loaded so that FieldValues and ServerRelativeUrl are
            ' available after the single round trip.
            clientContext.Load(oListItem)
            clientContext.Load(oItemFile)
            System.Windows.Forms.Application.DoEvents()
            Try
                System.Windows.Forms.Application.DoEvents()

                ' A failure here, such as an unknown list title or item ID, goes to the inner
                ' Catch and returns False with the exception set.
                clientContext.ExecuteQuery()
                If Not oListItem Is Nothing Then
                    Dim fileSizeBytes As Long = 0
                    Dim fileSizeInPages As Integer = 0
                    Dim pagenr As Integer = 0
                    Dim elapsed As Long = 0
                    Dim estimated As Long = 0
                    Dim remaining As Long = 0
                    Dim progressThread As System.Threading.Thread = Nothing
                    Try
                        ' The field value is converted implicitly; if it is missing or not
                        ' numeric, the Catch leaves both counts at zero. Pages are 2048-byte
                        ' packets plus one, e.g. 5000 bytes gives 5000 \ 2048 = 2, plus 1 = 3.
                        fileSizeBytes = oListItem.FieldValues("File_x0020_Size")
                        fileSizeInPages = (fileSizeBytes \ 2048) + 1
                    Catch ex As Exception
                        ' With zero pages the later estimate is zero, so the remaining time is
                        ' negative and the progress window never opens.
                        fileSizeBytes = 0
                    End Try

                    ' This any part can be used to obtain the destination document
                    If destinationDocumentName = "" Then
                        ' The item's file name and extension are handed to SaveFile before a path
                        ' is chosen.
                        Dim saver As New SaveFile()
                        saver.destinationDocumentName = oListItem.File.Name
                        saver.extension = oListItem.FieldValues("File_x0020_Type").ToString

                        ' ChooseDestination runs on its own thread; SetApartmentState must come
                        ' before Start, and the loop polls every 500 ms, pumping this thread's
                        ' messages until that thread ends.
                        Dim myThread As New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf saver.ChooseDestination))
                        myThread.SetApartmentState(ApartmentState.STA)
                        myThread.Start()

                        While myThread.IsAlive
                            System.Threading.Thread.Sleep(500)
                            System.Windows.Forms.Application.DoEvents()
                        End While
                        myThread.Join()

                        destinationDocumentName = saver.destinationDocumentName
                        ' An empty result means no path was chosen: canceled is set before the
                        ' throw, so the inner Catch returns False with canceled True and this
                        ' exception.
                        If destinationDocumentName = "" Then
                            canceled = True
                            Throw New Exception("Download wurde vom Benutzer abgebrochen.")
                        End If
                    End If


                    ' OpenBinaryDirect needs ServerRelativeUrl, which is populated only by the
                    ' ExecuteQuery above, so this step cannot move before it.
                    Dim sourceFileInfo As FileInformation = Microsoft.SharePoint.Client.File.OpenBinaryDirect(clientContext, oItemFile.ServerRelativeUrl)
                    ' FileMode.Create in the next statement creates the target or truncates an
                    ' existing file with that name.
                    reader = New BinaryReader(sourceFileInfo.Stream) ' The stream is got from sourceFileInfo object, wich was obtained using File.OpenBinaryDirect method.

                    ' Here is where it is used to obtain the destination document
                    writer = New FileStream(destinationDocumentName, FileMode.Create, FileAccess.Write)


                    ' The stopwatch times the whole copy, and its elapsed ticks drive the
                    ' remaining-time estimate.
                    Dim myStopWatch As Stopwatch = New Stopwatch()
                    myStopWatch.Start()

                    ' pagenr counts reads, including this first one, so when the check below runs
                    ' it equals the number of packets already written.
                    Dim packetContent As Byte() = reader.ReadBytes(2048)
                    pagenr += 1
                    ' ReadBytes returns a shorter array for the last packet and an empty one at
                    ' end of stream, which ends the loop.
                    While packetContent.Length <> 0

                        writer.Write(packetContent, 0, packetContent.Length)
                        System.Windows.Forms.Application.DoEvents()
                        ' Progress is checked every 20 packets (40960 bytes). Example: 20 packets
                        ' in 1 second (10,000,000 ticks) of a 1000-page file give estimated =
                        ' 10,000,000 / 20 * 1000 = 500,000,000 ticks, so dSpan is 49 seconds and
                        ' the window opens.
                        If pagenr Mod 20 = 0 Then
                            elapsed = myStopWatch.Elapsed.Ticks
                            estimated = CLng(elapsed / pagenr * fileSizeInPages)
                            Dim dSpan As New TimeSpan(estimated - elapsed)
                            ' started lets the window open at most once per download; a download
                            ' expected to end within two more seconds never shows it.
                            If dSpan.TotalMilliseconds > 2000 And Not started Then
                                started = True
                                progress = New CopyFile
                                ' ShowDialog runs on a separate STA background thread, so this
                                ' loop keeps copying while the window is shown and that thread
                                ' does not keep the process alive.
                                progressThread = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf progress.ShowDialog))
                                progressThread.SetApartmentState(ApartmentState.STA)
                                progressThread.IsBackground = True
                                progressThread.Start()
                            End If
                            If started Then
                                ' Canceled is polled only on these 20-packet checks, so a cancel
                                ' takes effect at the next check; leaving the loop skips the
                                ' remaining reads but still flushes and closes the window below.
                                If progress.Canceled Then
                                    canceled = True
                                    Exit While
                                End If

                                ' The window fields are assigned from this worker thread on every
                                ' check; fileSize receives the byte count as text.
                                progress.destinationDocumentName = New IO.FileInfo(destinationDocumentName).Name
                                progress.fileSize = CType(fileSizeBytes, String)
                                progress.ticksElapsed = elapsed
                                progress.ticksEstimated = estimated
                                progress.timeRemaining = Client.TicksToFriendlyString(dSpan)
                                System.Windows.Forms.Application.DoEvents()
                            End If
                        End If

                        packetContent = reader.ReadBytes(2048)

                        pagenr += 1
                        System.Windows.Forms.Application.DoEvents()
                    End While

                    ' Reached both at end of stream and after cancellation; the return value then
                    ' depends only on canceled.
                    writer.Flush()
                    If started Then
                        progress.CloseForm()
                    End If

                    If canceled Then
                        Return False
                    Else
                        Return True
                    End If
                Else
                    ' When the loaded item is Nothing, the method returns False without setting
                    ' exception.
                    Return False
                End If
            Catch ex As Exception
                ' Any error in the query, the save step or the copy closes an open progress window
                ' before returning False.
                exception = ex
                If started Then
                    progress.CloseForm()
                End If
                Return False
            End Try
        Catch ex1 As Exception
            ' Errors raised while the query is being built land here.
            exception = ex1
            Return False
        Finally
            ' Closing is best-effort: any exception from Close, including when reader or writer
            ' was never opened and is still Nothing, is swallowed and does not change the returned
            ' result.
            Try
                reader.Close()
                writer.Close()
            Catch ex2 As Exception

            End Try
        End Try
    End Function

    ''' <summary>
    ''' Formats a span in German units using its two largest parts, dropping the second when it is
    ''' zero; e.g. 90 seconds gives " 1 Minuten  30 Sekunden " and 2 days 0 hours gives " 2 Tage ".
    ''' </summary>
    Private Shared Function TicksToFriendlyString(ByVal TimeSpan As TimeSpan) As String
        Dim strOutput As String = ""
        If TimeSpan.Days > 0 Then
            strOutput = " " & TimeSpan.Days & " Tage "
            If TimeSpan.Hours > 0 Then
                strOutput &= " " & TimeSpan.Hours & " Stunden "
            End If
            Return strOutput
        ElseIf TimeSpan.Hours > 0 Then
            strOutput = " " & TimeSpan.Hours & " Stunden "
            If TimeSpan.Minutes > 0 Then
                strOutput &= " " & TimeSpan.Minutes & " Minuten "
            End If
            Return strOutput
        ElseIf TimeSpan.Minutes > 0 Then
            strOutput = " " & TimeSpan.Minutes & " Minuten "
            If TimeSpan.Seconds > 0 Then
                strOutput &= " " & TimeSpan.Seconds & " Sekunden "
            End If
            Return strOutput
        ElseIf TimeSpan.Seconds = 0 Then
            strOutput &= " 1 Sekunden "
            Return strOutput
        Else
            strOutput = " " & TimeSpan.Seconds & " Sekunden "
            Return strOutput
        End If
    End Function

    ''' <summary>
    ''' Same pattern as DownloadDocumentAsync, with the result raised through MoveDocumentCompleted
    ''' as a ListItemCompletedEventArgs.
    ''' </summary>
    Public Overridable Overloads Sub MoveDocumentAsync(ByVal ClientContext As ClientContext, ByVal List As String, ByVal ID As Integer, ByVal NewURL As String)

        If (Me.OnMoveDocumentCompletedDelegate Is Nothing) Then
            Me.OnMoveDocumentCompletedDelegate = AddressOf Me.MoveDocumentOperationCompleted
        End If
        Dim taskId As Guid = Guid.NewGuid()
        Dim asyncOp As AsyncOperation = AsyncOperationManager.CreateOperation(taskId)
        SyncLock Me.userStateToLifetime.SyncRoot
            If Me.userStateToLifetime.Contains(taskId) Then
                Throw New ArgumentException("Task ID parameter must be unique", "taskId")
            End If
            Me.userStateToLifetime(taskId) = asyncOp
        End SyncLock
        Dim workerDelegate As MoveDocumentEventHandler = _
        AddressOf Me.MoveDocumentWorker
        workerDelegate.BeginInvoke(ClientContext, List, ID, NewURL, asyncOp, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Moves on the caller's thread and returns False with exception set on failure.
    ''' </summary>
    Public Shared Function MoveDocumentSync(ByVal ClientContext As ClientContext, ByVal List As String, ByVal ID As Integer, ByVal NewURL As String, ByRef exception As Exception) As Boolean
        MoveDocumentSync = MoveDocument(ClientContext, List, ID, NewURL, exception)
    End Function

    Private Sub MoveDocumentOperationCompleted(ByVal operationState As Object)
        Dim e As ListItemCompletedEventArgs = _
        CType(operationState, ListItemCompletedEventArgs)
        Me.OnMoveDocumentCompleted(e)
    End Sub

    Protected Sub OnMoveDocumentCompleted(ByVal e As ListItemCompletedEventArgs)
        RaiseEvent MoveDocumentCompleted(Me, e)
    End Sub

    Private Sub MoveDocumentCompletionMethod(ByVal success As Boolean, ByVal list As String, ByVal id As Integer, ByVal exc As System.Exception, ByVal canceled As Boolean, ByVal asyncOp As AsyncOperation)
        ' MoveDocumentWorker always passes canceled as False, so the task entry is removed before
        ' every posted event.
        If (Not canceled) Then
            SyncLock Me.userStateToLifetime.SyncRoot
                Me.userStateToLifetime.Remove(asyncOp.UserSuppliedState)
            End SyncLock
        End If

        ' Invoke the event handler on the calling thread. 
        Dim e As ListItemCompletedEventArgs = _
        New ListItemCompletedEventArgs(success, list, id, exc, canceled, asyncOp.UserSuppliedState)
        asyncOp.PostOperationCompleted(Me.OnMoveDocumentCompletedDelegate, e)
    End Sub

    Private Sub MoveDocumentWorker(ByVal ClientContext As ClientContext, ByVal List As String, ByVal ID As Integer, ByVal NewURL As String, ByVal asyncOp As AsyncOperation)

        Try

            ' Start the asynchronous operation. 
            Dim workerException As System.Exception = Nothing
            ' MoveDocument is Shared; calling it through Me uses no instance state.
            Dim success As Boolean = Me.MoveDocument(ClientContext, List, ID, NewURL, workerException)

            ' Finish the asynchronous operation.
            Me.MoveDocumentCompletionMethod(success, List, ID, workerException, False, asyncOp)
        Catch ex As Exception

            ' Finish the asynchronous operation.
            Me.MoveDocumentCompletionMethod(False, List, ID, ex, False, asyncOp)
        End Try
    End Sub

    ''' <summary>
    ''' Queues loading the file and moving it to NewUrl, then sends both in one ExecuteQuery;
    ''' MoveOperations.None omits the Overwrite flag.
    ''' </summary>
    Private Shared Function MoveDocument(ByVal ClientContext As ClientContext, _
                                           ByVal List As String, _
                                           ByVal ID As Integer, _
                                           ByVal NewUrl As String, _
                                           ByRef exception As Exception) As Boolean
        Try
            Dim oList As List = ClientContext.Web.Lists.GetByTitle(List)
            Dim oListItem As ListItem = oList.GetItemById(ID)
            Dim oItemFile As Microsoft.SharePoint.Client.File = oListItem.File
            ClientContext.Load(oItemFile)
            oItemFile.MoveTo(NewUrl, MoveOperations.None)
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
    ''' Same pattern as MoveDocumentAsync, but copies the file and raises CopyDocumentCompleted.
    ''' </summary>
    Public Overridable Overloads Sub CopyDocumentAsync(ByVal ClientContext As ClientContext, ByVal List As String, ByVal ID As Integer, ByVal NewURL As String)

        If (Me.OnCopyDocumentCompletedDelegate Is Nothing) Then
            Me.OnCopyDocumentCompletedDelegate = AddressOf Me.CopyDocumentOperationCompleted
        End If
        Dim taskId As Guid = Guid.NewGuid()
        Dim asyncOp As AsyncOperation = AsyncOperationManager.CreateOperation(taskId)
        SyncLock Me.userStateToLifetime.SyncRoot
            If Me.userStateToLifetime.Contains(taskId) Then
                Throw New ArgumentException("Task ID parameter must be unique", "taskId")
            End If
            Me.userStateToLifetime(taskId) = asyncOp
        End SyncLock
        Dim workerDelegate As CopyDocumentEventHandler = _
        AddressOf Me.CopyDocumentWorker
        workerDelegate.BeginInvoke(ClientContext, List, ID, NewURL, asyncOp, Nothing, Nothing)
    End Sub

    Public Shared Function CopyDocumentSync(ByVal ClientContext As ClientContext, ByVal List As String, ByVal ID As Integer, ByVal NewURL As String, ByRef exception As Exception) As Boolean
        CopyDocumentSync = CopyDocument(ClientContext, List, ID, NewURL, exception)
    End Function

    Private Sub CopyDocumentOperationCompleted(ByVal operationState As Object)
        Dim e As ListItemCompletedEventArgs = _
        CType(operationState, ListItemCompletedEventArgs)
        Me.OnCopyDocumentCompleted(e)
    End Sub

    Protected Sub OnCopyDocumentCompleted(ByVal e As ListItemCompletedEventArgs)
        RaiseEvent CopyDocumentCompleted(Me, e)
    End Sub

    Private Sub CopyDocumentCompletionMethod(ByVal success As Boolean, ByVal list As String, ByVal id As Integer, ByVal exc As System.Exception, ByVal canceled As Boolean, ByVal asyncOp As AsyncOperation)
        ' CopyDocumentWorker always passes canceled as False, so this removal runs on every
        ' completion.
        If (Not canceled) Then
            SyncLock Me.userStateToLifetime.SyncRoot
                Me.userStateToLifetime.Remove(asyncOp.UserSuppliedState)
            End SyncLock
        End If

        ' Invoke the event handler on the calling thread. 
        Dim e As ListItemCompletedEventArgs = _
        New ListItemCompletedEventArgs(success, list, id, exc, canceled, asyncOp.UserSuppliedState)
        asyncOp.PostOperationCompleted(Me.OnCopyDocumentCompletedDelegate, e)
    End Sub

    Private Sub CopyDocumentWorker(ByVal ClientContext As ClientContext, ByVal List As String, ByVal ID As Integer, ByVal NewURL As String, ByVal asyncOp As AsyncOperation)

        Try

            ' Start the asynchronous operation. 
            Dim workerException As System.Exception = Nothing
            Dim success As Boolean = Me.CopyDocument(ClientContext, List, ID, NewURL, workerException)

            ' Finish the asynchronous operation.
            Me.CopyDocumentCompletionMethod(success, List, ID, workerException, False, asyncOp)
        Catch ex As Exception

            ' Finish the asynchronous operation.
            Me.CopyDocumentCompletionMethod(False, List, ID, ex, False, asyncOp)
        End Try
    End Sub

    Private Shared Function CopyDocument(ByVal ClientContext As ClientContext, _
                                           ByVal List As String, _
                                           ByVal ID As Integer, _
                                           ByVal NewUrl As String, _
                                           ByRef exception As Exception) As Boolean
        Try
            Dim oList As List = ClientContext.Web.Lists.GetByTitle(List)
            Dim oListItem As ListItem = oList.GetItemById(ID)
            Dim oItemFile As Microsoft.SharePoint.Client.File = oListItem.File
            ClientContext.Load(oItemFile)
            ' The second argument is the overwrite flag, passed as False, so an existing file at
            ' NewUrl is not overwritten.
            oItemFile.CopyTo(NewUrl, False)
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
    ''' Starts reading a choice field definition; the FieldChoice, or Nothing with an exception,
    ''' arrives through GetChoicesCompleted.
    ''' </summary>
    Public Overridable Overloads Sub GetChoicesAsync(ByVal ClientContext As ClientContext, ByVal List As String, ByVal Field As String)

        If (Me.OnGetChoicesCompletedDelegate Is Nothing) Then
            Me.OnGetChoicesCompletedDelegate = AddressOf Me.GetChoicesOperationCompleted
        End If
        Dim taskId As Guid = Guid.NewGuid()
        Dim asyncOp As AsyncOperation = AsyncOperationManager.CreateOperation(taskId)
        SyncLock Me.userStateToLifetime.SyncRoot
            If Me.userStateToLifetime.Contains(taskId) Then
                Throw New ArgumentException("Task ID parameter must be unique", "taskId")
            End If
            Me.userStateToLifetime(taskId) = asyncOp
        End SyncLock
        Dim workerDelegate As GetChoicesEventHandler = _
        AddressOf Me.GetChoicesWorker
        workerDelegate.BeginInvoke(ClientContext, List, Field, asyncOp, Nothing, Nothing)
    End Sub

    Public Shared Function GetChoicesSync(ByVal ClientContext As ClientContext, ByVal List As String, ByVal Field As String, ByRef exception As Exception) As Microsoft.SharePoint.Client.FieldChoice
        GetChoicesSync = GetChoices(ClientContext, List, Field, exception)
    End Function

    Private Sub GetChoicesOperationCompleted(ByVal operationState As Object)
        Dim e As GetChoicesCompletedEventArgs = _
        CType(operationState, GetChoicesCompletedEventArgs)
        Me.OnGetChoicesCompleted(e)
    End Sub

    Protected Sub OnGetChoicesCompleted(ByVal e As GetChoicesCompletedEventArgs)
        RaiseEvent GetChoicesCompleted(Me, e)
    End Sub

    Private Sub GetChoicesCompletionMethod(ByVal voChoices As Microsoft.SharePoint.Client.FieldChoice, ByVal exc As System.Exception, ByVal canceled As Boolean, ByVal asyncOp As AsyncOperation)
        If (Not canceled) Then
            SyncLock Me.userStateToLifetime.SyncRoot
                Me.userStateToLifetime.Remove(asyncOp.UserSuppliedState)
            End SyncLock
        End If

        ' Invoke the event handler on the calling thread. 
        Dim e As GetChoicesCompletedEventArgs = _
        New GetChoicesCompletedEventArgs(voChoices, exc, canceled, asyncOp.UserSuppliedState)
        asyncOp.PostOperationCompleted(Me.OnGetChoicesCompletedDelegate, e)
    End Sub

    Private Sub GetChoicesWorker(ByVal ClientContext As ClientContext, ByVal List As String, ByVal Field As String, ByVal asyncOp As AsyncOperation)

        Try

            ' Start the asynchronous operation. 
            Dim workerException As System.Exception = Nothing
            Dim voChoices As Microsoft.SharePoint.Client.FieldChoice
            voChoices = Me.GetChoices(ClientContext, List, Field, workerException)

            ' Finish the asynchronous operation.
            Me.GetChoicesCompletionMethod(voChoices, workerException, False, asyncOp)
        Catch ex As Exception

            ' Finish the asynchronous operation.
            Me.GetChoicesCompletionMethod(Nothing, ex, False, asyncOp)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves Field by internal name or title in the named list and returns it only when its kind
    ''' is Choice; any other kind, including multi-choice, returns Nothing with a descriptive
    ''' exception.
    ''' </summary>
    Private Shared Function GetChoices(ByVal ClientContext As ClientContext, _
                                       ByVal List As String, _
                                       ByVal Field As String, _
                                       ByRef exception As Exception) As Microsoft.SharePoint.Client.FieldChoice
        Try
            Dim vList As List = ClientContext.Web.Lists.GetByTitle(List)
            Dim vField As Field = vList.Fields.GetByInternalNameOrTitle(Field)
            ' CastTo only retypes the client proxy; whether the field really is a choice field is
            ' known only after ExecuteQuery, hence the FieldTypeKind check.
            Dim vFieldChoice As FieldChoice = ClientContext.CastTo(Of FieldChoice)(vField)
            ClientContext.Load(vList)
            ClientContext.Load(vFieldChoice)
            Try
                ClientContext.ExecuteQuery()
                If vFieldChoice.FieldTypeKind = FieldType.Choice Then
                    Return vFieldChoice
                Else
                    exception = New Exception("Das Feld " & Field & " ist kein Auswahlfeld [FieldChoice]")
                    Return Nothing
                End If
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
    ''' Same async pattern for a lookup field; the result arrives through GetLookupCompleted as a
    ''' FieldLookup or Nothing.
    ''' </summary>
    Public Overridable Overloads Sub GetLookupAsync(ByVal ClientContext As ClientContext, ByVal List As String, ByVal Field As String)

        If (Me.OnGetLookupCompletedDelegate Is Nothing) Then
            Me.OnGetLookupCompletedDelegate = AddressOf Me.GetLookupOperationCompleted
        End If
        Dim taskId As Guid = Guid.NewGuid()
        Dim asyncOp As AsyncOperation = AsyncOperationManager.CreateOperation(taskId)
        SyncLock Me.userStateToLifetime.SyncRoot
            If Me.userStateToLifetime.Contains(taskId) Then
                Throw New ArgumentException("Task ID parameter must be unique", "taskId")
            End If
            Me.userStateToLifetime(taskId) = asyncOp
        End SyncLock
        Dim workerDelegate As GetLookupEventHandler = _
        AddressOf Me.GetLookupWorker
        workerDelegate.BeginInvoke(ClientContext, List, Field, asyncOp, Nothing, Nothing)
    End Sub

    Public Shared Function GetLookupSync(ByVal ClientContext As ClientContext, ByVal List As String, ByVal Field As String, ByRef exception As Exception) As Microsoft.SharePoint.Client.FieldLookup
        GetLookupSync = GetLookup(ClientContext, List, Field, exception)
    End Function

    Private Sub GetLookupOperationCompleted(ByVal operationState As Object)
        Dim e As GetLookupCompletedEventArgs = _
        CType(operationState, GetLookupCompletedEventArgs)
        Me.OnGetLookupCompleted(e)
    End Sub

    Protected Sub OnGetLookupCompleted(ByVal e As GetLookupCompletedEventArgs)
        RaiseEvent GetLookupCompleted(Me, e)
    End Sub

    Private Sub GetLookupCompletionMethod(ByVal voLookup As Microsoft.SharePoint.Client.FieldLookup, ByVal exc As System.Exception, ByVal canceled As Boolean, ByVal asyncOp As AsyncOperation)
        ' As in the other completion methods, the task entry is dropped unless canceled, and then
        ' the arguments are posted to the captured context.
        If (Not canceled) Then
            SyncLock Me.userStateToLifetime.SyncRoot
                Me.userStateToLifetime.Remove(asyncOp.UserSuppliedState)
            End SyncLock
        End If

        ' Invoke the event handler on the calling thread. 
        Dim e As GetLookupCompletedEventArgs = _
        New GetLookupCompletedEventArgs(voLookup, exc, canceled, asyncOp.UserSuppliedState)
        asyncOp.PostOperationCompleted(Me.OnGetLookupCompletedDelegate, e)
    End Sub

End Class
