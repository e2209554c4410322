Option Strict Off
Option Explicit On

Imports System
Imports System.Xml.Serialization

Namespace TaxonomyWS

    ''' <summary>
    ''' How GetTermsByLabel matches the label: from its start or as a whole.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.1"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sharepoint/taxonomy/soap/")>  _
    Public Enum StringMatchOption
        ''' <summary>
        ''' A label matches when it begins with the given text; for example, "Fin" matches
        ''' "Finance".
        ''' </summary>
        StartsWith
        ''' <summary>
        ''' The XML serializer writes the member name rather than its number, so renaming either
        ''' member changes what is sent over the wire.
        ''' </summary>
        ExactMatch
    End Enum

    ''' <summary>
    ''' GetTermSets completion handler signature.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub GetTermSetsCompletedEventHandler(ByVal sender As Object, ByVal e As GetTermSetsCompletedEventArgs)

    ''' <summary>
    ''' Reports the result of the label lookup whose match mode is chosen by StringMatchOption
    ''' above.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub GetTermsByLabelCompletedEventHandler(ByVal sender As Object, ByVal e As GetTermsByLabelCompletedEventArgs)

    ''' <summary>
    ''' AddTerms completion handler signature.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub AddTermsCompletedEventHandler(ByVal sender As Object, ByVal e As AddTermsCompletedEventArgs)

    ''' <summary>
    ''' Keyword terms looked up by GUID complete through this delegate.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub GetKeywordTermsByGuidsCompletedEventHandler(ByVal sender As Object, ByVal e As GetKeywordTermsByGuidsCompletedEventArgs)

End Namespace
