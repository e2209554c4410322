Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace QueryWS

    ''' <summary>
    ''' SOAP client for the search web service (search.asmx). Only the full-text query is used:
    ''' QueryEx sends a query packet and returns the hits as a DataSet.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="QueryServiceSoap", [Namespace]:="urn:Microsoft.Search")>  _
    Public Class QueryService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' Reads the endpoint address from application settings, so the service location can change
        ''' in configuration without changing code.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Me.Url = Global.ObvaVo.SharePoint.My.MySettings.Default.ObvaVo_SharePoint_Client_QueryWS_QueryService
        End Sub

        ''' <summary>
        ''' With a wrapped literal binding, the string goes out as a queryXml element inside a
        ''' QueryEx element in the urn:Microsoft.Search namespace, sent with that SOAPAction.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:Microsoft.Search/QueryEx", RequestNamespace:="urn:Microsoft.Search", ResponseNamespace:="urn:Microsoft.Search", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function QueryEx(ByVal queryXml As String) As System.Data.DataSet
            ' Invoke makes a blocking HTTP SOAP call and returns the response parts in order; a
            ' SOAP fault from the server surfaces here as an exception.
            Dim results() As Object = Me.Invoke("QueryEx", New Object() {queryXml})
            ' The first response part holds the hits; the cast throws if the server returns some
            ' other type.
            Return CType(results(0),System.Data.DataSet)
        End Function
    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetQuerySuggestionsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Response parts exactly as handed to the constructor; only index 0 is ever read.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As String()
            Get
                ' Throws for a failed or cancelled call before results is touched, so results(0)
                ' is read only after a successful call.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String())
            End Get
        End Property
    End Class

End Namespace
