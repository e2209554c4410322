' Holds one taxonomy term as three strings: its ID, its display text and its parent's ID. The
' class is exposed to COM, with register and unregister hooks run at registration. A term can be
' built empty, from the three strings, or from a tree node whose Tag holds the ID and whose
' parent's Tag holds the parent ID. Every field starts as an empty string.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Runtime.InteropServices

<ComClass(SharePointTaxonomyValue.ClassId, SharePointTaxonomyValue.InterfaceId, SharePointTaxonomyValue.EventsId)> _
<ToolboxBitmap(GetType(SharePointTaxonomyValue))> _
<System.ComponentModel.TypeConverter(GetType(SharePointFieldConverter))> _
Public Class SharePointTaxonomyValue

#Region "COM GUIDs"
    Public Const ClassId As String = "88daf57b-c2d8-44a0-86f0-486e9c624c7c"
    Public Const InterfaceId As String = "eea4299e-57a8-4f94-a444-322aa07b7f83"
    Public Const EventsId As String = "c4d3238b-3e76-4869-8460-9f2cef1ce2e4"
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

    ''' <summary>
    ''' Goes through the property setters, which store each value as given, Nothing included.
    ''' </summary>
    Public Sub New(ByVal termID As String, ByVal termText As String, ByVal termIDParent As String)
        MyBase.New()
        Me.TermID = termID
        Me.TermText = termText
        Me.TermIDParent = termIDParent
    End Sub

    ''' <summary>
    ''' A node with no parent is a root, so its parent ID is "". When the node's Tag is Nothing,
    ''' ToString throws before any field is set, and all three fields stay "". When only the
    ''' parent's Tag is Nothing, the ID and text are kept and the parent ID stays "".
    ''' </summary>
    Public Sub New(ByVal TaxonomyNode As Windows.Forms.TreeNode)
        MyBase.New()
        Try
            Me._termID = TaxonomyNode.Tag.ToString
            Me._termText = TaxonomyNode.Text
            If TaxonomyNode.Parent Is Nothing Then Me._termIDParent = "" Else Me._termIDParent = TaxonomyNode.Parent.Tag.ToString
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Defaulting to "" means an unset term reads as empty instead of Nothing.
    ''' </summary>
    Private _termID As String = ""
    Public Property TermID() As String
        Get
            Return _termID
        End Get
        Set(ByVal value As String)
            _termID = value
        End Set
    End Property

    Private _termIDParent As String = ""
    Public Property TermIDParent() As String
        Get
            Return _termIDParent
        End Get
        Set(ByVal value As String)
            _termIDParent = value
        End Set
    End Property

    Private _termText As String = ""
    Public Property TermText() As String
        Get
            Return _termText
        End Get
        Set(ByVal value As String)
            _termText = value
        End Set
    End Property
End Class
