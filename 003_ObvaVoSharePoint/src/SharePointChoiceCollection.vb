' Wraps a Visual Basic Collection of strings as a COM-visible class, so COM clients can list the
' choices of a SharePoint choice field. The FieldChoice constructor loads every choice through
' Add. Item, Defaultprop and For Each read the entries back, and Remove deletes them by position.
Imports Microsoft.SharePoint.Client

<System.Drawing.ToolboxBitmap(GetType(ObvaVo.SharePoint.SharePointChoiceCollection))> _
<ComClass(SharePointChoiceCollection.ClassId, SharePointChoiceCollection.InterfaceId, SharePointChoiceCollection.EventsId)> _
Public Class SharePointChoiceCollection

  Public Const ClassId As String = "b1322843-2042-4891-89ba-1c75cc23f431"
  Public Const InterfaceId As String = "a6758f8c-0f6e-4c43-a295-7dfc1129f9c0"
  Public Const EventsId As String = "40146b05-7507-4c27-a2f8-9459c1c536a6"

  Private m_Collection As New Collection()

  <System.Runtime.InteropServices.ComRegisterFunction()> _
  <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
  Private Shared Sub Register(ByVal t As Type)
    ' Called by the COM register function when the assembly is registered; Unregister undoes it.
    ComRegistration.RegisterControl(t, "103")
  End Sub

  <System.Runtime.InteropServices.ComUnregisterFunction()> _
  <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
  Private Shared Sub Unregister(ByVal t As Type)
    ComRegistration.UnregisterControl(t)
  End Sub

  Public Sub New()
  End Sub

  ''' <summary>
  ''' Each choice is its own key. A choice whose key is already taken (keys ignore letter case) is
  ''' added without a key. A null field or choices that are not loaded throw to the caller.
  ''' </summary>
  Public Sub New(ByVal FieldChoice As FieldChoice)
    For Each choice As String In FieldChoice.Choices
      If m_Collection.Contains(choice) Then
        Add(choice)
      Else
        Add(choice, choice)
      End If
    Next
  End Sub

  ''' <summary>
  ''' A COM caller that omits Before or After passes System.Reflection.Missing. Turning it into
  ''' Nothing makes the inner collection treat the argument as not given.
  ''' </summary>
  Public Sub Add(ByRef Item As String, Optional ByRef Key As String = Nothing, Optional ByRef Before As Object = Nothing, Optional ByRef After As Object = Nothing)
    If TypeOf Before Is System.Reflection.Missing Then
      Before = Nothing
    End If
    If TypeOf After Is System.Reflection.Missing Then
      After = Nothing
    End If
    m_Collection.Add(Item, Key, Before, After)
  End Sub

  Public Function Count() As Integer
    Return m_Collection.Count
  End Function

  ''' <summary>
  ''' Index may be a 1-based position or a key string, so Item(1) and Item("Ja") both work when "Ja"
  ''' was added as its own key.
  ''' </summary>
  Public Function Item(ByRef Index As Object) As String
    Return CStr(m_Collection.Item(Index))
  End Function
  Public Sub Remove(ByRef Index As Object)
    ' Only a position removes an entry: the index goes through CInt, so "3" removes the third item
    ' and a key string is not looked up.
    m_Collection.Remove(CInt(Index))
  End Sub

  Public ReadOnly Property Defaultprop(ByVal Index As Object) As String
    Get
      Return Item(Index)
    End Get
  End Property

  Public Function GetEnumerator() As System.Collections.IEnumerator
    Return m_Collection.GetEnumerator
  End Function
End Class
