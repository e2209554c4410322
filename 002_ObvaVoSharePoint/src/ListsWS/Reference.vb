Option Strict Off
Option Explicit On

Namespace ListsWS
    
    ''' <summary>
    ''' Client for the lists SOAP service. Each operation comes in three forms: a blocking method,
    ''' an async method that returns at once and raises a matching Completed event, and a private
    ''' callback that raises that event. The WebServiceBinding name and namespace must match the
    ''' service description, or the SOAP actions below stop matching.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ListsSoap", [Namespace]:="http://schemas.microsoft.com/sharepoint/soap/")>  _
    Public Class Lists
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' One completion delegate per operation, created on first async use and then reused.
        ''' </summary>
        Private GetListOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Routes GetListAndView completions to OnGetListAndViewOperationCompleted. The async
        ''' method tests and assigns this field without a lock, so two threads making the first call
        ''' at the same moment can each create a delegate. Both delegates target the same method, so
        ''' completion is routed the same way whichever one is stored.
        ''' </summary>
        Private GetListAndViewOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for DeleteListAsync. Its target raises DeleteListCompleted with
        ''' plain AsyncCompletedEventArgs, because the blocking DeleteList returns nothing and there
        ''' is no result array to wrap.
        ''' </summary>
        Private DeleteListOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for AddListAsync. The three-argument overload forwards to the
        ''' four-argument one, so both reach the same Nothing test and share this one delegate.
        ''' </summary>
        Private AddListOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for AddListFromFeatureAsync. Each call reuses it whatever Guid or
        ''' template it passes, because the per-call data travels in the argument array and in
        ''' userState, not in the delegate.
        ''' </summary>
        Private AddListFromFeatureOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for UpdateListAsync. Several UpdateList calls may be pending at
        ''' once, and all of them report through this one delegate. Only the UserState in the
        ''' completion arguments tells them apart.
        ''' </summary>
        Private UpdateListOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for GetListCollectionAsync, the only operation here whose request
        ''' array is empty.
        ''' </summary>
        Private GetListCollectionOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for GetListItemsAsync. This is instance state, so a new Lists object
        ''' starts with it unset and builds its own on first use.
        ''' </summary>
        Private GetListItemsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for GetListItemChangesAsync. It is set on first use and nothing in
        ''' this class clears it again.
        ''' </summary>
        Private GetListItemChangesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for GetListItemChangesWithKnowledgeAsync, the nine-argument query.
        ''' </summary>
        Private GetListItemChangesWithKnowledgeOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for GetListItemChangesSinceTokenAsync. It is kept apart from the
        ''' GetListItemChanges delegate, so each operation's completion raises its own event and
        ''' wraps its results in its own argument type.
        ''' </summary>
        Private GetListItemChangesSinceTokenOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for UpdateListItemsAsync. It is shared by every pending batch update
        ''' on this instance.
        ''' </summary>
        Private UpdateListItemsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for UpdateListItemsWithKnowledgeAsync. It is kept apart from the
        ''' UpdateListItems delegate because the two operations raise different events.
        ''' </summary>
        Private UpdateListItemsWithKnowledgeOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for AddDiscussionBoardItemAsync, whose request carries the message
        ''' as base64 text.
        ''' </summary>
        Private AddDiscussionBoardItemOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for AddWikiPageAsync.
        ''' </summary>
        Private AddWikiPageOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for GetVersionCollectionAsync.
        ''' </summary>
        Private GetVersionCollectionOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for AddAttachmentAsync. Its target wraps a string result rather than
        ''' a node.
        ''' </summary>
        Private AddAttachmentOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for GetAttachmentCollectionAsync.
        ''' </summary>
        Private GetAttachmentCollectionOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for DeleteAttachmentAsync. Like the DeleteList delegate, its target
        ''' raises the event with status only and no result.
        ''' </summary>
        Private DeleteAttachmentOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for CheckOutFileAsync. Its target passes the raw Results on, leaving
        ''' the Boolean inside them unconverted.
        ''' </summary>
        Private CheckOutFileOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for UndoCheckOutAsync.
        ''' </summary>
        Private UndoCheckOutOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for CheckInFileAsync.
        ''' </summary>
        Private CheckInFileOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for GetListContentTypesAsync. It is separate from the
        ''' GetListContentType delegate below even though the two take the same arguments.
        ''' </summary>
        Private GetListContentTypesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for GetListContentTypesAndPropertiesAsync, the operation whose
        ''' Boolean argument may be left out of the request.
        ''' </summary>
        Private GetListContentTypesAndPropertiesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for GetListContentTypeAsync, the single-type counterpart of
        ''' GetListContentTypes.
        ''' </summary>
        Private GetListContentTypeOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for CreateContentTypeAsync. Its target wraps a string result.
        ''' </summary>
        Private CreateContentTypeOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for UpdateContentTypeAsync.
        ''' </summary>
        Private UpdateContentTypeOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for DeleteContentTypeAsync. Unlike the DeleteList delegate, its
        ''' target carries a result node.
        ''' </summary>
        Private DeleteContentTypeOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for UpdateContentTypeXmlDocumentAsync, the single-type form.
        ''' </summary>
        Private UpdateContentTypeXmlDocumentOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for UpdateContentTypesXmlDocumentAsync, the plural form that takes
        ''' no content type ID.
        ''' </summary>
        Private UpdateContentTypesXmlDocumentOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for DeleteContentTypeXmlDocumentAsync.
        ''' </summary>
        Private DeleteContentTypeXmlDocumentOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion delegate for ApplyContentTypeToListAsync, the last of the per-operation
        ''' delegates.
        ''' </summary>
        Private ApplyContentTypeToListOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once a caller assigns UseDefaultCredentials, or from construction when the URL is
        ''' not local. While False, a move away from a local URL switches default credentials off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' The endpoint is stored first and the starting credential mode is chosen afterwards. That
        ''' order is required, because the local test reads the URL that has just been stored.
        ''' </summary>
        Public Sub New()
            ' The base constructor runs first, so the base Url and credential properties exist
            ' before the shadowed setters below read or write them.
            MyBase.New
            ' Setting the URL here goes through the shadowed setter. At this point MyBase.Url is
            ' still Nothing, so the setter's first test is false, and it cannot touch credentials
            ' before the flag below is decided. A settings value that is not an absolute URI makes
            ' the Uri constructor in IsLocalFileSystemWebService throw, so construction fails.
            Me.Url = Global.ObvaVo.SharePoint.My.MySettings.Default.ObvaVo_SharePoint_Client_ListsWS_Lists
            ' A local development endpoint starts with default credentials on. The flag is left
            ' false so that a later move to a non-local URL can switch them back off.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This assignment goes through the shadowed UseDefaultCredentials setter, which
                ' also sets the explicit flag to True. The next line must come after it to put the
                ' flag back to False. Otherwise a later move to a remote URL would leave default
                ' credentials on.
                Me.UseDefaultCredentials = true
                ' Worked case: a settings URL with host localhost and port 8080 passes the local
                ' test, so credentials start on and the flag is False. Assigning a remote server
                ' URL afterwards then makes the Url setter switch them off. If these two lines
                ' were swapped, the flag would end True and the switch-off would never happen.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local URL the flag is set true even though no caller chose anything.
                ' The Url setter therefore never changes credentials for objects that started
                ' against a server.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base URL so changes can adjust default credentials. A write through a
        ''' base-class reference skips that logic.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                ' Reads straight from the base class, so callers see the same value that a
                ' base-class reference sees, including writes that went around the shadowed
                ' setter.
                Return MyBase.Url
            End Get
            Set
                ' The old URL is parsed on every assignment. The flag and the new URL are tested
                ' only when the old one was local, because AndAlso stops at the first False.
                ' Example: old URL localhost port 8080, flag False, new URL a remote host on port
                ' 80. All three tests hold, so default credentials go off. If the new URL were
                ' localhost port 9000, the last test would fail and they would stay on.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' This writes to MyBase rather than Me so the explicit flag stays false. Going
                    ' through the shadowing property would mark the value as caller-chosen and
                    ' block later resets.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The new URL is stored only after the check above, because the check reads the
                ' old value from MyBase.Url. If the assignment moved above the check, it would
                ' compare the new URL with itself, and the reset would never fire.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base credential switch, so that any assignment made through a Lists
        ''' reference is recorded in useDefaultCredentialsSetExplicitly as the caller's choice.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                ' Nothing is cached here. The getter reports the base value, including any change
                ' the Url setter made directly on MyBase.
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                ' Storing the value in the base class is what affects requests. The flag update
                ' that follows only steers later Url changes.
                MyBase.UseDefaultCredentials = value
                ' Any assignment through this type marks the choice as explicit, even one that
                ' repeats the current value. From then on, URL changes leave credentials alone.
                ' Because the property uses Shadows, code that holds the object as
                ' SoapHttpClientProtocol reaches the base property directly, and the flag is not
                ' updated.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Each Completed event fires only for async calls. Blocking calls never raise it.
        ''' </summary>
        Public Event GetListCompleted As GetListCompletedEventHandler
        
        ''' <summary>
        ''' Raised by OnGetListAndViewOperationCompleted. Handlers receive the response through
        ''' GetListAndViewCompletedEventArgs, which is built from the base class's Results array.
        ''' </summary>
        Public Event GetListAndViewCompleted As GetListAndViewCompletedEventHandler
        
        ''' <summary>
        ''' Its callback builds a plain AsyncCompletedEventArgs, so a handler gets Error, Cancelled
        ''' and UserState but no result.
        ''' </summary>
        Public Event DeleteListCompleted As DeleteListCompletedEventHandler
        
        ''' <summary>
        ''' Whether this fires depends on the handlers attached when the completion runs, not when
        ''' AddListAsync was called. A handler attached after the call has completed never sees it.
        ''' </summary>
        Public Event AddListCompleted As AddListCompletedEventHandler
        
        ''' <summary>
        ''' Raised once for each AddListFromFeatureAsync call that has a listener when it completes.
        ''' A call made with Nothing as userState cannot be matched to its Guid from the event
        ''' alone.
        ''' </summary>
        Public Event AddListFromFeatureCompleted As AddListFromFeatureCompletedEventHandler
        
        ''' <summary>
        ''' Raised for UpdateListAsync calls. The event arguments do not carry the list name or the
        ''' field nodes that were sent.
        ''' </summary>
        Public Event UpdateListCompleted As UpdateListCompletedEventHandler
        
        ''' <summary>
        ''' Raised for GetListCollectionAsync. Because that call takes no arguments, userState is
        ''' the only link between a request and this event.
        ''' </summary>
        Public Event GetListCollectionCompleted As GetListCollectionCompletedEventHandler
        
        ''' <summary>
        ''' Raised for GetListItemsAsync. The handler gets the response node but not the query, view
        ''' or row limit that produced it.
        ''' </summary>
        Public Event GetListItemsCompleted As GetListItemsCompletedEventHandler
        
        ''' <summary>
        ''' Raised for GetListItemChangesAsync.
        ''' </summary>
        Public Event GetListItemChangesCompleted As GetListItemChangesCompletedEventHandler
        
        ''' <summary>
        ''' Raised for GetListItemChangesWithKnowledgeAsync.
        ''' </summary>
        Public Event GetListItemChangesWithKnowledgeCompleted As GetListItemChangesWithKnowledgeCompletedEventHandler
        
        ''' <summary>
        ''' Raised for GetListItemChangesSinceTokenAsync. The token that was sent is not echoed in
        ''' the event arguments.
        ''' </summary>
        Public Event GetListItemChangesSinceTokenCompleted As GetListItemChangesSinceTokenCompletedEventHandler
        
        ''' <summary>
        ''' Raised for UpdateListItemsAsync. A failed batch reaches the handler through Error rather
        ''' than as a thrown exception.
        ''' </summary>
        Public Event UpdateListItemsCompleted As UpdateListItemsCompletedEventHandler
        
        ''' <summary>
        ''' Raised for UpdateListItemsWithKnowledgeAsync.
        ''' </summary>
        Public Event UpdateListItemsWithKnowledgeCompleted As UpdateListItemsWithKnowledgeCompletedEventHandler
        
        ''' <summary>
        ''' Raised for AddDiscussionBoardItemAsync.
        ''' </summary>
        Public Event AddDiscussionBoardItemCompleted As AddDiscussionBoardItemCompletedEventHandler
        
        ''' <summary>
        ''' Raised for AddWikiPageAsync.
        ''' </summary>
        Public Event AddWikiPageCompleted As AddWikiPageCompletedEventHandler
        
        ''' <summary>
        ''' Raised for GetVersionCollectionAsync.
        ''' </summary>
        Public Event GetVersionCollectionCompleted As GetVersionCollectionCompletedEventHandler
        
        ''' <summary>
        ''' Raised for AddAttachmentAsync. Its arguments wrap a string result, unlike the node
        ''' results of most events here.
        ''' </summary>
        Public Event AddAttachmentCompleted As AddAttachmentCompletedEventHandler
        
        ''' <summary>
        ''' Raised for GetAttachmentCollectionAsync.
        ''' </summary>
        Public Event GetAttachmentCollectionCompleted As GetAttachmentCollectionCompletedEventHandler
        
        ''' <summary>
        ''' Like DeleteListCompleted, this is raised with plain AsyncCompletedEventArgs and no
        ''' result.
        ''' </summary>
        Public Event DeleteAttachmentCompleted As DeleteAttachmentCompletedEventHandler
        
        ''' <summary>
        ''' Raised for CheckOutFileAsync. The Boolean result is not converted before it is handed to
        ''' the event arguments.
        ''' </summary>
        Public Event CheckOutFileCompleted As CheckOutFileCompletedEventHandler
        
        ''' <summary>
        ''' Raised for UndoCheckOutAsync.
        ''' </summary>
        Public Event UndoCheckOutCompleted As UndoCheckOutCompletedEventHandler
        
        ''' <summary>
        ''' Raised for CheckInFileAsync.
        ''' </summary>
        Public Event CheckInFileCompleted As CheckInFileCompletedEventHandler
        
        ''' <summary>
        ''' Raised for GetListContentTypesAsync.
        ''' </summary>
        Public Event GetListContentTypesCompleted As GetListContentTypesCompletedEventHandler
        
        ''' <summary>
        ''' Raised for GetListContentTypesAndPropertiesAsync. Nothing in the event shows whether
        ''' includeWebProperties was actually sent.
        ''' </summary>
        Public Event GetListContentTypesAndPropertiesCompleted As GetListContentTypesAndPropertiesCompletedEventHandler
        
        ''' <summary>
        ''' Raised for GetListContentTypeAsync. It is a different event from
        ''' GetListContentTypesCompleted even though the two calls take the same arguments.
        ''' </summary>
        Public Event GetListContentTypeCompleted As GetListContentTypeCompletedEventHandler
        
        ''' <summary>
        ''' Raised for CreateContentTypeAsync. Its arguments wrap a string result.
        ''' </summary>
        Public Event CreateContentTypeCompleted As CreateContentTypeCompletedEventHandler
        
        ''' <summary>
        ''' Raised for UpdateContentTypeAsync.
        ''' </summary>
        Public Event UpdateContentTypeCompleted As UpdateContentTypeCompletedEventHandler
        
        ''' <summary>
        ''' Raised for DeleteContentTypeAsync. Unlike DeleteListCompleted, it carries a result.
        ''' </summary>
        Public Event DeleteContentTypeCompleted As DeleteContentTypeCompletedEventHandler
        
        ''' <summary>
        ''' Raised for UpdateContentTypeXmlDocumentAsync.
        ''' </summary>
        Public Event UpdateContentTypeXmlDocumentCompleted As UpdateContentTypeXmlDocumentCompletedEventHandler
        
        ''' <summary>
        ''' Raised for UpdateContentTypesXmlDocumentAsync, the plural form.
        ''' </summary>
        Public Event UpdateContentTypesXmlDocumentCompleted As UpdateContentTypesXmlDocumentCompletedEventHandler
        
        ''' <summary>
        ''' Raised for DeleteContentTypeXmlDocumentAsync.
        ''' </summary>
        Public Event DeleteContentTypeXmlDocumentCompleted As DeleteContentTypeXmlDocumentCompletedEventHandler
        
        ''' <summary>
        ''' Raised for ApplyContentTypeToListAsync, the last of the completion events.
        ''' </summary>
        Public Event ApplyContentTypeToListCompleted As ApplyContentTypeToListCompletedEventHandler
        
        ''' <summary>
        ''' Blocks the calling thread until the response arrives or Timeout elapses. A SOAP fault
        ''' from the server is thrown as SoapException. The wrapped, literal style makes the element
        ''' and parameter names the wire names, so renaming listName changes the request XML.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/GetList", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetList(ByVal listName As String) As System.Xml.XmlNode
            ' Invoke finds the method by the name in the string, through reflection on this class,
            ' and reads its SOAP attributes. The string must equal the method name exactly. The
            ' array must list the arguments in declared parameter order, because they are bound by
            ' position. The first element of the returned array is the return value.
            Dim results() As Object = Me.Invoke("GetList", New Object() {listName})
            ' results(0) is the deserialized response element. CType gives Nothing when no element
            ' came back and throws InvalidCastException for an object of any other type, so
            ' callers must test the node before reading it.
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        ''' <summary>
        ''' Passing Nothing as userState means the call is not tracked. Any number of such calls can
        ''' run at once, but CancelAsync cannot target them one by one.
        ''' </summary>
        Public Overloads Sub GetListAsync(ByVal listName As String)
            ' The completion arguments do not carry listName. With Nothing as userState, a handler
            ' therefore cannot tell which list a given result belongs to when several GetList
            ' calls are in flight.
            Me.GetListAsync(listName, Nothing)
        End Sub
        
        ''' <summary>
        ''' The full overload does the real work. The shorter one only supplies Nothing for
        ''' userState.
        ''' </summary>
        Public Overloads Sub GetListAsync(ByVal listName As String, ByVal userState As Object)
            ' The callback delegate is created on first use and then reused for every later call
            ' of this operation. Concurrent calls share it and are told apart only by userState.
            If (Me.GetListOperationCompleted Is Nothing) Then
                Me.GetListOperationCompleted = AddressOf Me.OnGetListOperationCompleted
            End If
            ' InvokeAsync takes its serialization rules from the synchronous method named in the
            ' string, so the async overloads need no attributes of their own. A userState other
            ' than Nothing must be unique among calls still running on this instance; a duplicate
            ' throws ArgumentException at once. Completion is posted through the
            ' SynchronizationContext captured here, so a call started on the Windows Forms UI
            ' thread raises its event on that thread.
            Me.InvokeAsync("GetList", New Object() {listName}, Me.GetListOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs on the thread chosen by the SynchronizationContext captured when the call started.
        ''' Without a UI context, that is a thread-pool thread, so handlers must not assume they run
        ''' on the thread that started the call.
        ''' </summary>
        Private Sub OnGetListOperationCompleted(ByVal arg As Object)
            ' VB exposes the event's handler list as the hidden GetListCompletedEvent field. With
            ' no handler attached, the completion is dropped, and that includes any error, so an
            ' async call nobody listens to fails silently.
            If (Not (Me.GetListCompletedEvent) Is Nothing) Then
                ' The argument is always the InvokeCompletedEventArgs built by the base class. Its
                ' Results array has the same layout as the array returned by the blocking call.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are passed on unchanged. The handler
                ' sees exactly the userState given when the call started, or Nothing from the
                ' shorter overload.
                RaiseEvent GetListCompleted(Me, New GetListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Both names travel as text in the order listName, viewName. Swapping the two arguments
        ''' still compiles but queries the wrong thing.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/GetListAndView", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetListAndView(ByVal listName As String, ByVal viewName As String) As System.Xml.XmlNode
            ' The two elements map to listName and viewName in declaration order. Both are
            ' strings, so nothing at compile time catches them being swapped in this array.
            Dim results() As Object = Me.Invoke("GetListAndView", New Object() {listName, viewName})
            ' A SOAP fault has already been thrown by Invoke, so reaching this line means the
            ' server answered without one. The node may still be Nothing if the response held no
            ' element.
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        ''' <summary>
        ''' The completion arguments include neither listName nor viewName. Callers with several
        ''' views in flight should use the overload that takes a userState.
        ''' </summary>
        Public Overloads Sub GetListAndViewAsync(ByVal listName As String, ByVal viewName As String)
            Me.GetListAndViewAsync(listName, viewName, Nothing)
        End Sub
        
        ''' <summary>
        ''' Each call builds a fresh argument array, and the two arguments are immutable strings, so
        ''' later changes to the caller's variables cannot alter a call that has already started.
        ''' </summary>
        Public Overloads Sub GetListAndViewAsync(ByVal listName As String, ByVal viewName As String, ByVal userState As Object)
            If (Me.GetListAndViewOperationCompleted Is Nothing) Then
                Me.GetListAndViewOperationCompleted = AddressOf Me.OnGetListAndViewOperationCompleted
            End If
            ' The uniqueness rule for userState covers every operation on the instance. A
            ' GetListAndView call that reuses the userState of a pending GetList call on the same
            ' object is rejected as well.
            Me.InvokeAsync("GetListAndView", New Object() {listName, viewName}, Me.GetListAndViewOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' It has the same shape as OnGetListOperationCompleted: the completion is dropped when
        ''' nobody listens, and otherwise the base arguments are rewrapped in this operation's own
        ''' type.
        ''' </summary>
        Private Sub OnGetListAndViewOperationCompleted(ByVal arg As Object)
            ' The check skips building event arguments when no handler is attached. RaiseEvent
            ' alone would also do nothing in that case, but only after the allocation.
            If (Not (Me.GetListAndViewCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Error is passed along, not thrown, so a fault reaches the handler as a value
                ' rather than as an exception on this thread.
                RaiseEvent GetListAndViewCompleted(Me, New GetListAndViewCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' No return value; success is only the absence of an exception.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/DeleteList", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub DeleteList(ByVal listName As String)
            ' The array that Invoke returns is not read, because an operation with no return value
            ' has nothing at index 0 to convert.
            Me.Invoke("DeleteList", New Object() {listName})
        End Sub
        
        Public Overloads Sub DeleteListAsync(ByVal listName As String)
            ' With Nothing as userState, a DeleteListCompleted handler learns only success,
            ' failure or cancellation, not which list was targeted.
            Me.DeleteListAsync(listName, Nothing)
        End Sub
        
        Public Overloads Sub DeleteListAsync(ByVal listName As String, ByVal userState As Object)
            If (Me.DeleteListOperationCompleted Is Nothing) Then
                Me.DeleteListOperationCompleted = AddressOf Me.OnDeleteListOperationCompleted
            End If
            ' InvokeAsync looks up the blocking DeleteList by this name string and uses the same
            ' one-element layout.
            Me.InvokeAsync("DeleteList", New Object() {listName}, Me.DeleteListOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Unlike most callbacks here, this one needs no Results, only the three status values.
        ''' </summary>
        Private Sub OnDeleteListOperationCompleted(ByVal arg As Object)
            If (Not (Me.DeleteListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' DeleteList returns nothing, so its event uses the plain AsyncCompletedEventArgs,
                ' which carries only Error, Cancelled and UserState.
                RaiseEvent DeleteListCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' templateID is sent as an XML integer. The result is the first element of the response
        ''' and is Nothing when the response holds no node.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/AddList", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AddList(ByVal listName As String, ByVal description As String, ByVal templateID As Integer) As System.Xml.XmlNode
            ' templateID goes into the array as a boxed Integer. A value of 0 is still written as
            ' an element, because a value type has no Nothing to omit.
            Dim results() As Object = Me.Invoke("AddList", New Object() {listName, description, templateID})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        ''' <summary>
        ''' Forwards with Nothing as userState. The three operation arguments pass through
        ''' unchanged.
        ''' </summary>
        Public Overloads Sub AddListAsync(ByVal listName As String, ByVal description As String, ByVal templateID As Integer)
            Me.AddListAsync(listName, description, templateID, Nothing)
        End Sub
        
        Public Overloads Sub AddListAsync(ByVal listName As String, ByVal description As String, ByVal templateID As Integer, ByVal userState As Object)
            If (Me.AddListOperationCompleted Is Nothing) Then
                Me.AddListOperationCompleted = AddressOf Me.OnAddListOperationCompleted
            End If
            ' The order is name, description, template, as in the blocking call. Swapping listName
            ' and description here still compiles, because the array is typed Object and both
            ' values are strings.
            Me.InvokeAsync("AddList", New Object() {listName, description, templateID}, Me.AddListOperationCompleted, userState)
        End Sub
        
        Private Sub OnAddListOperationCompleted(ByVal arg As Object)
            If (Not (Me.AddListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' AddListCompletedEventArgs receives the whole Results array. It is the same array
                ' whose first element the blocking AddList converts to a node.
                RaiseEvent AddListCompleted(Me, New AddListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' featureID and templateID are value types, so they are always sent, unlike a node
        ''' argument left as Nothing. The argument order is listName, description, featureID,
        ''' templateID.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/AddListFromFeature", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AddListFromFeature(ByVal listName As String, ByVal description As String, ByVal featureID As System.Guid, ByVal templateID As Integer) As System.Xml.XmlNode
            ' featureID is a System.Guid, which the XML serializer writes in its string form, so
            ' the service receives text rather than raw bytes.
            Dim results() As Object = Me.Invoke("AddListFromFeature", New Object() {listName, description, featureID, templateID})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        ''' <summary>
        ''' Forwards with Nothing as userState. The Guid is a value type, so it is passed on as a
        ''' copy.
        ''' </summary>
        Public Overloads Sub AddListFromFeatureAsync(ByVal listName As String, ByVal description As String, ByVal featureID As System.Guid, ByVal templateID As Integer)
            Me.AddListFromFeatureAsync(listName, description, featureID, templateID, Nothing)
        End Sub
        
        Public Overloads Sub AddListFromFeatureAsync(ByVal listName As String, ByVal description As String, ByVal featureID As System.Guid, ByVal templateID As Integer, ByVal userState As Object)
            If (Me.AddListFromFeatureOperationCompleted Is Nothing) Then
                Me.AddListFromFeatureOperationCompleted = AddressOf Me.OnAddListFromFeatureOperationCompleted
            End If
            ' The four elements match the four parameters of the blocking method. The Guid sits
            ' third, between description and templateID.
            Me.InvokeAsync("AddListFromFeature", New Object() {listName, description, featureID, templateID}, Me.AddListFromFeatureOperationCompleted, userState)
        End Sub
        
        Private Sub OnAddListFromFeatureOperationCompleted(ByVal arg As Object)
            If (Not (Me.AddListFromFeatureCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Error, Cancelled and UserState are passed through in the same way as for the
                ' other operations.
                RaiseEvent AddListFromFeatureCompleted(Me, New AddListFromFeatureCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Any of the four node arguments may be Nothing. A reference-type argument that is Nothing
        ''' is left out of the request rather than sent as an empty element. listVersion is passed
        ''' as text unchanged.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/UpdateList", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateList(ByVal listName As String, ByVal listProperties As System.Xml.XmlNode, ByVal newFields As System.Xml.XmlNode, ByVal updateFields As System.Xml.XmlNode, ByVal deleteFields As System.Xml.XmlNode, ByVal listVersion As String) As System.Xml.XmlNode
            ' The six elements follow parameter order. The four XmlNode values are written into
            ' the request as XML content, not as escaped text, so their markup appears directly
            ' inside the request body.
            Dim results() As Object = Me.Invoke("UpdateList", New Object() {listName, listProperties, newFields, updateFields, deleteFields, listVersion})
            ' The response node is returned as received. Nothing here compares it with the
            ' listVersion that was sent.
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        ''' <summary>
        ''' Forwards with Nothing as userState. All six operation arguments keep their positions.
        ''' </summary>
        Public Overloads Sub UpdateListAsync(ByVal listName As String, ByVal listProperties As System.Xml.XmlNode, ByVal newFields As System.Xml.XmlNode, ByVal updateFields As System.Xml.XmlNode, ByVal deleteFields As System.Xml.XmlNode, ByVal listVersion As String)
            Me.UpdateListAsync(listName, listProperties, newFields, updateFields, deleteFields, listVersion, Nothing)
        End Sub
        
        Public Overloads Sub UpdateListAsync(ByVal listName As String, ByVal listProperties As System.Xml.XmlNode, ByVal newFields As System.Xml.XmlNode, ByVal updateFields As System.Xml.XmlNode, ByVal deleteFields As System.Xml.XmlNode, ByVal listVersion As String, ByVal userState As Object)
            If (Me.UpdateListOperationCompleted Is Nothing) Then
                Me.UpdateListOperationCompleted = AddressOf Me.OnUpdateListOperationCompleted
            End If
            ' Binding is by position, so the order of newFields, updateFields and deleteFields
            ' matters. Swapping two of them here compiles, but each node is then sent under the
            ' other's element name.
            Me.InvokeAsync("UpdateList", New Object() {listName, listProperties, newFields, updateFields, deleteFields, listVersion}, Me.UpdateListOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateListOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' UpdateListCompletedEventArgs wraps the raw Results array. No conversion to a
                ' node happens in this callback.
                RaiseEvent UpdateListCompleted(Me, New UpdateListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/GetListCollection", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetListCollection() As System.Xml.XmlNode
            ' GetListCollection takes no arguments. It passes an empty array, never Nothing, so
            ' Invoke has an array to bind.
            Dim results() As Object = Me.Invoke("GetListCollection", New Object(-1) {})
            ' The whole collection comes back as one node. No paging or filtering happens on this
            ' side.
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub GetListCollectionAsync()
            ' The call has no operation arguments, so the only thing left to forward is a
            ' userState of Nothing.
            Me.GetListCollectionAsync(Nothing)
        End Sub
        
        Public Overloads Sub GetListCollectionAsync(ByVal userState As Object)
            If (Me.GetListCollectionOperationCompleted Is Nothing) Then
                Me.GetListCollectionOperationCompleted = AddressOf Me.OnGetListCollectionOperationCompleted
            End If
            ' No arguments distinguish one GetListCollection call from another, so userState is
            ' the only way a handler can match a result to its request.
            Me.InvokeAsync("GetListCollection", New Object(-1) {}, Me.GetListCollectionOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetListCollectionOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetListCollectionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results pass through unchanged to GetListCollectionCompletedEventArgs.
                RaiseEvent GetListCollectionCompleted(Me, New GetListCollectionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Seven arguments bound by position. rowLimit is a string on the wire, so a count must be
        ''' formatted as text by the caller. webID comes last, after queryOptions.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/GetListItems", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetListItems(ByVal listName As String, ByVal viewName As String, ByVal query As System.Xml.XmlNode, ByVal viewFields As System.Xml.XmlNode, ByVal rowLimit As String, ByVal queryOptions As System.Xml.XmlNode, ByVal webID As String) As System.Xml.XmlNode
            ' A row count of 100 must be passed as the text "100". viewName and rowLimit are both
            ' strings, so putting the count in the viewName slot would still compile.
            Dim results() As Object = Me.Invoke("GetListItems", New Object() {listName, viewName, query, viewFields, rowLimit, queryOptions, webID})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        ''' <summary>
        ''' Forwards with Nothing as userState. None of the seven query arguments appear in the
        ''' completion event.
        ''' </summary>
        Public Overloads Sub GetListItemsAsync(ByVal listName As String, ByVal viewName As String, ByVal query As System.Xml.XmlNode, ByVal viewFields As System.Xml.XmlNode, ByVal rowLimit As String, ByVal queryOptions As System.Xml.XmlNode, ByVal webID As String)
            Me.GetListItemsAsync(listName, viewName, query, viewFields, rowLimit, queryOptions, webID, Nothing)
        End Sub
        
        Public Overloads Sub GetListItemsAsync(ByVal listName As String, ByVal viewName As String, ByVal query As System.Xml.XmlNode, ByVal viewFields As System.Xml.XmlNode, ByVal rowLimit As String, ByVal queryOptions As System.Xml.XmlNode, ByVal webID As String, ByVal userState As Object)
            If (Me.GetListItemsOperationCompleted Is Nothing) Then
                Me.GetListItemsOperationCompleted = AddressOf Me.OnGetListItemsOperationCompleted
            End If
            ' A query node, webID or any other reference argument left as Nothing is omitted from
            ' the request, as in the blocking call, because InvokeAsync uses the same
            ' serialization rules.
            Me.InvokeAsync("GetListItems", New Object() {listName, viewName, query, viewFields, rowLimit, queryOptions, webID}, Me.GetListItemsOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetListItemsOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetListItemsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' A failed or cancelled call still reaches the handler, so Error and Cancelled
                ' must be checked before the results are used.
                RaiseEvent GetListItemsCompleted(Me, New GetListItemsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' since is passed as text unchanged. No date formatting happens in this class; the caller
        ''' supplies the exact string the service expects.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/GetListItemChanges", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetListItemChanges(ByVal listName As String, ByVal viewFields As System.Xml.XmlNode, ByVal since As String, ByVal contains As System.Xml.XmlNode) As System.Xml.XmlNode
            ' The four elements are list name, field node, since text and contains node. The two
            ' node arguments are omitted when Nothing, and since is sent exactly as the caller
            ' formatted it.
            Dim results() As Object = Me.Invoke("GetListItemChanges", New Object() {listName, viewFields, since, contains})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub GetListItemChangesAsync(ByVal listName As String, ByVal viewFields As System.Xml.XmlNode, ByVal since As String, ByVal contains As System.Xml.XmlNode)
            ' Forwards with Nothing as userState. The since value is not echoed back in the event.
            Me.GetListItemChangesAsync(listName, viewFields, since, contains, Nothing)
        End Sub
        
        Public Overloads Sub GetListItemChangesAsync(ByVal listName As String, ByVal viewFields As System.Xml.XmlNode, ByVal since As String, ByVal contains As System.Xml.XmlNode, ByVal userState As Object)
            If (Me.GetListItemChangesOperationCompleted Is Nothing) Then
                Me.GetListItemChangesOperationCompleted = AddressOf Me.OnGetListItemChangesOperationCompleted
            End If
            ' The same four-element order as the blocking call.
            Me.InvokeAsync("GetListItemChanges", New Object() {listName, viewFields, since, contains}, Me.GetListItemChangesOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetListItemChangesOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetListItemChangesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base Results for the GetListItemChanges event.
                RaiseEvent GetListItemChangesCompleted(Me, New GetListItemChangesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Nine arguments bound by position. syncScope and knowledge sit between queryOptions and
        ''' contains. Inserting or reordering a parameter here without matching the service shifts
        ''' every later value.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/GetListItemChangesWithKnowledge", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetListItemChangesWithKnowledge(ByVal listName As String, ByVal viewName As String, ByVal query As System.Xml.XmlNode, ByVal viewFields As System.Xml.XmlNode, ByVal rowLimit As String, ByVal queryOptions As System.Xml.XmlNode, ByVal syncScope As String, ByVal knowledge As System.Xml.XmlNode, ByVal contains As System.Xml.XmlNode) As System.Xml.XmlNode
            ' The array is typed Object, so the compiler does not check its elements against the
            ' parameter types. Putting each value in the slot of the parameter with the same name
            ' is the only thing that lines them up.
            Dim results() As Object = Me.Invoke("GetListItemChangesWithKnowledge", New Object() {listName, viewName, query, viewFields, rowLimit, queryOptions, syncScope, knowledge, contains})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub GetListItemChangesWithKnowledgeAsync(ByVal listName As String, ByVal viewName As String, ByVal query As System.Xml.XmlNode, ByVal viewFields As System.Xml.XmlNode, ByVal rowLimit As String, ByVal queryOptions As System.Xml.XmlNode, ByVal syncScope As String, ByVal knowledge As System.Xml.XmlNode, ByVal contains As System.Xml.XmlNode)
            ' Forwards all nine arguments, plus Nothing as userState.
            Me.GetListItemChangesWithKnowledgeAsync(listName, viewName, query, viewFields, rowLimit, queryOptions, syncScope, knowledge, contains, Nothing)
        End Sub
        
        Public Overloads Sub GetListItemChangesWithKnowledgeAsync(ByVal listName As String, ByVal viewName As String, ByVal query As System.Xml.XmlNode, ByVal viewFields As System.Xml.XmlNode, ByVal rowLimit As String, ByVal queryOptions As System.Xml.XmlNode, ByVal syncScope As String, ByVal knowledge As System.Xml.XmlNode, ByVal contains As System.Xml.XmlNode, ByVal userState As Object)
            If (Me.GetListItemChangesWithKnowledgeOperationCompleted Is Nothing) Then
                Me.GetListItemChangesWithKnowledgeOperationCompleted = AddressOf Me.OnGetListItemChangesWithKnowledgeOperationCompleted
            End If
            ' The nine elements match the blocking method exactly. Reference arguments left as
            ' Nothing, whether strings or nodes, are omitted from the request.
            Me.InvokeAsync("GetListItemChangesWithKnowledge", New Object() {listName, viewName, query, viewFields, rowLimit, queryOptions, syncScope, knowledge, contains}, Me.GetListItemChangesWithKnowledgeOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetListItemChangesWithKnowledgeOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetListItemChangesWithKnowledgeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base Results for the GetListItemChangesWithKnowledge event.
                RaiseEvent GetListItemChangesWithKnowledgeCompleted(Me, New GetListItemChangesWithKnowledgeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Eight arguments bound by position. changeToken sits just before contains and is passed
        ''' as text unchanged.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/GetListItemChangesSinceToken", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetListItemChangesSinceToken(ByVal listName As String, ByVal viewName As String, ByVal query As System.Xml.XmlNode, ByVal viewFields As System.Xml.XmlNode, ByVal rowLimit As String, ByVal queryOptions As System.Xml.XmlNode, ByVal changeToken As String, ByVal contains As System.Xml.XmlNode) As System.Xml.XmlNode
            ' changeToken is seventh of eight. Passing Nothing for it sends no token element at
            ' all, as with any reference argument left as Nothing.
            Dim results() As Object = Me.Invoke("GetListItemChangesSinceToken", New Object() {listName, viewName, query, viewFields, rowLimit, queryOptions, changeToken, contains})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub GetListItemChangesSinceTokenAsync(ByVal listName As String, ByVal viewName As String, ByVal query As System.Xml.XmlNode, ByVal viewFields As System.Xml.XmlNode, ByVal rowLimit As String, ByVal queryOptions As System.Xml.XmlNode, ByVal changeToken As String, ByVal contains As System.Xml.XmlNode)
            ' Forwards with Nothing as userState. The token is not part of the completion
            ' arguments.
            Me.GetListItemChangesSinceTokenAsync(listName, viewName, query, viewFields, rowLimit, queryOptions, changeToken, contains, Nothing)
        End Sub
        
        Public Overloads Sub GetListItemChangesSinceTokenAsync(ByVal listName As String, ByVal viewName As String, ByVal query As System.Xml.XmlNode, ByVal viewFields As System.Xml.XmlNode, ByVal rowLimit As String, ByVal queryOptions As System.Xml.XmlNode, ByVal changeToken As String, ByVal contains As System.Xml.XmlNode, ByVal userState As Object)
            If (Me.GetListItemChangesSinceTokenOperationCompleted Is Nothing) Then
                Me.GetListItemChangesSinceTokenOperationCompleted = AddressOf Me.OnGetListItemChangesSinceTokenOperationCompleted
            End If
            ' The eight-element layout matches the blocking call, with changeToken just before
            ' contains.
            Me.InvokeAsync("GetListItemChangesSinceToken", New Object() {listName, viewName, query, viewFields, rowLimit, queryOptions, changeToken, contains}, Me.GetListItemChangesSinceTokenOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetListItemChangesSinceTokenOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetListItemChangesSinceTokenCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base Results for the GetListItemChangesSinceToken event.
                RaiseEvent GetListItemChangesSinceTokenCompleted(Me, New GetListItemChangesSinceTokenCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' updates is a single node holding the whole batch. The response node is returned as
        ''' received.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/UpdateListItems", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateListItems(ByVal listName As String, ByVal updates As System.Xml.XmlNode) As System.Xml.XmlNode
            ' The updates node is written as XML content inside the request, so the changes it
            ' describes are exactly those in the caller's node. This class adds nothing to it.
            Dim results() As Object = Me.Invoke("UpdateListItems", New Object() {listName, updates})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub UpdateListItemsAsync(ByVal listName As String, ByVal updates As System.Xml.XmlNode)
            ' Forwards with Nothing as userState.
            Me.UpdateListItemsAsync(listName, updates, Nothing)
        End Sub
        
        Public Overloads Sub UpdateListItemsAsync(ByVal listName As String, ByVal updates As System.Xml.XmlNode, ByVal userState As Object)
            If (Me.UpdateListItemsOperationCompleted Is Nothing) Then
                Me.UpdateListItemsOperationCompleted = AddressOf Me.OnUpdateListItemsOperationCompleted
            End If
            ' Two elements: the list name, then the batch node.
            Me.InvokeAsync("UpdateListItems", New Object() {listName, updates}, Me.UpdateListItemsOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateListItemsOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateListItemsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' A batch that the server rejects with a fault arrives here in Error, not as an
                ' exception.
                RaiseEvent UpdateListItemsCompleted(Me, New UpdateListItemsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same as UpdateListItems plus syncScope and knowledge, in that order after updates.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/UpdateListItemsWithKnowledge", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateListItemsWithKnowledge(ByVal listName As String, ByVal updates As System.Xml.XmlNode, ByVal syncScope As String, ByVal knowledge As System.Xml.XmlNode) As System.Xml.XmlNode
            ' It is sent under its own SOAP action, so the service receives it as an operation
            ' distinct from UpdateListItems, even though the first two arguments are the same.
            Dim results() As Object = Me.Invoke("UpdateListItemsWithKnowledge", New Object() {listName, updates, syncScope, knowledge})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub UpdateListItemsWithKnowledgeAsync(ByVal listName As String, ByVal updates As System.Xml.XmlNode, ByVal syncScope As String, ByVal knowledge As System.Xml.XmlNode)
            ' Forwards with Nothing as userState. syncScope and knowledge keep their third and
            ' fourth positions.
            Me.UpdateListItemsWithKnowledgeAsync(listName, updates, syncScope, knowledge, Nothing)
        End Sub
        
        Public Overloads Sub UpdateListItemsWithKnowledgeAsync(ByVal listName As String, ByVal updates As System.Xml.XmlNode, ByVal syncScope As String, ByVal knowledge As System.Xml.XmlNode, ByVal userState As Object)
            If (Me.UpdateListItemsWithKnowledgeOperationCompleted Is Nothing) Then
                Me.UpdateListItemsWithKnowledgeOperationCompleted = AddressOf Me.OnUpdateListItemsWithKnowledgeOperationCompleted
            End If
            ' The same four-element order as the blocking call.
            Me.InvokeAsync("UpdateListItemsWithKnowledge", New Object() {listName, updates, syncScope, knowledge}, Me.UpdateListItemsWithKnowledgeOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateListItemsWithKnowledgeOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateListItemsWithKnowledgeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base Results for the UpdateListItemsWithKnowledge event.
                RaiseEvent UpdateListItemsWithKnowledgeCompleted(Me, New UpdateListItemsWithKnowledgeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/AddDiscussionBoardItem", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AddDiscussionBoardItem(ByVal listName As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal message() As Byte) As System.Xml.XmlNode
            ' The XmlElement attribute marks message as base64Binary, so every 3 bytes become 4
            ' characters in the request. For example, a 300-byte message is sent as 400
            ' characters. A message array left as Nothing is omitted.
            Dim results() As Object = Me.Invoke("AddDiscussionBoardItem", New Object() {listName, message})
            ' The response node is returned, or Nothing if the response held no element.
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        ''' <summary>
        ''' Forwards with Nothing as userState. The byte array is passed on as the same reference.
        ''' </summary>
        Public Overloads Sub AddDiscussionBoardItemAsync(ByVal listName As String, ByVal message() As Byte)
            Me.AddDiscussionBoardItemAsync(listName, message, Nothing)
        End Sub
        
        Public Overloads Sub AddDiscussionBoardItemAsync(ByVal listName As String, ByVal message() As Byte, ByVal userState As Object)
            If (Me.AddDiscussionBoardItemOperationCompleted Is Nothing) Then
                Me.AddDiscussionBoardItemOperationCompleted = AddressOf Me.OnAddDiscussionBoardItemOperationCompleted
            End If
            ' This class neither checks the array's length nor encodes it. Both are left to the
            ' serializer when the request is written.
            Me.InvokeAsync("AddDiscussionBoardItem", New Object() {listName, message}, Me.AddDiscussionBoardItemOperationCompleted, userState)
        End Sub
        
        Private Sub OnAddDiscussionBoardItemOperationCompleted(ByVal arg As Object)
            If (Not (Me.AddDiscussionBoardItemCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base Results for the AddDiscussionBoardItem event.
                RaiseEvent AddDiscussionBoardItemCompleted(Me, New AddDiscussionBoardItemCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The first parameter is named strListName, not listName. Because parameter names are wire
        ''' names, that exact spelling is what the request carries.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/AddWikiPage", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AddWikiPage(ByVal strListName As String, ByVal listRelPageUrl As String, ByVal wikiContent As String) As System.Xml.XmlNode
            ' wikiContent is an ordinary string, so the serializer escapes it. Any markup inside
            ' it reaches the server as characters, not as XML nodes.
            Dim results() As Object = Me.Invoke("AddWikiPage", New Object() {strListName, listRelPageUrl, wikiContent})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub AddWikiPageAsync(ByVal strListName As String, ByVal listRelPageUrl As String, ByVal wikiContent As String)
            ' Forwards with Nothing as userState. The parameter keeps its strListName spelling
            ' here too.
            Me.AddWikiPageAsync(strListName, listRelPageUrl, wikiContent, Nothing)
        End Sub
        
        Public Overloads Sub AddWikiPageAsync(ByVal strListName As String, ByVal listRelPageUrl As String, ByVal wikiContent As String, ByVal userState As Object)
            If (Me.AddWikiPageOperationCompleted Is Nothing) Then
                Me.AddWikiPageOperationCompleted = AddressOf Me.OnAddWikiPageOperationCompleted
            End If
            ' Three elements, in the order strListName, listRelPageUrl, wikiContent.
            Me.InvokeAsync("AddWikiPage", New Object() {strListName, listRelPageUrl, wikiContent}, Me.AddWikiPageOperationCompleted, userState)
        End Sub
        
        Private Sub OnAddWikiPageOperationCompleted(ByVal arg As Object)
            If (Not (Me.AddWikiPageCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base Results for the AddWikiPage event.
                RaiseEvent AddWikiPageCompleted(Me, New AddWikiPageCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The parameter names, including the lower-case l in strlistID and strlistItemID, are the
        ''' element names sent. They must stay spelled as they are.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/GetVersionCollection", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetVersionCollection(ByVal strlistID As String, ByVal strlistItemID As String, ByVal strFieldName As String) As System.Xml.XmlNode
            ' All three identifiers travel as text, so any numeric item ID must be formatted by
            ' the caller before the call.
            Dim results() As Object = Me.Invoke("GetVersionCollection", New Object() {strlistID, strlistItemID, strFieldName})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub GetVersionCollectionAsync(ByVal strlistID As String, ByVal strlistItemID As String, ByVal strFieldName As String)
            ' Forwards with Nothing as userState.
            Me.GetVersionCollectionAsync(strlistID, strlistItemID, strFieldName, Nothing)
        End Sub
        
        Public Overloads Sub GetVersionCollectionAsync(ByVal strlistID As String, ByVal strlistItemID As String, ByVal strFieldName As String, ByVal userState As Object)
            If (Me.GetVersionCollectionOperationCompleted Is Nothing) Then
                Me.GetVersionCollectionOperationCompleted = AddressOf Me.OnGetVersionCollectionOperationCompleted
            End If
            ' The same three-element order as the blocking call. The element names come from the
            ' blocking method's parameters.
            Me.InvokeAsync("GetVersionCollection", New Object() {strlistID, strlistItemID, strFieldName}, Me.GetVersionCollectionOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetVersionCollectionOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetVersionCollectionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base Results for the GetVersionCollection event.
                RaiseEvent GetVersionCollectionCompleted(Me, New GetVersionCollectionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The whole attachment is held in memory and base64-encoded into the request, which grows
        ''' it by a third. A 3,000,000-byte file becomes 4,000,000 characters of body text. The
        ''' result is a string, not a node.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/AddAttachment", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AddAttachment(ByVal listName As String, ByVal listItemID As String, ByVal fileName As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal attachment() As Byte) As String
            ' attachment is written as base64, like message in AddDiscussionBoardItem. The three
            ' strings before it say which list, item and file name it belongs to.
            Dim results() As Object = Me.Invoke("AddAttachment", New Object() {listName, listItemID, fileName, attachment})
            ' The first result is returned as a string. If no value came back, the result is
            ' Nothing.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub AddAttachmentAsync(ByVal listName As String, ByVal listItemID As String, ByVal fileName As String, ByVal attachment() As Byte)
            ' Forwards with Nothing as userState. The attachment bytes are not part of the
            ' completion event.
            Me.AddAttachmentAsync(listName, listItemID, fileName, attachment, Nothing)
        End Sub
        
        Public Overloads Sub AddAttachmentAsync(ByVal listName As String, ByVal listItemID As String, ByVal fileName As String, ByVal attachment() As Byte, ByVal userState As Object)
            If (Me.AddAttachmentOperationCompleted Is Nothing) Then
                Me.AddAttachmentOperationCompleted = AddressOf Me.OnAddAttachmentOperationCompleted
            End If
            ' Four elements, with the byte array last, as in the blocking call.
            Me.InvokeAsync("AddAttachment", New Object() {listName, listItemID, fileName, attachment}, Me.AddAttachmentOperationCompleted, userState)
        End Sub
        
        Private Sub OnAddAttachmentOperationCompleted(ByVal arg As Object)
            If (Not (Me.AddAttachmentCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' AddAttachmentCompletedEventArgs receives the Results whose first element the
                ' blocking call returns as a string.
                RaiseEvent AddAttachmentCompleted(Me, New AddAttachmentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Both identifiers travel as text. A numeric item ID must be formatted by the caller.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/GetAttachmentCollection", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetAttachmentCollection(ByVal listName As String, ByVal listItemID As String) As System.Xml.XmlNode
            ' Two strings in the order list name, item ID.
            Dim results() As Object = Me.Invoke("GetAttachmentCollection", New Object() {listName, listItemID})
            ' The node is returned, or Nothing if the response held no element.
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub GetAttachmentCollectionAsync(ByVal listName As String, ByVal listItemID As String)
            ' Forwards with Nothing as userState.
            Me.GetAttachmentCollectionAsync(listName, listItemID, Nothing)
        End Sub
        
        Public Overloads Sub GetAttachmentCollectionAsync(ByVal listName As String, ByVal listItemID As String, ByVal userState As Object)
            If (Me.GetAttachmentCollectionOperationCompleted Is Nothing) Then
                Me.GetAttachmentCollectionOperationCompleted = AddressOf Me.OnGetAttachmentCollectionOperationCompleted
            End If
            ' The same two-element order as the blocking call.
            Me.InvokeAsync("GetAttachmentCollection", New Object() {listName, listItemID}, Me.GetAttachmentCollectionOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetAttachmentCollectionOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetAttachmentCollectionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base Results for the GetAttachmentCollection event.
                RaiseEvent GetAttachmentCollectionCompleted(Me, New GetAttachmentCollectionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The url parameter hides the instance Url property in this body, because Visual Basic
        ''' names ignore case. Code added here that means the service address must use Me.Url.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/DeleteAttachment", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub DeleteAttachment(ByVal listName As String, ByVal listItemID As String, ByVal url As String)
            ' The results array is not read. The three strings are the only request data, with url
            ' last.
            Me.Invoke("DeleteAttachment", New Object() {listName, listItemID, url})
        End Sub
        
        Public Overloads Sub DeleteAttachmentAsync(ByVal listName As String, ByVal listItemID As String, ByVal url As String)
            ' Forwards with Nothing as userState. Here too, url is the attachment argument and
            ' does not change the client endpoint.
            Me.DeleteAttachmentAsync(listName, listItemID, url, Nothing)
        End Sub
        
        ''' <summary>
        ''' As in DeleteAttachment, url in this body is the parameter, so Me.Url is the way to reach
        ''' the service address.
        ''' </summary>
        Public Overloads Sub DeleteAttachmentAsync(ByVal listName As String, ByVal listItemID As String, ByVal url As String, ByVal userState As Object)
            If (Me.DeleteAttachmentOperationCompleted Is Nothing) Then
                Me.DeleteAttachmentOperationCompleted = AddressOf Me.OnDeleteAttachmentOperationCompleted
            End If
            ' The three-element order matches the blocking call.
            Me.InvokeAsync("DeleteAttachment", New Object() {listName, listItemID, url}, Me.DeleteAttachmentOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Like the DeleteList callback, this one needs no Results.
        ''' </summary>
        Private Sub OnDeleteAttachmentOperationCompleted(ByVal arg As Object)
            If (Not (Me.DeleteAttachmentCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' As with DeleteList, there is no result to carry, so the plain completion
                ' arguments are used.
                RaiseEvent DeleteAttachmentCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' All three arguments are strings, including lastmodified; no date conversion happens
        ''' here. Returns the server's Boolean; see the conversion rule below.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/CheckOutFile", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CheckOutFile(ByVal pageUrl As String, ByVal checkoutToLocal As String, ByVal lastmodified As String) As Boolean
            ' checkoutToLocal is a string, not a Boolean, so the caller must supply the exact text
            ' form the service reads.
            Dim results() As Object = Me.Invoke("CheckOutFile", New Object() {pageUrl, checkoutToLocal, lastmodified})
            ' The first result is converted to Boolean. A missing value converts to False under
            ' CType, so it cannot be told apart from an explicit False.
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Forwards with Nothing as userState.
        ''' </summary>
        Public Overloads Sub CheckOutFileAsync(ByVal pageUrl As String, ByVal checkoutToLocal As String, ByVal lastmodified As String)
            Me.CheckOutFileAsync(pageUrl, checkoutToLocal, lastmodified, Nothing)
        End Sub
        
        Public Overloads Sub CheckOutFileAsync(ByVal pageUrl As String, ByVal checkoutToLocal As String, ByVal lastmodified As String, ByVal userState As Object)
            If (Me.CheckOutFileOperationCompleted Is Nothing) Then
                Me.CheckOutFileOperationCompleted = AddressOf Me.OnCheckOutFileOperationCompleted
            End If
            ' The same three-element order as the blocking call.
            Me.InvokeAsync("CheckOutFile", New Object() {pageUrl, checkoutToLocal, lastmodified}, Me.CheckOutFileOperationCompleted, userState)
        End Sub
        
        Private Sub OnCheckOutFileOperationCompleted(ByVal arg As Object)
            If (Not (Me.CheckOutFileCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' CheckOutFileCompletedEventArgs wraps the raw Results. The Boolean conversion
                ' that the blocking method applies does not happen in this callback.
                RaiseEvent CheckOutFileCompleted(Me, New CheckOutFileCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns the server's Boolean for the single pageUrl argument.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/UndoCheckOut", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UndoCheckOut(ByVal pageUrl As String) As Boolean
            ' A one-element request holding pageUrl.
            Dim results() As Object = Me.Invoke("UndoCheckOut", New Object() {pageUrl})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub UndoCheckOutAsync(ByVal pageUrl As String)
            ' Forwards with Nothing as userState. The page URL is not echoed in the event.
            Me.UndoCheckOutAsync(pageUrl, Nothing)
        End Sub
        
        Public Overloads Sub UndoCheckOutAsync(ByVal pageUrl As String, ByVal userState As Object)
            If (Me.UndoCheckOutOperationCompleted Is Nothing) Then
                Me.UndoCheckOutOperationCompleted = AddressOf Me.OnUndoCheckOutOperationCompleted
            End If
            ' The same single-element layout as the blocking call.
            Me.InvokeAsync("UndoCheckOut", New Object() {pageUrl}, Me.UndoCheckOutOperationCompleted, userState)
        End Sub
        
        Private Sub OnUndoCheckOutOperationCompleted(ByVal arg As Object)
            If (Not (Me.UndoCheckOutCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The raw Results are passed on, and the Boolean is left inside them.
                RaiseEvent UndoCheckOutCompleted(Me, New UndoCheckOutCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' CheckinType keeps its capital C because the parameter name is the element name sent. The
        ''' value is passed as text unchanged.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/CheckInFile", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CheckInFile(ByVal pageUrl As String, ByVal comment As String, ByVal CheckinType As String) As Boolean
            ' comment and CheckinType are adjacent strings. Swapping them in this array compiles,
            ' but sends the check-in type as the comment.
            Dim results() As Object = Me.Invoke("CheckInFile", New Object() {pageUrl, comment, CheckinType})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub CheckInFileAsync(ByVal pageUrl As String, ByVal comment As String, ByVal CheckinType As String)
            ' Forwards with Nothing as userState.
            Me.CheckInFileAsync(pageUrl, comment, CheckinType, Nothing)
        End Sub
        
        Public Overloads Sub CheckInFileAsync(ByVal pageUrl As String, ByVal comment As String, ByVal CheckinType As String, ByVal userState As Object)
            If (Me.CheckInFileOperationCompleted Is Nothing) Then
                Me.CheckInFileOperationCompleted = AddressOf Me.OnCheckInFileOperationCompleted
            End If
            ' The same three-element order as the blocking call.
            Me.InvokeAsync("CheckInFile", New Object() {pageUrl, comment, CheckinType}, Me.CheckInFileOperationCompleted, userState)
        End Sub
        
        Private Sub OnCheckInFileOperationCompleted(ByVal arg As Object)
            If (Not (Me.CheckInFileCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base Results for the CheckInFile event.
                RaiseEvent CheckInFileCompleted(Me, New CheckInFileCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' contentTypeId is text; no parsing or validation happens on this side.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/GetListContentTypes", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetListContentTypes(ByVal listName As String, ByVal contentTypeId As String) As System.Xml.XmlNode
            ' Two strings, sent under the GetListContentTypes action.
            Dim results() As Object = Me.Invoke("GetListContentTypes", New Object() {listName, contentTypeId})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub GetListContentTypesAsync(ByVal listName As String, ByVal contentTypeId As String)
            ' Forwards with Nothing as userState.
            Me.GetListContentTypesAsync(listName, contentTypeId, Nothing)
        End Sub
        
        Public Overloads Sub GetListContentTypesAsync(ByVal listName As String, ByVal contentTypeId As String, ByVal userState As Object)
            If (Me.GetListContentTypesOperationCompleted Is Nothing) Then
                Me.GetListContentTypesOperationCompleted = AddressOf Me.OnGetListContentTypesOperationCompleted
            End If
            ' The same two-element order as the blocking call.
            Me.InvokeAsync("GetListContentTypes", New Object() {listName, contentTypeId}, Me.GetListContentTypesOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetListContentTypesOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetListContentTypesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base Results for the GetListContentTypes event.
                RaiseEvent GetListContentTypesCompleted(Me, New GetListContentTypesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes five arguments, but only four can appear in the request; see the Specified rule
        ''' below. The async overloads follow the same rule through the shared method name.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/GetListContentTypesAndProperties", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetListContentTypesAndProperties(ByVal listName As String, ByVal contentTypeId As String, ByVal propertyPrefix As String, ByVal includeWebProperties As Boolean, <System.Xml.Serialization.XmlIgnoreAttribute()> ByVal includeWebPropertiesSpecified As Boolean) As System.Xml.XmlNode
            ' includeWebPropertiesSpecified is never sent itself; XmlIgnore keeps it off the wire.
            ' Under the serializer's Specified convention, when it is False, includeWebProperties
            ' is left out of the request. Passing includeWebProperties True with Specified False
            ' therefore sends no value at all.
            Dim results() As Object = Me.Invoke("GetListContentTypesAndProperties", New Object() {listName, contentTypeId, propertyPrefix, includeWebProperties, includeWebPropertiesSpecified})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub GetListContentTypesAndPropertiesAsync(ByVal listName As String, ByVal contentTypeId As String, ByVal propertyPrefix As String, ByVal includeWebProperties As Boolean, ByVal includeWebPropertiesSpecified As Boolean)
            ' The Specified flag is forwarded in the same fifth slot, so the async path leaves out
            ' includeWebProperties under the same condition as the blocking call.
            Me.GetListContentTypesAndPropertiesAsync(listName, contentTypeId, propertyPrefix, includeWebProperties, includeWebPropertiesSpecified, Nothing)
        End Sub
        
        Public Overloads Sub GetListContentTypesAndPropertiesAsync(ByVal listName As String, ByVal contentTypeId As String, ByVal propertyPrefix As String, ByVal includeWebProperties As Boolean, ByVal includeWebPropertiesSpecified As Boolean, ByVal userState As Object)
            If (Me.GetListContentTypesAndPropertiesOperationCompleted Is Nothing) Then
                Me.GetListContentTypesAndPropertiesOperationCompleted = AddressOf Me.OnGetListContentTypesAndPropertiesOperationCompleted
            End If
            ' The five-element array includes the ignored flag. Removing it would shift the
            ' element count away from the blocking method's five parameters.
            Me.InvokeAsync("GetListContentTypesAndProperties", New Object() {listName, contentTypeId, propertyPrefix, includeWebProperties, includeWebPropertiesSpecified}, Me.GetListContentTypesAndPropertiesOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetListContentTypesAndPropertiesOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetListContentTypesAndPropertiesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base Results for the GetListContentTypesAndProperties event.
                RaiseEvent GetListContentTypesAndPropertiesCompleted(Me, New GetListContentTypesAndPropertiesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same argument pair as GetListContentTypes but a separate SOAP action. The two method
        ''' names differ only by the final s.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/GetListContentType", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetListContentType(ByVal listName As String, ByVal contentTypeId As String) As System.Xml.XmlNode
            ' Calling GetListContentTypes by mistake would compile with these same two arguments
            ' but go out under the other action.
            Dim results() As Object = Me.Invoke("GetListContentType", New Object() {listName, contentTypeId})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub GetListContentTypeAsync(ByVal listName As String, ByVal contentTypeId As String)
            ' Forwards with Nothing as userState.
            Me.GetListContentTypeAsync(listName, contentTypeId, Nothing)
        End Sub
        
        Public Overloads Sub GetListContentTypeAsync(ByVal listName As String, ByVal contentTypeId As String, ByVal userState As Object)
            If (Me.GetListContentTypeOperationCompleted Is Nothing) Then
                Me.GetListContentTypeOperationCompleted = AddressOf Me.OnGetListContentTypeOperationCompleted
            End If
            ' The name string must stay singular to reach this operation's metadata rather than
            ' the plural one's.
            Me.InvokeAsync("GetListContentType", New Object() {listName, contentTypeId}, Me.GetListContentTypeOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetListContentTypeOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetListContentTypeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base Results for the GetListContentType event.
                RaiseEvent GetListContentTypeCompleted(Me, New GetListContentTypeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns the first result as a string, not a node. addToView is passed as text, not as a
        ''' Boolean.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/CreateContentType", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CreateContentType(ByVal listName As String, ByVal displayName As String, ByVal parentType As String, ByVal fields As System.Xml.XmlNode, ByVal contentTypeProperties As System.Xml.XmlNode, ByVal addToView As String) As String
            ' fields and contentTypeProperties are nodes and are omitted when Nothing. displayName
            ' and parentType are adjacent strings whose order must be kept.
            Dim results() As Object = Me.Invoke("CreateContentType", New Object() {listName, displayName, parentType, fields, contentTypeProperties, addToView})
            ' A returned Nothing stays Nothing. Any other object is converted with Visual Basic
            ' string conversion rather than a strict cast.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub CreateContentTypeAsync(ByVal listName As String, ByVal displayName As String, ByVal parentType As String, ByVal fields As System.Xml.XmlNode, ByVal contentTypeProperties As System.Xml.XmlNode, ByVal addToView As String)
            ' Forwards with Nothing as userState. The string result arrives later through the
            ' event arguments.
            Me.CreateContentTypeAsync(listName, displayName, parentType, fields, contentTypeProperties, addToView, Nothing)
        End Sub
        
        Public Overloads Sub CreateContentTypeAsync(ByVal listName As String, ByVal displayName As String, ByVal parentType As String, ByVal fields As System.Xml.XmlNode, ByVal contentTypeProperties As System.Xml.XmlNode, ByVal addToView As String, ByVal userState As Object)
            If (Me.CreateContentTypeOperationCompleted Is Nothing) Then
                Me.CreateContentTypeOperationCompleted = AddressOf Me.OnCreateContentTypeOperationCompleted
            End If
            ' The six elements follow the blocking method's parameter order.
            Me.InvokeAsync("CreateContentType", New Object() {listName, displayName, parentType, fields, contentTypeProperties, addToView}, Me.CreateContentTypeOperationCompleted, userState)
        End Sub
        
        Private Sub OnCreateContentTypeOperationCompleted(ByVal arg As Object)
            If (Not (Me.CreateContentTypeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' CreateContentTypeCompletedEventArgs receives the Results whose first element the
                ' blocking call returns as a string.
                RaiseEvent CreateContentTypeCompleted(Me, New CreateContentTypeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Seven arguments bound by position. The three field nodes come after
        ''' contentTypeProperties, and addToView is last. Node arguments left as Nothing are omitted
        ''' from the request.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/UpdateContentType", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateContentType(ByVal listName As String, ByVal contentTypeId As String, ByVal contentTypeProperties As System.Xml.XmlNode, ByVal newFields As System.Xml.XmlNode, ByVal updateFields As System.Xml.XmlNode, ByVal deleteFields As System.Xml.XmlNode, ByVal addToView As String) As System.Xml.XmlNode
            ' contentTypeId is second here, between listName and the property node, unlike
            ' ApplyContentTypeToList, where the list name comes last.
            Dim results() As Object = Me.Invoke("UpdateContentType", New Object() {listName, contentTypeId, contentTypeProperties, newFields, updateFields, deleteFields, addToView})
            ' The response node is returned as received.
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub UpdateContentTypeAsync(ByVal listName As String, ByVal contentTypeId As String, ByVal contentTypeProperties As System.Xml.XmlNode, ByVal newFields As System.Xml.XmlNode, ByVal updateFields As System.Xml.XmlNode, ByVal deleteFields As System.Xml.XmlNode, ByVal addToView As String)
            ' Forwards with Nothing as userState.
            Me.UpdateContentTypeAsync(listName, contentTypeId, contentTypeProperties, newFields, updateFields, deleteFields, addToView, Nothing)
        End Sub
        
        Public Overloads Sub UpdateContentTypeAsync(ByVal listName As String, ByVal contentTypeId As String, ByVal contentTypeProperties As System.Xml.XmlNode, ByVal newFields As System.Xml.XmlNode, ByVal updateFields As System.Xml.XmlNode, ByVal deleteFields As System.Xml.XmlNode, ByVal addToView As String, ByVal userState As Object)
            If (Me.UpdateContentTypeOperationCompleted Is Nothing) Then
                Me.UpdateContentTypeOperationCompleted = AddressOf Me.OnUpdateContentTypeOperationCompleted
            End If
            ' The three field nodes keep the new, update, delete order. Swapping any two of them
            ' moves each node under another element name.
            Me.InvokeAsync("UpdateContentType", New Object() {listName, contentTypeId, contentTypeProperties, newFields, updateFields, deleteFields, addToView}, Me.UpdateContentTypeOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateContentTypeOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateContentTypeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base Results for the UpdateContentType event.
                RaiseEvent UpdateContentTypeCompleted(Me, New UpdateContentTypeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns the response node even though the operation deletes. Callers that ignore it lose
        ''' whatever the server reports there.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/DeleteContentType", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DeleteContentType(ByVal listName As String, ByVal contentTypeId As String) As System.Xml.XmlNode
            ' Two strings, the list name first and then the content type ID.
            Dim results() As Object = Me.Invoke("DeleteContentType", New Object() {listName, contentTypeId})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub DeleteContentTypeAsync(ByVal listName As String, ByVal contentTypeId As String)
            ' Forwards with Nothing as userState.
            Me.DeleteContentTypeAsync(listName, contentTypeId, Nothing)
        End Sub
        
        Public Overloads Sub DeleteContentTypeAsync(ByVal listName As String, ByVal contentTypeId As String, ByVal userState As Object)
            If (Me.DeleteContentTypeOperationCompleted Is Nothing) Then
                Me.DeleteContentTypeOperationCompleted = AddressOf Me.OnDeleteContentTypeOperationCompleted
            End If
            ' The same two-element order as the blocking call.
            Me.InvokeAsync("DeleteContentType", New Object() {listName, contentTypeId}, Me.DeleteContentTypeOperationCompleted, userState)
        End Sub
        
        Private Sub OnDeleteContentTypeOperationCompleted(ByVal arg As Object)
            If (Not (Me.DeleteContentTypeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' It wraps Results, unlike the DeleteList callback, because this operation returns
                ' a node.
                RaiseEvent DeleteContentTypeCompleted(Me, New DeleteContentTypeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Works on one content type, identified by contentTypeId.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/UpdateContentTypeXmlDocument", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateContentTypeXmlDocument(ByVal listName As String, ByVal contentTypeId As String, ByVal newDocument As System.Xml.XmlNode) As System.Xml.XmlNode
            ' newDocument is written as XML content, not as escaped text.
            Dim results() As Object = Me.Invoke("UpdateContentTypeXmlDocument", New Object() {listName, contentTypeId, newDocument})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub UpdateContentTypeXmlDocumentAsync(ByVal listName As String, ByVal contentTypeId As String, ByVal newDocument As System.Xml.XmlNode)
            ' Forwards with Nothing as userState.
            Me.UpdateContentTypeXmlDocumentAsync(listName, contentTypeId, newDocument, Nothing)
        End Sub
        
        Public Overloads Sub UpdateContentTypeXmlDocumentAsync(ByVal listName As String, ByVal contentTypeId As String, ByVal newDocument As System.Xml.XmlNode, ByVal userState As Object)
            If (Me.UpdateContentTypeXmlDocumentOperationCompleted Is Nothing) Then
                Me.UpdateContentTypeXmlDocumentOperationCompleted = AddressOf Me.OnUpdateContentTypeXmlDocumentOperationCompleted
            End If
            ' Three elements, in the order list, content type, document node.
            Me.InvokeAsync("UpdateContentTypeXmlDocument", New Object() {listName, contentTypeId, newDocument}, Me.UpdateContentTypeXmlDocumentOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateContentTypeXmlDocumentOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateContentTypeXmlDocumentCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base Results for the UpdateContentTypeXmlDocument event.
                RaiseEvent UpdateContentTypeXmlDocumentCompleted(Me, New UpdateContentTypeXmlDocumentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Differs from UpdateContentTypeXmlDocument only by the s in Types and takes no content
        ''' type ID. The name string passed to Invoke must keep the plural spelling.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/UpdateContentTypesXmlDocument", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateContentTypesXmlDocument(ByVal listName As String, ByVal newDocument As System.Xml.XmlNode) As System.Xml.XmlNode
            ' Two elements, the list name and the document node, with no content type ID between
            ' them.
            Dim results() As Object = Me.Invoke("UpdateContentTypesXmlDocument", New Object() {listName, newDocument})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub UpdateContentTypesXmlDocumentAsync(ByVal listName As String, ByVal newDocument As System.Xml.XmlNode)
            ' Forwards with Nothing as userState.
            Me.UpdateContentTypesXmlDocumentAsync(listName, newDocument, Nothing)
        End Sub
        
        Public Overloads Sub UpdateContentTypesXmlDocumentAsync(ByVal listName As String, ByVal newDocument As System.Xml.XmlNode, ByVal userState As Object)
            If (Me.UpdateContentTypesXmlDocumentOperationCompleted Is Nothing) Then
                Me.UpdateContentTypesXmlDocumentOperationCompleted = AddressOf Me.OnUpdateContentTypesXmlDocumentOperationCompleted
            End If
            ' The name string keeps the plural Types spelling, as in the blocking call.
            Me.InvokeAsync("UpdateContentTypesXmlDocument", New Object() {listName, newDocument}, Me.UpdateContentTypesXmlDocumentOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateContentTypesXmlDocumentOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateContentTypesXmlDocumentCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base Results for the UpdateContentTypesXmlDocument event.
                RaiseEvent UpdateContentTypesXmlDocumentCompleted(Me, New UpdateContentTypesXmlDocumentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' documentUri is passed as text unchanged.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/DeleteContentTypeXmlDocument", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DeleteContentTypeXmlDocument(ByVal listName As String, ByVal contentTypeId As String, ByVal documentUri As String) As System.Xml.XmlNode
            ' Three strings, in the order list, content type, document URI.
            Dim results() As Object = Me.Invoke("DeleteContentTypeXmlDocument", New Object() {listName, contentTypeId, documentUri})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub DeleteContentTypeXmlDocumentAsync(ByVal listName As String, ByVal contentTypeId As String, ByVal documentUri As String)
            ' Forwards with Nothing as userState.
            Me.DeleteContentTypeXmlDocumentAsync(listName, contentTypeId, documentUri, Nothing)
        End Sub
        
        Public Overloads Sub DeleteContentTypeXmlDocumentAsync(ByVal listName As String, ByVal contentTypeId As String, ByVal documentUri As String, ByVal userState As Object)
            If (Me.DeleteContentTypeXmlDocumentOperationCompleted Is Nothing) Then
                Me.DeleteContentTypeXmlDocumentOperationCompleted = AddressOf Me.OnDeleteContentTypeXmlDocumentOperationCompleted
            End If
            ' The same three-element order as the blocking call.
            Me.InvokeAsync("DeleteContentTypeXmlDocument", New Object() {listName, contentTypeId, documentUri}, Me.DeleteContentTypeXmlDocumentOperationCompleted, userState)
        End Sub
        
        Private Sub OnDeleteContentTypeXmlDocumentOperationCompleted(ByVal arg As Object)
            If (Not (Me.DeleteContentTypeXmlDocumentCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base Results for the DeleteContentTypeXmlDocument event.
                RaiseEvent DeleteContentTypeXmlDocumentCompleted(Me, New DeleteContentTypeXmlDocumentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The argument order here is webUrl, contentTypeId, listName, with the list name last,
        ''' unlike the other content-type operations. Calls must follow this order because binding
        ''' is by position.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/ApplyContentTypeToList", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ApplyContentTypeToList(ByVal webUrl As String, ByVal contentTypeId As String, ByVal listName As String) As System.Xml.XmlNode
            ' All three arguments are strings, so passing listName first, as the other
            ' content-type calls do, still compiles but fills the webUrl element.
            Dim results() As Object = Me.Invoke("ApplyContentTypeToList", New Object() {webUrl, contentTypeId, listName})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub ApplyContentTypeToListAsync(ByVal webUrl As String, ByVal contentTypeId As String, ByVal listName As String)
            ' Forwards with Nothing as userState. The webUrl, contentTypeId, listName order is
            ' kept.
            Me.ApplyContentTypeToListAsync(webUrl, contentTypeId, listName, Nothing)
        End Sub
        
        Public Overloads Sub ApplyContentTypeToListAsync(ByVal webUrl As String, ByVal contentTypeId As String, ByVal listName As String, ByVal userState As Object)
            If (Me.ApplyContentTypeToListOperationCompleted Is Nothing) Then
                Me.ApplyContentTypeToListOperationCompleted = AddressOf Me.OnApplyContentTypeToListOperationCompleted
            End If
            ' The three elements are in the same order as the blocking method's parameters.
            Me.InvokeAsync("ApplyContentTypeToList", New Object() {webUrl, contentTypeId, listName}, Me.ApplyContentTypeToListOperationCompleted, userState)
        End Sub
        
        Private Sub OnApplyContentTypeToListOperationCompleted(ByVal arg As Object)
            If (Not (Me.ApplyContentTypeToListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base Results for the ApplyContentTypeToList event.
                RaiseEvent ApplyContentTypeToListCompleted(Me, New ApplyContentTypeToListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancellation matches the userState given to the async call. Calls started with Nothing
        ''' or through the shorter overloads cannot be singled out here. A synchronous call is not
        ''' affected.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Forwards to the base class unchanged. A call that is cancelled still completes
            ' through its callback, so its Completed event fires with Cancelled set if a handler
            ' is attached.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' The url parameter hides the Url property inside this function because Visual Basic names
        ''' ignore case. Any reference to Url in this body means the argument, not the instance
        ''' setting.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A missing URL counts as not local, so the Uri constructor is never given Nothing.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed URL throws UriFormatException here instead of returning
            ' False. The callers are the constructor and the Url setter, so a bad URL fails at the
            ' point where it is set.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Both tests must hold, and the host comparison ignores case, so the spelling of
            ' localHost does not matter. Worked cases: host localhost on port 8080 passes.
            ' localhost with no port uses the scheme default, 80 for http, and fails the port
            ' test. Port 8080 on any other host name fails the host test. A numeric loopback
            ' address also fails, because only the host name is compared.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                ' Only the port threshold and the host name decide. Scheme and path are ignored,
                ' so an https address on localhost port 44300 also counts as local.
                Return true
            End If
            ' Every other absolute URL, including remote servers on high ports, is treated as not
            ' local.
            Return false
        End Function
    End Class
    
End Namespace
