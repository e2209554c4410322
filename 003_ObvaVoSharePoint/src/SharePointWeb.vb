' Copies the Title of a SharePoint client object model Web into a plain object that COM clients
' can use. The constructor that takes a Web reads its Title once and keeps no reference to the
' Web, so later changes to the Web are not reflected. SharePointWebConverter creates these
' snapshots from Web objects and offers no conversion back.
Option Strict Off

Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports Microsoft.SharePoint.Client

<Microsoft.VisualBasic.ComClass("6926613b-238d-41e8-82d7-6869f6b18027", "cf5e0cf0-019f-4b15-9ba6-3ee8721e9f1e", "eff92786-24cb-4f1e-9fe4-ef9d6463b609")> _
<System.ComponentModel.TypeConverter(GetType(SharePointWebConverter))> _
<ToolboxBitmap(GetType(SharePointWeb))> _
Public Class SharePointWeb
#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "6926613b-238d-41e8-82d7-6869f6b18027"
    Public Const InterfaceId As String = "cf5e0cf0-019f-4b15-9ba6-3ee8721e9f1e"
    Public Const EventsId As String = "eff92786-24cb-4f1e-9fe4-ef9d6463b609"

#End Region

#Region "COM Registration Function(s)"
    ' These routines perform a basic COM registration
    ' and unregistration
    <ComRegisterFunction(), EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Shared Sub Register(ByVal t As Type)
        ComRegistration.RegisterControl(t, "103")
    End Sub

    <ComUnregisterFunction(), EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Shared Sub Unregister(ByVal t As Type)
        ComRegistration.UnregisterControl(t)
    End Sub


#End Region
    Private _Title As String = ""


    Public Sub New()

    End Sub

    Public Sub New(ByVal Web As Web)
        ' If the Web's Title was not loaded through its ClientContext, reading it makes the client
        ' library throw. The exception is swallowed and Title keeps its initial value, so Title
        ' should be loaded before this constructor runs.
        Try
            With Web
                Me.Title = .Title


            End With
        Catch ex As Exception

        End Try

    End Sub

    Public Property Title As String
        Get
            Title = _Title
        End Get
        Set(Value As String)
            _Title = Value
        End Set
    End Property

End Class

<ComVisible(False)> _
Public Class SharePointWebConverter
    Inherits TypeConverter


    Public Overloads Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
        ' IsAssignableFrom also accepts types derived from Web.
        If GetType(Web).IsAssignableFrom(sourceType) Then
            Return True
        End If
        Return MyBase.CanConvertFrom(context, sourceType)
    End Function

    Public Overloads Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destinationType As Type) As Boolean
        ' Adds no destination types, so this converter cannot turn a SharePointWeb back into a
        ' Web.
        Return MyBase.CanConvertTo(context, destinationType)
    End Function

    Public Overloads Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As Globalization.CultureInfo, ByVal value As Object) As Object
        If TypeOf value Is Web Then
            ' Each conversion creates a new snapshot, so converting the same Web twice gives two
            ' independent objects.
            Return New SharePointWeb(CType(value, Web))
        Else
            Return MyBase.ConvertFrom(context, culture, value)
        End If
    End Function

    Public Overloads Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As Globalization.CultureInfo, ByVal value As Object, _
                    ByVal destinationType As Type) As Object
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function
End Class
