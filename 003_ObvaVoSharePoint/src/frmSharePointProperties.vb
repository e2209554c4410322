' Shows a modal dialog that lists every field of a SharePoint list with the given item's text
' value, grouped as editable, read-only or hidden. ShowForm stores the item, starts an
' asynchronous field fetch through Client, then blocks in ShowDialog. When GetFieldsCompleted
' fires, its handler either fills the list view through m_FillColumns or reports the error, and
' then restores the cursor. moListItem must be set before the fetch completes, because
' m_FillColumns reads the values from it.
Imports Microsoft.SharePoint.Client
Imports Microsoft.InteropFormTools.MSXML

Public Class frmSharePointProperties
    Private mbFillColumn As Boolean = False
    Private moListItem As ListItem

    ''' <summary>
    ''' Passes on whatever ShowDialog returns, since the OK branch does nothing; any exception
    ''' before or during the dialog yields DialogResult.None instead.
    ''' </summary>
    Public Function ShowForm(ByRef ListItem As ListItem, ByVal ClientContext As ClientContext, ByVal List As String) As System.Windows.Forms.DialogResult
        Try

            Me.Cursor = Cursors.WaitCursor
            moListItem = ListItem

            moSharePointClient = New Client
            ' The fetch is started before ShowDialog, so the rows can arrive while the dialog is
            ' already open, and the wait cursor stays until the completion handler resets it.
            moSharePointClient.GetFieldsAsync(ClientContext, List, False)

            Dim oRes As System.Windows.Forms.DialogResult = Me.ShowDialog
            If (oRes = Windows.Forms.DialogResult.OK) Then
            End If
            Return oRes
        Catch ex As Exception
            Return Windows.Forms.DialogResult.None
        End Try
    End Function

    Private WithEvents moSharePointClient As Client
    Private Sub moSharePointClient_GetFieldsCompleted(ByVal sender As Object, ByVal e As Client.GetFieldsCompletedEventArgs) Handles moSharePointClient.GetFieldsCompleted
        Try
            If e.Error Is Nothing Then
                m_FillColumns(e.fields)
            Else
                MessageBox.Show(Me, e.Error.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception

        Finally
            ' Runs on success, on a reported error and on an exception alike, so the wait cursor
            ' set in ShowForm is always cleared.
            Me.Cursor = Cursors.Default
        End Try
    End Sub


    Private Sub m_FillColumns(ByRef voFields As FieldCollection)
        Me.Cursor = Cursors.WaitCursor
        Try
            ' The flag stays true only while rows are being built; the Finally clears it even if
            ' filling fails partway.
            Me.mbFillColumn = True
            Me.lvw.Clear()
            Me.lvw.View = View.Details
            Me.lvw.HideSelection = False
            Me.lvw.MultiSelect = False

            Me.lvw.Columns.Add("Eigenschaft")
            Me.lvw.Columns.Add("Wert")

            Me.lvw.HeaderStyle = ColumnHeaderStyle.Clickable
            Me.lvw.CheckBoxes = False

            ' Each column gets half the control width minus 20, so a width of 400 gives two
            ' columns of 180.
            lvw.Columns(0).Width = CInt(lvw.Width / 2) - 20
            lvw.Columns(1).Width = CInt(lvw.Width / 2) - 20

            Me.lvw.Groups.Add("Default", "Änderbare Felder")
            Me.lvw.Groups.Add("ReadOnly", "Schreibgeschützte Felder")
            Me.lvw.Groups.Add("Hidden", "Versteckte Felder")
            Me.lvw.ShowGroups = True

            Dim oLVI As ListViewItem


            Dim oField As Field


            Dim sValue As String
            Dim sTitle As String
            For Each oField In voFields
                sValue = ""
                sTitle = oField.Title


                Try
                    ' If the lookup by internal name throws, sValue stays empty and the row still
                    ' appears with a blank value.
                    sValue = moListItem.FieldValuesAsText.FieldValues(oField.InternalName)
                Catch ex As Exception ' Manchmal ist der Name in den SharePoint-Einstellungen nicht gleich wie auf der Seite. Man mus dann beim i9tem , der geladen wird verwendern
                End Try

                oLVI = Me.lvw.Items.Add(sTitle)
                oLVI.SubItems.Add(sValue)

                ' Hidden is tested first, so a field that is both hidden and read-only lands in
                ' the Hidden group.
                If oField.Hidden Then
                    oLVI.Group = lvw.Groups("Hidden")
                ElseIf oField.ReadOnlyField Then
                    oLVI.Group = lvw.Groups("ReadOnly")
                Else
                    oLVI.Group = lvw.Groups("Default")
                End If
            Next
        Catch ex As Exception
        Finally
            Me.mbFillColumn = False
        End Try
        Me.Cursor = Cursors.Default
    End Sub


    Private Sub lvw_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles lvw.ItemCheck
        Try

        Catch ex As Exception
        End Try
    End Sub

    Private Sub lvw_ItemSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.ListViewItemSelectionChangedEventArgs) Handles lvw.ItemSelectionChanged
    End Sub

    Private Sub lvw_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvw.SelectedIndexChanged
    End Sub

    Private Sub m_RenumberItem()
        ' Neu nummerieren
        Try
            Dim oLVI = Me.lvw.Items(0)
        Catch ex As Exception

        End Try
    End Sub


End Class
