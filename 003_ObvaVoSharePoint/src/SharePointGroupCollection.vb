' Wraps a VB Collection of SharePointGroup objects in a COM-visible class so COM clients can add,
' look up, count, remove and enumerate groups. The constructor that takes a client GroupCollection
' copies each group's Id, LoginName and Description into a new SharePointGroup keyed by its login
' name, and Item then accepts either that key or a 1-based position.
Imports Microsoft.InteropFormTools
Imports System.ComponentModel
Imports Microsoft.SharePoint.Client

<ComClass(SharePointGroupCollection.ClassId, SharePointGroupCollection.InterfaceId, SharePointGroupCollection.EventsId), _
DefaultProperty("Item"), _
ToolboxBitmap(GetType(SharePointGroupCollection))> _
Public Class SharePointGroupCollection

#Region "COMRegition"
    Public Const ClassId As String = "93b15667-cba1-471c-93b3-71f10883aca8"
    Public Const InterfaceId As String = "621d469a-91d8-4a59-b8e6-649c96208536"
    Public Const EventsId As String = "afa458b9-cc1b-4abf-9b5d-fedbf60db775"

    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never),
     System.Runtime.InteropServices.ComRegisterFunction()> _
    Private Shared Sub Register(ByVal t As System.Type)
        ComRegistration.RegisterControl(t, "103")
    End Sub
    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never), _
        System.Runtime.InteropServices.ComUnregisterFunction()> _
    Private Shared Sub Unregister(ByVal t As System.Type)
        ComRegistration.UnregisterControl(t)
    End Sub
#End Region

    ''' <summary>
    ''' Backing store; its positions are 1-based and each key may appear only once.
    ''' </summary>
    Private m_Collection As New Collection

    Public Enum RoleType
        None = 0
        Guest = 1
        Reader = 2
        Contributor = 3
        WebDesigner = 4
        Administrator = 5
    End Enum

    Public Sub New()

    End Sub
    Public Sub New(ByVal Groups As Microsoft.SharePoint.Client.GroupCollection)
        ' Any exception, such as a second group with the same LoginName hitting a duplicate key,
        ' ends the copy silently and keeps the groups added before it.
        Try
            For Each Gr As Microsoft.SharePoint.Client.Group In Groups
                Add(New SharePointGroup(Gr.Id, Gr.LoginName, Gr.Description), Gr.LoginName)
            Next
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Add(ByRef Item As SharePointGroup, Optional ByRef Key As String = Nothing, Optional ByRef Before As Object = Nothing, Optional ByRef After As Object = Nothing)
        ' COM callers that omit an optional argument pass Missing; turning it into Nothing makes
        ' Collection.Add treat Before and After as not given.
        If TypeOf Before Is System.Reflection.Missing Then Before = Nothing
        If TypeOf After Is System.Reflection.Missing Then After = Nothing
        m_Collection.Add(Item, Key, Before, After)
    End Sub

    Public Function Count() As Integer
        Return m_Collection.Count
    End Function
    Public Function Item(ByRef Index As Object) As SharePointGroup
        Return DirectCast(m_Collection.Item(Index), SharePointGroup)
    End Function

    Public Sub Remove(ByRef Index As Object)
        ' CInt makes this remove by 1-based position only; a non-numeric key string cannot be used
        ' here as it can in Item.
        m_Collection.Remove(CInt(Index))
    End Sub

    Public ReadOnly Property Defaultprop(ByVal Index As Object) As SharePointGroup
        Get
            Return Item(Index)
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator
        Return m_Collection.GetEnumerator
    End Function
End Class
