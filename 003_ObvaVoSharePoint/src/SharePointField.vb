Imports System.Windows.Forms
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.ComponentModel

''' <summary>
''' Describes a Field-Object
''' </summary>
''' <remarks>
''' Describes the value of a Field in comparison to a ListItem, Document or ListDocument.
''' </remarks>
<ComClass("da45e712-03c4-4ea8-acfc-b149b18d0aff", _
     "b4dc9e72-07a1-4b71-8971-9bcdbb301e0d", _
     "17bca75b-1d92-4de7-ac5c-77529794148d"), _
ToolboxBitmap(GetType(SharePointField)),
TypeConverter(GetType(SharePointFieldConverter))> Public Class SharePointField
    ''' <summary>
    ''' COM clients bind to these IDs. They must stay equal to the strings in the Guid and
    ''' ComClass attributes above.
    ''' </summary>
    Public Const ClassId As String = "da45e712-03c4-4ea8-acfc-b149b18d0aff"
    Public Const InterfaceId As String = "b4dc9e72-07a1-4b71-8971-9bcdbb301e0d"
    Public Const EventsId As String = "17bca75b-1d92-4de7-ac5c-77529794148d"

    <EditorBrowsable(EditorBrowsableState.Never), _
    ComRegisterFunction()> Private Overloads Shared Sub Register(ByVal t As System.Type)
        ComRegistration.RegisterControl(t, "103")

    End Sub
    <EditorBrowsable(EditorBrowsableState.Never), _
    ComUnregisterFunction()> _
    Private Overloads Shared Sub Unregister(ByVal t As System.Type)
        ComRegistration.UnregisterControl(t)
    End Sub
    ''' <summary>
    ''' The field's name
    ''' </summary>
    Private _InternalName As String = ""

    ''' <summary>
    ''' The field's name
    ''' </summary>
    Private _Title As String = ""

    ''' <summary>
    ''' The field's value
    ''' </summary>
    Private _Value As String = ""

    ''' <summary>
    ''' Proves, whether a the field can be deleted
    ''' </summary>
    Private _CanBeDeleted As Boolean = False


    ''' <summary>
    ''' The fields description
    ''' </summary>
    Private _Description As String = ""

    ''' <summary>
    ''' Creates a Field-Object without any value
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Creates a Field-Object and defines the value for this object
    ''' </summary>
    ''' <param name="InternalName">Internal name of the field</param>
    ''' <param name="Value">The value of the field</param>
    ''' <remarks>
    ''' This sub creates a new field-object and defines the value and name for this object
    ''' </remarks>
    Public Sub New(ByVal InternalName As String, ByVal Value As String)

        Me.InternalName = InternalName
        Me.Value = Value
    End Sub

    ''' <summary>
    ''' Creates a Field-Object and defines the value for this object
    ''' </summary>
    ''' <param name="Field">The SharePoint-Field</param>
    ''' <remarks>
    ''' This sub creates a new field-object and defines the value and name for this object
    ''' </remarks>
    Sub New(ByVal Field As Microsoft.SharePoint.Client.Field)
        ' Properties are copied in order, and an exception from any of them is swallowed,
        ' leaving the rest at their defaults. For example, if Description was not loaded with
        ' the client context, CanBeDeleted and InternalName are set but Description, Title and
        ' Value stay empty.
        Try
            With Field
                ' Written to the backing field because CanBeDeleted has no setter. This
                ' constructor is the only place it gets a value.
                _CanBeDeleted = .CanBeDeleted
                _InternalName = .InternalName
                _Description = .Description
                _Title = .Title
                ' Value receives the field's default value, not a value taken from any list
                ' item.
                _Value = .DefaultValue
            End With
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Creates a Field-Object and defines the value for this object
    ''' </summary>
    ''' <param name="ValueObject">The SharePoint-Field</param>
    ''' <remarks>
    ''' This sub creates a new field-object and defines the value and name for this object
    ''' </remarks>
    Sub New(ByVal ValueObject As KeyValuePair(Of String, String))

        ' Only the name and the text value are taken, so Title and Description stay empty and
        ' CanBeDeleted stays False.
        Try
            _Value = ValueObject.Value
            _InternalName = ValueObject.Key
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Holds the field's internal name
    ''' </summary>
    ''' <value>The fields name</value>
    ''' <returns>The fields name</returns>
    Public Property InternalName() As String
        Get
            Return _InternalName
        End Get
        Set(ByVal value As String)
            _InternalName = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the field's title
    ''' </summary>
    Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(ByVal value As String)
            _Title = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the field's value
    ''' </summary>
    ''' <returns>The field's value</returns>
    ''' <remarks>
    ''' The "Value aspect of a field"
    ''' </remarks>
    Public Property Value() As String
        Get
            Return _Value
        End Get
        Set(ByVal value As String)
            _Value = value
        End Set
    End Property


    ''' <summary>
    ''' Holds, whether the field can be deleted in SharePoint
    ''' </summary>
    ''' <remarks>
    ''' May help with clean-up-functions
    ''' </remarks>
    Public ReadOnly Property CanBeDeleted() As Boolean
        Get
            Return _CanBeDeleted
        End Get
    End Property

    ''' <summary>
    ''' Holds the description of this field
    ''' </summary>
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property
End Class

<ComVisible(False)> Public Class SharePointFieldConverter

    Inherits TypeConverter
    Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
        If sourceType Is GetType(Microsoft.SharePoint.Client.FieldCollection) Then
            Return True
        ElseIf sourceType Is GetType(Microsoft.SharePoint.Client.ListItem) Then
            Return True
        End If
        Return MyBase.CanConvertFrom(context, sourceType)
    End Function

    Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
        ' The second test compares the full type name as text, where "+" marks a nested type.
        ' Renaming the namespace, the class or the nested _SharePointField type stops it
        ' matching.
        If destinationType.Equals(GetType(SharePointField())) Then
            Return True
        ElseIf destinationType.FullName = "ObvaVo.SharePoint.SharePointField+_SharePointField[]" Then
            Return True
        End If
        Return MyBase.CanConvertTo(context, destinationType)
    End Function

    Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object

        Try
            ' Types are matched exactly with Is, so a subclass of FieldCollection or ListItem
            ' is not handled by either branch.
            If value.GetType Is GetType(Microsoft.SharePoint.Client.FieldCollection) Then
                Dim fdc As New SharePointFieldCollection
                For Each f As Microsoft.SharePoint.Client.Field In CType(value, Microsoft.SharePoint.Client.FieldCollection)
                    ' Fields are keyed by internal name, so a second field with the same name
                    ' throws. The catch then discards the partly filled collection and hands
                    ' the value to the base class.
                    fdc.Add(New SharePointField(f), f.InternalName)
                Next
                Return fdc
            ElseIf value.GetType Is GetType(Microsoft.SharePoint.Client.ListItem) Then
                Dim fdc As New SharePointFieldCollection
                ' FieldValuesAsText must have been loaded. Each pair holds a field's internal
                ' name and its value as text.
                For Each kvp As KeyValuePair(Of String, String) In CType(value, Microsoft.SharePoint.Client.ListItem).FieldValuesAsText.FieldValues
                    fdc.Add(New SharePointField(kvp), kvp.Key)
                Next

                Return fdc
            End If
            Return MyBase.ConvertFrom(context, culture, value)
        Catch ex As Exception

            ' Every failure ends here, including a Nothing value. For these source types the
            ' base class throws NotSupportedException.
            Return MyBase.ConvertFrom(context, culture, value)
        End Try
    End Function

    Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As System.Object
        Try
            If TypeOf (value) Is SharePointFieldCollection AndAlso (destinationType Is GetType(SharePointField()) OrElse destinationType.FullName = "ObvaVo.SharePoint.SharePointField+_SharePointField[]") Then
                Dim items As New List(Of SharePointField)
                For Each sf As SharePointField In CType(value, SharePointFieldCollection)
                    items.Add(sf)
                Next
                Return items.ToArray
            ElseIf TypeOf (value) Is SharePointFieldCollection AndAlso destinationType Is GetType(FieldValue()) Then
                ' For a FieldValue array, only InternalName and Value are carried into the array,
                ' in collection order. Title, Description and CanBeDeleted are dropped.
                Dim fields As New List(Of FieldValue)
                For Each sf As SharePointField In CType(value, SharePointFieldCollection)
                    fields.Add(New FieldValue(sf.InternalName, sf.Value))
                Next
                Return fields.ToArray
            End If
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        Catch ex As Exception
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Try
    End Function

End Class
