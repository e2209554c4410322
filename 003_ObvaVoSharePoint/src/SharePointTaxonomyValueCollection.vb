' Flattens a tree of nodes into a COM-visible list of taxonomy terms kept in a VB Collection. The
' node constructor walks every descendant of the given node, but not the node itself. Each term is
' keyed by its ID when it can be, so callers can look a term up by ID string or by its 1-based
' position through Item or the default property. Enumeration is handed straight to the inner
' Collection.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Runtime.InteropServices

<ComClass(SharePointTaxonomyValueCollection.ClassId, SharePointTaxonomyValueCollection.InterfaceId, SharePointTaxonomyValueCollection.EventsId)> _
<ToolboxBitmap(GetType(SharePointTaxonomyValueCollection))> _
Public Class SharePointTaxonomyValueCollection

#Region "COM GUIDs"
    Public Const ClassId As String = "a10f1f40-7737-4653-9ac9-9bcfbe3b87f2"
    Public Const InterfaceId As String = "9c1e122e-ef81-4448-a976-3c479f024467"
    Public Const EventsId As String = "97903b98-fad2-4f23-a7cb-67a4bfb21d67"
#End Region

    ' Register function
    <ComRegisterFunction(), EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Private Shared Sub Register(ByVal t As Type)
        ComRegistration.RegisterControl(t, "103")
    End Sub

    ' Unregister function 
    <ComUnregisterFunction(), EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Private Shared Sub Unregister(ByVal t As Type)
        ComRegistration.UnregisterControl(t)
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal TaxonomyNode As Windows.Forms.TreeNode)
        MyBase.New()
        Try
            AddTaxonomyNodes(TaxonomyNode)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Walks depth-first and adds each child before its own children. For a root with children A
    ''' (which has child A1) and B, the order is A, A1, B, at positions 1, 2 and 3. Any exception
    ''' other than the duplicate-key one ends the loop for that level only, and the caller's level
    ''' carries on.
    ''' </summary>
    Private Sub AddTaxonomyNodes(ByVal TaxonomyNode As Windows.Forms.TreeNode)
        Try
            With TaxonomyNode
                For Each node As Windows.Forms.TreeNode In .Nodes
                    ' Keying by Tag lets Item find a term by its ID. A repeated ID makes
                    ' Collection.Add throw, so that term, like one with no Tag, is added without a key.
                    Dim stKey As String = Nothing
                    If (Not (node.Tag Is Nothing)) Then stKey = node.Tag.ToString
                    Dim term As New SharePointTaxonomyValue(node)
                    Try
                        Me.Add(term, stKey, Nothing, Nothing)
                    Catch ex As ArgumentException
                        Me.Add(term, Nothing, Nothing, Nothing)
                    End Try
                    AddTaxonomyNodes(node)
                Next
            End With
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The VB Collection is 1-based and matches its string keys without regard to case.
    ''' </summary>
    Private m_Collection As New Collection

    ''' <summary>
    ''' COM callers that leave out optional arguments may pass Missing. These are turned into
    ''' Nothing so that Collection.Add treats them as not given.
    ''' </summary>
    Public Sub Add(ByRef Item As SharePointTaxonomyValue, Optional ByRef Key As String = Nothing, Optional ByRef Before As Object = Nothing, Optional ByRef After As Object = Nothing)
        If (TypeOf Before Is System.Reflection.Missing) Then
            Before = Nothing
        End If
        If (TypeOf After Is System.Reflection.Missing) Then
            After = Nothing
        End If
        m_Collection.Add(Item, Key, Before, After)
    End Sub
    Public Function Count() As Integer
        Return m_Collection.Count
    End Function
    ''' <summary>
    ''' A numeric Index selects by 1-based position, and a string selects by key.
    ''' </summary>
    Public Function Item(ByRef Index As Object) As SharePointTaxonomyValue
        Item = CType(m_Collection.Item(Index), SharePointTaxonomyValue)
    End Function
    Public Sub Remove(ByRef Index As Object)
        ' Removal works by position only, since Index is converted to Integer.
        m_Collection.Remove(CType(Index, Integer))
    End Sub
    ''' <summary>
    ''' Delegates to Item, so both col("id") and col(1) work.
    ''' </summary>
    Default Public ReadOnly Property [Defaultprop](ByVal Index As Object) As SharePointTaxonomyValue
        Get
            defaultprop = Item(Index)
        End Get
    End Property
    ''' <summary>
    ''' Exposing the inner enumerator lets For Each run over the terms.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator
        Return m_Collection.GetEnumerator()
    End Function

End Class
