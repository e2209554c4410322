' Presents a ListView's ColumnHeaderCollection to COM clients as a keyed, indexable collection of
' SharePointViewColumnHeader wrappers. It must be built with the ColumnHeaderCollection
' constructor, because every member works on that stored reference and the parameterless
' constructor leaves it unset. Add converts a wrapper into a new ColumnHeader before inserting it.
' Item, the default property and the enumerator wrap the live headers by reference, so edits made
' through returned wrappers change the ListView directly. Every conversion goes through
' SharePointViewColumnHeaderConverter.
Option Strict On

Imports Microsoft.VisualBasic
Imports System
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Drawing

<Microsoft.VisualBasic.ComClass("27f08d39-7cc0-4266-9e24-a5ab2c040e91", "87b14b90-09e6-484a-b620-7c5c15125283", "fa1e2ef4-814a-4b61-9e4e-1988ae6c699e")> _
<ToolboxBitmap(GetType(SharePointViewColumnHeaderCollection))> _
Public Class SharePointViewColumnHeaderCollection
#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "27f08d39-7cc0-4266-9e24-a5ab2c040e91"
    Public Const InterfaceId As String = "87b14b90-09e6-484a-b620-7c5c15125283"
    Public Const EventsId As String = "fa1e2ef4-814a-4b61-9e4e-1988ae6c699e"

#End Region

#Region "COM Registration Function(s)"
    ' These routines perform a basic COM registration
    ' and unregistration
    <ComRegisterFunction(), EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Private Shared Sub Register(ByVal t As Type)
        ComRegistration.RegisterControl(t, "103")
    End Sub

    <ComUnregisterFunction(), EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Private Shared Sub Unregister(ByVal t As Type)
        ComRegistration.UnregisterControl(t)
    End Sub
#End Region
    Private m_Collection As New Collection()
    Dim moColumnHeaders As System.Windows.Forms.ListView.ColumnHeaderCollection

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Stores the reference, not a copy, so columns added to the ListView elsewhere also show up
    ''' here.
    ''' </summary>
    Public Sub New(ByVal ColumnHeaders As ListView.ColumnHeaderCollection)
        Try
            Me.moColumnHeaders = ColumnHeaders

        Catch ex As Exception

        End Try
    End Sub

    Public Sub Add(ByRef Item As SharePointViewColumnHeader, Optional ByRef Key As String = Nothing, Optional ByRef Before As Object = Nothing, Optional ByRef After As Object = Nothing)
        Dim moColumnHeader As New ColumnHeader
        ' The converter copies the wrapper's values into a new header, so later changes to Item do
        ' not reach the inserted column.
        moColumnHeader = DirectCast((New SharePointViewColumnHeaderConverter()).ConvertTo(Item, GetType(System.Windows.Forms.ColumnHeader)), System.Windows.Forms.ColumnHeader)
        ' A non-empty Key replaces the name copied from the wrapper and becomes the key that
        ' string lookups in Item, Remove and ColumnIndex match.
        If Key IsNot Nothing AndAlso Key.Length > 0 Then moColumnHeader.Name = Key
        ' COM passes Missing for omitted arguments, so it is turned into Nothing first.
        If TypeOf Before Is System.Reflection.Missing Then
            Before = Nothing
        End If
        If TypeOf After Is System.Reflection.Missing Then
            After = Nothing
        End If
        ' Before takes precedence when both are given. Example: with the column keyed "Size" at
        ' position 2, Before:="Size" inserts at 2 and pushes Size to 3, while After:="Size"
        ' inserts at 3.
        If Before IsNot Nothing Then
            Me.moColumnHeaders.Insert(ColumnIndex(Before), moColumnHeader)
        ElseIf After IsNot Nothing Then
            Me.moColumnHeaders.Insert(ColumnIndex(After) + 1, moColumnHeader)
        Else
            Me.moColumnHeaders.Add(moColumnHeader)
        End If
    End Sub

    ''' <summary>
    ''' A string is looked up as a column key, and IndexOfKey gives -1 when no column has that key,
    ''' which After turns into position 0. Any other value is converted with CInt and used as a
    ''' position.
    ''' </summary>
    Private Function ColumnIndex(ByVal Position As Object) As Integer
        If (TypeOf Position Is String) Then
            Return Me.moColumnHeaders.IndexOfKey(Position.ToString)
        End If
        Return CInt(Position)
    End Function

    Public Function Count() As Integer
        Count = Me.moColumnHeaders.Count()
    End Function

    ''' <summary>
    ''' Each call builds a new wrapper around the stored header, so two calls for the same column
    ''' return different objects that share one header. Int16 is accepted alongside Integer, while
    ''' other numeric types such as Long throw.
    ''' </summary>
    Function Item(ByRef Index As Object) As SharePointViewColumnHeader
        If (TypeOf Index Is String) Then
            Return DirectCast((New SharePointViewColumnHeaderConverter()).ConvertTo(moColumnHeaders(Index.ToString), GetType(SharePointViewColumnHeader)), SharePointViewColumnHeader)
        ElseIf (TypeOf Index Is Integer) Then
            Return DirectCast((New SharePointViewColumnHeaderConverter()).ConvertTo(moColumnHeaders(CType(Index, Integer)), GetType(SharePointViewColumnHeader)), SharePointViewColumnHeader)
        ElseIf (TypeOf Index Is Int16) Then
            Return DirectCast((New SharePointViewColumnHeaderConverter()).ConvertTo(moColumnHeaders(CType(Index, Integer)), GetType(SharePointViewColumnHeader)), SharePointViewColumnHeader)
        Else
            Throw New Exception("Ungültiger Datentyp für den Index. Nur Integer und String sind möglich")
        End If
    End Function

    Public Sub Remove(ByRef Index As Object)
        If (TypeOf Index Is String) Then

            ' A string index is resolved by key through the collection's indexer, and that header
            ' is removed.
            Me.moColumnHeaders.Remove(moColumnHeaders(Index.ToString))

        ElseIf (TypeOf Index Is Integer) Then
            Me.moColumnHeaders.Remove(moColumnHeaders(CType(Index, Integer)))

        ElseIf (TypeOf Index Is Int16) Then

            Me.moColumnHeaders.Remove(moColumnHeaders(CType(Index, Integer)))

        Else
            Throw New Exception("Ungültiger Datentyp für den Index. Nur Integer und String sind möglich")
        End If
    End Sub

    ''' <summary>
    ''' As the default property, it lets a client write cols(0) or cols("Name") instead of calling
    ''' Item.
    ''' </summary>
    Default ReadOnly Property Defaultprop(ByVal Index As Object) As SharePointViewColumnHeader
        Get
            Return Item(Index)
        End Get
    End Property

    ' Support For iteration
    Public Function GetEnumerator() As System.Collections.IEnumerator
        ' The enumerator reads the live header collection, so columns added or removed during a
        ' For Each change what it yields.
        Return New SharePointViewColumnHeaderEnum(moColumnHeaders)
    End Function
    Private Class SharePointViewColumnHeaderEnum
        Implements System.Collections.IEnumerator
        Public moColumnHeaders As ListView.ColumnHeaderCollection

        ''' <summary>
        ''' Starts before the first header so that the first MoveNext lands on index 0; Reset
        ''' returns it here.
        ''' </summary>
        Private position As Integer = -1

        Public Sub New(ByVal ColumnHeaders As ListView.ColumnHeaderCollection)
            moColumnHeaders = ColumnHeaders
        End Sub

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            position += 1

            Return position < moColumnHeaders.Count
        End Function

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            position = -1
        End Sub

        Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                Try
                    ' Reading Current before MoveNext, or after MoveNext returned False, indexes
                    ' out of range; this is reported as InvalidOperationException, the exception
                    ' IEnumerator.Current uses for that case.
                    Return DirectCast((New SharePointViewColumnHeaderConverter()).ConvertTo(moColumnHeaders(position), GetType(SharePointViewColumnHeader)), SharePointViewColumnHeader)
                Catch ex As ArgumentOutOfRangeException
                    Throw New InvalidOperationException
                End Try
            End Get
        End Property
    End Class
End Class
