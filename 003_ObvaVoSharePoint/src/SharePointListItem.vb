' Holds one list item as its integer ID together with the SharePointFieldCollection that carries
' its field values. It is exposed to COM through ComClass and registered like the other wrappers.
Imports Microsoft.SharePoint.Client
Imports System.ComponentModel
Imports System.Runtime.InteropServices
<ComClass(SharePointListItem.ClassId, SharePointListItem.InterfaceId, SharePointListItem.EventsId)> Public Class SharePointListItem
    Public Const ClassId As String = "33606b9f-a056-4574-b06f-b69189cd6f60"
    Public Const InterfaceId As String = "bd6e93a3-ea48-44a0-9a02-e271fb4afb03"
    Public Const EventsId As String = "4240300b-d2d0-4758-a698-227699bc0016"

#Region "COM-Register Function"
    <EditorBrowsable(EditorBrowsableState.Never), System.Runtime.InteropServices.ComRegisterFunctionAttribute()> Private Shared Sub Register(ByVal t As Type)
        ObvaVo.SharePoint.ComRegistration.RegisterControl(t, "103")
    End Sub

    <EditorBrowsable(EditorBrowsableState.Never), System.Runtime.InteropServices.ComUnregisterFunctionAttribute()> Private Shared Sub Unregister(ByVal t As Type)
        ObvaVo.SharePoint.ComRegistration.UnregisterControl(t)
    End Sub
#End Region

#Region "Localized Members"
    ''' <summary>
    ''' Stays 0, and Fields stays Nothing, when the parameterless constructor is used.
    ''' </summary>
    Private _Id As Integer = 0
    Private _Fields As SharePointFieldCollection = Nothing
#End Region

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Needs a non-Nothing collection that holds a field keyed "ID", whose Value is converted to
    ''' Integer for Id. Id is set first, so if that lookup or conversion throws, the constructor
    ''' fails before Fields is stored. Id is a copy, so later edits to the ID field do not change
    ''' it.
    ''' </summary>
    Public Sub New(ByVal Fields As SharePointFieldCollection)
        Me.Id = Fields.Item("ID").Value
        Me.Fields = Fields
    End Sub

#Region "Properties"
    <ComVisible(True)> _
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property
    <ComVisible(True)> _
    Public Property Fields() As SharePointFieldCollection
        Get
            Return _Fields
        End Get
        Set(ByVal value As SharePointFieldCollection)
            _Fields = value
        End Set
    End Property
#End Region

End Class
