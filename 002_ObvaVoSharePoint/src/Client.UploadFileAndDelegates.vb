' Compiled only when DEBUG_CLIENT or MSSHAREPOINT_CLIENTSIDE is defined, this code uploads a
' single file to a SharePoint list through the client object model while driving a CopyDialog for
' progress. A caller fills UploadFile's properties, runs Upload, and then reads the Exception
' property rather than catching anything, while progress text and closing reach the dialog through
' BeginInvoke. The same block declares the delegate shapes for Client's asynchronous operations
' and their completion events. It also holds a cached domain display-name lookup and a field/value
' pair class.
#If DEBUG_CLIENT OrElse MSSHAREPOINT_CLIENTSIDE Then


Imports Microsoft.SharePoint.Client
Imports System.DirectoryServices.AccountManagement

Partial Public Class Client
    ''' <summary>
    ''' Holds one upload's inputs and outcome; errors are stored in Exception instead of being
    ''' thrown, so a Nothing Exception after Upload means the save call returned normally.
    ''' </summary>
    Private Class UploadFile

        Public Property srcDocumentName As String
        Public Property dstDocumentName As String
        Public Property fileSize As String
        Public Property list As String
        Public Property ClientContext As ClientContext
        Public Property SourceStream As System.IO.FileStream
        Public Property Exception As Exception
        ''' <summary>
        ''' Starting value for the overwrite flag; Upload copies it into a local so a user-approved
        ''' overwrite does not change this property.
        ''' </summary>
        Public Property Overwrite As Boolean = False

        Public WithEvents moCopyDialog As CopyDialog = New CopyDialog
        ''' <summary>
        ''' True only while the file-exists question is on screen, so ShowDialog does not open the
        ''' copy dialog during that prompt.
        ''' </summary>
        Private mbFileExistsError As Boolean = False
#Region "Canceled"

        ''' <summary>
        ''' Reflects the dialog's Canceled state; the upload itself never reads it.
        ''' </summary>
        Public ReadOnly Property Canceled As Boolean
            Get
                Return moCopyDialog.Canceled
            End Get
        End Property

#End Region

#Region "Property"

        Public Sub Upload()
            Dim lbOverwrite As Boolean = Overwrite
upload:

            Try
                ' The URL is built as "/" + list + "/" + name, so list "Docs" and name "a.txt"
                ' give "/Docs/a.txt"; no encoding or trimming is applied.
                Dim vsServerRelativeUrl As String = "/" + List + "/" + dstDocumentName
                Microsoft.SharePoint.Client.File.SaveBinaryDirect(ClientContext, vsServerRelativeUrl, SourceStream, lbOverwrite)

            Catch ex As Exception

                Try
                    ' Only a ClientRequestException with this exact HRESULT is treated as the
                    ' file-exists case; every other failure goes straight to wrapping.
                    If TypeOf ex Is Microsoft.SharePoint.Client.ClientRequestException Then
                        If Runtime.InteropServices.Marshal.GetHRForException(ex) = -2146233088 Then

                            'Datei bereits vorhanden
                            mbFileExistsError = True
                            If (MessageBox.Show("Es befindet sich bereits eine Datei desselben Names an diesem Ort. Möchten Sie die existierende Datei ersetzen?", "Datei bereits vorhanden", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes) Then
                                lbOverwrite = True
                                ' The failed attempt may already have read from the stream, so it
                                ' is rewound before the retry or the upload would resume mid-file.
                                SourceStream.Position = 0
                                mbFileExistsError = False
                                ' Retries with overwrite enabled; the label sits inside the
                                ' method, so each further file-exists failure asks again.
                                GoTo upload
                            Else
                                ' The original error is kept and stored below.
                            End If
                        End If
                    End If
                    ' Reached when the user declines or the error is of another kind; the flag is
                    ' cleared either way so later ShowDialog calls work again.
                    mbFileExistsError = False
                Catch

                End Try

                Dim vs As String = ex.Message
                ' The check-out hint is added only when overwrite was in effect, whether from the
                ' property or from the user's Yes, since replacing an existing file is where
                ' check-out matters.
                If lbOverwrite Then vs &= vbNewLine & vbNewLine & "Falls Sie eine bestehende Datei ersetzen möchten, müssen sie sicherstellen, dass Sie die Datei ausgecheckt haben und dass die Datei nicht bereits von einem anderen Benutzer ausgecheckt wurde. "
                ' The caught exception becomes InnerException, so callers keep the SharePoint
                ' detail behind the extended message.
                Dim ex2 As Exception = New Exception(vs, ex)
                Exception = ex2

            End Try

        End Sub
        Public Sub ShowDialog()
            Try

                ' Size is shown as whole kilobytes plus one, e.g. fileSize "2048" gives 2048 \
                ' 1024 + 1 = "3 KB" and "0" gives "1 KB"; a non-numeric fileSize throws in CInt
                ' and the dialog is silently not shown.
                If Not mbFileExistsError Then moCopyDialog.ShowDialog(CopyDialog.CopyDialogType.Upload, dstDocumentName, Format(CInt(fileSize) \ 1024 + 1, "#,##0 KB"))
            Catch ex As Exception

            End Try
        End Sub
        Public Sub CloseForm()
            Try
                ' BeginInvoke queues the close on the dialog's UI thread so it can be called from
                ' the upload thread; an exception, such as when the dialog has no window handle
                ' yet, is ignored.
                moCopyDialog.BeginInvoke(New Action(Of Boolean)(AddressOf m_CloseForm), True)
            Catch ex As Exception
            End Try
        End Sub
        ''' <summary>
        ''' Write-only setters forward text to the dialog asynchronously; the call returns before
        ''' the label changes.
        ''' </summary>
        Public WriteOnly Property timeRemaining As String
            Set(value As String)
                Try
                    moCopyDialog.BeginInvoke(New Action(Of String)(AddressOf m_SetTime), value)
                Catch ex As Exception
                End Try
            End Set
        End Property
        Public WriteOnly Property destinationDocumentName As String
            Set(value As String)
                Try
                    moCopyDialog.BeginInvoke(New Action(Of String)(AddressOf m_SetDocumentName), value)
                Catch ex As Exception
                End Try
            End Set
        End Property
#End Region

#Region "Dialog"
        Private Sub m_SetTime(Time As String)
            Try
                ' Assigning only on change avoids repainting the label when the same
                ' remaining-time text is sent repeatedly.
                If moCopyDialog.lblTime.Text <> Time Then moCopyDialog.lblTime.Text = Time
            Catch ex As Exception
            End Try
        End Sub
        Private Sub m_SetDocumentName(Name As String)
            Try
                moCopyDialog.lblFrom.Text = Name
            Catch ex As Exception
            End Try
        End Sub
        Private Sub m_CloseForm(Close As Boolean)
            Try
                ' The form is hidden before CloseForm runs; both steps happen on the dialog's own
                ' thread because they arrive via BeginInvoke.
                moCopyDialog.Invisible()
                moCopyDialog.CloseForm()
            Catch ex As Exception
            End Try
        End Sub

#End Region

    End Class

#Region "Delegates"

    ''' <summary>
    ''' Private delegates take the worker arguments plus an AsyncOperation for each background
    ''' operation, while the Public CompletedEventHandler delegates use the sender/EventArgs shape
    ''' for results.
    ''' </summary>
    Private Delegate Sub CheckInEventHandler(ClientContext As ClientContext, List As String, ID As Integer, asyncOp As System.ComponentModel.AsyncOperation)
    Private Delegate Sub CheckOutEventHandler(ClientContext As ClientContext, List As String, ID As Integer, asyncOp As System.ComponentModel.AsyncOperation)
    Private Delegate Sub CopyDocumentEventHandler(ClientContext As ClientContext, List As String, ID As Integer, NewURL As String, asyncOp As System.ComponentModel.AsyncOperation)
    Public Delegate Sub CreateFolderCompletedEventHandler(ByVal sender As Object, ByVal e As Client.CreateFolderCompletedEventArgs)
    Private Delegate Sub CreateFolderEventHandler(ClientContext As ClientContext, List As String, FolderName As String, asyncOp As System.ComponentModel.AsyncOperation)
    Private Delegate Sub DeleteItemEventHandler(ClientContext As ClientContext, List As String, ID As Integer, asyncOp As System.ComponentModel.AsyncOperation)
    Public Delegate Sub DownloadDocumentCompletedEventHandler(ByVal sender As Object, ByVal e As Client.DownloadDocumentCompletedEventArgs)
    Private Delegate Sub DownloadDocumentEventHandler(ClientContext As ClientContext, List As String, ID As Integer, DestinationDocumentName As String, asyncOp As System.ComponentModel.AsyncOperation)
    Public Delegate Sub GetChoicesCompletedEventHandler(ByVal sender As Object, ByVal e As Client.GetChoicesCompletedEventArgs)
    Private Delegate Sub GetChoicesEventHandler(ClientContext As ClientContext, List As String, Field As String, asyncOp As System.ComponentModel.AsyncOperation)
    Public Delegate Sub GetFieldsCompletedEventHandler(ByVal sender As Object, ByVal e As Client.GetFieldsCompletedEventArgs)
    Private Delegate Sub GetFieldsEventHandler(ClientContext As ClientContext, List As String, FieldsForColumns As Boolean, asyncOp As System.ComponentModel.AsyncOperation)
    Public Delegate Sub GetFileVersionsCompletedEventHandler(ByVal sender As Object, ByVal e As Client.GetFileVersionsCompletedEventArgs)
    Private Delegate Sub GetFileVersionsEventHandler(ClientContext As ClientContext, List As String, ID As Integer, asyncOp As System.ComponentModel.AsyncOperation)
    Public Delegate Sub GetGroupsCompletedEventHandler(ByVal sender As Object, ByVal e As Client.GetGroupsCompletedEventArgs)
    Private Delegate Sub GetGroupsEventHandler(ClientContext As ClientContext, asyncOp As System.ComponentModel.AsyncOperation)
    Public Delegate Sub GetListCompletedEventHandler(ByVal sender As Object, ByVal e As Client.GetListCompletedEventArgs)
    Private Delegate Sub GetListEventHandler(ClientContext As ClientContext, List As String, asyncOp As System.ComponentModel.AsyncOperation)
    Public Delegate Sub GetListItemCompletedEventHandler(ByVal sender As Object, ByVal e As Client.GetListItemCompletedEventArgs)
    Private Delegate Sub GetListItemEventHandler(ClientContext As ClientContext, List As String, ID As Integer, Query As CamlQuery, asyncOp As System.ComponentModel.AsyncOperation)
    Public Delegate Sub GetListItemsCompletedEventHandler(ByVal sender As Object, ByVal e As Client.GetListItemsCompletedEventArgs)
    Private Delegate Sub GetListItemsEventHandler(ClientContext As ClientContext, List As String, Fields() As String, Query As CamlQuery, asyncOp As System.ComponentModel.AsyncOperation)
    Public Delegate Sub GetLookupCompletedEventHandler(ByVal sender As Object, ByVal e As Client.GetLookupCompletedEventArgs)
    Private Delegate Sub GetLookupEventHandler(ClientContext As ClientContext, List As String, Field As String, asyncOp As System.ComponentModel.AsyncOperation)
    Public Delegate Sub GetTaxonomyIdentificationCompletedEventHandler(ByVal sender As Object, ByVal e As Client.GetTaxonomyIdentificationCompletedEventArgs)
    Private Delegate Sub GetTaxonomyIdentificationEventHandler(ClientContext As ClientContext, List As String, Field As String, asyncOp As System.ComponentModel.AsyncOperation)
    Public Delegate Sub GetTaxonomyNodeCompletedEventHandler(ByVal sender As Object, ByVal e As Client.GetTaxonomyNodeCompletedEventArgs)
    Private Delegate Sub GetTaxonomyNodeEventHandler(ClientContext As ClientContext, SspId As String, TermSetId As String, asyncOp As System.ComponentModel.AsyncOperation)
    Public Delegate Sub ListItemCompletedEventHandler(ByVal sender As Object, ByVal e As Client.ListItemCompletedEventArgs)
    Private Delegate Sub MoveDocumentEventHandler(ClientContext As ClientContext, List As String, ID As Integer, NewURL As String, asyncOp As System.ComponentModel.AsyncOperation)
    Public Delegate Sub OperationCompletedEventHandler(ByVal sender As Object, ByVal e As Client.OperationCompletedEventArgs)
    Public Delegate Sub QueryListItemsCompletedEventHandler(ByVal sender As Object, ByVal e As Client.QueryListItemsCompletedEventArgs)
    Private Delegate Sub QueryListItemsEventHandler(ClientContext As ClientContext, Query As String, asyncOp As System.ComponentModel.AsyncOperation)
    Private Delegate Sub SetRoleEventHandler(ClientContext As ClientContext, List As String, ID As Integer, GroupID As Integer, Role As RoleType, asyncOp As System.ComponentModel.AsyncOperation)
    Private Delegate Sub UndoCheckOutEventHandler(ClientContext As ClientContext, List As String, ID As Integer, asyncOp As System.ComponentModel.AsyncOperation)
    Private Delegate Sub UpdateItemEventHandler(ClientContext As ClientContext, List As String, ID As Integer, FieldValues() As FieldValue, asyncOp As System.ComponentModel.AsyncOperation)
    Public Delegate Sub UploadDocumentCompletedEventHandler(ByVal sender As Object, ByVal e As Client.UploadDocumentCompletedEventArgs)
    ''' <summary>
    ''' The upload worker signature carries the overwrite, check-out, dialog-suppression and cancel
    ''' flags alongside source and destination names.
    ''' </summary>
    Private Delegate Sub UploadDocumentEventHandler(ClientContext As ClientContext, List As String, SrcDokumentName As String, DstDokumentName As String, SuppressFileCopyDialog As Boolean, Overwrite As Boolean, CheckOut As Boolean, Canceled As Boolean, asyncOp As System.ComponentModel.AsyncOperation)

#End Region

End Class

Public Class Helpers

    Public Class UserName
        ''' <summary>
        ''' Maps account name to display name; a missing key makes the indexer throw, which
        ''' GetUserName uses as its cache-miss signal.
        ''' </summary>
        Private UserNames As New Collection

        ''' <summary>
        ''' Returns the cached display name or resolves and caches it on first use, so each account
        ''' is looked up in the directory only once per instance.
        ''' </summary>
        Public Function GetUserName(UserName As String) As String
            Try
                Dim DisplayName As String = ""
                Try
                    DisplayName = CStr(UserNames(UserName))

                Catch ex As Exception
                    DisplayName = msGetUserName(UserName)
                    ' Whatever msGetUserName returned is cached, including the plain account name
                    ' it falls back to, so a failed lookup is not retried.
                    UserNames.Add(DisplayName, UserName)
                End Try
                Return DisplayName

            Catch ex As Exception
                ' If caching fails, the raw account name is returned so callers always get some
                ' text.
                Return UserName
            End Try
        End Function
        Private Function msGetUserName(UserName As String) As String
            Try
                ' Searches the current domain by sAMAccountName; any failure, including no
                ' matching principal, returns the account name unchanged.
                Using Context As PrincipalContext = New PrincipalContext(ContextType.Domain)

                    Using User As UserPrincipal = UserPrincipal.FindByIdentity(Context, IdentityType.SamAccountName, UserName)
                        Return User.DisplayName
                    End Using
                End Using
            Catch ex As Exception
                Return UserName
            End Try
        End Function
    End Class

End Class

''' <summary>
''' Pairs a field name with its string value, the element type of the array passed to
''' UpdateItemEventHandler.
''' </summary>
Public Class FieldValue

    Public Sub New(Field As String, Value As String)
        Me.Field = Field
        Me.Value = Value
    End Sub

    Public Property Field As String
    Public Property Value As String
End Class

#End If
