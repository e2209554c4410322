' Wraps a SharePoint client-object-model list in a COM-visible class that holds copies of its
' title, flags, item count, image URL, parent web and content types. SharePointListConverter is
' attached through the TypeConverter attribute and is the entry point from a client List. Its
' ConvertFrom calls the List constructor, which copies each value once. That constructor turns the
' parent web and each content type into their own wrapper types through their converters. No field
' keeps the client List, so the copied values do not follow later changes to it.
Imports Microsoft.SharePoint.Client
Imports System.ComponentModel
Imports System.Runtime.InteropServices

<ToolboxBitmap(GetType(SharePointList)), _
    Microsoft.VisualBasic.ComClass(SharePointList.ClassId, SharePointList.InterfaceId, SharePointList.EventsId), _
    TypeConverter(GetType(SharePointListConverter))> _
Public Class SharePointList

    Public Const ClassId As String = "0da9ffca-7f51-4b03-866f-1b24c2f12524"
    Public Const InterfaceId As String = "6ade1bea-d9c4-4d0f-989d-7f8e4ddca243"
    Public Const EventsId As String = "93279f48-de2d-4226-9176-23410f175c72"

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM and hands the type and the fixed code "103" to
    ''' ComRegistration.RegisterControl, as the other wrapper classes here do.
    ''' </summary>
    <ComRegisterFunction(), EditorBrowsable(EditorBrowsableState.Never)> Private Shared Sub Register(ByVal t As Type)
        ComRegistration.RegisterControl(t, "103")
    End Sub

    <ComUnregisterFunction(), EditorBrowsable(EditorBrowsableState.Never)> Private Shared Sub Unregister(ByVal t As Type)
        ComRegistration.UnregisterControl(t)
    End Sub
#End Region

#Region "Localized Members"
    Private _Title As String = ""
    Private _AllowContentTypes As Boolean = False
    Private _ItemCount As Integer = 0
    Private _ParentWeb As SharePointWeb = Nothing
    Private _ImageUrl As String = ""
    ''' <summary>
    ''' Has no initializer, so it is Nothing after the parameterless constructor. Only the List
    ''' constructor assigns it, because the ContentTypes property has no setter.
    ''' </summary>
    Private _ContentTypes As SharePointContentTypeCollection
    Private _EnableVersioning As Boolean = False
    Private _ForceCheckout As Boolean = False
#End Region

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Copies the values of a client List one at a time. Any exception in the block is caught and
    ''' dropped. Properties read before the failing one keep their copied values and the rest keep
    ''' the field defaults, and ContentTypes stays Nothing if the failure comes before the
    ''' collection is assigned.
    ''' </summary>
    Public Sub New(ByVal List As Microsoft.SharePoint.Client.List)
        Try

            With List
                Title = .Title
                AllowContentTypes = .AllowContentTypes
                ItemCount = .ItemCount
                ' The parent web goes through its own converter, so this holds a SharePointWeb
                ' wrapper rather than the client object.
                ParentWeb = New SharePointWebConverter().ConvertFrom(.ParentWeb)
                ImageUrl = .ImageUrl
                ' The collection is built in a local and assigned only after the loop finishes. A
                ' failure while converting a content type therefore leaves ContentTypes Nothing
                ' rather than partly filled.
                Dim SCT As New SharePointContentTypeCollection

                ' A client list whose ContentTypes is Nothing gives an empty collection here, not
                ' Nothing.
                If .ContentTypes IsNot Nothing Then
                    For Each CT As Microsoft.SharePoint.Client.ContentType In .ContentTypes
                        SCT.Add(New SharePointContentTypeConverter().ConvertFrom(CT))
                    Next
                End If

                _ContentTypes = SCT

                EnableVersioning = .EnableVersioning
                ForceCheckout = .ForceCheckout
            End With

        Catch ex As Exception

        End Try
    End Sub

#Region "Properties"

    Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(ByVal value As String)
            _Title = value
        End Set
    End Property

    Public Property AllowContentTypes() As Boolean
        Get
            Return _AllowContentTypes
        End Get
        Set(ByVal value As Boolean)
            _AllowContentTypes = value
        End Set
    End Property

    Public Property ItemCount() As Integer
        Get
            Return _ItemCount
        End Get
        Set(ByVal value As Integer)
            _ItemCount = value
        End Set
    End Property

    Public Property ParentWeb() As SharePointWeb
        Get
            Return _ParentWeb
        End Get
        Set(ByVal value As SharePointWeb)
            _ParentWeb = value
        End Set
    End Property

    Public Property ImageUrl() As String
        Get
            Return _ImageUrl
        End Get
        Set(ByVal value As String)
            _ImageUrl = value
        End Set
    End Property

    ''' <summary>
    ''' Callers can change the collection's contents but cannot replace it. See the field for when
    ''' it is Nothing.
    ''' </summary>
    Public ReadOnly Property ContentTypes() As SharePointContentTypeCollection
        Get
            Return _ContentTypes
        End Get
    End Property

    Public Property EnableVersioning() As Boolean
        Get
            Return _EnableVersioning
        End Get
        Set(ByVal value As Boolean)
            _EnableVersioning = value
        End Set
    End Property

    Public Property ForceCheckout() As Boolean
        Get
            Return _ForceCheckout
        End Get
        Set(ByVal value As Boolean)
            _ForceCheckout = value
        End Set
    End Property
#End Region

End Class

''' <summary>
''' Hidden from COM, so it is not exported alongside the wrapper types it converts.
''' </summary>
<ComVisible(False)>  _
Public Class SharePointListConverter
    Inherits TypeConverter

    ''' <summary>
    ''' The types are compared exactly with Equals, so only the client List type itself answers True
    ''' here. Any other type gets the base class answer.
    ''' </summary>
    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
        If sourceType.Equals(GetType(Microsoft.SharePoint.Client.List)) Then Return True
        Return MyBase.CanConvertFrom(context, sourceType)
    End Function

    Public Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destinationType As Type) As Boolean
        Return MyBase.CanConvertTo(context, destinationType)
    End Function

    ''' <summary>
    ''' Wraps a client List by calling the SharePointList constructor. Any other value goes to the
    ''' base, which throws NotSupportedException for values it cannot convert.
    ''' </summary>
    Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        If TypeOf value Is Microsoft.SharePoint.Client.List Then
            Return New SharePointList(value)
        End If
        Return MyBase.ConvertFrom(context, culture, value)
    End Function

    ''' <summary>
    ''' No conversion back to a client List is offered, so both To methods simply defer to
    ''' TypeConverter.
    ''' </summary>
    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function
End Class
