Imports System.Runtime.InteropServices
Imports Microsoft.SharePoint.Client

''' <summary>
''' COM-creatable button for Office and Access forms. A selection runs as a chain of asynchronous
''' calls on the Client object, and every outcome reaches the host through SelectCompleted or
''' TaxonomyIdentificationCompleted.
''' </summary>
<System.Drawing.ToolboxBitmap(GetType(SharePointTaxonomy)), _
ComClass(SharePointTaxonomy.ClassId, SharePointTaxonomy.InterfaceId, SharePointTaxonomy.EventsId)> _
Public Class SharePointTaxonomy
    ''' <summary>
    ''' Represents the class id for this .        ''' </summary>
    ''' <remarks></remarks>
    Public Const ClassId As String = "7524d12c-6fc7-4604-96d8-78b92c5a9862"
    ''' <summary>
    ''' Represents the interface id for this .        ''' </summary>
    ''' <remarks></remarks>
    Public Const InterfaceId As String = "6df17ddb-087a-4d66-ab70-f4af619b94e7"
    ''' <summary>
    ''' Represents the events id for this .        ''' </summary>
    ''' <remarks></remarks>
    Public Const EventsId As String = "403092f6-b223-4492-97b5-95b69f179299"

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' This function is called when the assembly is registered for COM. It adds COM Category
    ''' "Insertable" registry entries to this control's CLSID key. This allows the control to appear
    ''' in insertion menu of the Microsoft Office VBA IDE.        ''' </summary>
    ''' <param name="t"></param>
    ''' <remarks></remarks>
    <Global.System.Runtime.InteropServices.ComRegisterFunction(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Shared Sub Register(ByVal t As Type)
        ' Adds the "Insertable" category keys so Office hosts list the control.
        Call ComRegistration.RegisterControl(t, "102")
    End Sub

    ''' <summary>
    ''' This function is called when the assembly is unregistered. The function removes the
    ''' Category "Insertable" registry entries. It should match exactly the Register function.        ''' </summary>
    ''' <param name="t"></param>
    ''' <remarks></remarks>
    <Global.System.Runtime.InteropServices.ComUnregisterFunction(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Shared Sub Unregister(ByVal t As Type)
        ' Must remove exactly what Register added.
        Call ComRegistration.UnregisterControl(t)
    End Sub

#End Region
#Region "SharePointTaxonomy-Events"

#Region "Delegates"
    ''' <summary>
    ''' Tritt auf wenn das Node erfogreich ausgewählt wurde.    ''' </summary>
    ''' <param name="Canceled">Gibt an ob der Auswahlvorgang abgebrochen wurde.</param>
    ''' <param name="selectedValue">der ausgewählte Wert.</param>
    ''' <param name="selectedID">die ID des ausgewählten Wertes</param>
    ''' <remarks></remarks>
    <ComVisible(False)> _
    Public Delegate Sub TaxonomySelectEventHandler(ByVal Canceled As Boolean, ByVal selectedValue As String, ByVal selectedID As String, ByVal errorMessage As String)
    ''' <summary>
    ''' Tritt auf wenn die TaxonomieID erfogreich ermittelt wurde.    ''' </summary>
    ''' <param name="success">Gibt an ob der Vorgang erflgreich war</param>
    ''' <param name="sspId">Die TaxonomyID</param>
    ''' <param name="termSetId">Das TermSet</param>
    ''' <remarks></remarks>
    <ComVisible(False)> _
    Public Delegate Sub TaxonomyIdentificationEventHandler(ByVal success As Boolean, ByVal sspId As String, ByVal termSetId As String, ByVal errorMessage As String)
    ''' <summary>
    ''' Tritt auf wenn die der Vorgang abgebrochen wurde.    ''' </summary>
    ''' <param name="Cancel">Setzen um den vorgang zu verhindern.</param>
    ''' <remarks></remarks>
    <ComVisible(False)> _
    Public Delegate Sub BeforeClickEventHandler(<Out()> ByRef Cancel As Boolean)
#End Region

    ''' <summary>
    ''' Tritt auf wenn das Node erfogreich ausgewählt wurde.    ''' </summary>
    ''' <remarks></remarks>
    Public Event SelectCompleted As TaxonomySelectEventHandler
    ''' <summary>
    ''' Tritt auf wenn die TaxonomieID erfogreich ermittelt wurde.    ''' </summary>
    ''' <remarks></remarks>
    Public Event TaxonomyIdentificationCompleted As TaxonomyIdentificationEventHandler
    ''' <summary>
    ''' Tritt auf wenn die der Vorgang abgebrochen wurde.    ''' </summary>
    ''' <remarks></remarks>
    Public Event BeforeClick As BeforeClickEventHandler

#Region "Enums"
    ''' <summary>
    ''' Legt Fest ob es sich um eine Taxonomie oder ein Nachschlagefeld handelt.    ''' </summary>
    ''' <remarks></remarks>
    Public Enum TaxonomyType
        ''' <summary>
        ''' Es handelt sich um eine Taxonomy    ''' </summary>
        ''' <remarks></remarks>
        Taxonomy
        ''' <summary>
        ''' Es handelt sich um ein Nachschlagefeld      '''  </summary>
        ''' <remarks></remarks>
        Lookup
    End Enum
#End Region

#Region "Commands"
    ''' <summary>
    ''' Opens the selection like a button click, but BeforeClick is not raised.
    ''' </summary>
    Public Sub ShowTaxonomy()
        Call m_ShowTaxonomy()
    End Sub
    ''' <summary>
    ''' Ruft die Intern eingestellten SspId und TermsStoreId Asynchron ab.    ''' </summary>
    ''' <param name="List">Die Listen der zu ziehenden Taxonomy</param>
    ''' <param name="Field">Das feld der zu ziehenden Taxonomy</param>
    ''' <remarks></remarks>
    Public Sub GetTaxonomyIdentificationAsync(ByVal List As String, ByVal Field As String)
        Try
            ' The Client is created on first use. It is declared WithEvents, so its completed
            ' events reach the handlers in this class.
            If moClient Is Nothing Then
                moClient = New Client()
            End If
            If moSharePointClient Is Nothing Then Throw New Exception("Für das Objekt ist kein SharePointClient festgelegt.")
            ' List and Field are stored so that later calls to ShowTaxonomy and GetTaxonomyNode
            ' can use them.
            Me.Field = Field
            Me.List = List
            moClient.GetTaxonomyIdentificationAsync(moSharePointClient.ClientContext, List, Field)

        Catch ex As Exception
            Call m_DisplayError(ex)
            ' A synchronous failure is reported through the same event as the asynchronous result,
            ' so the host handles both the same way.
            RaiseEvent TaxonomyIdentificationCompleted(False, "", "", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Ruft die Intern eingestellten SspId und TermsStoreId Syncron ab.    ''' </summary>
    ''' <param name="List">Die Lise de zu ziehende Taxonomy</param>
    ''' <param name="Field">Das feld der zu ziehenden Taxonomy</param>
    ''' <returns>Gibt an ob der vorgang erfoglreich war.</returns>
    ''' <remarks></remarks>
    Public Function GetTaxonomyIdentificationSync(ByVal List As String, ByVal Field As String) As Boolean
        Try
            If moSharePointClient Is Nothing Then Throw New Exception("Für das Objekt ist kein SharePointClient festgelegt.")
            Me.Field = Field
            Me.List = List
            Dim result As Boolean = False
            Dim error1 As Exception = Nothing
            result = ObvaVo.SharePoint.Client.GetTaxonomyIdentificationSync(moSharePointClient.ClientContext, List, Field, SspId, TermStoreId, error1)
            ' Nodes are loaded only after the identifiers were found. The error is thrown only
            ' after that, so a failure from either call ends in the Catch and returns False.
            If result = True Then
                ' Hauptknoten abruf
                moTaxonomyNodes = New SharePointTaxonomyValueCollection(ObvaVo.SharePoint.Client.GetTaxonomyNodeSync(moSharePointClient.ClientContext, Me.SspId, Me.TermStoreId, error1))
            End If
            If Not (error1 Is Nothing) Then Throw error1
            Return result
        Catch ex As Exception
            Call m_DisplayError(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Verarbeitet das Ermitteln der Taxonomy abgeschlossen wurde.    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub moSharePointClient_GetTaxonomyIdentificationCompleted(ByVal sender As Object, ByVal e As Client.GetTaxonomyIdentificationCompletedEventArgs) Handles moClient.GetTaxonomyIdentificationCompleted
        Try
            ' TaxonomyIdentificationCompleted is raised before the nodes are loaded, so a handler
            ' sees the new SspId and TermStoreId while TaxonomyNodes still holds the previous
            ' collection.
            If e.Error Is Nothing Then
                SspId = e.sspId
                TermStoreId = e.termSetId
                RaiseEvent TaxonomyIdentificationCompleted(True, e.sspId, e.termSetId, "")
                Dim nodeError As Exception = Nothing
                moTaxonomyNodes = New SharePointTaxonomyValueCollection(ObvaVo.SharePoint.Client.GetTaxonomyNodeSync(moSharePointClient.ClientContext, Me.SspId, Me.TermStoreId, nodeError))
                If Not (nodeError Is Nothing) Then Throw nodeError
            Else
                Throw e.Error
            End If
        Catch ex As Exception
            Call m_DisplayError(ex)
            RaiseEvent TaxonomyIdentificationCompleted(False, "", "", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Reloads TaxonomyNodes synchronously. It requires TaxonomyType.Taxonomy and an SspId and
    ''' TermStoreId that are already set. Failures are reported through SelectCompleted with
    ''' Canceled True.
    ''' </summary>
    Public Sub GetTaxonomyNode()
        Try
            If moClient Is Nothing Then moClient = New Client()
            If moSharePointClient Is Nothing Then Throw New Exception("Für das Objekt ist kein SharePointClient festgelegt.")
            If Field = "" Then Throw New Exception("Für das Objekt ist kein Feldname festgelegt.")
            If List = "" Then Throw New Exception("Für das Objekt ist keine Liste festgelegt.")
            If TaxonomyControlType = TaxonomyType.Taxonomy Then
                If SspId = "" Then Throw New Exception("Für das Objekt ist keine SspId festgelegt.")
                If TermStoreId = "" Then Throw New Exception("Für das Objekt ist keine TermStoreId festgelegt.")
                Dim Error1 As Exception = Nothing
                moTaxonomyNodes = New SharePointTaxonomyValueCollection(ObvaVo.SharePoint.Client.GetTaxonomyNodeSync(moSharePointClient.ClientContext, Me.SspId, Me.TermStoreId, Error1))
                If Not (Error1 Is Nothing) Then Throw Error1
            ElseIf TaxonomyControlType = TaxonomyType.Lookup Then
                Throw New Exception("Die Methode GetTaxonomyNode is nur für den TaxonomyType.Taxonomy gültig.")
            Else
                Throw New Exception("Für das Objekt ist kein TaxonomyControlType festgelegt.")
            End If
        Catch ex As Exception
            Call m_DisplayError(ex)
            RaiseEvent SelectCompleted(True, "", "", ex.Message)
        End Try
    End Sub

#End Region

#Region "Events"
    ''' <summary>
    ''' Gibt eine Fehlermeldung aus.    ''' </summary>
    ''' <param name="Exception">Der vorhandene Fehler.</param>
    ''' <remarks></remarks>
    Private Sub m_DisplayError(ByRef Exception As Exception)
        ' The error is shown only when the client's Verbose is set. Without a SharePointClient,
        ' that missing-client message is always shown instead of the original error.
        Try
            If moSharePointClient Is Nothing Then Throw New Exception("Für das Objekt für kein SharePointClient festgelegt.")
            If moSharePointClient.Verbose Then MessageBox.Show(Exception.Message, "ObvaVo.SharePoint.Client.Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "ObvaVo.SharePoint.Client.Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Private Sub cmd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmd.Click
        Dim lcancel As Boolean = False
        ' Handlers set Cancel to True to stop the dialog from opening.
        RaiseEvent BeforeClick(lcancel)
        If Not lcancel Then
            m_ShowTaxonomy()
        End If
    End Sub
    ''' <summary>
    ''' The default value is the first enum member, Taxonomy. The final Else branches below are
    ''' reached only by a value outside the enum.
    ''' </summary>
    Private meTaxonomyType As TaxonomyType
    ''' <summary>
    ''' Checks the settings for the chosen type, then starts the asynchronous load. The dialog is
    ''' opened later by the matching completed handler.
    ''' </summary>
    Private Sub m_ShowTaxonomy()
        Try
            If moClient Is Nothing Then moClient = New Client()
            If moSharePointClient Is Nothing Then Throw New Exception("Für das Objekt ist kein SharePointClient festgelegt.")
            If Field = "" Then Throw New Exception("Für das Objekt ist kein Feldname festgelegt.")
            If List = "" Then Throw New Exception("Für das Objekt ist keine Liste festgelegt.")
            If TaxonomyControlType = TaxonomyType.Taxonomy Then
                If SspId = "" Then Throw New Exception("Für das Objekt ist keine SspId festgelegt.")
                If TermStoreId = "" Then Throw New Exception("Für das Objekt ist keine TermStoreId festgelegt.")
                moClient.GetTaxonomyNodeAsync(moSharePointClient.ClientContext, Me.SspId, Me.TermStoreId)
            ElseIf TaxonomyControlType = TaxonomyType.Lookup Then
                moClient.GetLookupAsync(moSharePointClient.ClientContext, List, Field)
            Else
                Throw New Exception("Für das Objekt ist kein TaxonomyControlType festgelegt.")
            End If

        Catch ex As Exception
            Call m_DisplayError(ex)
            RaiseEvent SelectCompleted(True, "", "", ex.Message)
        End Try
    End Sub

#Region "Lookup"
    ''' <summary>
    ''' Name of the lookup field whose value is shown for each item.
    ''' </summary>
    Private msLookupField As String = "Title"
    ''' <summary>
    ''' Step one of the lookup path. The field definition gives the target list and field, and the
    ''' items are fetched next.
    ''' </summary>
    Private Sub moClient_GetLookupCompleted(ByVal sender As Object, ByVal e As Client.GetLookupCompletedEventArgs) Handles moClient.GetLookupCompleted
        Try
            If Not e.Error Is Nothing Then Throw e.Error
            Dim oFieldLookup As FieldLookup = e.fieldLookup
            msLookupField = oFieldLookup.LookupField
            Dim oCamlQuery = New CamlQuery()
            ' In SharePoint CAML, Scope RecursiveAll also returns items inside folders, and
            ' FSObjType <> 1 drops the folder entries themselves.
            oCamlQuery.ViewXml = "<View Scope='RecursiveAll'><Query><Where><Neq><FieldRef Name='FSObjType' /><Value Type='Integer'>1</Value></Neq></Where></Query></View>"
            ' Only the lookup field of the target list is requested, and the result arrives in
            ' moClient_GetListItemsCompleted.
            moClient.GetListItemsAsync(moSharePointClient.ClientContext, oFieldLookup.LookupList, New String() {oFieldLookup.LookupField}, oCamlQuery)
        Catch ex As Exception
            Call m_DisplayError(ex)
            RaiseEvent SelectCompleted(True, "", "", ex.Message)
        End Try
    End Sub

    Private Sub moClient_GetListItemsCompleted(ByVal sender As Object, ByVal e As Client.GetListItemsCompletedEventArgs) Handles moClient.GetListItemsCompleted
        Try
            If Not e.Error Is Nothing Then Throw e.Error
            ' Hauptknoten anhängen
            Dim newtreenode As TreeNode = Nothing
            For Each item As ListItem In e.listItems
                ' The root node is named after the list of the first item. If that title cannot be
                ' read, a fixed caption is used instead. With no items, the fixed caption is used.
                If newtreenode Is Nothing Then
                    Try
                        newtreenode = New TreeNode(item.ParentList.Title)
                    Catch ex As Exception
                        newtreenode = New TreeNode("Nachschlagewert")
                    End Try
                End If
                Dim tree As New TreeNode(Convert.ToString(item.FieldValues(msLookupField)))
                ' The item ID is kept in Tag and reported as selectedID. The lookup field text is
                ' the value shown in the tree.
                tree.Tag = item.FieldValues("ID")
                newtreenode.Nodes.Add(tree)
            Next
            If newtreenode Is Nothing Then newtreenode = New TreeNode("Nachschlagewert")
            Dim frm = New frmSharePointTaxonomy()
            ' Hauptnode Hinzufügen
            frm.tvw.Nodes.Add(newtreenode)
            ' The tree is sorted inside BeginUpdate and EndUpdate so it redraws once. The root is
            ' expanded only after it has been added to the tree view.
            frm.tvw.BeginUpdate()
            frm.tvw.Sort()
            newtreenode.Expand()
            frm.tvw.EndUpdate()

            ' Browse
            Dim selectedValue As String = ""
            Dim selectedID As String = ""

            ' Search is passed to the dialog. Its result decides whether a choice or a
            ' cancellation is reported.
            If frm.ShowForm(Me, msSearch, selectedValue, selectedID) = System.Windows.Forms.DialogResult.OK Then
                RaiseEvent SelectCompleted(False, selectedValue, selectedID, "")
            Else
                RaiseEvent SelectCompleted(True, "", "", "")
            End If
        Catch ex As Exception
            Call m_DisplayError(ex)
            RaiseEvent SelectCompleted(True, "", "", ex.Message)
        End Try
    End Sub
#End Region
#Region "Taxonomy"
    ''' <summary>
    ''' Receives the term tree requested by m_ShowTaxonomy and shows it in the same dialog as the
    ''' lookup path.
    ''' </summary>
    Private Sub moSharePointClient_GetTaxonomyNodeCompleted(ByVal sender As Object, ByVal e As Client.GetTaxonomyNodeCompletedEventArgs) Handles moClient.GetTaxonomyNodeCompleted
        Try
            If e.Error Is Nothing Then
                ' Formular Aufrufen zur Auswahl Auswahl starten.
                Dim frm = New frmSharePointTaxonomy()
                ' Hauptnode Hinzufügen
                frm.tvw.Nodes.Add(e.nodeRoot)
                frm.tvw.BeginUpdate()
                frm.tvw.Sort()
                e.nodeRoot.Expand()
                frm.tvw.EndUpdate()

                ' Browse
                Dim selectedValue As String = ""
                Dim selectedID As String = ""

                If frm.ShowForm(Me, msSearch, selectedValue, selectedID) = System.Windows.Forms.DialogResult.OK Then
                    RaiseEvent SelectCompleted(False, selectedValue, selectedID, "")
                Else
                    RaiseEvent SelectCompleted(True, "", "", "")
                End If
            Else
                Throw e.Error
            End If
        Catch ex As Exception
            Call m_DisplayError(ex)
            RaiseEvent SelectCompleted(True, "", "", ex.Message)
        End Try
    End Sub

#End Region
#End Region
#End Region
#Region "SharePointTaxonomy-Properties"
    ''' <summary>
    ''' Legt die Art der Nutzung Fest Taxonomy oder Lookup    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Property TaxonomyControlType() As TaxonomyType
        Get
            Return meTaxonomyType
        End Get
        Set(ByVal value As TaxonomyType)
            meTaxonomyType = value
        End Set
    End Property
    ''' <summary>
    ''' Passed to the selection dialog as its starting search term.
    ''' </summary>
    Private msSearch As String = ""
    ''' <summary>
    ''' Legt einen Suchbegriff Fest für die Auswahl.    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Diese Eigenschaft wird für die Anwahl nutzen können.</remarks>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Property Search() As String
        Get
            Return msSearch
        End Get
        Set(ByVal value As String)
            msSearch = value
        End Set
    End Property
    Private msList As String = ""
    ''' <summary>
    ''' Legt die Liste fest in welche sich das Feld befindet.    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Property List() As String
        Get
            Return msList
        End Get
        Set(ByVal value As String)
            msList = value
        End Set
    End Property
    Private msField As String = ""
    ''' <summary>
    ''' Legt den Feldnamen fest in das Geschrieben werden soll.    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Property Field() As String
        Get
            Return msField
        End Get
        Set(ByVal value As String)
            msField = value
        End Set
    End Property
    Private msSspId As String = ""
    ''' <summary>
    ''' Die ID Der Taxonomy    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Property SspId() As String
        Get
            Return msSspId
        End Get
        Set(ByVal value As String)
            msSspId = value
        End Set
    End Property
    Private msTermStoreId As String = ""
    ''' <summary>
    ''' Die ID Des Term Sets.    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Property TermStoreId() As String
        Get
            Return msTermStoreId
        End Get
        Set(ByVal value As String)
            msTermStoreId = value
        End Set
    End Property
    ''' <summary>
    ''' Stays Nothing until a node load succeeds.
    ''' </summary>
    Private moTaxonomyNodes As SharePointTaxonomyValueCollection
    ''' <summary>
    ''' Eine Auflistung von Node-Values    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public ReadOnly Property TaxonomyNodes() As SharePointTaxonomyValueCollection
        Get
            Return moTaxonomyNodes
        End Get
    End Property
    Private WithEvents moClient As Client
    Private WithEvents moSharePointClient As SharePointClient
    ''' <summary>
    ''' Der Client der für die Verbindung zum Service genutzt wird.    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Property Client() As SharePointClient
        Get
            Return moSharePointClient
        End Get
        Set(ByVal value As SharePointClient)
            moSharePointClient = value
        End Set
    End Property
#End Region
  
#Region "SharePointTaxonomy"
#Region "New"
    Public Overrides Sub Refresh()
        MyBase.Refresh()
    End Sub

    ''' <summary>
    ''' Lets the helper restore focus handling for hosts such as Access when the control loses
    ''' focus.
    ''' </summary>
    Private Sub UserControl_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles Me.LostFocus
        ' This is a hack to make this work in Access
        ActiveXControlHelpers.HandleFocus(Me)
    End Sub

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        Call Me.OnCreateControl()
    End Sub

#End Region
#Region "Unterklass"
    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.LinkDemand, Flags:=System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode)> _
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' 7 is WM_SETFOCUS. The host may give focus to the window without the usual WinForms enter
        ' notification, so Enter is raised here.
        If m.Msg = CInt(WinFormsMessages.WM_SETFOCUS) Then
            OnEnter(New EventArgs)
        ElseIf m.Msg = CInt(WinFormsMessages.WM_PARENTNOTIFY) AndAlso (m.WParam.ToInt32() = CInt(WinFormsMessages.WM_LBUTTONDOWN) OrElse m.WParam.ToInt32() = CInt(WinFormsMessages.WM_RBUTTONDOWN)) AndAlso Not ContainsFocus Then
            OnEnter(New EventArgs)
        ElseIf m.Msg = CInt(WinFormsMessages.WM_DESTROY) AndAlso Not IsDisposed AndAlso Not Disposing Then
            Call Dispose()
        End If
        ' The base handler always runs, including for the messages handled above.
        MyBase.WndProc(m)
    End Sub

    Private Sub InteropUserControl_ControlAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlAdded
        ActiveXControlHelpers.WireUpHandlers(e.Control, AddressOf ValidationHandler)
    End Sub

    ''' <summary>
    ''' Wired to every child control by InteropUserControl_ControlAdded. Leave and validation are
    ''' raised only once focus has left the whole control, not when it moves between children.
    ''' </summary>
    Friend Sub ValidationHandler(ByVal sender As Object, ByVal e As EventArgs)
        If ContainsFocus Then Exit Sub
        OnLeave(e)
        If CausesValidation Then
            Dim cancelArgs As New System.ComponentModel.CancelEventArgs()
            OnValidating(cancelArgs)
            ' A cancelled Validating puts focus back on the active child, and Validated is then
            ' not raised.
            If cancelArgs.Cancel AndAlso ActiveControl IsNot Nothing Then
                ActiveControl.Focus()
            Else
                OnValidated(e)
            End If
        End If
    End Sub

#End Region
#End Region
#Region "Nicht COM-Sichtbare Propertys"

#Region "Eigenschaften und Methoden die durch Überschriebene Eigenschaften notwendig wurden"

    ''' <summary>
    ''' Redeclared so the member belongs to this class's own public surface. It only passes the
    ''' value through to the base class.
    ''' </summary>
    Public Shadows Property Visible() As Boolean
        Get
            Return MyBase.Visible
        End Get
        Set(ByVal value As Boolean)
            MyBase.Visible = value
        End Set
    End Property
    ''' <summary>
    ''' Legt fest ob der Gesamte Bereich des Controls genutzt oder Gesperrt ist. ACHTUNG!        ''' </summary>
    ''' <value>Nimmt einen Boolean-Wert an.</value>
    ''' <returns>Boolean-Wert.</returns>
    ''' <remarks></remarks>
    Public Shadows Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal value As Boolean)
            MyBase.Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' Legt die Schriftfarbe des Contorls fest.    ''' </summary>
    ''' <value>Ein Numerischer Farbwert.</value>
    ''' <returns>Numerischer Farbwert.</returns>
    ''' <remarks></remarks>
    Public Shadows Property ForegroundColor() As Integer
        Get
            ' COM hosts pass colors as OLE color integers. These are converted to and from
            ' System.Drawing.Color.
            Return ActiveXControlHelpers.GetOleColorFromColor(ForeColor)
        End Get
        Set(ByVal value As Integer)
            ForeColor = ActiveXControlHelpers.GetColorFromOleColor(value)
        End Set
    End Property

    ''' <summary>
    ''' Legt die Farbe des Hintegrundes fest.    ''' </summary>
    ''' <value>Numerischer Farbwert</value>
    ''' <returns>Numerischer Farbwert</returns>
    ''' <remarks></remarks>
    Public Shadows Property BackgroundColor() As Integer
        Get
            Return ActiveXControlHelpers.GetOleColorFromColor(BackColor)
        End Get
        Set(ByVal value As Integer)
            BackColor = ActiveXControlHelpers.GetColorFromOleColor(value)
        End Set
    End Property

    ''' <summary>
    ''' Always returns Nothing, and any value that is set is discarded because Image has no usable
    ''' COM form.
    ''' </summary>
    Public Overrides Property BackgroundImage() As System.Drawing.Image
        Get
            Return Nothing
        End Get
        Set(ByVal value As System.Drawing.Image)
            If value IsNot Nothing Then
                ' Brushes are COM visible, but Image doesn't have a good Com representation.
                MsgBox("Setting the background image of an Interop UserControl is not supported, please use a PictureBox instead.", _
                  MsgBoxStyle.Information)
            End If
            MyBase.BackgroundImage = Nothing
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Dieser Wert wird als Beschriftung des Controls Angezeigt.    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Property CommandText() As String
        Get
            Return cmd.Text
        End Get
        Set(ByVal value As String)
            cmd.Text = value
        End Set
    End Property

    ''' <summary>
    ''' With no caption the icon is centred, and with a caption it sits left of the text.
    ''' </summary>
    Private Sub cmd_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmd.TextChanged
        If cmd.Text = "" Then
            cmd.ImageAlign = Drawing.ContentAlignment.MiddleCenter
        Else
            cmd.ImageAlign = Drawing.ContentAlignment.MiddleLeft
        End If
    End Sub

    ''' <summary>
    ''' Applies the same alignment rule as cmd_TextChanged on every paint.
    ''' </summary>
    Private Sub cmd_Paint(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmd.Paint
        If cmd.Text = "" Then
            cmd.ImageAlign = Drawing.ContentAlignment.MiddleCenter
        Else
            cmd.ImageAlign = Drawing.ContentAlignment.MiddleLeft
        End If
    End Sub

#End Region
   
End Class
