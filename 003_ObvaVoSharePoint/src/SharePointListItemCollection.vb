' Gives COM and .NET callers a keyed, 1-based list of SharePointListItem objects. Every operation
' passes straight through to one private Visual Basic Collection created in the constructor.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
''' <summary>
''' The attribute takes the GUIDs as literals rather than the constants below, so the two copies
''' must be edited together to stay identical.
''' </summary>
<ComClass("dccbb502-98ed-4677-972c-c92dd91167da", "ee7f8ca1-7106-4193-b9fd-5f42f35af16c", "bcb66817-e303-4d68-bc80-4419092d850a"), _
 ToolboxBitmap(GetType(SharePointListItemCollection))> _
Public Class SharePointListItemCollection

    Public Const ClassId As String = "dccbb502-98ed-4677-972c-c92dd91167da"
    Public Const InterfaceId As String = "ee7f8ca1-7106-4193-b9fd-5f42f35af16c"
    Public Const EventsId As String = "bcb66817-e303-4d68-bc80-4419092d850a"

#Region "COM-Register Routines"
    <ComRegisterFunction(), EditorBrowsable(EditorBrowsableState.Never)> _
    Private Shared Sub Register(ByVal t As Type)
        ComRegistration.RegisterControl(t, "103")
    End Sub

    <ComUnregisterFunction(), EditorBrowsable(EditorBrowsableState.Never)> _
    Private Shared Sub Unregister(ByVal t As Type)
        ComRegistration.UnregisterControl(t)
    End Sub
#End Region

#Region "Localized Members"
    Private m_Collection As Collection
#End Region

    Public Sub New()
        m_Collection = New Collection
    End Sub

    ''' <summary>
    ''' The item is stored under the optional key, which must be unique in the collection. COM
    ''' clients that omit Before or After pass Reflection.Missing, which Collection.Add would take
    ''' as a real position, so it is turned into Nothing first. Collection.Add still throws if both
    ''' are given.
    ''' </summary>
    Public Sub Add(ByRef Item As SharePointListItem, _
                            Optional ByRef Key As String = Nothing, _
                            Optional ByRef Before As Object = Nothing, _
                            Optional ByRef After As Object = Nothing)
        If TypeOf Before Is Reflection.Missing Then Before = Nothing
        If TypeOf After Is Reflection.Missing Then After = Nothing
        m_Collection.Add(Item, Key, Before, After)
    End Sub

    Public Function Count() As Integer
        Return m_Collection.Count
    End Function

    ''' <summary>
    ''' Index is either a 1-based position or a key passed to Add. The Collection returns Object,
    ''' which is converted here to SharePointListItem.
    ''' </summary>
    Public Function Item(ByRef Index As Object) As SharePointListItem
        Return m_Collection.Item(Index)
    End Function

    Public Sub Remove(ByRef Index As Object)
        ' Removal works by position only. CInt turns "2" into 2, while a key string that is not
        ' numeric throws in the conversion.
        m_Collection.Remove(CInt(Index))
    End Sub

    ''' <summary>
    ''' Lets callers write items(1) or items("key") without naming a member, deferring to Item.
    ''' </summary>
    Default ReadOnly Property Defaultprop(ByVal Index) As SharePointListItem
        Get
            Return Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' For Each walks the items in insertion order, or in the order set through Before and After.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator
        Return m_Collection.GetEnumerator
    End Function

End Class
