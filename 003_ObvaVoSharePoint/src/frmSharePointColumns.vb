' Lets the user choose, order and format the columns of a SharePoint list view in a modal dialog.
' ShowForm takes a snapshot of the view's layout XML, starts an asynchronous field query and opens
' the dialog. The completion event fills a checkbox list with the list's fields, putting fields
' already shown first, in display order. Checking, unchecking or editing the format, width or
' alignment of the selected field goes through m_CreateColumn, which adds, updates or removes the
' matching column. mbFillColumn must be set around any change the code makes to the list, so that
' the check and selection handlers stay quiet; Cancel restores the snapshot.
Imports System.Globalization
Imports Microsoft.SharePoint.Client

Public Class frmSharePointColumns

    ' Declarations
    Private moColums As ListView.ColumnHeaderCollection

    ''' <summary>
    ''' Set while the form changes the list itself (filling, moving items), so that check and
    ''' selection handlers do not treat those changes as user edits.
    ''' </summary>
    Private mbFillColumn As Boolean = False

    ''' <summary>
    ''' Declared WithEvents so that GetFieldsCompleted reaches the handler that fills the list.
    ''' </summary>
    Private WithEvents moSharePointClient As Client

    ''' <summary>
    ''' View being edited; columns are added to and removed from its ColumnHeaders directly, so
    ''' edits take effect before OK is pressed.
    ''' </summary>
    Private moSharePointView As SharePointView
    ''' <summary>
    ''' Layout XML captured before any edit; Cancel writes it back to undo every change made in the
    ''' dialog.
    ''' </summary>
    Private msXMLColumns As String
    ' Property DisplayIndex
    Private miMaxDisplayIndex As Integer

    ' Methods /////////////////////////////////////////////////////////////////

    ' <summary>
    ' Show form
    ' </summary>
    Public Function ShowForm(ByRef SharePointView As SharePointView, ByVal ClientContext As Microsoft.SharePoint.Client.ClientContext, ByVal List As String, ByVal Columns As ListView.ColumnHeaderCollection) As DialogResult
        Try
            ' Form cursor
            Cursor = Cursors.WaitCursor
            ' Get view definition
            moSharePointView = SharePointView
            ' Save xml columns
            msXMLColumns = moSharePointView.GetLayout
            ' GetList
            moSharePointClient = New Client
            ' The fields arrive later through GetFieldsCompleted; the wait cursor set above stays
            ' until that handler resets it.
            moSharePointClient.GetFieldsAsync(ClientContext, List, False)
            ' Fill align combo
            cboAlign.DataSource = System.Enum.GetValues(GetType(System.Windows.Forms.HorizontalAlignment))
            ' Object columns
            moColums = Columns
            ' Show form
            Dim oResult As DialogResult = Me.ShowDialog()
            If oResult = DialogResult.OK Then
            End If
            Return oResult
        Catch ex As Exception
            ' Any exception while preparing or showing the dialog is reported as None rather than
            ' passed to the caller.
            Return DialogResult.None
        End Try
    End Function

    ' <summary>
    ' Fill column list
    ' </summary>
    Private Sub moSharePointClient_GetFieldsCompleted(ByVal sender As Object, ByVal e As Client.GetFieldsCompletedEventArgs) Handles moSharePointClient.GetFieldsCompleted
        Try
            ' Cursor
            Me.Cursor = Cursors.Default
            ' Error
            If e.Error Is Nothing Then
                ' Success fills the list; the cursor was already reset above on both paths.
                m_FillColumns(e.fields)
            Else
                ' On error the cursor is still reset, the error is shown and the list stays empty.
                MessageBox.Show(e.Error.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ' <summary>
    ' Fill column list
    ' </summary>
    Private Sub m_FillColumns(ByRef voFields As FieldCollection)
        Try
            ' Declarations
            Dim mnColumnIndexMultiple As Integer = 10000
            Dim mnColumnIndexNotSelected As Integer = 0
            Dim mnColumnIndexSelected As Integer = 0
            ' Begin Handle
            mbFillColumn = True
            ' Clear column list
            lvw.Clear()
            ' Style
            lvw.View = View.Details
            lvw.HideSelection = False
            lvw.MultiSelect = False
            ' Three columns: the field title, a numeric sort key and the item's position when
            ' added; the last two get zero width so only the title shows.
            lvw.Columns.Add("Spalte")
            lvw.Columns.Add("Sort")
            lvw.Columns.Add("Index")
            lvw.Columns(1).Width = 0
            lvw.Columns(2).Width = 0
            lvw.HeaderStyle = ColumnHeaderStyle.None
            lvw.CheckBoxes = True
            lvw.Columns(0).Width = lvw.Width
            ' Add multiple columns
            Dim mcolColumnsMultiple As New SortedList
            ' Fields in this set are listed even when SharePoint marks them hidden; keys are
            ' lower-cased so lookups ignore case.
            mcolColumnsMultiple.Add("File_x0020_Size".ToLower, "File_x0020_Size".ToLower)
            ' Add non select columns
            Dim mcolColumnsNotSelect As New SortedList
            Dim msText As String = ""
            ' Fields in this set are left out even when not hidden, unless they are also in the
            ' set above.
            msText = "_CopySource"
            mcolColumnsNotSelect.Add(msText.ToLower, msText.ToLower)
            msText = "LinkFilenameNoMenu"
            mcolColumnsNotSelect.Add(msText.ToLower, msText.ToLower)
            msText = "LinkFilename"
            mcolColumnsNotSelect.Add(msText.ToLower, msText.ToLower)
            msText = "FileSizeDisplay"
            mcolColumnsNotSelect.Add(msText.ToLower, msText.ToLower)
            msText = "FolderChildCount"
            mcolColumnsNotSelect.Add(msText.ToLower, msText.ToLower)
            msText = "ItemChildCount"
            mcolColumnsNotSelect.Add(msText.ToLower, msText.ToLower)
            msText = "Edit"
            mcolColumnsNotSelect.Add(msText.ToLower, msText.ToLower)
            msText = "ParentVersionString"
            mcolColumnsNotSelect.Add(msText.ToLower, msText.ToLower)
            msText = "ParentLeafName"
            mcolColumnsNotSelect.Add(msText.ToLower, msText.ToLower)
            ' Fill columns
            For Each oField As Field In voFields
                ' A field is listed when it is visible and not excluded, or when it is in the
                ' always-list set; And and Or do not short-circuit, so every lookup runs for each
                ' field.
                If (oField.Hidden = False And mcolColumnsNotSelect.ContainsKey(oField.InternalName.ToLower) = False) Or mcolColumnsMultiple.ContainsKey(oField.InternalName.ToLower) = True Then
                    ' Add item
                    Dim olvwItem As ListViewItem
                    olvwItem = lvw.Items.Add(oField.Title)
                    olvwItem.Tag = oField
                    ' Find column
                    Try
                        ' The column collection is indexed by ColumnHeader name, which must match
                        ' the field's internal name; an unknown key gives Nothing. Setting Checked
                        ' fires ItemChecked, which mbFillColumn turns into a no-op.
                        If moColums(oField.InternalName) IsNot Nothing Then
                            olvwItem.SubItems.Add(moColums(oField.InternalName).DisplayIndex.ToString)
                            olvwItem.Checked = True
                        Else
                            ' Fields not in the view get sort keys from 10000 upward in arrival
                            ' order, which keeps them after every view column, whose key is its
                            ' DisplayIndex. Example: Title at 0 and Modified at 1 sort first, then
                            ' unshown fields at 10000, 10001 and so on.
                            olvwItem.SubItems.Add(mnColumnIndexMultiple.ToString)
                            mnColumnIndexMultiple += 1
                        End If
                        ' The third subitem records the position at which the item was added,
                        ' before sorting.
                        olvwItem.SubItems.Add(olvwItem.Index.ToString)
                    Catch ex As Exception
                        ' Item not in view
                    End Try
                End If
            Next
            ' Sort columns
            lvw.ListViewItemSorter = New ListViewColumnSorter
            ' Sorting numerically on the hidden key column puts view columns first in display
            ' order; the sorter is removed afterwards so that items inserted by the up and down
            ' buttons keep their place.
            CType(lvw.ListViewItemSorter, ListViewColumnSorter).SortType = ListViewColumnSorter.enumSortType.NumericSort
            CType(lvw.ListViewItemSorter, ListViewColumnSorter).SortColumn = 1
            CType(lvw.ListViewItemSorter, ListViewColumnSorter).Order = SortOrder.Ascending
            lvw.Sort()
            lvw.ListViewItemSorter = Nothing
        Catch ex As Exception
        Finally
            ' End Handle
            mbFillColumn = False
            ' Runs after mbFillColumn is cleared, so SelectedIndexChanged loads the first field's
            ' settings into the editors.
            If lvw.Items.Count > 0 Then lvw.Items(0).Selected = True
        End Try
    End Sub

    ' <summary>
    ' Check item add or remove column
    ' </summary>
    Private Sub lvw_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles lvw.ItemCheck
        Try
        Catch ex As Exception
        End Try
    End Sub

    ' <summary>
    ' Check item add or remove column
    ' </summary>
    Private Sub lvw_ItemChecked(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckedEventArgs) Handles lvw.ItemChecked
        Try
            If mbFillColumn = False Then
                ' If this changes the selection, SelectedIndexChanged loads the toggled field's
                ' settings into the editors first, so m_CreateColumn reads that field's own align,
                ' width and format.
                e.Item.Selected = True
                m_CreateColumn(e.Item)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ' <summary>
    ' Item selection changed
    ' </summary>
    Private Sub lvw_ItemSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.ListViewItemSelectionChangedEventArgs) Handles lvw.ItemSelectionChanged
    End Sub

    ' <summary>
    ' Create column
    ' </summary>
    Private Sub m_CreateColumn(ByRef item As ListViewItem)
        ' Declarations
        Dim olvwColumn As ColumnHeader = Nothing
        ' Four cases follow: checked and absent adds a column, checked and present updates it,
        ' unchecked and present removes it, unchecked and absent does nothing; the lookup by
        ' internal name decides presence.
        Dim oField As Field = Nothing
        ' Get item column
        Try
            oField = CType(item.Tag, Microsoft.SharePoint.Client.Field)
            olvwColumn = moColums(oField.InternalName)
        Catch ex As Exception
        End Try
        ' Add or remove column
        If olvwColumn Is Nothing Then
            If item.Checked = True Then
                ' Column visible and not in view -> add column
                Dim oColumn As New SharePointViewColumnHeader
                oColumn.Name = oField.InternalName
                oColumn.Text = oField.Title
                ' The new column's index is the item's current position in the list.
                oColumn.Index = item.Index
                oColumn.Type = oField.TypeAsString
                oColumn.Align = CType(Me.cboAlign.SelectedItem, SharePointViewColumnHeader.ColumnHeaderAlignment)
                ' Width is taken from the text box, so that box must hold a whole number when a
                ' column is added.
                oColumn.Width = CType(Me.txtWidth.Text, Integer)
                oColumn.Format = Me.txtFormat.Text
                moSharePointView.ColumnHeaders.Add(oColumn, Nothing, Nothing, Nothing)
            End If
        Else
            ' For a column already in the view, the editor values are written to its header; its
            ' display index follows the item's list position, capped at the last column, so item 7
            ' with four columns gives display index 3.
            If item.Checked = True Then
                ' Change align
                olvwColumn.TextAlign = CType(cboAlign.SelectedItem, HorizontalAlignment)
                ' Tag
                Dim oColumnTag As New SharePointColumnHeaderTag(oField.TypeAsString, txtFormat.Text)
                ' The tag keeps the field type and the format string; m_DispalyColum reads the
                ' format back from it.
                olvwColumn.Tag = oColumnTag
                ' Change width
                olvwColumn.Width = CType(txtWidth.Text, Integer)
                ' Change index
                olvwColumn.DisplayIndex = Math.Min(item.Index, moColums.Count - 1)
            Else
                ' Column not visible and in view -> delete column
                moSharePointView.ColumnHeaders.Remove(olvwColumn.Index)
            End If
        End If
    End Sub

    ' <summary>
    ' Display item
    ' </summary>
    Private Sub lvw_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvw.SelectedIndexChanged
        Try
            ' Begin handle
            If mbFillColumn = False Then
                ' While nothing is selected, SelectedItems(0) throws and the catch ignores it,
                ' leaving the editors as they were. The lookup gives Nothing for fields not in the
                ' view, which leads to the type defaults.
                Dim oField As Field = CType(lvw.SelectedItems(0).Tag, Field)
                Dim oColumn As ColumnHeader = moColums(oField.InternalName)
                m_DispalyColum(oColumn, oField)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Loads the editors from the column header when the field is shown, otherwise from type
    ''' defaults; clearing first ensures no value from the previous field remains.
    ''' </summary>
    Private Sub m_DispalyColum(ByRef Header As ColumnHeader, ByRef Field As Field)
        Try
            ' Clear display
            m_DisplayClear()
            ' Column exist in header
            If Header IsNot Nothing Then
                Dim oTag As SharePointColumnHeaderTag = CType(Header.Tag, SharePointColumnHeaderTag)
                ' When the header has no tag, the format box stays empty.
                If oTag IsNot Nothing Then txtFormat.Text = oTag.Format
                txtWidth.Text = Header.Width.ToString
                cboAlign.SelectedItem = Header.TextAlign
            Else
                m_DisplayDefault(Field)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ' <summary>
    ' Display clear
    ' </summary>
    Private Sub m_DisplayClear()
        Try
            txtFormat.Text = ""
            ' Index -1 leaves the alignment box with no selection.
            cboAlign.SelectedIndex = -1
            txtWidth.Text = ""
        Catch ex As Exception
        End Try
    End Sub

    ' <summary>
    ' Display default
    ' </summary>
    Private Sub m_DisplayDefault(ByRef voField As Field)
        Try
            If voField Is Nothing = False Then
                ' Types are compared lower-cased, so case in the field type does not matter.
                ' Unlisted types keep the cleared format and alignment and are only written to the
                ' debug output.
                Select Case voField.TypeAsString.ToLower
                    Case "Number".ToLower, "Integer".ToLower, "Counter".ToLower
                        cboAlign.SelectedItem = HorizontalAlignment.Right
                        txtFormat.Text = "Standard"
                    Case "DateTime".ToLower
                        cboAlign.SelectedItem = HorizontalAlignment.Right
                        txtFormat.Text = "Short Date"
                    Case "Boolean".ToLower
                        cboAlign.SelectedItem = HorizontalAlignment.Left
                        txtFormat.Text = "Yes/No"
                    Case Else
                        Debug.Print(voField.TypeAsString & " / " & voField.TypeDisplayName)
                End Select
                ' Width defaults to 100 for every field type.
                txtWidth.Text = "100"
            End If
        Catch ex As Exception
        End Try
    End Sub

    ' <summary>
    ' Renumber item
    ' </summary>
    Private Sub m_RenumberItem()
        Try
            Dim omlvItem = lvw.Items(0)
        Catch ex As Exception
        End Try
    End Sub

    ' <summary>
    ' Change column format
    ' </summary>
    Private Sub txtFormat_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFormat.Validated
        Try
            ' Leaving an editor writes its value to the selected field's column; for a field that
            ' is neither checked nor in the view, nothing changes.
            If mbFillColumn = False Then m_CreateColumn(lvw.SelectedItems(0))
        Catch ex As Exception
        End Try
    End Sub

    ' <summary>
    ' Allow only numeric entry in width textbox
    ' </summary>
    Private Sub txtWidth_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtWidth.KeyPress
        ' Look at current culture to see how numeric data should be displayed.
        Dim nfi As NumberFormatInfo = CultureInfo.CurrentCulture.NumberFormat
        ' Digits, the culture's decimal, group and negative signs, and backspace pass through; any
        ' other key is marked handled so it never reaches the box.
        Dim decSep As String = nfi.NumberDecimalSeparator
        Dim groupSep As String = nfi.NumberGroupSeparator
        Dim negativeSeparator As String = nfi.NegativeSign
        Dim keyInput As String = e.KeyChar.ToString
        If Char.IsDigit(e.KeyChar) Then
            ' Digits are OK
        ElseIf keyInput.Equals(decSep) OrElse _
           keyInput.Equals(groupSep) OrElse _
           keyInput.Equals(negativeSeparator) Then
            ' Decimal separator is OK
        ElseIf e.KeyChar = vbBack Then
            ' Backspace is OK
        Else
            ' Consume this invalid key
            e.Handled = True
        End If
    End Sub

    ' <summary>
    ' Change column width
    ' </summary>
    Private Sub txtWidth_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtWidth.Validated
        Try
            ' Same path as the format box: the new width reaches the column only once the box
            ' loses focus and validates.
            If mbFillColumn = False Then m_CreateColumn(lvw.SelectedItems(0))
        Catch ex As Exception
        End Try
    End Sub

    ' <summary>
    ' Change column align
    ' </summary>
    Private Sub cboAlign_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboAlign.Validated
        Try
            ' The chosen alignment is applied when the combo box validates, through the same
            ' m_CreateColumn call.
            If mbFillColumn = False Then m_CreateColumn(lvw.SelectedItems(0))
        Catch ex As Exception
        End Try
    End Sub

    ' <summary>
    ' Cancel
    ' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' Writing back the snapshot taken in ShowForm discards every column added, removed or
        ' changed while the dialog was open.
        If mbFillColumn = False Then moSharePointView.SetLayout(msXMLColumns)
    End Sub

    ' <summary>
    ' OK
    ' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        ' Columns were already changed in place, so OK only refreshes the view.
        If mbFillColumn = False Then moSharePointView.Refresh()
    End Sub

    ' <summary>
    ' Move column up
    ' </summary>
    Private Sub cmdUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUp.Click
        ' Handle
        mbFillColumn = True
        ' mbFillColumn keeps the insert and removal from reaching the check and selection
        ' handlers. The clone goes in one place higher, then the original is removed; with the
        ' item at 3, the clone goes in at 2 and the original, shifted to 4, is removed.
        If lvw.SelectedIndices.Count > 0 AndAlso lvw.SelectedIndices(0) <> 0 Then
            ' Get the selected Item.
            Dim lvi As ListViewItem = lvw.SelectedItems(0).Clone
            lvw.Items.Insert(lvw.SelectedIndices(0) - 1, lvi)
            ' Remove Item From ListView
            lvw.SelectedItems(0).Remove()
            ' The hidden index subitem gets the new position; the column's display index changes
            ' only when the item is next edited or rechecked.
            lvi.SubItems(2).Text = lvi.Index.ToString
            lvi.Selected = True
        End If
        ' End Handle
        mbFillColumn = False
    End Sub

    ' <summary>
    ' Move column down
    ' </summary>
    Private Sub cmdDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDown.Click
        ' Handle
        mbFillColumn = True
        ' The last item cannot move down.
        If lvw.SelectedIndices.Count > 0 AndAlso lvw.SelectedIndices(0) <> (lvw.Items.Count() - 1) Then
            ' Get the selected Item.
            Dim lvi As ListViewItem = lvw.SelectedItems(0).Clone
            ' The insert is at index plus two because the original still sits at its index; with
            ' the item at 3, the clone goes in at 5 and lands at 4 once the original is removed.
            lvw.Items.Insert(lvw.SelectedIndices(0) + 2, lvi)
            ' Remove Item From ListView
            lvw.SelectedItems(0).Remove()
            lvi.SubItems(2).Text = lvi.Index.ToString
            lvi.Selected = True
        End If
        mbFillColumn = False
    End Sub

End Class
