Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.InteropServices

''' <summary>
''' Describes a Field-Collection
''' </summary>
''' <remarks>
''' Can hold a group of fields
''' </remarks>
<ComClass("33b0a47c-2f3e-4441-aeb8-b8d7f7d645d4", _
         "30261b1b-53be-4cc3-b454-77d15468f358", _
         "c584e99d-6f22-4a23-b4c7-b10c3c85c540"), _
ToolboxBitmap(GetType(SharePointFieldCollection))> Public Class SharePointFieldCollection
    ''' <summary>
    ''' COM clients bind to these IDs. They must stay equal to the strings in the Guid and
    ''' ComClass attributes above.
    ''' </summary>
    Public Const ClassId As String = "33b0a47c-2f3e-4441-aeb8-b8d7f7d645d4"
    Public Const InterfaceId As String = "30261b1b-53be-4cc3-b454-77d15468f358"
    Public Const EventsId As String = "c584e99d-6f22-4a23-b4c7-b10c3c85c540"
    <EditorBrowsable(EditorBrowsableState.Never), ComRegisterFunction()> _
    Private Overloads Shared Sub Register(ByVal t As Type)
        ComRegistration.RegisterControl(t, "103")
    End Sub

    <EditorBrowsable(EditorBrowsableState.Never), ComUnregisterFunction()> _
    Private Overloads Shared Sub Unregister(ByVal t As Type)
        ComRegistration.UnregisterControl(t)
    End Sub


    ''' <summary>
    ''' Positions in this collection start at 1. Keys are compared case-insensitively and must
    ''' be unique.
    ''' </summary>
    Dim m_Collection As New Collection()

    ''' <summary>
    ''' Creates a SharePoitFieldCollection-Object
    ''' </summary>
    ''' <remarks>Holds a collection of fields</remarks>
    Sub New()

    End Sub

    ''' <summary>
    ''' Creates a SharePoitFieldCollection-Object out of an other one
    ''' </summary>
    Sub New(ByVal Fields As SharePointFieldCollection)
        ' Every field is keyed again by its InternalName. If two share a name, Add throws to
        ' the caller. A Nothing source also throws.
        For Each fld As SharePointField In Fields
            Add(fld, fld.InternalName)
        Next
    End Sub

    ''' <summary>
    ''' Adds an item to the collection
    ''' </summary>
    ''' <param name="Item">SharePointField</param>
    ''' <param name="Key">The key. Set it to "Title" to address a value in the collection by FieldValuesAsTextByTitle</param>
    Sub Add(ByRef Item As SharePointField, Optional ByRef Key As String = Nothing, _
        Optional ByRef Before As Object = Nothing, Optional ByRef After As Object = Nothing)
        ' COM callers that omit an optional argument pass Missing. It becomes Nothing so
        ' Collection.Add treats it as absent.
        If TypeOf Before Is System.Reflection.Missing Then
            Before = Nothing
        End If
        If TypeOf After Is System.Reflection.Missing Then
            After = Nothing
        End If
        m_Collection.Add(Item, Key, Before, After)
    End Sub

    ''' <summary>
    ''' Counts the items in the collection
    ''' </summary>
    ''' <returns>count of items</returns>
    Function Count() As Integer
        Count = m_Collection.Count()
    End Function

    ''' <summary>
    ''' Accesses an item in the collection
    ''' </summary>
    ''' <param name="Index">The index-number</param>
    ''' <returns>The item on index-position</returns>
    Function Item(ByRef Index As Object) As SharePointField
        ' Accepts a key string as well as a 1-based position. An unknown key or an
        ' out-of-range position throws.
        Item = m_Collection.Item(Index)
    End Function

    ''' <summary>
    ''' Removes an item from the collection
    ''' </summary>
    ''' <param name="Index">The index-number of the item to remove</param>
    Sub Remove(ByRef Index As Object)
        ' Removal is by position only. The index goes through CInt, so a non-numeric key
        ' string throws.
        m_Collection.Remove(CInt(Index))
    End Sub

    Public ReadOnly Property Defaultprop(ByVal Index As Object) As SharePointField
        Get
            Return Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Lets For Each iterate the collection, as the copy constructor and the field converter
    ''' do.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator
        Return m_Collection.GetEnumerator()
    End Function

End Class
