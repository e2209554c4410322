Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.InteropServices

''' <summary>
''' Describes a FieldChoice-Object
''' </summary>
''' <remarks>
''' Holds the choices of an Choice-based Field
''' </remarks>
<ComClass("a4b82c87-a518-420b-88e6-72a9b45b3370", _
         "1cd4d7aa-c910-41a7-82cf-0448dea0e7ae", _
         "56837540-1c20-463f-8133-30501638688e"), _
ToolboxBitmap(GetType(SharePointFieldChoice))> Public Class SharePointFieldChoice
    ''' <summary>
    ''' COM clients bind to these IDs. They must stay equal to the strings in the Guid and
    ''' ComClass attributes above.
    ''' </summary>
    Public Const ClassId As String = "a4b82c87-a518-420b-88e6-72a9b45b3370"
    Public Const InterfaceId As String = "1cd4d7aa-c910-41a7-82cf-0448dea0e7ae"
    Public Const EventsId As String = "56837540-1c20-463f-8133-30501638688e"
    <EditorBrowsable(EditorBrowsableState.Never), ComRegisterFunction()> _
    Private Overloads Shared Sub Register(ByVal t As Type)
        ComRegistration.RegisterControl(t, "103")
    End Sub

    <EditorBrowsable(EditorBrowsableState.Never), ComUnregisterFunction()> _
    Private Overloads Shared Sub Unregister(ByVal t As Type)
        ComRegistration.UnregisterControl(t)
    End Sub

    ''' <summary>
    ''' Holds the choices
    ''' </summary>
    Private _FieldChoice As Microsoft.SharePoint.Client.FieldChoice = Nothing

    ''' <summary>
    ''' Creates an empty FieldChoice-Object
    ''' </summary>
    Sub New()

    End Sub

    ''' <summary>
    ''' Creates a FieldChoice-Object and defines the choice
    ''' </summary>
    ''' <param name="Value">The Choice-Object</param>
    Sub New(ByVal Value As Microsoft.SharePoint.Client.FieldChoice)
        ' Stores the reference it is given. Nothing is accepted and leaves the object without
        ' choices.
        FieldChoice = Value
    End Sub

    ''' <summary>
    ''' Holds an array of choices
    ''' </summary>
    Public ReadOnly Property Choices() As String()
        Get
            ' FieldChoice derives from FieldMultiChoice in the client object model, which
            ' declares Choices. With no choice object set, reading Choices
            ' throws NullReferenceException. The choices must also have been loaded through
            ' the client context.
            Return _FieldChoice.Choices
        End Get
    End Property

    ''' <summary>
    ''' Holds the actual Choice-object
    ''' </summary>
    <ComVisible(False)> _
    Public Property FieldChoice() As Microsoft.SharePoint.Client.FieldChoice
        Get
            ' Hidden from COM, so COM callers read the values through Choices instead.
            Return _FieldChoice
        End Get
        Set(ByVal value As Microsoft.SharePoint.Client.FieldChoice)
            _FieldChoice = value
        End Set
    End Property

End Class
