' Keeps an ordered list of SharePointContentType objects in a Visual Basic Collection and exposes
' add, count, lookup, removal and enumeration in a form COM clients can call. Entries can be found
' by 1-based position or by the optional string key given to Add. Defaultprop and GetEnumerator
' both work on that same underlying collection.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.InteropServices

''' <summary>
''' Describes a ContentType-Collection
''' </summary>
''' <remarks>
''' Has only basic properties
''' </remarks>
<ComClass("932af26a-2ce2-4799-b785-581cb757df63", _
         "aa04fddd-84ae-4199-a011-227a201534ee", _
         "cbb49164-cf70-4390-a13c-2fb12ac5bd89"), _
ToolboxBitmap(GetType(SharePointContentTypeCollection))> Public Class SharePointContentTypeCollection
    Public Const ClassId As String = "932af26a-2ce2-4799-b785-581cb757df63"
    Public Const InterfaceId As String = "aa04fddd-84ae-4199-a011-227a201534ee"
    Public Const EventsId As String = "cbb49164-cf70-4390-a13c-2fb12ac5bd89"
    <ComRegisterFunction(), EditorBrowsable(EditorBrowsableState.Never)> _
    Private Overloads Shared Sub Register(ByVal t As Type)
        ComRegistration.RegisterControl(t, "103")
    End Sub

    <ComUnregisterFunction(), EditorBrowsable(EditorBrowsableState.Never)> _
    Private Overloads Shared Sub Unregister(ByVal t As Type)
        ComRegistration.UnregisterControl(t)
    End Sub

    Dim m_Collection As New Collection()

    Sub Add(ByRef Item As SharePointContentType, Optional ByRef Key As String = Nothing, _
        Optional ByRef Before As Object = Nothing, Optional ByRef After As Object = Nothing)
        ' COM callers that leave out an optional argument pass Missing, which is turned into
        ' Nothing so that Collection.Add treats Before and After as not given. Adding a key that
        ' already exists makes Add throw.
        If TypeOf Before Is System.Reflection.Missing Then
            Before = Nothing
        End If
        If TypeOf After Is System.Reflection.Missing Then
            After = Nothing
        End If
        m_Collection.Add(Item, Key, Before, After)
    End Sub
    Function Count() As Integer
        Count = m_Collection.Count()
    End Function

    Function Item(ByRef Index As Object) As SharePointContentType
        ' Index may be a 1-based position or a key. After Add(a, "x") and then Add(b), both
        ' Item(1) and Item("x") return a, and Item(2) returns b.
        Item = m_Collection.Item(Index)
    End Function

    Sub Remove(ByRef Index As Object)
        ' Index is passed through CInt, so removal works by position only and a key cannot be used
        ' here.
        m_Collection.Remove(CInt(Index))
    End Sub

    Public ReadOnly Property Defaultprop(ByVal Index As Object) As SharePointContentType
        Get
            Return Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Exposing the collection's enumerator lets For Each loops run over the items in their stored
    ''' order.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator
        Return m_Collection.GetEnumerator()
    End Function
End Class
