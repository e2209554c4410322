' Client proxy for a SOAP taxonomy web service with four operations, each available as a blocking
' call built on Invoke or as an async pair built on InvokeAsync. On async completion, a callback
' wraps the raw results into a typed event-args object and raises the matching event. The
' event-args classes keep the raw result array and check for errors or cancellation before handing
' out any value. The constructor, Url and UseDefaultCredentials share one flag, so default
' credentials turned on automatically for a localhost endpoint are turned off again when the URL
' moves elsewhere.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace TaxonomyWS
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="Taxonomy web serviceSoap", [Namespace]:="http://schemas.microsoft.com/sharepoint/taxonomy/soap/")>  _
    Public Class Taxonomywebservice
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Callback handed to InvokeAsync for GetTermSets. It stays Nothing until the first async
        ''' call creates it and is then reused; the next three fields do the same for the other
        ''' operations.
        ''' </summary>
        Private GetTermSetsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetTermsByLabelOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AddTermsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetKeywordTermsByGuidsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while the constructor turned default credentials on for a local URL. Any
        ''' assignment through UseDefaultCredentials, or a non-local URL at construction, makes it
        ''' True and stops the Url setter from ever resetting credentials.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' Assigned through the shadowed Url setter below, so its credential rule already
            ' applies to this first value taken from the application settings.
            Me.Url = Global.ObvaVo.SharePoint.My.MySettings.Default.ObvaVo_SharePoint_Client_TaxonomyWS_Taxonomy_x0020_web_x0020_service
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a remote URL the flag is set without touching credentials, so later Url
                ' changes leave UseDefaultCredentials alone.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Hides the base Url so every change can apply the credential rule. Code that holds the
        ''' object through a base-class reference sets the base property directly and skips this
        ''' check.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Written to the base property so the explicit flag stays False instead of
                    ' being set by the shadowed setter.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Hides the base property so that any assignment, even of the current value, is recorded
        ''' as explicit and disables the automatic reset in the Url setter.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Raised from the completion callback after GetTermSetsAsync finishes. With no subscriber,
        ''' the result is dropped.
        ''' </summary>
        Public Event GetTermSetsCompleted As GetTermSetsCompletedEventHandler
        
        Public Event GetTermsByLabelCompleted As GetTermsByLabelCompletedEventHandler
        
        Public Event AddTermsCompleted As AddTermsCompletedEventHandler
        
        Public Event GetKeywordTermsByGuidsCompleted As GetKeywordTermsByGuidsCompletedEventHandler
        
        ''' <summary>
        ''' Blocks until the reply arrives. The string given to Invoke names the method on this
        ''' class whose SOAP attributes describe the message, so it must match this method's name,
        ''' and the argument array must follow the parameter order.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/taxonomy/soap/GetTermSets", RequestNamespace:="http://schemas.microsoft.com/sharepoint/taxonomy/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/taxonomy/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetTermSets(ByVal sharedServiceIds As String, ByVal termSetIds As String, ByVal lcid As Integer, ByVal clientTimeStamps As String, ByVal clientVersions As String, <System.Runtime.InteropServices.OutAttribute()> ByRef serverTermSetTimeStampXml As String) As String
            Dim results() As Object = Me.Invoke("GetTermSets", New Object() {sharedServiceIds, termSetIds, lcid, clientTimeStamps, clientVersions})
            ' Invoke returns the return value at index 0 followed by the out parameters, so index
            ' 1 carries serverTermSetTimeStampXml.
            serverTermSetTimeStampXml = CType(results(1),String)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Starts the call with no user state, so a completion handler cannot tell this call apart
        ''' from others by UserState.
        ''' </summary>
        Public Overloads Sub GetTermSetsAsync(ByVal sharedServiceIds As String, ByVal termSetIds As String, ByVal lcid As Integer, ByVal clientTimeStamps As String, ByVal clientVersions As String)
            Me.GetTermSetsAsync(sharedServiceIds, termSetIds, lcid, clientTimeStamps, clientVersions, Nothing)
        End Sub
        
        ''' <summary>
        ''' Returns at once after creating the callback on first use. The outcome, including any
        ''' error or cancellation, arrives later through GetTermSetsCompleted rather than as an
        ''' exception here.
        ''' </summary>
        Public Overloads Sub GetTermSetsAsync(ByVal sharedServiceIds As String, ByVal termSetIds As String, ByVal lcid As Integer, ByVal clientTimeStamps As String, ByVal clientVersions As String, ByVal userState As Object)
            If (Me.GetTermSetsOperationCompleted Is Nothing) Then
                Me.GetTermSetsOperationCompleted = AddressOf Me.OnGetTermSetsOperationCompleted
            End If
            Me.InvokeAsync("GetTermSets", New Object() {sharedServiceIds, termSetIds, lcid, clientTimeStamps, clientVersions}, Me.GetTermSetsOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the InvokeCompletedEventArgs from InvokeAsync and repackages its results,
        ''' error, cancellation flag and user state into the typed args.
        ''' </summary>
        Private Sub OnGetTermSetsOperationCompleted(ByVal arg As Object)
            ' GetTermSetsCompletedEvent is the hidden backing field Visual Basic creates for the
            ' event. It is Nothing when no handler is attached, and then nothing is raised.
            If (Not (Me.GetTermSetsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetTermSetsCompleted(Me, New GetTermSetsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends the six arguments in declared order and returns only the single string result at
        ''' index 0.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/taxonomy/soap/GetTermsByLabel", RequestNamespace:="http://schemas.microsoft.com/sharepoint/taxonomy/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/taxonomy/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetTermsByLabel(ByVal label As String, ByVal lcid As Integer, ByVal matchOption As StringMatchOption, ByVal resultCollectionSize As Integer, ByVal termIds As String, ByVal addIfNotFound As Boolean) As String
            Dim results() As Object = Me.Invoke("GetTermsByLabel", New Object() {label, lcid, matchOption, resultCollectionSize, termIds, addIfNotFound})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub GetTermsByLabelAsync(ByVal label As String, ByVal lcid As Integer, ByVal matchOption As StringMatchOption, ByVal resultCollectionSize As Integer, ByVal termIds As String, ByVal addIfNotFound As Boolean)
            Me.GetTermsByLabelAsync(label, lcid, matchOption, resultCollectionSize, termIds, addIfNotFound, Nothing)
        End Sub
        
        ''' <summary>
        ''' Same lazy callback pattern as GetTermSetsAsync; the outcome comes back through
        ''' GetTermsByLabelCompleted.
        ''' </summary>
        Public Overloads Sub GetTermsByLabelAsync(ByVal label As String, ByVal lcid As Integer, ByVal matchOption As StringMatchOption, ByVal resultCollectionSize As Integer, ByVal termIds As String, ByVal addIfNotFound As Boolean, ByVal userState As Object)
            If (Me.GetTermsByLabelOperationCompleted Is Nothing) Then
                Me.GetTermsByLabelOperationCompleted = AddressOf Me.OnGetTermsByLabelOperationCompleted
            End If
            Me.InvokeAsync("GetTermsByLabel", New Object() {label, lcid, matchOption, resultCollectionSize, termIds, addIfNotFound}, Me.GetTermsByLabelOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetTermsByLabelOperationCompleted(ByVal arg As Object)
            ' Raises GetTermsByLabelCompleted only when a handler is attached. Errors travel
            ' inside the args and are not thrown here.
            If (Not (Me.GetTermsByLabelCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetTermsByLabelCompleted(Me, New GetTermsByLabelCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The two Guid values go into the argument array as Guid objects for the SOAP layer to
        ''' serialize; newTerms and the result are plain strings.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/taxonomy/soap/AddTerms", RequestNamespace:="http://schemas.microsoft.com/sharepoint/taxonomy/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/taxonomy/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AddTerms(ByVal sharedServiceId As System.Guid, ByVal termSetId As System.Guid, ByVal lcid As Integer, ByVal newTerms As String) As String
            Dim results() As Object = Me.Invoke("AddTerms", New Object() {sharedServiceId, termSetId, lcid, newTerms})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub AddTermsAsync(ByVal sharedServiceId As System.Guid, ByVal termSetId As System.Guid, ByVal lcid As Integer, ByVal newTerms As String)
            Me.AddTermsAsync(sharedServiceId, termSetId, lcid, newTerms, Nothing)
        End Sub
        
        ''' <summary>
        ''' Lazily creates the AddTerms callback, then starts the call; the result comes through
        ''' AddTermsCompleted.
        ''' </summary>
        Public Overloads Sub AddTermsAsync(ByVal sharedServiceId As System.Guid, ByVal termSetId As System.Guid, ByVal lcid As Integer, ByVal newTerms As String, ByVal userState As Object)
            If (Me.AddTermsOperationCompleted Is Nothing) Then
                Me.AddTermsOperationCompleted = AddressOf Me.OnAddTermsOperationCompleted
            End If
            Me.InvokeAsync("AddTerms", New Object() {sharedServiceId, termSetId, lcid, newTerms}, Me.AddTermsOperationCompleted, userState)
        End Sub
        
        Private Sub OnAddTermsOperationCompleted(ByVal arg As Object)
            ' Skips the event when no handler is attached; otherwise wraps the invoke results in
            ' AddTermsCompletedEventArgs.
            If (Not (Me.AddTermsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AddTermsCompleted(Me, New AddTermsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends termIds and lcid in that order and returns the string at index 0 of the results.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/taxonomy/soap/GetKeywordTermsByGuids", RequestNamespace:="http://schemas.microsoft.com/sharepoint/taxonomy/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/taxonomy/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetKeywordTermsByGuids(ByVal termIds As String, ByVal lcid As Integer) As String
            Dim results() As Object = Me.Invoke("GetKeywordTermsByGuids", New Object() {termIds, lcid})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub GetKeywordTermsByGuidsAsync(ByVal termIds As String, ByVal lcid As Integer)
            Me.GetKeywordTermsByGuidsAsync(termIds, lcid, Nothing)
        End Sub
        
        ''' <summary>
        ''' Same lazy callback pattern; the reply arrives through GetKeywordTermsByGuidsCompleted.
        ''' </summary>
        Public Overloads Sub GetKeywordTermsByGuidsAsync(ByVal termIds As String, ByVal lcid As Integer, ByVal userState As Object)
            If (Me.GetKeywordTermsByGuidsOperationCompleted Is Nothing) Then
                Me.GetKeywordTermsByGuidsOperationCompleted = AddressOf Me.OnGetKeywordTermsByGuidsOperationCompleted
            End If
            Me.InvokeAsync("GetKeywordTermsByGuids", New Object() {termIds, lcid}, Me.GetKeywordTermsByGuidsOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetKeywordTermsByGuidsOperationCompleted(ByVal arg As Object)
            ' Raises the event only when subscribed, passing the error and cancellation state on
            ' inside the typed args.
            If (Not (Me.GetKeywordTermsByGuidsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetKeywordTermsByGuidsCompleted(Me, New GetKeywordTermsByGuidsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Forwards to the base class, which cancels the pending async call started with the same
        ''' userState object; that call's completion event then reports it as cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing or the String.Empty instance returns False without parsing.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' Any other string must be an absolute URI. Otherwise this constructor throws
            ' UriFormatException, which then surfaces from the Url setter or the class
            ' constructor.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Carries GetTermSets results to event handlers; both values are read from the array kept from
    ''' the invoke call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetTermSetsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw result array in response order: index 0 is the return value, index 1 the out
        ''' parameter.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' RaiseExceptionIfNecessary throws a TargetInvocationException wrapping the stored error
        ''' when the call failed, and an InvalidOperationException when it was cancelled. Check
        ''' Error and Cancelled before reading.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
        
        ''' <summary>
        ''' Same check, then the out parameter from index 1.
        ''' </summary>
        Public ReadOnly Property serverTermSetTimeStampXml() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Event args for GetTermsByLabel. Result checks RaiseExceptionIfNecessary before returning the
    ''' single string at index 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetTermsByLabelCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Event args for AddTerms, holding the raw results and exposing only the string at index 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class AddTermsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Event args for GetKeywordTermsByGuids. As in the other classes, Result throws for a failed
    ''' or cancelled call instead of returning a value.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetKeywordTermsByGuidsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
End Namespace
