' Converts client-object-model Group objects into SharePointGroup objects holding the group's Id,
' LoginName and Description; every other value is handed to the base TypeConverter.
Imports System.ComponentModel
Imports Microsoft.SharePoint.Client
Imports System.Windows.Forms


<System.Runtime.InteropServices.ComVisible(False)> _
Public Class SharePointGroupConverter
    Inherits TypeConverter

    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
        ' Reports every source type as convertible, though ConvertFrom itself handles only Group
        ' and leaves the rest to the base class.
        Return True
    End Function

    Public Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destinationType As Type) As Boolean
        If destinationType.Equals(GetType(Microsoft.SharePoint.Client.Group)) Then
            Return True
        End If
        Return MyBase.CanConvertTo(context, destinationType)
    End Function

    Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        Try
            ' The exact-type test means a subclass of Group also goes to the base; a Nothing value
            ' throws here and ends up in the Catch.
            If value.GetType Is GetType(Microsoft.SharePoint.Client.Group) Then
                Dim gr As Microsoft.SharePoint.Client.Group = DirectCast(value, Microsoft.SharePoint.Client.Group)
                Return New SharePointGroup(gr.Id, gr.LoginName, gr.Description)
            End If
            Return MyBase.ConvertFrom(context, culture, value)
        Catch ex As Exception
            ' The base conversion is retried after any failure, so its own exception is what the
            ' caller sees.
            Return MyBase.ConvertFrom(context, culture, value)
        End Try
    End Function

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
        If destinationType.Equals(GetType(Microsoft.SharePoint.Client.Group)) Then
            ' Here value must itself be a Group, otherwise the DirectCast throws.
            Dim gr As Microsoft.SharePoint.Client.Group = DirectCast(value, Microsoft.SharePoint.Client.Group)
            Return New SharePointGroup(gr.Id, gr.LoginName, gr.Description)
        End If
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

End Class
