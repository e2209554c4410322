Imports System.Threading
Imports System.Collections
Imports ObvaVo.SharePoint

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helpers: the site stand-in (stubs/SharePointServer, started by stubs/start.sh), documents
''' of the tests' own, and the message loop that the controls' completions and dialogs need.
''' </summary>
Friend Module Site
    Friend Const Url As String = "http://127.0.0.1:18080"
    Friend Const Library As String = "Dokumente"

    ''' <summary>
    ''' The component as the ERP creates it. The part's icon folder is set up as an installation
    ''' does: IconPath in ObvaVo.SharePoint.dll.config, absolute here (the test host runs elsewhere, on a shadow copy).
    ''' </summary>
    Friend Function NewClient() As SharePointClient
        Dim part = GetType(SharePointClient).Assembly.Location
        IO.File.WriteAllText(part & ".config", "<configuration><applicationSettings><add key=""IconPath"" value=""" &
                             IO.Path.Combine(IO.Path.GetDirectoryName(New Uri(GetType(SharePointClient).Assembly.CodeBase).LocalPath), "DOCICON") & """ /></applicationSettings></configuration>")
        Dim sp As SharePointClient = CreateObject("ObvaVo.SharePoint.SharePointClient")
        sp.Url = Url
        Return sp
    End Function

    ''' <summary>Uploads a new text document; returns its ID and name.</summary>
    Friend Function Upload(sp As SharePointClient, ByRef name As String, Optional text As String = "Inhalt") As Integer
        Dim src = IO.Path.GetTempFileName()
        IO.File.WriteAllText(src, text)
        name = "v3-" & Guid.NewGuid().ToString("N").Substring(0, 10) & ".txt"
        Dim id As Integer, item As SharePointFieldCollection = Nothing, canceled As Boolean, err As String = Nothing
        Assert.True(sp.UploadDocumentSync(Library, src, name, True, True, False, id, item, canceled, err), err)
        Return id
    End Function

    Friend Function Value(sp As SharePointClient, id As Integer, field As String) As String
        Dim err As String = Nothing
        Return sp.GetValuesSync(Library, id, err).Item(field).Value
    End Function

    ''' <summary>Completions are posted to the WinForms context; the loop runs until cond holds.</summary>
    Friend Sub WaitFor(cond As Func(Of Boolean))
        If Not TypeOf SynchronizationContext.Current Is WindowsFormsSynchronizationContext Then
            SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        End If
        Dim limit = Date.Now.AddSeconds(20)
        Do Until cond() OrElse Date.Now > limit
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
        Assert.True(cond(), "timed out")
    End Sub

    ''' <summary>
    ''' Runs open, which shows a modal form of type T. Once ready(form) holds (or after 20 s), act
    ''' runs on it and the form is closed unless act closed it.
    ''' </summary>
    Friend Sub WithDialog(Of T As Form)(open As Action, ready As Func(Of T, Boolean), act As Action(Of T))
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 50}
        Dim limit = Date.Now.AddSeconds(20)
        Dim seen = False
        AddHandler timer.Tick, Sub()
                                   Dim f = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(o) o.Visible AndAlso (ready(o) OrElse Date.Now > limit))
                                   If f Is Nothing Then Return
                                   timer.Stop()
                                   seen = True
                                   act(f)
                                   If f.Visible Then f.Close()
                               End Sub
        timer.Start()
        open()
        timer.Dispose()
        Assert.True(seen, GetType(T).Name & " was not shown")
    End Sub

    ''' <summary>The items of one of the part's collection classes.</summary>
    Friend Function Items(Of T)(collection As Object) As List(Of T)
        Dim all As New List(Of T)
        Dim e As IEnumerator = collection.GetEnumerator()
        While e.MoveNext()
            all.Add(e.Current)
        End While
        Return all
    End Function

    Friend Function Find(Of T As Control)(parent As Control, name As String) As T
        Return DirectCast(parent.Controls.Find(name, True)(0), T)
    End Function
End Module
