' Wraps a Windows Forms ColumnHeader for COM clients, passing Name, Text, Align, Width and Index
' through to it and keeping Type and Format in a SharePointColumnHeaderTag stored in its Tag. The
' parameterless constructor creates its own header with an empty tag. The other constructor wraps
' the caller's header by reference, so setting a property changes that header directly.
' SharePointViewColumnHeaderConverter either copies a wrapper into a new ColumnHeader or wraps an
' existing one. Option Strict Off lets the Align getter assign a HorizontalAlignment to the
' mirrored enum without a cast.
Option Strict Off

Imports System.Drawing
Imports System.ComponentModel
Imports System.Runtime.InteropServices

<ToolboxBitmap(GetType(SharePointViewColumnHeader))> _
<Microsoft.VisualBasic.ComClass("aaa2e219-2a41-47d0-9810-ab505e9dac8b", "f591e931-5cda-4837-a353-39ab6a335164", "3a67ae92-ae9b-4b47-9fce-004adbe9624b")> _
<ComponentModel.TypeConverter(GetType(SharePointViewColumnHeaderConverter))> _
Public Class SharePointViewColumnHeader
#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "aaa2e219-2a41-47d0-9810-ab505e9dac8b"
    Public Const InterfaceId As String = "f591e931-5cda-4837-a353-39ab6a335164"
    Public Const EventsId As String = "3a67ae92-ae9b-4b47-9fce-004adbe9624b"

#End Region

#Region "COM Registration Function(s)"
    ' These routines perform a basic COM registration
    ' and unregistration
    <ComRegisterFunction(), EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Private Shared Sub Register(ByVal t As System.Type)
        ComRegistration.RegisterControl(t, "103")
    End Sub

    <ComUnregisterFunction(), EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Private Shared Sub Unregister(ByVal t As System.Type)
        ComRegistration.UnregisterControl(t)
    End Sub
#End Region

    ''' <summary>
    ''' The wrapped header, which every property reads and writes, so it has to be set before any
    ''' property is used.
    ''' </summary>
    Private moColumnHeader As ColumnHeader
    Private _Index As Integer

    ''' <summary>
    ''' Each member takes the numeric value of the matching HorizontalAlignment, so the casts in
    ''' Align keep the meaning in both directions; for example, Right maps to
    ''' HorizontalAlignment.Right.
    ''' </summary>
    Enum ColumnHeaderAlignment
        Left = HorizontalAlignment.Left
        Right = HorizontalAlignment.Right
        Center = HorizontalAlignment.Center
    End Enum

    Public Sub New()
        moColumnHeader = New ColumnHeader()
        ' A new header gets an empty tag so that Format and Type have a SharePointColumnHeaderTag
        ' to read and write from the start.
        Dim moSharePointColumnHeaderTag As New SharePointColumnHeaderTag("", "")
        moColumnHeader.Tag = moSharePointColumnHeaderTag
    End Sub

    Public Sub New(ByVal ColumnHeader As ColumnHeader)
        Try
            ' Keeps the caller's header itself, not a copy, and adds no tag, so Format and Type
            ' only work if the header's Tag already holds a SharePointColumnHeaderTag, as headers
            ' built by the converter do.
            moColumnHeader = ColumnHeader
        Catch ex As Exception

        End Try
    End Sub

    Public Property Name As String
        Get
            Name = moColumnHeader.Name
        End Get
        Set(Value As String)
            moColumnHeader.Name = Value
        End Set
    End Property

    Public Property Text As String
        Get
            Text = moColumnHeader.Text
        End Get
        Set(Value As String)
            moColumnHeader.Text = Value
        End Set
    End Property

    Public Property Align As ColumnHeaderAlignment
        Get
            Align = moColumnHeader.TextAlign
        End Get
        Set(Value As ColumnHeaderAlignment)
            moColumnHeader.TextAlign = DirectCast(Value, HorizontalAlignment)
        End Set
    End Property

    Public Property Format As String
        Get
            ' Reads through the Tag; a Tag of another type makes the DirectCast throw
            ' InvalidCastException, and a Tag of Nothing makes the member access throw.
            Format = (DirectCast(moColumnHeader.Tag, SharePointColumnHeaderTag)).Format
        End Get
        Set(Value As String)
            DirectCast(moColumnHeader.Tag, SharePointColumnHeaderTag).Format = Value
        End Set
    End Property

    Public Property Type As String
        Get
            Type = (DirectCast(moColumnHeader.Tag, SharePointColumnHeaderTag)).Type
        End Get
        Set(Value As String)
            DirectCast(moColumnHeader.Tag, SharePointColumnHeaderTag).Type = Value
        End Set
    End Property

    Public Property Width As Integer
        Get
            Width = moColumnHeader.Width
        End Get
        Set(Value As Integer)
            moColumnHeader.Width = Value
        End Set
    End Property

    Public Property Index As Integer
        Get
            ' Index is the header's DisplayIndex, the order on screen, which can differ from the
            ' header's position in the ListView's Columns collection once columns are reordered.
            Index = moColumnHeader.DisplayIndex
        End Get
        Set(Value As Integer)
            moColumnHeader.DisplayIndex = Value
        End Set
    End Property

End Class

<ComVisible(False)> _
Public Class SharePointViewColumnHeaderConverter
    Inherits TypeConverter

    ''' <summary>
    ''' Only ColumnHeader is reported as a source type, although ConvertFrom also accepts a wrapper
    ''' and turns it into a ColumnHeader.
    ''' </summary>
    Public Overloads Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
        If sourceType Is GetType(ColumnHeader) Then
            Return True
        Else
            Return MyBase.CanConvertFrom(context, sourceType)
        End If
    End Function

    Public Overloads Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destinationType As Type) As Boolean
        ' ConvertTo turns a wrapper into a ColumnHeader and a ColumnHeader into a wrapper, each only
        ' when that type is asked for. A value that already has the asked type comes back as it is.
        If destinationType.Equals(GetType(SharePointViewColumnHeader)) Then
            Return True
        Else
            Return MyBase.CanConvertTo(context, destinationType)
        End If
    End Function

    Public Overloads Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As Globalization.CultureInfo, ByVal value As Object) As Object
        Try
            ' This compares exact types, so a subclass of either type falls through to the base
            ' converter.
            If value.GetType() Is GetType(SharePointViewColumnHeader) Then
                ' Builds a new header rather than returning the wrapped one, so the result belongs
                ' to no ListView and gets its own tag holding copies of Type and Format.
                Dim moColumnHeader As New ColumnHeader()
                Dim SharePointViewColumnHeader As SharePointViewColumnHeader = DirectCast(value, SharePointViewColumnHeader)
                moColumnHeader.Name = SharePointViewColumnHeader.Name
                moColumnHeader.Text = SharePointViewColumnHeader.Text
                moColumnHeader.TextAlign = SharePointViewColumnHeader.Align
                Dim moSharePointColumnHeaderTag As New SharePointColumnHeaderTag(SharePointViewColumnHeader.Type, SharePointViewColumnHeader.Format)
                moColumnHeader.Tag = moSharePointColumnHeaderTag
                moColumnHeader.Width = SharePointViewColumnHeader.Width
                moColumnHeader.DisplayIndex = SharePointViewColumnHeader.Index
                SharePointViewColumnHeader = Nothing
                Return moColumnHeader
            ElseIf value.GetType() Is GetType(ColumnHeader) Then
                Return New SharePointViewColumnHeader(DirectCast(value, ColumnHeader))
            Else
                Return MyBase.ConvertFrom(context, culture, value)
            End If
        Catch ex As Exception
            ' Any failure while copying, such as a wrapper whose header has no tag, hands the
            ' value to the base converter instead of passing on the original exception.
            Return MyBase.ConvertFrom(context, culture, value)
        End Try
    End Function

    Public Overloads Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As Globalization.CultureInfo, ByVal value As Object, _
                ByVal destinationType As Type) As Object
        Try
            ' Repeats the copy done in ConvertFrom; the collection's Add goes through this path,
            ' so the header it inserts is a new one built from the wrapper's values.
            If TypeOf value Is SharePointViewColumnHeader AndAlso destinationType Is GetType(ColumnHeader) Then
                Dim moColumnHeader As New ColumnHeader()
                Dim SharePointViewColumnHeader As SharePointViewColumnHeader = DirectCast(value, SharePointViewColumnHeader)
                moColumnHeader.Name = SharePointViewColumnHeader.Name
                moColumnHeader.Text = SharePointViewColumnHeader.Text
                moColumnHeader.TextAlign = SharePointViewColumnHeader.Align
                Dim moSharePointColumnHeaderTag As New SharePointColumnHeaderTag(SharePointViewColumnHeader.Type, SharePointViewColumnHeader.Format)
                moColumnHeader.Tag = moSharePointColumnHeaderTag
                moColumnHeader.Width = SharePointViewColumnHeader.Width
                moColumnHeader.DisplayIndex = SharePointViewColumnHeader.Index
                SharePointViewColumnHeader = Nothing
                Return moColumnHeader
            ElseIf TypeOf value Is ColumnHeader AndAlso destinationType Is GetType(SharePointViewColumnHeader) Then

                ' Wraps the header by reference; the collection's Item and its enumerator use this
                ' path, so changes made through the returned wrapper appear on the ListView
                ' column.
                Return New SharePointViewColumnHeader(DirectCast(value, ColumnHeader))
            ElseIf destinationType.IsInstanceOfType(value) Then
                Return value
            Else
                Return MyBase.ConvertTo(context, culture, value, destinationType)
            End If
        Catch ex As Exception
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Try
    End Function

End Class
