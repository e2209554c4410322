' Declares the handler signature for the GetQuerySuggestions completion event, which receives the
' sending object and a GetQuerySuggestionsCompletedEventArgs.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace QueryWS
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub GetQuerySuggestionsCompletedEventHandler(ByVal sender As Object, ByVal e As GetQuerySuggestionsCompletedEventArgs)
    
End Namespace
