Imports System.ComponentModel
Imports System.Runtime.InteropServices

''' <summary>
''' Describes a Group
''' </summary>
''' <remarks>
''' Describes the SharePoint-group as context referring to certain authorizations and roles
''' </remarks>
<ComClass("3aac4ac9-7896-4381-b32b-a3474beabfe8", _
       "4d8ac990-2e2c-4ed2-b6de-f7c2d445f956", _
       "22316bc3-485e-423e-9259-558d00e526b4")> Public Class SharePointGroup
    ''' <summary>
    ''' COM clients bind to these IDs. They must stay equal to the strings in the ComClass and
    ''' Guid attributes above.
    ''' </summary>
    Public Const ClassId As String = "3aac4ac9-7896-4381-b32b-a3474beabfe8"
    Public Const InterfaceId As String = "4d8ac990-2e2c-4ed2-b6de-f7c2d445f956"
    Public Const EventsId As String = "22316bc3-485e-423e-9259-558d00e526b4"
    ''' <summary>
    ''' Runs when the assembly is registered for COM, handing the type to ComRegistration just
    ''' as the other classes do.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never), ComRegisterFunction()> _
    Private Overloads Shared Sub Register(ByVal t As Type)
        ComRegistration.RegisterControl(t, "103")
    End Sub

    <EditorBrowsable(EditorBrowsableState.Never), ComUnregisterFunction()> _
    Private Overloads Shared Sub Unregister(ByVal t As Type)
        ComRegistration.UnregisterControl(t)
    End Sub


    ''' <summary>
    ''' Until set, Id is 0 and both strings are empty. The setters store whatever they receive,
    ''' including Nothing, so the empty-string defaults hold only until the first assignment.
    ''' </summary>
    Private _Id As Integer = 0
    Private _LoginName As String = ""
    Private _Description As String = ""

    ''' <summary>
    ''' Creates a Group-object
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Creates a Group-object and defines its properties
    ''' </summary>
    ''' <param name="ID">The id of the group</param>
    ''' <param name="LoginName">The name of the group</param>
    ''' <param name="Description">The description of the group</param>
    Public Sub New(ByVal ID As Integer, ByVal LoginName As String, ByVal Description As String)
        ' Assigns through the property setters rather than the fields, so anything the setters
        ' do also applies to values passed here.
        Me.Id = ID
        Me.LoginName = LoginName
        Me.Description = Description
    End Sub
    ''' <summary>
    ''' Holds the group's id
    ''' </summary>
    ''' <value>The group's id</value>
    ''' <returns>The group's id</returns>
    <ComVisible(True)> Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal Value As Integer)
            _Id = Value
        End Set
    End Property
    ''' <summary>
    ''' Holds the group's login name
    ''' </summary>
    ''' <value>The group's login name</value>
    ''' <returns>The group's login name</returns>
    ''' <remarks>
    ''' The group's login name or an empty string
    ''' </remarks>
    <ComVisible(True)> Public Property LoginName() As String
        Get
            Return _LoginName
        End Get
        Set(ByVal Value As String)
            _LoginName = Value
        End Set
    End Property
    ''' <summary>
    ''' Holds the group's description
    ''' </summary>
    ''' <value>The group's description</value>
    ''' <returns>The group's description</returns>
    ''' <remarks>
    ''' The group's description or an empty string
    ''' </remarks>
    <ComVisible(True)> Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal Value As String)
            _Description = Value
        End Set
    End Property
End Class
