' Exposes SharePoint list, document, search, choice, group and role operations as a COM-visible
' designer component, with most operations offered as an Async/Sync pair. Async methods start work
' on the single WithEvents Client instance moClient. Private Handles methods then turn each Client
' completion into this class's own event with plain values and an error string. Sync methods
' mostly call Client type members directly and turn the exception returned through a ByRef
' parameter into an errorMessage string. Most operations build their connection through
' ClientContext at call time, so Url and the credential properties must be set before the call.
Imports System.Drawing
Imports System.Data
Imports System.Drawing.Text
Imports System.Windows.Forms
Imports System.IO
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Net
Imports System.Resources
Imports Microsoft.VisualBasic
Imports Microsoft.SharePoint.Client
''' <summary>
''' ComClass binds the class, its default interface and its event interface to the three identifier
''' constants below, so COM clients depend on those exact values staying unchanged.
''' </summary>
<ComClass(SharePointClient.ClassId, SharePointClient.InterfaceId, SharePointClient.EventsId), _
ToolboxBitmap(GetType(SharePointClient)), _
Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Public Class SharePointClient
    Inherits Component

#Region "ActiveX API Visibility"
    ''' <summary>
    ''' These constants feed the ComClass attribute above, and changing any of them breaks COM
    ''' clients that were built against the registered identifiers.
    ''' </summary>
    <Browsable(False)> Public Const ClassId As String = "2dac1a8e-58fd-48e2-93c8-6b819b1962c3"
    <Browsable(False)> Public Const InterfaceId As String = "8344cce2-a745-4d80-b881-6dff2d7970b4"
    <Browsable(False)> Public Const EventsId As String = "2ad3ec4b-855d-4a12-9443-cd342ec6e44d"
#End Region

    ''' <summary>
    ''' Container overload used by the forms designer; it runs the parameterless constructor first
    ''' so moClient and moUserNames exist before the component joins the container.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        ' MyClass.New calls this class's own parameterless constructor, never an override, so the
        ' Client and helper objects are always created.
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If Not container Is Nothing Then
            container.Add(Me)
        End If
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()
        ' Assigning to a WithEvents field wires every Handles moClient method below, so async
        ' completions reach this component from this point on.
        moClient = New Client
        ' The only UserName helper instance; it is exposed unchanged through UserNamesHelper.
        moUserNames = New Helpers.UserName()

    End Sub

    'Component overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base Component cleanup run even if disposing the designer
        ' container throws.
        Try
            If disposing Then
                If Not components Is Nothing Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

    ''' <summary>
    ''' Connection settings that ClientContext reads on every operation, so a change affects only
    ''' calls made afterwards, never a request that was already started with an older context.
    ''' </summary>
    Private msUrl As String = ""
    Private msUserName As String = ""
    Private msUserPassword As String = ""
    Private msUserDomain As String = ""
    Private mbVerbose As Boolean = False
    ''' <summary>
    ''' One Client instance serves all async operations, so several requests of the same kind share
    ''' one handler and can only be told apart by the list and id carried in the completion args.
    ''' </summary>
    Private WithEvents moClient As Client
    Private mbInitRecordset As Boolean = True
    Private moUserNames As Helpers.UserName

#Region "VB6 Interop Code"
    ''' <summary>
    ''' Runs during COM registration of the assembly and hands the type, with the fixed argument, to
    ''' ComRegistration.RegisterControl.
    ''' </summary>
    <ComRegisterFunction(), EditorBrowsable(EditorBrowsableState.Never)> _
    Private Shared Sub Register(ByVal t As Type)
        ComRegistration.RegisterControl(t, "103")
    End Sub

    ''' <summary>
    ''' Counterpart of Register, run when the assembly is unregistered from COM.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never), ComUnregisterFunction()> _
    Private Shared Sub Unregister(ByVal t As Type)
        ComRegistration.UnregisterControl(t)
    End Sub
#End Region

    ''' <summary>
    ''' Site address passed unchanged to Client.ClientContext on every operation; it is empty until
    ''' set.
    ''' </summary>
    <Description("URL der SharePoint WebSite z.B: http://portal"), Category("SharePoint"), Browsable(True), ComVisible(True)> Public Property Url() As String
        Get
            Return msUrl
        End Get
        Set(ByVal Value As String)
            msUrl = Value
        End Set
    End Property

    ''' <summary>
    ''' An empty value makes ClientContext pass Nothing as the credential, so UserPassword and
    ''' UserDomain are then ignored.
    ''' </summary>
    <Description("Benutzername (wenn leer, wird der aktuelle Benutzer verwendet)"), Category("SharePoint"), Browsable(True), ComVisible(True)> Public Property UserName() As String
        Get
            Return msUserName
        End Get
        Set(ByVal Value As String)
            msUserName = Value
        End Set
    End Property

    <Description("Passwort (wenn Benutzername leer, wird das Passwort ignoriert und der aktuelle Benutzer verwendet)"), Category("SharePoint"), Browsable(True), ComVisible(True)> Public Property UserPassword() As String
        Get
            Return msUserPassword
        End Get
        Set(ByVal Value As String)
            msUserPassword = Value
        End Set
    End Property

    <Description("Domäne (wenn Benutzername leer, wird die Domäne ignoriert und der aktuelle Benutzer verwendet)"), Category("SharePoint"), Browsable(True), ComVisible(True)> Public Property UserDomain() As String
        Get
            Return msUserDomain
        End Get
        Set(ByVal Value As String)
            msUserDomain = Value
        End Set
    End Property

    <Description("Wird True festgelegt dokumentiert das Programm interne Vorgänge durch Ausgaben von Fehlermeldungen"), Category("SharePoint"), Browsable(True), ComVisible(True)> Public Property Verbose() As Boolean
        Get
            Return mbVerbose
        End Get
        Set(ByVal Value As Boolean)
            mbVerbose = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the instance created in the constructor, so every caller shares the same helper
    ''' object.
    ''' </summary>
    Public ReadOnly Property UserNamesHelper() As Helpers.UserName
        Get
            Return moUserNames
        End Get
    End Property

#Region "Helper functions"
    ''' <summary>
    ''' Creates a NetworkCredential only when UserName is not empty. For example, UserName "" with a
    ''' password set still passes Nothing, and Client.ClientContext receives only Url. The method is
    ''' Friend so that other classes in the assembly connect with the same settings.
    ''' </summary>
    Friend Function ClientContext() As Microsoft.SharePoint.Client.ClientContext
        Dim netcredential As System.Net.NetworkCredential = Nothing
        If UserName <> "" Then
            netcredential = New System.Net.NetworkCredential(UserName, UserPassword, UserDomain)
        End If
        Return Client.ClientContext(Url, netcredential)
    End Function

    ''' <summary>
    ''' Delegates straight to SharePointHelpers and does not use Url or the credential properties.
    ''' </summary>
    Public Sub OpenDocument(ByVal DocUrl As String, ByVal Edit As Boolean)
        SharePointHelpers.OpenDocument(DocUrl, Edit)
    End Sub

#End Region


#Region "File Operations"

#Region "Checkin"
    ''' <summary>
    ''' Recreates moClient if it was cleared, then starts the check-in; the result arrives only
    ''' through the CheckInCompleted event.
    ''' </summary>
    Public Sub CheckInAsync(ByVal List As String, ByVal ID As Integer)
        If moClient Is Nothing Then moClient = New Client
        moClient.CheckInAsync(ClientContext(), List, ID)
    End Sub

    ''' <summary>
    ''' ID is passed in and may be changed by the Client call; the Out attribute only affects COM
    ''' marshaling. The return value comes from Client, and errorMessage is empty unless an
    ''' exception came back through ex. Exceptions thrown outside that parameter, for example by
    ''' ClientContext, are not caught here.
    ''' </summary>
    Public Function CheckInSync(ByVal List As String, <Out()> ByRef ID As Integer, <Out()> ByRef errorMessage As String) As Boolean
        Dim ret As Boolean
        Dim ex As Exception = Nothing
        ret = Client.CheckInSync(ClientContext(), List, ID, ex)
        If Not ex Is Nothing Then
            errorMessage = ex.Message
        Else
            errorMessage = ""
        End If
        Return ret
    End Function

    ''' <summary>
    ''' On error the event reports success False, an empty list and id 0, so listeners cannot see
    ''' from the arguments which item failed.
    ''' </summary>
    Private Sub moClient_CheckInCompleted(ByVal sender As Object, ByVal e As Client.ListItemCompletedEventArgs) Handles moClient.CheckInCompleted
        If e.Error Is Nothing Then
            RaiseEvent CheckInCompleted(e.success, e.list, e.id, "")
        Else
            RaiseEvent CheckInCompleted(False, "", 0, e.Error.Message)
        End If
    End Sub

    ''' <summary>
    ''' Shared delegate type: success, list, id and error text.
    ''' </summary>
    Public Event CheckInCompleted As FileOperationCompletedEventHandler
#End Region

#Region "CheckOut"
    ''' <summary>
    ''' Same lazy-create-then-start pattern as CheckInAsync; the result is reported through
    ''' CheckOutCompleted.
    ''' </summary>
    Public Sub CheckOutAsync(ByVal List As String, ByVal ID As Integer)
        If moClient Is Nothing Then moClient = New Client
        moClient.CheckOutAsync(ClientContext(), List, ID)
    End Sub

    ''' <summary>
    ''' Same contract as CheckInSync: the Client result is returned, and errorMessage is filled only
    ''' from the returned exception.
    ''' </summary>
    Public Function CheckOutSync(ByVal List As String, <Out()> ByRef ID As Integer, <Out()> ByRef errorMessage As String) As Boolean
        Dim ret As Boolean
        Dim ex As Exception = Nothing
        ret = Client.CheckOutSync(ClientContext(), List, ID, ex)
        If Not ex Is Nothing Then
            errorMessage = ex.Message
        Else
            errorMessage = ""
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Maps the Client completion to CheckOutCompleted; the error branch clears list and id.
    ''' </summary>
    Private Sub moClient_CheckOutCompleted(ByVal sender As Object, ByVal e As Client.ListItemCompletedEventArgs) Handles moClient.CheckOutCompleted
        If e.Error Is Nothing Then
            RaiseEvent CheckOutCompleted(e.success, e.list, e.id, "")
        Else
            RaiseEvent CheckOutCompleted(False, "", 0, e.Error.Message)
        End If
    End Sub

    Public Event CheckOutCompleted As FileOperationCompletedEventHandler
#End Region

#Region "UndoCheckOut"
    ''' <summary>
    ''' Starts the undo on the shared Client; the result is reported through UndoCheckOutCompleted.
    ''' </summary>
    Public Sub UndoCheckOutAsync(ByVal List As String, ByVal ID As Integer)
        If moClient Is Nothing Then moClient = New Client
        moClient.UndoCheckOutAsync(ClientContext(), List, ID)
    End Sub

    ''' <summary>
    ''' Same contract as CheckInSync, but calls Client.UndoCheckOutSync.
    ''' </summary>
    Public Function UndoCheckOutSync(ByVal List As String, <Out()> ByRef ID As Integer, <Out()> ByRef errorMessage As String) As Boolean
        Dim ret As Boolean
        Dim ex As Exception
        ex = Nothing
        ret = Client.UndoCheckOutSync(ClientContext(), List, ID, ex)
        If Not ex Is Nothing Then
            errorMessage = ex.Message
        Else
            errorMessage = ""
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Maps the Client completion to UndoCheckOutCompleted; the error branch reports False, an
    ''' empty list and id 0.
    ''' </summary>
    Private Sub moClient_UndoCheckOutCompleted(ByVal sender As Object, ByVal e As Client.ListItemCompletedEventArgs) Handles moClient.UndoCheckOutCompleted
        If e.Error Is Nothing Then
            RaiseEvent UndoCheckOutCompleted(e.success, e.list, e.id, "")
        Else
            RaiseEvent UndoCheckOutCompleted(False, "", 0, e.Error.Message)
        End If
    End Sub

    Public Event UndoCheckOutCompleted As FileOperationCompletedEventHandler

#End Region

#Region "DeleteItem"
    ''' <summary>
    ''' Starts the deletion asynchronously; the outcome arrives through DeleteItemCompleted.
    ''' </summary>
    Public Sub DeleteItemAsync(ByVal List As String, ByVal ID As Integer)
        If moClient Is Nothing Then moClient = New Client
        moClient.DeleteItemAsync(ClientContext(), List, ID)
    End Sub

    ''' <summary>
    ''' Same error-string contract as the other file-operation Sync methods.
    ''' </summary>
    Public Function DeleteItemSync(ByVal List As String, <Out()> ByRef ID As Integer, <Out()> ByRef errorMessage As String) As Boolean
        Dim ret As Boolean
        Dim ex As Exception
        ex = Nothing
        ret = Client.DeleteItemSync(ClientContext(), List, ID, ex)
        If Not ex Is Nothing Then
            errorMessage = ex.Message
        Else
            errorMessage = ""
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Maps the Client completion to DeleteItemCompleted, with the same error-branch defaults.
    ''' </summary>
    Private Sub moClient_DeleteItemCompleted(ByVal sender As Object, ByVal e As Client.ListItemCompletedEventArgs) Handles moClient.DeleteItemCompleted
        If e.Error Is Nothing Then
            RaiseEvent DeleteItemCompleted(e.success, e.list, e.id, "")
        Else
            RaiseEvent DeleteItemCompleted(False, "", 0, e.Error.Message)
        End If
    End Sub

    Public Event DeleteItemCompleted As FileOperationCompletedEventHandler

#End Region

#Region "Create Folder"
    ''' <summary>
    ''' FolderName is passed through as given; the created folder is reported back through
    ''' CreateFolderCompleted.
    ''' </summary>
    Public Sub CreateFolderAsync(ByVal List As String, ByVal FolderName As String)
        If moClient Is Nothing Then moClient = New Client
        moClient.CreateFolderAsync(ClientContext(), List, FolderName)
    End Sub

    ''' <summary>
    ''' FolderName is ByRef, so the value Client leaves in it is returned to the caller together
    ''' with the success flag.
    ''' </summary>
    Public Function CreateFolderSync(ByVal List As String, <Out()> ByRef FolderName As String, <Out()> ByRef errorMessage As String) As Boolean
        Dim ret As Boolean
        Dim ex As Exception
        ex = Nothing
        ret = Client.CreateFolderSync(ClientContext(), List, FolderName, ex)
        If Not ex Is Nothing Then
            errorMessage = ex.Message
        Else
            errorMessage = ""
        End If
        Return ret
    End Function

    ''' <summary>
    ''' On error both list and folder name are reported as empty strings.
    ''' </summary>
    Private Sub moClient_CreateFolderCompleted(ByVal sender As Object, ByVal e As Client.CreateFolderCompletedEventArgs) Handles moClient.CreateFolderCompleted
        If e.Error Is Nothing Then
            RaiseEvent CreateFolderCompleted(e.success, e.list, e.folderName, "")
        Else
            RaiseEvent CreateFolderCompleted(False, "", "", e.Error.Message)
        End If
    End Sub

    Public Event CreateFolderCompleted As CreateFolderCompletedEventHandler
#End Region

#Region "MoveDocument"
    ''' <summary>
    ''' NewUrl is the move target and is handed through unchanged; completion arrives through
    ''' MoveDocumentCompleted.
    ''' </summary>
    Public Sub MoveDocumentAsync(ByVal List As String, ByVal ID As Integer, ByVal NewUrl As String)
        If moClient Is Nothing Then moClient = New Client
        moClient.MoveDocumentAsync(ClientContext(), List, ID, NewUrl)
    End Sub

    ''' <summary>
    ''' ID is ByRef, so any value Client.MoveDocumentSync writes back reaches the caller.
    ''' </summary>
    Public Function MoveDocumentSync(ByVal List As String, <Out()> ByRef ID As Integer, ByVal NewUrl As String, <Out()> ByRef errorMessage As String) As Boolean
        Dim ret As Boolean
        Dim ex As Exception
        ex = Nothing
        ret = Client.MoveDocumentSync(ClientContext(), List, ID, NewUrl, ex)
        If Not ex Is Nothing Then
            errorMessage = ex.Message
        Else
            errorMessage = ""
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Maps the Client completion to MoveDocumentCompleted; the error branch reports an empty list
    ''' and id 0.
    ''' </summary>
    Private Sub moClient_MoveDocumentCompleted(ByVal sender As Object, ByVal e As Client.ListItemCompletedEventArgs) Handles moClient.MoveDocumentCompleted
        If e.Error Is Nothing Then
            RaiseEvent MoveDocumentCompleted(e.success, e.list, e.id, "")
        Else
            RaiseEvent MoveDocumentCompleted(False, "", 0, e.Error.Message)
        End If
    End Sub

    Public Event MoveDocumentCompleted As FileOperationCompletedEventHandler
#End Region

#Region "Copy Document"
    ''' <summary>
    ''' Same as MoveDocumentAsync but starts a copy; NewUrl is the copy target.
    ''' </summary>
    Public Sub CopyDocumentAsync(ByVal List As String, ByVal ID As Integer, ByVal NewUrl As String)
        If moClient Is Nothing Then moClient = New Client
        moClient.CopyDocumentAsync(ClientContext(), List, ID, NewUrl)
    End Sub

    ''' <summary>
    ''' Same contract as MoveDocumentSync, but calls Client.CopyDocumentSync.
    ''' </summary>
    Public Function CopyDocumentSync(ByVal List As String, <Out()> ByRef ID As Integer, ByVal NewUrl As String, <Out()> ByRef errorMessage As String) As Boolean
        Dim ret As Boolean
        Dim ex As Exception
        ex = Nothing
        ret = Client.CopyDocumentSync(ClientContext(), List, ID, NewUrl, ex)
        If Not ex Is Nothing Then
            errorMessage = ex.Message
        Else
            errorMessage = ""
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Maps the Client completion to CopyDocumentCompleted, with the same error-branch defaults.
    ''' </summary>
    Private Sub moClient_CopyDocumentCompleted(ByVal sender As Object, ByVal e As Client.ListItemCompletedEventArgs) Handles moClient.CopyDocumentCompleted
        If e.Error Is Nothing Then
            RaiseEvent CopyDocumentCompleted(e.success, e.list, e.id, "")
        Else
            RaiseEvent CopyDocumentCompleted(False, "", 0, e.Error.Message)
        End If
    End Sub

    Public Event CopyDocumentCompleted As FileOperationCompletedEventHandler
#End Region

#End Region

#Region "Get ListProperties"

    ''' <summary>
    ''' Completion is converted to a SharePointList in moClient_GetListCompleted.
    ''' </summary>
    Public Sub GetListAsync(ByVal List As String)
        If moClient Is Nothing Then moClient = New Client
        moClient.GetListAsync(ClientContext(), List)
    End Sub

    ''' <summary>
    ''' The converter runs on whatever Client returns before the error check, and that result is
    ''' returned alongside errorMessage in both cases.
    ''' </summary>
    Public Function GetListSync(ByVal list As String, <Out()> ByRef errorMessage As String) As SharePointList
        Dim ex As Exception = Nothing
        Dim ret As SharePointList = New SharePointListConverter().ConvertFrom(Client.GetListSync(ClientContext(), list, ex))
        If Not ex Is Nothing Then
            errorMessage = ex.Message
        Else
            errorMessage = ""
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Converts the Client list into this library's SharePointList; on error listeners get Nothing
    ''' and the message.
    ''' </summary>
    Private Sub moClient_GetListCompleted(ByVal sender As Object, ByVal e As Client.GetListCompletedEventArgs) Handles moClient.GetListCompleted
        If e.Error Is Nothing Then
            RaiseEvent GetListCompleted(New SharePointListConverter().ConvertFrom(e.List), "")
        Else
            RaiseEvent GetListCompleted(Nothing, e.Error.Message)
        End If
    End Sub

    Public Event GetListCompleted As GetListCompletedEventHandler

#End Region

#Region "Get FieldsProperties"

    ''' <summary>
    ''' Passes False as the last argument so the completion handler raises the converted public
    ''' GetFieldsCompleted event.
    ''' </summary>
    Public Sub GetFieldsAsync(ByVal List As String)
        If moClient Is Nothing Then moClient = New Client
        moClient.GetFieldsAsync(ClientContext(), List, False)
    End Sub

    ''' <summary>
    ''' Passes True, which comes back as e.fieldsForColumns and routes the result to the Friend
    ''' event with the raw FieldCollection. Two requests for the same list therefore arrive on
    ''' different events depending on which of these two methods started them.
    ''' </summary>
    Friend Sub GetFieldsForColumnsAsync(ByVal List As String)
        If moClient Is Nothing Then moClient = New Client
        moClient.GetFieldsAsync(ClientContext(), List, True)
    End Sub

    ''' <summary>
    ''' The converter output is wrapped in a SharePointFieldCollection even when an exception is
    ''' reported, so callers must check errorMessage.
    ''' </summary>
    Public Function GetFieldsSync(ByVal list As String, <Out()> ByRef errorMessage As String) As SharePointFieldCollection
        Dim ex As Exception = Nothing
        Dim ret As SharePointFieldCollection

        ret = New SharePointFieldCollection(New SharePointFieldConverter().ConvertFrom(Client.GetFieldsSync(ClientContext(), list, ex)))
        If Not ex Is Nothing Then
            errorMessage = ex.Message
        Else
            errorMessage = ""
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Routes by the flag echoed from the request: True gives the raw FieldCollection event, and
    ''' False gives the converted collection event. The error branches follow the same routing with
    ''' Nothing.
    ''' </summary>
    Private Sub moClient_GetFieldsCompleted(ByVal sender As Object, ByVal e As Client.GetFieldsCompletedEventArgs) Handles moClient.GetFieldsCompleted
        If e.Error Is Nothing Then
            If e.fieldsForColumns Then
                RaiseEvent GetFieldsAsFieldCollectionCompleted(e.fields, "")
            Else
                Dim FC As SharePointFieldCollection = New SharePointFieldCollection(New SharePointFieldConverter().ConvertFrom(e.fields))
                RaiseEvent GetFieldsCompleted(FC, "")
            End If
        Else
            If e.fieldsForColumns Then
                RaiseEvent GetFieldsAsFieldCollectionCompleted(Nothing, e.Error.Message)
            Else
                RaiseEvent GetFieldsCompleted(Nothing, e.Error.Message)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Raised only for requests started with GetFieldsAsync.
    ''' </summary>
    Public Event GetFieldsCompleted As GetFieldsCompletedEventHandler
    ''' <summary>
    ''' Raised only for requests started with GetFieldsForColumnsAsync.
    ''' </summary>
    Friend Event GetFieldsAsFieldCollectionCompleted As GetFieldsAsFieldCollectionCompletedEventHandler


#End Region

#Region "ListItems"

    ''' <summary>
    ''' Query is taken as the full CAML ViewXml and is not validated here; the third argument to
    ''' Client is Nothing.
    ''' </summary>
    Public Sub GetListItemsAsync(ByVal List As String, ByVal Query As String)
        If moClient Is Nothing Then moClient = New Client
        Dim q As Microsoft.SharePoint.Client.CamlQuery = New Microsoft.SharePoint.Client.CamlQuery
        q.ViewXml = Query
        moClient.GetListItemsAsync(ClientContext(), List, Nothing, q)
    End Sub
    ''' <summary>
    ''' Unlike most Sync methods here, the body is wrapped in Try, so any exception, including one
    ''' from ClientContext or the conversion, becomes errorMessage with a Nothing result.
    ''' </summary>
    Public Function GetListItemsSync(ByVal list As String, ByVal Query As String, <Out()> ByRef errorMessage As String) As SharePointListItemCollection
        Try
            Dim ex As Exception = Nothing
            Dim q As Microsoft.SharePoint.Client.CamlQuery = New CamlQuery
            q.ViewXml = Query
            Dim Li As Microsoft.SharePoint.Client.ListItemCollection = Client.GetListItemsSync(ClientContext(), list, Nothing, q, ex)
            If ex Is Nothing Then
                errorMessage = ""
                Return ConvertListItemsToListItemsCollection(Li)
            Else
                errorMessage = ex.Message
                Return Nothing
            End If
        Catch ex As Exception
            errorMessage = ex.Message
            Return Nothing
        End Try
    End Function

    Public Event GetListItemsCompleted As GetListItemsCompletedEventHandler
    Friend Event GetListItemsAsListItemCollectionCompleted As GetListItemsAsListItemCollectionCompletedEventHandler
    ''' <summary>
    ''' Each successful result raises two events in order: the raw CSOM collection for
    ''' assembly-internal listeners first, then the converted collection. Failures raise both with
    ''' Nothing.
    ''' </summary>
    Private Sub moClient_GetListItemsCompleted(ByVal sender As Object, ByVal e As Client.GetListItemsCompletedEventArgs) Handles moClient.GetListItemsCompleted
        If e.Error Is Nothing Then
            RaiseEvent GetListItemsAsListItemCollectionCompleted(e.listItems, "")

            RaiseEvent GetListItemsCompleted(True, ConvertListItemsToListItemsCollection(e.listItems), "")
        Else
            RaiseEvent GetListItemsAsListItemCollectionCompleted(Nothing, e.Error.Message)

            RaiseEvent GetListItemsCompleted(False, Nothing, e.Error.Message)
        End If
    End Sub

    ''' <summary>
    ''' Converts each CSOM item's fields into a SharePointFieldCollection and wraps it as a
    ''' SharePointListItem. An exception stops the loop silently and keeps what was added: if the
    ''' third of five items fails, two items are returned. A Nothing input throws in For Each and
    ''' gives an empty collection.
    ''' </summary>
    Friend Shared Function ConvertListItemsToListItemsCollection(ByVal ListItems As Microsoft.SharePoint.Client.ListItemCollection) As SharePointListItemCollection
        Dim LIC As SharePointListItemCollection = New SharePointListItemCollection
        Dim FC As SharePointFieldCollection
        Dim LI As SharePointListItem

        Try
            For Each item As Microsoft.SharePoint.Client.ListItem In ListItems
                FC = New SharePointFieldCollection(New SharePointFieldConverter().ConvertFrom(item))
                LI = New SharePointListItem(FC)
                LIC.Add(LI)
            Next
        Catch ex As Exception
        End Try

        Return LIC
    End Function

#End Region

#Region "Query ListItems"

    ''' <summary>
    ''' Set when a query starts and read when its completion arrives, choosing between showing the
    ''' result form and raising QueryExCompleted. With two queries in flight, the value from the
    ''' later call decides for both.
    ''' </summary>
    Private mbSearchForm As Boolean

    ''' <summary>
    ''' False routes the result to a new frmSharePointSearchResult window plus the public event,
    ''' which carries no data.
    ''' </summary>
    Public Sub QueryListItemsAsync(ByVal Query As String)
        If moClient Is Nothing Then moClient = New Client
        mbSearchForm = False
        moClient.QueryListItemsAsync(ClientContext(), Query)
    End Sub

    ''' <summary>
    ''' True suppresses the form and hands the DataSet to assembly-internal listeners through
    ''' QueryExCompleted.
    ''' </summary>
    Friend Sub QueryExAsync(ByVal Query As String)
        If moClient Is Nothing Then moClient = New Client
        mbSearchForm = True
        moClient.QueryListItemsAsync(ClientContext(), Query)
    End Sub

    ''' <summary>
    ''' The form is created before the query and shown in both branches, with the message on
    ''' failure. The Boolean return only says whether an exception came back.
    ''' </summary>
    Public Function QueryListItemsSync(ByVal Query As String, <Out()> ByRef errorMessage As String) As Boolean
        Try
            Dim ds As DataSet
            Dim ex As Exception = Nothing
            Dim frm As frmSharePointSearchResult
            frm = New frmSharePointSearchResult
            ds = Client.QueryListItemsSync(ClientContext(), Query, ex)
            If ex Is Nothing Then
                frm.ShowForm(Query, ds, "")
                errorMessage = ""
                Return True
            Else
                frm.ShowForm(Query, ds, ex.Message)
                errorMessage = ex.Message
                Return False
            End If
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    Friend Event QueryExCompleted As QueryExCompletedEventHandler
    Public Event QueryListItemsCompleted As QueryListItemsCompletedEventHandler
    ''' <summary>
    ''' Each public query completion opens its own result window, including on error, where the form
    ''' gets Nothing and the message.
    ''' </summary>
    Private Sub moClient_QueryListItemsCompleted(ByVal sender As Object, ByVal e As Client.QueryListItemsCompletedEventArgs) Handles moClient.QueryListItemsCompleted
        If Not mbSearchForm Then
            Dim frm As New frmSharePointSearchResult
            If e.Error Is Nothing Then
                frm.ShowForm(e.SearchString, e.dataSet, "")
                RaiseEvent QueryListItemsCompleted(e.SearchString, "")
            Else
                frm.ShowForm(e.SearchString, Nothing, e.Error.Message)
                RaiseEvent QueryListItemsCompleted(e.SearchString, e.Error.Message)
            End If
        Else
            If e.Error Is Nothing Then
                RaiseEvent QueryExCompleted(e.SearchString, e.dataSet, "")
            Else
                RaiseEvent QueryExCompleted(e.SearchString, Nothing, e.Error.Message)
            End If
        End If
    End Sub

#End Region

#Region "ListItem"

    ''' <summary>
    ''' Shares its Client call with GetValuesAsync, so either request raises both
    ''' GetListItemCompleted and GetValuesCompleted.
    ''' </summary>
    Public Overridable Sub GetListItemAsync(ByVal List As String, ByVal ID As Integer)
        If moClient Is Nothing Then moClient = New Client
        moClient.GetListItemAsync(ClientContext(), List, ID, Nothing)
    End Sub

    ''' <summary>
    ''' Same Client call and conversion as GetValuesSync; the collection is returned even when
    ''' errorMessage is set.
    ''' </summary>
    Public Function GetListItemSync(ByVal list As String, ByVal ID As Integer, <Out()> ByRef errorMessage As String) As SharePointFieldCollection
        Dim ex As Exception = Nothing
        Dim ret As New SharePointFieldCollection(New SharePointFieldConverter().ConvertFrom(Client.GetListItemSync(ClientContext(), list, ID, Nothing, ex)))
        If Not ex Is Nothing Then
            errorMessage = ex.Message
        Else
            errorMessage = ""
        End If
        Return ret
    End Function

    Friend Event GetListItemCompleted As GetListItemCompletedEventHandler

#End Region

#Region "Values"

    ''' <summary>
    ''' Identical request to GetListItemAsync; listeners choose between the raw item and the
    ''' converted values by the event they handle.
    ''' </summary>
    Public Sub GetValuesAsync(ByVal List As String, ByVal ID As Integer)
        If moClient Is Nothing Then moClient = New Client
        moClient.GetListItemAsync(ClientContext(), List, ID, Nothing)
    End Sub

    ''' <summary>
    ''' Same Client call and conversion as GetListItemSync; only the method name differs.
    ''' </summary>
    Public Function GetValuesSync(ByVal list As String, ByVal ID As Integer, <Out()> ByRef errorMessage As String) As SharePointFieldCollection
        Dim ex As Exception = Nothing
        Dim ret As New SharePointFieldCollection(New SharePointFieldConverter().ConvertFrom(Client.GetListItemSync(ClientContext(), list, ID, Nothing, ex)))
        If Not ex Is Nothing Then
            errorMessage = ex.Message
        Else
            errorMessage = ""
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Raises the raw item first, then the converted values. A Nothing item without an error gives
    ''' GetValuesCompleted a Nothing collection and an empty message, so empty is not reported as an
    ''' error.
    ''' </summary>
    Private Sub moClient_GetListItemCompleted(ByVal sender As Object, ByVal e As Client.GetListItemCompletedEventArgs) Handles moClient.GetListItemCompleted
        If e.Error Is Nothing Then
            RaiseEvent GetListItemCompleted(e.ListItem, "")

            If e.ListItem Is Nothing Then
                RaiseEvent GetValuesCompleted(Nothing, "")
            Else
                Dim FC As SharePointFieldCollection = New SharePointFieldCollection(New SharePointFieldConverter().ConvertFrom(e.ListItem))
                RaiseEvent GetValuesCompleted(FC, "")
            End If
        Else
            RaiseEvent GetListItemCompleted(Nothing, e.Error.Message)
            RaiseEvent GetValuesCompleted(Nothing, e.Error.Message)
        End If
    End Sub

    Public Event GetValuesCompleted As GetValuesCompletedEventHandler
#End Region


#Region "UpdateItem"

    ''' <summary>
    ''' The collection is converted to a FieldValue array before the call; FieldValues is ByRef but
    ''' is not reassigned here.
    ''' </summary>
    Public Sub UpdateItemAsync(ByVal List As String, ByVal ID As Integer, ByRef FieldValues As SharePointFieldCollection)
        If moClient Is Nothing Then moClient = New Client
        moClient.UpdateItemAsync(ClientContext(), List, ID, New SharePointFieldConverter().ConvertTo(FieldValues, GetType(FieldValue())))
    End Sub

    ''' <summary>
    ''' Uses the same FieldValue conversion as UpdateItemAsync; the success flag comes from Client
    ''' and the error text from the returned exception.
    ''' </summary>
    Public Function UpdateItemSync(ByVal list As String, ByVal ID As Integer, ByRef FieldValues As SharePointFieldCollection, <Out()> ByRef errorMessage As String) As Boolean
        Dim ret As Boolean
        Dim ex As Exception = Nothing
        ret = Client.UpdateItemSync(ClientContext(), list, ID, New SharePointFieldConverter().ConvertTo(FieldValues, GetType(FieldValue())), ex)
        If Not ex Is Nothing Then
            errorMessage = ex.Message
        Else
            errorMessage = ""
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Maps the Client completion to UpdateItemCompleted, with the same defaults as the other file
    ''' operations on error.
    ''' </summary>
    Private Sub moClient_UpdateItemCompleted(ByVal sender As Object, ByVal e As Client.ListItemCompletedEventArgs) Handles moClient.UpdateItemCompleted
        If e.Error Is Nothing Then
            RaiseEvent UpdateItemCompleted(e.success, e.list, e.id, "")
        Else
            RaiseEvent UpdateItemCompleted(False, "", 0, e.Error.Message)
        End If
    End Sub

    Public Event UpdateItemCompleted As FileOperationCompletedEventHandler

#End Region

#Region "Download Document"
    ''' <summary>
    ''' DestinationFileName is handed to Client as given; the name actually used comes back in
    ''' DownloadDocumentCompleted.
    ''' </summary>
    Public Sub DownloadDocumentAsync(ByVal List As String, ByVal ID As Integer, ByVal DestinationFileName As String)
        If moClient Is Nothing Then moClient = New Client
        moClient.DownloadDocumentAsync(ClientContext(), List, ID, DestinationFileName)
    End Sub

    ''' <summary>
    ''' DestinationFileName and Canceled are ByRef, so the caller receives the file name and the
    ''' cancel state Client sets.
    ''' </summary>
    Public Function DownloadDocumentSync(ByVal List As String, ByVal ID As Integer, <Out()> ByRef DestinationFileName As String, <Out()> ByRef Canceled As Boolean, <Out()> ByRef errorMessage As String) As Boolean
        Dim ret As Boolean
        Dim ex As Exception = Nothing
        ret = Client.DownloadDocumentSync(ClientContext(), List, ID, DestinationFileName, Canceled, ex)
        If Not ex Is Nothing Then
            errorMessage = ex.Message
        Else
            errorMessage = ""
        End If
        Return ret
    End Function


    ''' <summary>
    ''' The Try block swallows exceptions thrown by event listeners. The cancel flag is reported in
    ''' both branches, while name, list and id are blanked on error.
    ''' </summary>
    Private Sub moClient_DownloadDocumentCompleted(ByVal sender As Object, ByVal e As Client.DownloadDocumentCompletedEventArgs) Handles moClient.DownloadDocumentCompleted
        Try
            If e.Error Is Nothing Then
                RaiseEvent DownloadDocumentCompleted(e.success, e.list, e.id, e.destinationFileName, e.Cancelled, "")
            Else
                RaiseEvent DownloadDocumentCompleted(False, "", 0, "", e.Cancelled, e.Error.Message)
            End If
        Catch ex As Exception
        End Try

    End Sub

    Public Event DownloadDocumentCompleted As DownloadDocumentCompletedEventHandler
#End Region

#Region "Upload Document"
    ''' <summary>
    ''' Reports failures in a message box instead of returning or raising them.
    ''' </summary>
    Public Sub UploadSimpleTest(ByVal List As String, ByVal SrcDokumentName As String, ByVal DstDokumentName As String)
        Try
            If moClient Is Nothing Then moClient = New Client
            moClient.UploadSimpleTest(ClientContext(), List, SrcDokumentName, DstDokumentName)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The three Boolean options are passed through unchanged; the outcome arrives through
    ''' UploadDocumentCompleted.
    ''' </summary>
    Public Sub UploadDocumentAsync(ByVal List As String, ByVal SourceFileName As String, ByVal DestinationFileName As String, ByVal SuppressFileCopyDialog As Boolean, ByVal Overwrite As Boolean, ByVal CheckOut As Boolean)
        If moClient Is Nothing Then moClient = New Client
        moClient.UploadDocumentAsync(ClientContext(), List, SourceFileName, DestinationFileName, SuppressFileCopyDialog, Overwrite, CheckOut)
    End Sub

    ''' <summary>
    ''' Calls the moClient instance rather than the Client type, relying on the object created in
    ''' the constructor.
    ''' </summary>
    Public Function UploadDocumentSync(ByVal List As String, ByVal SourceFileName As String, <Out()> ByRef DestinationFileName As String, ByVal SuppressFileCopyDialog As Boolean, ByVal Overwrite As Boolean, ByVal CheckOut As Boolean, <Out()> ByRef Id As Integer, <Out()> ByRef ListItem As SharePointFieldCollection, <Out()> ByRef Canceled As Boolean, <Out()> ByRef errorMessage As String) As Boolean
        Dim ret As Boolean
        Dim ex As Exception = Nothing
        Dim Li As Microsoft.SharePoint.Client.ListItem = Nothing
        ' The Id and ListItem outputs get defined values first, so they are 0 and Nothing whenever
        ' the upload reports an error.
        ListItem = Nothing
        Id = 0

        ret = moClient.UploadDocumentSync(ClientContext(), List, SourceFileName, DestinationFileName, SuppressFileCopyDialog, Overwrite, CheckOut, Li, Canceled, ex)

        If ex Is Nothing Then
            errorMessage = ""
            ' A conversion failure is swallowed after Id is set. For example, Id may be 42 while
            ' ListItem stays Nothing, and errorMessage remains empty.
            Try
                If Not Li Is Nothing Then
                    Id = Li.Id()
                    ListItem = New SharePointFieldCollection(New SharePointFieldConverter().ConvertFrom(Li))
                Else
                    Id = 0
                    ListItem = Nothing
                End If

            Catch ex1 As Exception
            End Try
        Else
            errorMessage = ex.Message
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Listener exceptions are swallowed; on error the name, list and id are blanked but Cancelled
    ''' is still passed on.
    ''' </summary>
    Private Sub moClient_UploadDocumentCompleted(ByVal sender As Object, ByVal e As Client.UploadDocumentCompletedEventArgs) Handles moClient.UploadDocumentCompleted
        Try
            If e.Error Is Nothing Then
                RaiseEvent UploadDocumentCompleted(e.success, e.list, e.id, e.destinationFileName, e.Cancelled, "")
            Else
                RaiseEvent UploadDocumentCompleted(False, "", 0, "", e.Cancelled, e.Error.Message)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Event UploadDocumentCompleted As UploadDocumentCompletedEventHandler
#End Region


#Region "Get Choices"
    ''' <summary>
    ''' Field names the choice column, and the result arrives through GetChoicesCompleted.
    ''' </summary>
    Public Sub GetChoicesAsync(ByVal List As String, ByVal Field As String)
        If moClient Is Nothing Then moClient = New Client
        moClient.GetChoicesAsync(ClientContext(), List, Field)
    End Sub

    ''' <summary>
    ''' The Client result is wrapped in a SharePointFieldChoice even when an error is reported.
    ''' </summary>
    Public Function GetChoicesSync(ByVal List As String, ByVal Field As String, <Out()> ByRef errorMessage As String) As SharePointFieldChoice
        Dim ex As Exception = Nothing
        Dim ret As SharePointFieldChoice = New SharePointFieldChoice(Client.GetChoicesSync(ClientContext(), List, Field, ex))
        If Not ex Is Nothing Then
            errorMessage = ex.Message
        Else
            errorMessage = ""
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Both raises sit in their own Try, so a failing listener or conversion ends silently without
    ''' another event.
    ''' </summary>
    Private Sub moClient_GetChoicesCompleted(ByVal sender As Object, ByVal e As Client.GetChoicesCompletedEventArgs) Handles moClient.GetChoicesCompleted
        If e.Error Is Nothing Then
            Try
                RaiseEvent GetChoicesCompleted(New SharePointChoiceCollection(e.fieldChoice), "")
            Catch ex As Exception
            End Try
        Else
            Try
                RaiseEvent GetChoicesCompleted(Nothing, e.Error.Message)
            Catch ex As Exception
            End Try
        End If
    End Sub
    Public Event GetChoicesCompleted As GetChoicesCompletedEventHandler
#End Region


#Region "Get Groups"
    ''' <summary>
    ''' Takes no list argument; groups are read through the current connection settings.
    ''' </summary>
    Public Sub GetGroupsAsync()
        If moClient Is Nothing Then moClient = New Client
        moClient.GetGroupsAsync(ClientContext())
    End Sub

    ''' <summary>
    ''' The group collection is always built from the Client result, including when errorMessage is
    ''' set.
    ''' </summary>
    Public Function GetGroupsSync(<Out()> ByRef errorMessage As String) As SharePointGroupCollection
        Dim ex As Exception = Nothing
        Dim Groups As SharePointGroupCollection = Nothing
        Groups = New SharePointGroupCollection(Client.GetGroupsSync(ClientContext(), ex))
        If Not ex Is Nothing Then
            errorMessage = ex.Message
        Else
            errorMessage = ""
        End If
        Return Groups
    End Function

    ''' <summary>
    ''' A failure while converting or notifying is reported by raising the same event again with
    ''' False and the exception text.
    ''' </summary>
    Private Sub moClient_GetGroupsCompleted(ByVal sender As Object, ByVal e As Client.GetGroupsCompletedEventArgs) Handles moClient.GetGroupsCompleted
        Try
            If e.Error Is Nothing Then
                RaiseEvent GetGroupsCompleted(True, New SharePointGroupCollection(e.groupCollection), "")
            Else
                RaiseEvent GetGroupsCompleted(False, Nothing, e.Error.Message)

            End If
        Catch ex As Exception
            RaiseEvent GetGroupsCompleted(False, Nothing, ex.Message)
        End Try
    End Sub

    Public Event GetGroupsCompleted As GetGroupsCompletedEventHandler
#End Region

#Region "Set Role"
    ''' <summary>
    ''' The cast goes by numeric value, so SharePointGroupCollection.RoleType must keep the same
    ''' numbers as the CSOM RoleType.
    ''' </summary>
    Public Sub SetRoleAsync(ByVal List As String, ByVal ID As Integer, ByVal GroupID As Integer, ByVal Role As SharePointGroupCollection.RoleType)
        If moClient Is Nothing Then moClient = New Client
        moClient.SetRoleAsync(ClientContext(), List, ID, GroupID, CType(Role, Microsoft.SharePoint.Client.RoleType))
    End Sub

    ''' <summary>
    ''' The success flag comes from Client.SetRoleSync, and errorMessage is filled only from the
    ''' returned exception.
    ''' </summary>
    Public Function SetRoleSync(ByVal List As String, ByVal ID As Integer, ByVal GroupID As Integer, ByVal Role As SharePointGroupCollection.RoleType, <Out()> ByRef errorMessage As String) As Boolean
        Dim ret As Boolean = False
        Dim NewRight As Integer = CType(Role, Microsoft.SharePoint.Client.RoleType)
        Dim ex As Exception = Nothing
        ret = Client.SetRoleSync(ClientContext(), List, ID, GroupID, Role, ex)
        If Not ex Is Nothing Then
            errorMessage = ex.Message
        Else
            errorMessage = ""
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Raises SetRoleCompleted with True and an empty message on success. Errors, and exceptions
    ''' thrown during the raise, are reported with False.
    ''' </summary>
    Private Sub moClient_SetRoleCompleted(ByVal sender As Object, ByVal e As Client.OperationCompletedEventArgs) Handles moClient.SetRoleCompleted
        Try
            If e.Error Is Nothing Then
                RaiseEvent SetRoleCompleted(True, "")
            Else
                RaiseEvent SetRoleCompleted(False, e.Error.Message)
            End If
        Catch ex As Exception
            RaiseEvent SetRoleCompleted(False, ex.Message)
        End Try
    End Sub

    Public Event SetRoleCompleted As GeneralOperationCompletedEventHandler
#End Region

    ''' <summary>
    ''' Reads the whole response into memory and rewinds to position 0 so Image.FromStream decodes
    ''' from the start. The MemoryStream is left open because GDI+ needs the stream for the image's
    ''' lifetime. Any failure returns Nothing.
    ''' </summary>
    Public Shared Function ImageFromUrl(ByVal URL As String) As Image
        Try
            Dim ms As New MemoryStream()
            Using resp As WebResponse = HttpWebRequest.Create(URL).GetResponse()
                resp.GetResponseStream().CopyTo(ms)
            End Using
            ms.Position = 0
            Return Image.FromStream(ms)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#Region "Delegates"
    ''' <summary>
    ''' ComVisible(False) keeps these delegate types out of the COM type library.
    ''' </summary>
    <ComVisible(False)> Public Delegate Sub ClickEventHandler()
    <ComVisible(False)> Public Delegate Sub CreateFolderCompletedEventHandler(ByVal success As Boolean, ByVal list As String, ByVal folderName As String, ByVal errorMessage As String)
    <ComVisible(False)> Public Delegate Sub DownloadDocumentCompletedEventHandler(ByVal success As Boolean, ByVal list As String, ByVal id As Integer, ByVal destinationDocumentName As String, ByVal Canceled As Boolean, ByVal errorMessage As String)
    ''' <summary>
    ''' Used by check-in, check-out, undo, delete, move, copy and update, so all of them report the
    ''' same four values.
    ''' </summary>
    <ComVisible(False)> Public Delegate Sub FileOperationCompletedEventHandler(ByVal success As Boolean, ByVal list As String, ByVal id As Integer, ByVal errorMessage As String)
    <ComVisible(False)> Public Delegate Sub GeneralOperationCompletedEventHandler(ByVal success As Boolean, ByVal errorMessage As String)
    <ComVisible(False)> Public Delegate Sub GetChoicesCompletedEventHandler(ByVal Choices As SharePointChoiceCollection, ByVal errorMessage As String)
    <ComVisible(False)> Public Delegate Sub GetFieldsAsFieldCollectionCompletedEventHandler(ByVal fieldCollection As Microsoft.SharePoint.Client.FieldCollection, ByVal errorMessage As String)
    <ComVisible(False)> Public Delegate Sub GetFieldsCompletedEventHandler(ByVal fieldCollection As SharePointFieldCollection, ByVal errorMessage As String)
    <ComVisible(False)> Public Delegate Sub GetGroupsCompletedEventHandler(ByVal success As Boolean, ByVal Groups As SharePointGroupCollection, ByVal errorMessage As String)
    <ComVisible(False)> Public Delegate Sub GetListCompletedEventHandler(ByVal list As SharePointList, ByVal errorMessage As String)
    <ComVisible(False)> Public Delegate Sub GetListItemCompletedEventHandler(ByVal listItem As Microsoft.SharePoint.Client.ListItem, ByVal errorMessage As String)
    <ComVisible(False)> Public Delegate Sub GetListItemsAsListItemCollectionCompletedEventHandler(ByVal listItems As Microsoft.SharePoint.Client.ListItemCollection, ByVal errorMessage As String)
    <ComVisible(False)> Public Delegate Sub GetListItemsCompletedEventHandler(ByVal success As Boolean, ByVal listItems As SharePointListItemCollection, ByVal errorMessage As String)
    <ComVisible(False)> Public Delegate Sub GetValuesCompletedEventHandler(ByVal fieldCollection As SharePointFieldCollection, ByVal errorMessage As String)
    ''' <summary>
    ''' Carries the DataSet, unlike QueryListItemsCompletedEventHandler, whose results go to the
    ''' search form instead.
    ''' </summary>
    <ComVisible(False)> Public Delegate Sub QueryExCompletedEventHandler(ByVal searchString As String, ByVal dataSet As System.Data.DataSet, ByVal errorMessage As String)
    <ComVisible(False)> Public Delegate Sub QueryListItemsCompletedEventHandler(ByVal searchString As String, ByVal errorMessage As String)
    <ComVisible(False)> Public Delegate Sub UploadDocumentCompletedEventHandler(ByVal success As Boolean, ByVal list As String, ByVal id As Integer, ByVal destinationDocumentName As String, ByVal Canceled As Boolean, ByVal errorMessage As String)
#End Region

End Class
