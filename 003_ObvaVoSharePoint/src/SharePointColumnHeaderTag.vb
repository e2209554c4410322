''' <summary>
''' Holds two strings, Type and Format, that are stored in a ColumnHeader's Tag; both start empty,
''' and the two-argument constructor assigns them through the properties.
''' </summary>
Friend Class SharePointColumnHeaderTag

    Private msType As String = ""
    Private msFormat As String = ""

    Public Sub New()

    End Sub

    Public Sub New(ByVal Type As String, ByVal Format As String)
        Me.Type = Type
        Me.Format = Format
    End Sub

    Public Property Type() As String
        Get
            Return msType
        End Get
        Set(ByVal Value As String)
            msType = Value
        End Set
    End Property

    Public Property Format() As String
        Get
            Return msFormat
        End Get
        Set(ByVal Value As String)
            msFormat = Value
        End Set
    End Property

End Class
