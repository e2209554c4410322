' Wraps a SharePoint client content type in a plain object that holds Name, Description and Id as
' strings, so it can be passed through COM. The constructor copies the values from the client
' object once, and nothing links back to it afterward. A TypeConverter attached to the class lets
' component-model code turn a client ContentType into the wrapper. Conversions the other way fall
' back to the base converter.
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.InteropServices

''' <summary>
''' Describes a ContentType
''' </summary>
''' <remarks>
''' Has only basic properties
''' </remarks>
<ToolboxBitmap(GetType(SharePointContentType)),
ComClass("f9028324-9f09-4189-b9b0-2e746030416a", _
         "d8829fbd-3e55-4b49-b91b-9f96b1b7941d", _
         "0271376a-11d8-47ea-a2b2-7e3f2ccc2f5d"), _
TypeConverter(GetType(SharePointContentTypeConverter))>  Public Class SharePointContentType
    ''' <summary>
    ''' These constants repeat the GUIDs in the ComClass attribute above and must stay identical to
    ''' them, because changing either set gives the class a new COM identity that registered clients
    ''' will not find.
    ''' </summary>
    Public Const ClassId As String = "f9028324-9f09-4189-b9b0-2e746030416a"
    Public Const InterfaceId As String = "d8829fbd-3e55-4b49-b91b-9f96b1b7941d"
    Public Const EventsId As String = "0271376a-11d8-47ea-a2b2-7e3f2ccc2f5d"
    <EditorBrowsable(EditorBrowsableState.Never), ComRegisterFunction()> _
    Private Shared Sub Register(ByVal t As Type)
        ComRegistration.RegisterControl(t, "103")
    End Sub

    <EditorBrowsable(EditorBrowsableState.Never), ComUnregisterFunction()> _
    Private Shared Sub Unregister(ByVal t As Type)
        ComRegistration.UnregisterControl(t)
    End Sub

    ''' <summary>
    ''' _Id has no initializer, so it stays Nothing until it is set, while Name and Description
    ''' start as empty strings.
    ''' </summary>
    Private _Id As String
    Private _Name As String = ""
    Private _Description As String = ""

    Sub New()
    End Sub

    ''' <summary>
    ''' Creates a Content-Type-Object out of a ContentType-Object
    ''' </summary>
    Sub New(ByVal ContentType As Microsoft.SharePoint.Client.ContentType)
        ' Values are copied in the order Name, Description, Id. If reading one throws, for
        ' instance because the client context never loaded it, the exception is swallowed and that
        ' field and all later ones keep their defaults. A failure on Description leaves Name
        ' filled, Description as "" and Id as Nothing.
        Try
            With ContentType
                Me.Name = .Name
                Me.Description = .Description
                ' The Id is kept as the text form of the client content type id, not as the id
                ' object itself.
                Me.Id = .Id.ToString
            End With
        Catch ex As Exception

        End Try
    End Sub

    Public Property Id() As String
        Get
            Return _Id
        End Get
        Set(ByVal value As String)
            _Id = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property


    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property

End Class

<ComVisible(False)> Public Class SharePointContentTypeConverter

    Inherits TypeConverter
    Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
        ' Only the exact ContentType type is accepted here, and any other source type goes to the
        ' base converter.
        If sourceType.Equals(GetType(Microsoft.SharePoint.Client.ContentType)) Then
            Return True
        End If
        Return MyBase.CanConvertFrom(context, sourceType)
    End Function

    Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
        Return MyBase.CanConvertTo(context, destinationType)
    End Function

    ''' <summary>
    ''' Builds a new wrapper through the copying constructor, so a failure while reading the source
    ''' gives back a partly filled object rather than an exception.
    ''' </summary>
    Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        If (TypeOf value Is Microsoft.SharePoint.Client.ContentType) Then
            Return New SharePointContentType(CType(value, Microsoft.SharePoint.Client.ContentType))
        End If

        Return MyBase.ConvertFrom(context, culture, value)
    End Function

    Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

End Class
