' Partial class Client covers three jobs against a SharePoint site: it reads a taxonomy field's
' term store and term set ids from a list schema, it turns the matching term set into a Windows
' Forms TreeNode hierarchy, and it uploads local files into a document library. The asynchronous
' entry points follow the event-based pattern: each call creates an AsyncOperation keyed by a
' fresh Guid in the shared userStateToLifetime dictionary and runs a worker through delegate
' BeginInvoke. The worker calls the same shared core routine as the synchronous variant, and a
' completion method removes the key and posts the event args back through the AsyncOperation. File
' picking, lookup and transfer run on separate STA threads while the calling thread polls with
' Sleep and DoEvents. Failures mostly come back as a Boolean or Nothing result plus a ByRef
' exception rather than being thrown to the caller.
Partial Public Class Client

#Region " GetTaxonomyIdentification "

    ''' <summary>
    ''' Loads the list schema through the Lists SOAP service, takes the first Field element whose
    ''' Name matches Field without regard to case, and reads SspId and TermSetId from its
    ''' Customization properties. The result is True only when both ids are non-empty. A field that
    ''' is not a taxonomy field sets exception and returns False. A field that is not found throws
    ''' inside the Try, so it also ends as exception plus False.
    ''' </summary>
    Private Shared Function GetTaxonomyIdentification(ByVal ClientContext As Microsoft.SharePoint.Client.ClientContext, ByVal List As String, ByVal Field As String, ByRef SspId As String, ByRef TermSetId As String, ByRef exception As System.Exception) As Boolean
        Dim xmlndList As System.Xml.XmlNode
        'Den SspID und TermSetID zu einem Taxonomiefeld einer Liste abfragen

        Try
            ' Both ids are cleared before anything can fail, so every False path leaves them empty
            ' rather than holding the caller's earlier values.
            SspId = ""
            TermSetId = ""
            Dim _lists As ListsWS.Lists = New ListsWS.Lists()
            _lists.Credentials = ClientContext.Credentials
            ' The service address is built from the context's site URL and reuses its credentials,
            ' so the SOAP call authenticates the same way as the client object model.
            _lists.Url = ClientContext.Url + "/_vti_bin/lists.asmx"

            Dim _xmlDoc As New Xml.XmlDocument
            ' GetList returns a node, and reloading its OuterXml gives a standalone document that
            ' can be queried with XPath and the namespace manager below.
            _xmlDoc.LoadXml(_lists.GetList(List).OuterXml)
            Dim nsmanager As New Xml.XmlNamespaceManager(_xmlDoc.NameTable)
            ' The schema elements sit in the SharePoint SOAP namespace, so XPath needs a prefix
            ' bound to it; unprefixed paths would match nothing.
            nsmanager.AddNamespace("soap", "http://schemas.microsoft.com/sharepoint/soap/")
            Dim ndField As System.Xml.XmlNode = Nothing
            Dim ndList As Xml.XmlNodeList = _xmlDoc.SelectNodes("//soap:List/soap:Fields/soap:Field", nsmanager)
            For Each xmlndList In ndList
                ' Both sides are lowercased, so a Field value of "category" matches a schema Name
                ' of "Category".
                If xmlndList.Attributes("Name").Value.ToLower = Field.ToLower Then
                    ndField = xmlndList
                    If ndField.Attributes("Type").Value.ToLower = "TaxonomyFieldType".ToLower Then
                        ' Each Property has child elements Name and Value; the indexer returns the
                        ' first child element with that name.
                        For Each xmlndProperty As System.Xml.XmlNode In ndField.SelectNodes("soap:Customization/soap:ArrayOfProperty/soap:Property", nsmanager)
                            If xmlndProperty("Name").InnerText = "SspId" Then
                                SspId = xmlndProperty("Value").InnerText
                            End If
                            If xmlndProperty("Name").InnerText = "TermSetId" Then
                                TermSetId = xmlndProperty("Value").InnerText
                            End If
                        Next
                    Else
                        exception = New System.Exception("Das Feld '" & Field & "' ist kein Taxonomiefeld [Taxonomy]")
                        Return False
                    End If
                    ' Only the first matching field is examined; later fields with the same name
                    ' are ignored.
                    Exit For
                End If
            Next
            ' This throw is caught by the Catch below, so the caller receives the message through
            ' exception and a False result.
            If ndField Is Nothing Then
                Throw New System.Exception("Das Feld '" & Field & "' ist in der Liste nicht vorhanden.")
            Else
                ' A taxonomy field that lacks one of the two properties returns False without
                ' setting exception, so callers must check the result and not just exception.
                If SspId <> "" And TermSetId <> "" Then
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            exception = ex
            Return False
        End Try

    End Function

#End Region

#Region " GetTaxonomyNode "

    ''' <summary>
    ''' Event-based asynchronous entry point. The tree arrives through the GetTaxonomyNodeCompleted
    ''' event, which is raised on the synchronization context that AsyncOperationManager captured
    ''' when this method ran.
    ''' </summary>
    Public Overridable Overloads Sub GetTaxonomyNodeAsync(ByVal ClientContext As Microsoft.SharePoint.Client.ClientContext, _
                ByVal SspId As String, ByVal TermSetId As String)

        ' The completion delegate is created once per instance and reused by every later call.
        If (OnGetTaxonomyNodeCompletedDelegate Is Nothing) Then
            OnGetTaxonomyNodeCompletedDelegate = AddressOf GetTaxonomyNodeOperationCompleted
        End If

        'Generate a unique task id
        Dim taskId As Guid = Guid.NewGuid()

        'Create an asynchronous operation object
        Dim asyncOp As System.ComponentModel.AsyncOperation = System.ComponentModel.AsyncOperationManager.CreateOperation(taskId)

        'Synchronize access to IDictionary object    
        SyncLock userStateToLifetime.SyncRoot

            'Check if task id exists 
            If userStateToLifetime.Contains(taskId) Then
                ' The key is a new Guid, so this check only protects the rule that each key maps
                ' to exactly one pending AsyncOperation.
                Throw New ArgumentException("Task ID parameter must be unique", "taskId")
            End If

            'Assign task id to async object
            userStateToLifetime(taskId) = asyncOp

        End SyncLock

        'Create and start thread
        Dim del As New GetTaxonomyNodeEventHandler(AddressOf GetTaxonomyNodeWorker)
        ' BeginInvoke runs the worker on a thread-pool thread. No callback is passed, so the
        ' result reaches the caller only through the completion event.
        del.BeginInvoke(ClientContext, SspId, TermSetId, asyncOp, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Runs the shared core routine on the calling thread and raises no event; errors come back in
    ''' exception with a Nothing result.
    ''' </summary>
    Public Shared Function GetTaxonomyNodeSync(ByVal ClientContext As Microsoft.SharePoint.Client.ClientContext, _
            ByVal SspId As String, ByVal TermSetId As String, ByRef exception As Exception) As System.Windows.Forms.TreeNode
        Return GetTaxonomyNode(ClientContext, SspId, TermSetId, exception)
    End Function

    ''' <summary>
    ''' Runs on the captured context; the state arrives as Object from PostOperationCompleted and is
    ''' cast back to the event args.
    ''' </summary>
    Private Sub GetTaxonomyNodeOperationCompleted(ByVal operationState As Object)
        Dim e As GetTaxonomyNodeCompletedEventArgs = operationState
        OnGetTaxonomyNodeCompleted(e)
    End Sub

    ''' <summary>
    ''' Protected and separate from the delegate target, so a derived class can extend how the event
    ''' is raised.
    ''' </summary>
    Protected Sub OnGetTaxonomyNodeCompleted(ByVal e As GetTaxonomyNodeCompletedEventArgs)
        RaiseEvent GetTaxonomyNodeCompleted(Me, e)
    End Sub

    ''' <summary>
    ''' The key is removed only when the call was not canceled. The worker always passes False, so
    ''' on this path the entry is always removed. PostOperationCompleted then hands the args to the
    ''' captured context and ends the AsyncOperation.
    ''' </summary>
    Private Sub GetTaxonomyNodeCompletionMethod(ByVal voNode As System.Windows.Forms.TreeNode, _
    ByVal exc As Exception, ByVal canceled As Boolean, ByVal asyncOp As System.ComponentModel.AsyncOperation)

        'Synchronize access to IDictionary object   
        If Not canceled Then
            SyncLock userStateToLifetime.SyncRoot
                userStateToLifetime.Remove(asyncOp.UserSuppliedState)
            End SyncLock
        End If

        Dim e As New GetTaxonomyNodeCompletedEventArgs(voNode, exc, canceled, asyncOp.UserSuppliedState)
        asyncOp.PostOperationCompleted(OnGetTaxonomyNodeCompletedDelegate, e)
    End Sub

    ''' <summary>
    ''' GetTaxonomyNode reports its own failures through exception, so the Catch only handles
    ''' anything that escapes it. Either way, the completion method runs exactly once per operation.
    ''' </summary>
    Private Sub GetTaxonomyNodeWorker(ByVal ClientContext As Microsoft.SharePoint.Client.ClientContext, ByVal SspId As String, ByVal TermSetId As String, ByVal asyncOp As System.ComponentModel.AsyncOperation)
        Try
            Dim exception As Exception = Nothing
            Dim voNode As System.Windows.Forms.TreeNode = GetTaxonomyNode(ClientContext, SspId, TermSetId, exception)
            GetTaxonomyNodeCompletionMethod(voNode, exception, False, asyncOp)
        Catch ex As Exception
            GetTaxonomyNodeCompletionMethod(Nothing, ex, False, asyncOp)
        End Try
    End Sub

    ''' <summary>
    ''' Requests one term set from the taxonomy client service and reads the returned XML into a
    ''' DataSet, which infers one table per repeated element (TS, TM, TMS, T, LS, TL). It names the
    ''' root after column a12 of the first TS row and lets m_AddChildNodes attach the terms below
    ''' it. Empty output or any error gives Nothing and sets exception.
    ''' </summary>
    Private Shared Function GetTaxonomyNode(ByVal ClientContext As Microsoft.SharePoint.Client.ClientContext, _
            ByVal SspId As String, ByVal TermSetId As String, ByRef exception As Exception) As System.Windows.Forms.TreeNode

        Try
            Dim taxonomyClientService As New TaxonomyWS.Taxonomywebservice()
            taxonomyClientService.Credentials = ClientContext.Credentials
            taxonomyClientService.Url = ClientContext.Url + "/_vti_bin/taxonomyclientservice.asmx"
            Dim timeStamp As String = "<timeStamp>633992461437070000</timeStamp>" 'this is actual the timestamp of the last dtd in sharepoint
            Dim version As String = "<version>3</version>" 'the version of the .dtd file we are using
            ' Each id is wrapped as a one-element list, so a single call asks for exactly one term
            ' store and one term set.
            Dim sspIds As String = "<sspIds><sspId>" + SspId + "</sspId></sspIds>" 'this is the terms store id
            Dim termSetIds As String = "<termSetIds><termSetId>" + TermSetId + "</termSetId></termSetIds>" 'this is the terms set id
            ' Labels are requested for de-DE whatever the culture of the running thread.
            Dim languageId As Integer = System.Globalization.CultureInfo.GetCultureInfo("de-DE").LCID 'this is the current language id
            Dim timeStampOutput As String = Nothing 'can be used to determine if the dtd changed since when we asked
            Dim output As String = taxonomyClientService.GetTermSets(sspIds, termSetIds, languageId, timeStamp, version, timeStampOutput)

            ' An empty reply means nothing matched these ids. It is reported through exception
            ' instead of being thrown.
            If output = "" Then
                exception = New Exception("Mit die angebenen Parametern wurden keine verwalteten Metadaten gefunden.")
                Return Nothing
            End If
            Dim reader As IO.StringReader = New IO.StringReader(output)

            Dim ds As New System.Data.DataSet()
            ' When ReadXml infers the schema it adds generated key columns for nested elements,
            ' such as TMS_Id, T_Id and LS_Id. m_AddChildNodes joins the tables on these columns.
            ds.ReadXml(reader)
            Dim voNodeRoot As New System.Windows.Forms.TreeNode(ds.Tables("TS").Rows(0).Item("a12"))
            ' An empty Tag marks the root: m_AddChildNodes reads it as "select rows whose a25 is
            ' NULL", which gives the top-level terms.
            voNodeRoot.Tag = ""
            m_AddChildNodes(voNodeRoot, ds)
            Return voNodeRoot

        Catch ex As Exception
            exception = ex
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sorts a node collection in place by Text. Each position is compared with every later node,
    ''' scanning back from the end, and out-of-order pairs are swapped. With SortChildNodes True,
    ''' each node's children are sorted first. Example ascending with B, C, A: position 0 swaps B
    ''' with A to give A, C, B; position 1 then swaps C with B to give A, B, C.
    ''' </summary>
    Private Shared Sub m_SortNodes(ByVal NodesCollection As System.Windows.Forms.TreeNodeCollection, _
                            Optional ByVal Ascending As Boolean = True, _
                            Optional ByVal SortChildNodes As Boolean = False)
        If SortChildNodes = True Then
            For position As Integer = 0 To NodesCollection.Count - 1
                m_SortNodes(NodesCollection.Item(position).Nodes, Ascending, SortChildNodes)
            Next
        End If

        For position As Integer = 0 To NodesCollection.Count - 1
            Console.WriteLine(NodesCollection.Item(position).Text)
            Dim twinPosition As Integer = NodesCollection.Count
            While twinPosition > position
                twinPosition -= 1
                Dim nd1 As System.Windows.Forms.TreeNode = NodesCollection.Item(position)
                Dim nd2 As System.Windows.Forms.TreeNode = NodesCollection.Item(twinPosition)

                ' String.CompareTo is culture-sensitive, so the order follows the current
                ' culture's collation rather than character codes.
                Dim comparison As Integer = nd1.Text.CompareTo(nd2.Text)
                'If the expression below is False, don't do anything, else, switch nodes.
                If (Ascending And comparison > 0) OrElse (Not Ascending And comparison < 0) Then
                    With NodesCollection
                        '             Then switch nodes.
                        .Remove(nd1)
                        .Remove(nd2)
                        .Insert(position, nd2)
                        ' Both nodes are removed before either is reinserted, and position is
                        ' always lower than twinPosition. Filling the lower index first puts each
                        ' node exactly in the other's former slot.
                        .Insert(twinPosition, nd1) 'Insert the lowest first. 
                    End With
                End If
            End While
        Next
    End Sub

    ''' <summary>
    ''' Adds child nodes for voNodeParent depth-first. It selects TM rows whose a25 equals the
    ''' parent's Tag, ordered by a40 descending, and follows the generated keys TMS_Id, T_Id and
    ''' LS_Id down to TL rows. Each TL row whose a31 is "true" becomes a child whose text is a32 and
    ''' whose Tag is the T row's a9, so a child's own children are the rows whose a25 equals that
    ''' a9. Any exception ends filling silently and leaves the tree as built so far.
    ''' </summary>
    Private Shared Sub m_AddChildNodes(ByRef voNodeParent As System.Windows.Forms.TreeNode, ByRef voDs As System.Data.DataSet)
        Try
            Dim sqlWhereClause As String = ""

            If voNodeParent.Tag.ToString = "" Then
                sqlWhereClause = "a25 is NULL"
            Else
                sqlWhereClause = "a25 = '" + voNodeParent.Tag.ToString + "'"
            End If
            For Each Dr1 As System.Data.DataRow In voDs.Tables("TM").Select(sqlWhereClause, "a40 desc")
                ' Each nested Select follows one inferred parent-child relation: TM to TMS to T to
                ' LS to TL.
                For Each Dr2 As System.Data.DataRow In voDs.Tables("TMS").Select("TMS_Id = " & Dr1("TMS_Id").ToString)
                    For Each Dr3 As System.Data.DataRow In voDs.Tables("T").Select("T_Id = " & Dr2("T_Id").ToString)
                        Dim T_Id = Dr3("a9").ToString
                        For Each Dr4 As System.Data.DataRow In voDs.Tables("LS").Select("T_Id = " & Dr3("T_Id").ToString)
                            For Each Dr5 As System.Data.DataRow In voDs.Tables("TL").Select("LS_Id = " & Dr4("LS_Id").ToString)
                                ' The match is an exact, case-sensitive string comparison; TL rows
                                ' with any other a31 value produce no node.
                                If Dr5("a31").ToString = "true" Then
                                    Dim LS_Id = Dr5("a32").ToString
                                    Dim voNodeChild As New System.Windows.Forms.TreeNode(LS_Id)
                                    voNodeChild.Tag = T_Id
                                    voNodeParent.Nodes.Add(voNodeChild)
                                    ' Recursion stops at a term for which no TM row has a25 equal
                                    ' to its Tag.
                                    m_AddChildNodes(voNodeChild, voDs)
                                Else

                                End If
                            Next
                        Next
                    Next
                Next
            Next
        Catch ex As Exception

        End Try
    End Sub

#End Region

    ''' <summary>
    ''' If no source is given, it lets the user pick a file. It then shows the target path and
    ''' writes the file with File.SaveBinaryDirect, overwrite on, to "/" + List + "/" + file name.
    ''' Errors are shown in a message box rather than returned.
    ''' </summary>
    Public Sub UploadSimpleTest(ByVal ClientContext As Microsoft.SharePoint.Client.ClientContext, ByVal List As String, ByVal SrcDokumentName As String, ByVal DstDokumentName As String)
        Dim s As System.IO.FileStream = Nothing
        Try

            If SrcDokumentName = "" Then
                Dim opener As New OpenFile
                opener.sourceDocumentName = ""
                ' The file dialog needs an STA thread. Polling with DoEvents keeps the caller's
                ' message loop running while the dialog is open.
                Dim th As New System.Threading.Thread(AddressOf opener.ChooseSource)
                th.SetApartmentState(System.Threading.ApartmentState.STA)
                th.Start()
                While th.IsAlive
                    System.Threading.Thread.Sleep(500)
                    System.Windows.Forms.Application.DoEvents()
                End While
                th.Join()
                SrcDokumentName = opener.sourceDocumentName
                If SrcDokumentName = "" Then
                    Throw New System.Exception("Download wurde vom Benutzer abgebrochen.")
                End If
            End If

            Dim fi As New System.IO.FileInfo(SrcDokumentName)
            If Not fi.Exists Then
                Throw New System.Exception("Die angegebene Datei ist nicht vorhanden.")
            End If
            s = Nothing
            'Zunächst die Datei öffnen
            s = New System.IO.FileStream(fi.FullName, System.IO.FileMode.Open)
            System.Windows.Forms.MessageBox.Show(ClientContext.Url + vbNewLine + "/" + List + "/" + fi.Name, "Info", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
            ' The URL is server-relative: List "Docs" and source "C:\a\x.pdf" give "/Docs/x.pdf",
            ' so List must be the library's path from the server root.
            Microsoft.SharePoint.Client.File.SaveBinaryDirect(ClientContext, "/" + List + "/" + fi.Name, s, True)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message, "Error", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        Finally
            ' The stream is closed in Finally so the file handle is released after both success
            ' and error.
            If Not s Is Nothing Then
                s.Close()
            End If
        End Try
    End Sub

#Region " UploadDokument "

    ''' <summary>
    ''' Same event-based pattern as GetTaxonomyNodeAsync; the result arrives through
    ''' UploadDocumentCompleted on the captured context.
    ''' </summary>
    Public Overridable Overloads Sub UploadDocumentAsync(ByVal ClientContext As Microsoft.SharePoint.Client.ClientContext, _
             ByVal List As String, ByVal SrcDokumentName As String, ByVal DstDokumentName As String, ByVal SuppressFileCopyDialog As Boolean, _
             ByVal Overwrite As Boolean, ByVal CheckOut As Boolean)

        If (OnUploadDocumentCompletedDelegate Is Nothing) Then
            OnUploadDocumentCompletedDelegate = AddressOf UploadDocumentOperationCompleted
        End If

        'Generate a unique task id
        Dim taskId As Guid = Guid.NewGuid()

        'Create an asynchronous operation object
        Dim asyncOp As System.ComponentModel.AsyncOperation = System.ComponentModel.AsyncOperationManager.CreateOperation(taskId)

        'Synchronize access to IDictionary object    
        SyncLock userStateToLifetime.SyncRoot

            'Check if task id exists 
            If userStateToLifetime.Contains(taskId) Then
                Throw New ArgumentException("Task ID parameter must be unique", "taskId")
            End If

            'Assign task id to async object
            userStateToLifetime(taskId) = asyncOp

        End SyncLock

        'Create and start thread
        Dim del As New UploadDocumentEventHandler(AddressOf UploadDocumentWorker)
        ' The literal False is the worker's starting Canceled value; UploadDocument may set it to
        ' True through its ByRef parameter.
        del.BeginInvoke(ClientContext, List, SrcDokumentName, DstDokumentName, SuppressFileCopyDialog, Overwrite, CheckOut, False, asyncOp, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Runs the upload on the calling thread and then raises UploadDocumentCompleted directly, with
    ''' sender Nothing and user state Nothing. A user cancel reaches the caller only through the
    ''' ByRef canceled; the event args built here carry False.
    ''' </summary>
    Public Overridable Overloads Function UploadDocumentSync(ByVal ClientContext As Microsoft.SharePoint.Client.ClientContext, _
                         ByVal List As String, ByVal SrcDokumentName As String, ByVal DstDokumentName As String, ByVal SuppressFileCopyDialog As Boolean, _
                         ByVal Overwrite As Boolean, ByVal CheckOut As Boolean, ByRef listItem As Microsoft.SharePoint.Client.ListItem, ByRef canceled As Boolean, ByRef exception As System.Exception) As Boolean

        Dim success As Boolean = UploadDocument(ClientContext, List, SrcDokumentName, DstDokumentName, SuppressFileCopyDialog, Overwrite, CheckOut, listItem, canceled, exception)
        Dim e As UploadDocumentCompletedEventArgs = Nothing
        If exception Is Nothing Then
            If listItem Is Nothing Then
                ' With no exception and no list item, the args still report failure, with id 0 and
                ' an empty name.
                e = New UploadDocumentCompletedEventArgs(False, List, 0, "", exception, False, Nothing)
            Else
                e = New UploadDocumentCompletedEventArgs(True, List, listItem.Id, DstDokumentName, exception, False, Nothing)
            End If
        Else
            e = New UploadDocumentCompletedEventArgs(False, List, 0, "", exception, False, Nothing)
        End If

        RaiseEvent UploadDocumentCompleted(Nothing, e)

        Return success
    End Function

    ''' <summary>
    ''' Runs on the captured context and casts the posted state back to the event args.
    ''' </summary>
    Private Sub UploadDocumentOperationCompleted(ByVal operationState As Object)
        Dim e As UploadDocumentCompletedEventArgs = operationState
        OnUploadDocumentCompleted(e)
    End Sub

    Protected Sub OnUploadDocumentCompleted(ByVal e As UploadDocumentCompletedEventArgs)
        RaiseEvent UploadDocumentCompleted(Me, e)
    End Sub

    ''' <summary>
    ''' Unlike the taxonomy path, the key is removed whatever the canceled value, so every completed
    ''' upload leaves userStateToLifetime.
    ''' </summary>
    Private Sub UploadDocumentCompletionMethod(ByVal success As Boolean, ByVal list As String, ByVal id As Integer, ByVal destinationFileName As String, ByVal exc As Exception, ByVal canceled As Boolean, ByVal asyncOp As System.ComponentModel.AsyncOperation)
        'Synchronize access to IDictionary object   
        SyncLock userStateToLifetime.SyncRoot
            userStateToLifetime.Remove(asyncOp.UserSuppliedState)
        End SyncLock

        Dim e As New UploadDocumentCompletedEventArgs(success, list, id, destinationFileName, exc, canceled, asyncOp.UserSuppliedState)
        asyncOp.PostOperationCompleted(OnUploadDocumentCompletedDelegate, e)
    End Sub

    ''' <summary>
    ''' Canceled is passed ByRef into UploadDocument, so a cancel set there reaches the event args.
    ''' listItem.Id is read only on success because UploadDocument assigns listItem only on its True
    ''' path.
    ''' </summary>
    Private Sub UploadDocumentWorker(ByVal ClientContext As Microsoft.SharePoint.Client.ClientContext, ByVal List As String, ByVal SrcDokumentName As String, ByVal DstDokumentName As String, ByVal SuppressFileCopyDialog As Boolean, _
                      ByVal Overwrite As Boolean, ByVal CheckOut As Boolean, ByVal Canceled As Boolean, ByVal asyncOp As System.ComponentModel.AsyncOperation)
        Try
            Dim exception As Exception = Nothing
            Dim listItem As Microsoft.SharePoint.Client.ListItem = Nothing
            Dim success As Boolean = UploadDocument(ClientContext, List, SrcDokumentName, DstDokumentName, SuppressFileCopyDialog, Overwrite, CheckOut, listItem, Canceled, exception)

            If success Then
                UploadDocumentCompletionMethod(success, List, listItem.Id, DstDokumentName, exception, Canceled, asyncOp)
            Else
                UploadDocumentCompletionMethod(success, List, 0, DstDokumentName, exception, Canceled, asyncOp)
            End If
        Catch ex As Exception
            UploadDocumentCompletionMethod(False, List, 0, DstDokumentName, ex, Canceled, asyncOp)
        End Try
    End Sub

    ''' <summary>
    ''' If no source is given, it lets the user pick a file; it then checks the file exists, opens
    ''' it and defaults the destination name. Next it checks the destination, asks before replacing
    ''' unless Overwrite is set, and can check the existing item out. It runs UploadFile.Upload on a
    ''' background STA thread, shows a progress dialog after two seconds unless suppressed, then
    ''' looks the file up again to return its ListItem. DstDokumentName is ByRef, so a defaulted
    ''' name flows back to the caller.
    ''' </summary>
    Private Shared Function UploadDocument(ByVal ClientContext As Microsoft.SharePoint.Client.ClientContext, _
               ByVal List As String, ByVal SrcDokumentName As String, ByRef DstDokumentName As String, _
               ByVal SuppressFileCopyDialog As Boolean, _
               ByVal Overwrite As Boolean, ByVal CheckOut As Boolean, _
               ByRef listItem As Microsoft.SharePoint.Client.ListItem, ByRef canceled As Boolean, ByRef exception As System.Exception) As Boolean


        Dim oStream As System.IO.FileStream = Nothing
        Try
            If SrcDokumentName = "" Then
                Dim opener As New OpenFile
                opener.sourceDocumentName = ""
                Dim openThread As New System.Threading.Thread(AddressOf opener.ChooseSource)
                openThread.SetApartmentState(System.Threading.ApartmentState.STA)
                openThread.Start()
                While openThread.IsAlive
                    System.Threading.Thread.Sleep(500)
                    System.Windows.Forms.Application.DoEvents()
                End While
                openThread.Join()
                SrcDokumentName = opener.sourceDocumentName
                If SrcDokumentName = "" Then
                    ' canceled is set before the throw, so the caller receives canceled True
                    ' together with the message in exception.
                    canceled = True
                    Throw New System.Exception("Download wurde vom Benutzer abgebrochen.")
                End If
            End If
            Dim fi As New System.IO.FileInfo(SrcDokumentName)
            If Not fi.Exists Then
                Throw New System.Exception("Die angegebene Datei ist nicht vorhanden.")
            End If
            'Zunächst die Datei öffnen
            oStream = New System.IO.FileStream(fi.FullName, System.IO.FileMode.Open)
            ' Example: source "C:\temp\report.docx" with an empty destination gives "report.docx".
            If DstDokumentName = "" Then
                DstDokumentName = fi.Name
            End If
            Dim item As Microsoft.SharePoint.Client.ListItem = Nothing
            Dim e As System.Exception = Nothing
            ' DstFileExists returns False when its lookup fails, so in that case the upload
            ' proceeds as if no file existed.
            If DstFileExists(ClientContext, List, DstDokumentName, item, e) Then
                If Overwrite Then
                Else
                    ' The question box is shown from whichever thread runs UploadDocument; in the
                    ' async path that is the worker thread.
                    If System.Windows.Forms.MessageBox.Show("Es befindet sich bereits eine Datei desselben Names an diesem Ort. Möchten Sie die existierende Datei ersetzen?", "Datei bereits vorhanden", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then
                        Overwrite = True
                    Else
                        canceled = True
                        Return False
                    End If
                End If
                If Overwrite Then
                    If CheckOut Then
                        Dim exc As System.Exception = Nothing
                        Try
                            ' An empty CheckoutUser means nobody holds the item, so it is checked
                            ' out first; an item already checked out is left as it is.
                            If item.FieldValuesAsText.Item("CheckoutUser") = "" Then
                                If Not Client.CheckOutSync(ClientContext, List, item.Id, exc) Then
                                    If Not exc Is Nothing Then
                                        ' CheckOutSync returning False without an exception is not
                                        ' treated as an error, and the upload goes on.
                                        Throw exc
                                    End If
                                End If
                            Else
                                'Wird schon bearbeitet. Wir wollen aber nur den Checkin machen. Also nix.
                            End If
                        Catch ex As Exception
                            exception = ex
                            Return False
                        End Try

                    End If
                End If
            Else
                ' With no existing file, the upload is always done as a new file.
                Overwrite = False
            End If
            Dim uploader As New UploadFile
            uploader.Overwrite = Overwrite
            uploader.destinationDocumentName = SrcDokumentName
            uploader.dstDocumentName = DstDokumentName
            uploader.srcDocumentName = SrcDokumentName
            uploader.list = List
            uploader.ClientContext = ClientContext
            uploader.SourceStream = oStream
            uploader.fileSize = fi.Length
            Dim uploadThread As New System.Threading.Thread(AddressOf uploader.Upload)
            uploadThread.SetApartmentState(System.Threading.ApartmentState.STA)
            ' A background thread does not keep the process alive if it is still running when the
            ' application exits.
            uploadThread.IsBackground = True
            uploadThread.Start()

            Dim showed As Boolean = False
            Dim sw As New Stopwatch
            sw.Start()
            Dim dialogThread As System.Threading.Thread = Nothing

            While uploadThread.IsAlive
                System.Threading.Thread.Sleep(200)
                System.Windows.Forms.Application.DoEvents()
                ' Polling every 200 ms, the dialog starts on the first check after 2000 ms have
                ' passed, about the eleventh iteration. Uploads that finish sooner never show it.
                If sw.ElapsedMilliseconds > 2000 And Not showed And Not SuppressFileCopyDialog Then
                    showed = True
                    dialogThread = New System.Threading.Thread(AddressOf uploader.ShowDialog)
                    dialogThread.SetApartmentState(System.Threading.ApartmentState.STA)
                    dialogThread.IsBackground = True
                    dialogThread.Start()
                End If
                If showed Then
                    ' The user's cancel is checked only once the dialog exists. Returning here
                    ' still runs Finally, which closes oStream.
                    If uploader.Canceled Then
                        canceled = True
                        Return False
                    End If
                End If
            End While
            uploadThread.Join()
            If showed Then
                uploader.CloseForm()
                dialogThread.Abort()
                System.Windows.Forms.Application.DoEvents()
            End If
            ' This second CloseForm runs in every case; anything it throws is only printed to the
            ' debug output.
            Try
                uploader.CloseForm()
            Catch ex As Exception
                Debug.Print(ex.Message)
            End Try
            oStream.Close()
            ' Errors raised on the upload thread are carried in uploader.Exception and rethrown
            ' here, so they reach the caller through the outer Catch.
            If Not uploader.Exception Is Nothing Then
                Throw uploader.Exception
            End If

            Dim itm As Microsoft.SharePoint.Client.ListItem = Nothing
            Dim exce As Exception = Nothing
            ' Looking the file up again confirms it arrived and provides the ListItem whose Id the
            ' completion events report.
            If Client.DstFileExists(ClientContext, List, DstDokumentName, itm, exce) Then
                listItem = itm
            Else
                If Not exce Is Nothing Then
                    Throw exce
                Else
                    Throw New System.SystemException("Die hochgeladene Datei wurde in der festgelegten Bibliothek nicht gefunden.")
                End If
            End If
            Return True
        Catch ex As Exception
            exception = ex
            Return False
        Finally
            Try
                If Not oStream Is Nothing Then
                    ' Closing a FileStream that is already closed does not throw, so this cleanup
                    ' is harmless after the explicit Close above.
                    oStream.Close()
                End If
            Catch ex As Exception
                'do nothing
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Runs FindFile.FindFile on a background STA thread while pumping messages, and returns True
    ''' when the finder produced a ListItem. The finder's exception is passed on in both cases. An
    ''' unexpected error keeps the initial False result, sets Exception and leaves ListItem
    ''' untouched.
    ''' </summary>
    Private Shared Function DstFileExists(ByVal ClientContext As Microsoft.SharePoint.Client.ClientContext, _
              ByVal List As String, ByVal DstDokumentName As String, ByRef ListItem As Microsoft.SharePoint.Client.ListItem, ByRef [Exception] As System.Exception) As Boolean

        DstFileExists = False
        Try
            Dim finder As New FindFile
            finder.DocumentName = DstDokumentName
            finder.ClientContext = ClientContext
            finder.List = List
            Dim th As New System.Threading.Thread(AddressOf finder.FindFile)
            th.SetApartmentState(System.Threading.ApartmentState.STA)
            th.IsBackground = True
            th.Start()

            While th.IsAlive
                System.Threading.Thread.Sleep(200)
                System.Windows.Forms.Application.DoEvents()
            End While
            th.Join()

            If Not finder.ListItem Is Nothing Then
                DstFileExists = True
                ListItem = finder.ListItem
                [Exception] = finder.Exception
            Else
                DstFileExists = False
                ListItem = Nothing
                [Exception] = finder.Exception
            End If
        Catch ex As System.Exception
            [Exception] = ex
        End Try
    End Function

#End Region

End Class
