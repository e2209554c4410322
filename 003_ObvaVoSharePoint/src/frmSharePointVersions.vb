' Shows a modal dialog with the version history of one SharePoint list item's file. ShowVersions
' starts an asynchronous fetch through Client, sets up an owner-drawn details list with four
' columns and opens the dialog. The fetch's completion event fills one row per version, keeps the
' FileVersion in each row's Tag and sorts the rows newest first by a hidden numeric value.
' Double-clicking a row opens that version's document through its URL.
Imports SP = Microsoft.SharePoint.Client
Imports System.Windows.Forms
Imports System.Collections.Generic

''' <summary>
''' Dialog zur Darstellung der Versionshistorie eines Dokuments einer SharePoint-Bibliothek
''' </summary>
Public Class frmSharePointVersions

#Region "Declarations"

  Private WithEvents moSharePointClient As Client



#End Region

  Public Function ShowVersions(ByRef Icon As Image, ByVal ClientContext As SP.ClientContext, ByVal List As String, ByVal ID As Integer) As System.Windows.Forms.DialogResult

    ' The fetch only starts here; rows arrive later in
    ' moSharePointClient_GetFileVersionsCompleted.
    m_GetVersions(ClientContext, List, ID)
    StartPosition = FormStartPosition.CenterParent

    ' The list holds one image, and every row uses it through ImageIndex 0.
    Dim imgSmall As New ImageList()
    imgSmall.ImageSize = Icon.Size
    imgSmall.ColorDepth = ColorDepth.Depth24Bit
    imgSmall.Images.Add(Icon)

    lvw.SmallImageList = imgSmall
    lvw.LargeImageList = imgSmall

    lvw.ListViewItemSorter = Nothing

    lvw.View = View.Details

    ' Behavior:
    lvw.FullRowSelect = True
    lvw.MultiSelect = False

    ' Kein Hovering / TileProperties:
    lvw.HoverSelection = False
    lvw.HotTracking = False

    ' Schrifthöhe erzwingen, um konsistent mit den größen der Spaltenköpfe zu bleiben:
    lvw.Font = New System.Drawing.Font("Segoe UI", 8.25!)

    ' Required for Owner Draw
    lvw.OwnerDraw = True
    ' Keeps the selected row highlighted after focus leaves the list.
    lvw.HideSelection = False


    lvw.HeaderStyle = ColumnHeaderStyle.Nonclickable

    ' Kopfzeilen hinzufügen:
    lvw.Columns.Clear()
    lvw.Items.Clear()

    Dim Columns As New List(Of ColumnHeader)
    Dim col As ColumnHeader = Nothing


    col = New ColumnHeader()
    col.Name = "VersionLabel"
    col.Text = "Nr."
    col.Width = 100
    Columns.Add(col)

    col = New ColumnHeader()
    col.Name = "Created"
    col.Text = "Geändert"
    col.Width = 132
    Columns.Add(col)

    col = New ColumnHeader()
    col.Name = "CreatedBy"
    col.Text = "Geändert von"
    col.Width = 180
    Columns.Add(col)

    col = New ColumnHeader()
    col.Name = "CheckInComment"
    col.Text = "Kommentar"
    ' 412 is the sum of the first three widths, so the comment column takes the remaining width
    ' less 25 pixels; a list 800 wide gives 363.
    col.Width = lvw.Width - 412 - 25
    Columns.Add(col)

    ' Hinzufügen:
    lvw.Columns.AddRange(Columns.ToArray)

    ' Dialog anzeigen:
    Return Me.ShowDialog()

  End Function

  Private Sub cmdCancel_Click(sender As System.Object, e As System.EventArgs) Handles cmdCancel.Click
    Me.Close()
  End Sub

  Private Sub cmdOK_Click(sender As System.Object, e As System.EventArgs)
    Me.Close()
  End Sub

  Private Sub m_GetVersions(ByVal ClientContext As SP.ClientContext, ByVal List As String, ByVal ID As Integer)
    Try

      lvw.SuspendLayout()
      lvw.Items.Clear()
      Try

        ' One client is created and reused, and because it is declared WithEvents, its completion
        ' event reaches the handler below.
        If moSharePointClient Is Nothing Then
          moSharePointClient = New Client()
        End If

        moSharePointClient.GetFileVersionsAsync(ClientContext, List, ID)

      Catch ex As System.Exception
        ' If starting the fetch fails, layout is resumed here, because no rows will arrive.
        lvw.ResumeLayout()
      End Try

    Catch ex As System.Exception
    End Try

  End Sub

  Private Sub moSharePointClient_GetFileVersionsCompleted(ByVal sender As Object, ByVal e As Client.GetFileVersionsCompletedEventArgs) Handles moSharePointClient.GetFileVersionsCompleted
    Try

      Dim uName As New Helpers.UserName

      For Each version As SP.FileVersion In e.fileVersions

        Dim listParams As New List(Of String)

        listParams.Add(version.VersionLabel)
        listParams.Add(version.Created.ToString)
        ' Shows the name that Helpers.UserName returns for the login, rather than the raw login.
        listParams.Add(uName.GetUserName(version.CreatedBy.LoginName))
        listParams.Add(version.CheckInComment)
        ' This fifth value has no column and is not shown; it holds the numeric version ID used for sorting.
        listParams.Add(version.ID.ToString)


        Dim item As New ListViewItem(listParams.ToArray)
        ' The double-click handler reads the FileVersion back from this Tag to build the document
        ' URL.
        item.Tag = version
        item.ImageIndex = 0
        lvw.Items.Add(item)

      Next

    Catch ex As System.Exception
    End Try

    ' Numeric descending on the version ID puts the newest first: 10.0 ranks above 9.0 and 1.10
    ' above 1.9, where the label would rank them below.
    lvw.ListViewItemSorter = New ListViewColumnSorter()
    DirectCast(lvw.ListViewItemSorter, ListViewColumnSorter).SortType = ListViewColumnSorter.enumSortType.NumericSort
    DirectCast(lvw.ListViewItemSorter, ListViewColumnSorter).SortColumn = 4
    DirectCast(lvw.ListViewItemSorter, ListViewColumnSorter).Order = SortOrder.Descending
    lvw.Sort()

  End Sub

  Private Sub frmSharePointVersions_VisibleChanged(sender As System.Object, e As EventArgs) Handles Me.VisibleChanged

  End Sub

  Private Sub lvw_DoubleClick(sender As System.Object, e As EventArgs) Handles lvw.DoubleClick

    ' MultiSelect is off, so at most one row is selected; with none, the double-click does
    ' nothing.
    If lvw.SelectedItems.Count = 0 Then
      Return
    End If

    Dim version As SP.FileVersion
    version = DirectCast(lvw.SelectedItems(0).Tag, SP.FileVersion)

    ' The URL is the context URL, then "/", then the version's own URL.
    SharePointHelpers.OpenDocumentForEdit(String.Concat(version.Context.Url, "/", version.Url))

  End Sub

  Private Sub lvw_DrawColumnHeader(sender As System.Object, e As DrawListViewColumnHeaderEventArgs) Handles lvw.DrawColumnHeader

    ' Grundsätzlich immer Zellen malen:
    e.DrawDefault = True

  End Sub

  Private Sub lvw_DrawItem(sender As Object, e As DrawListViewItemEventArgs) Handles lvw.DrawItem

    ' Zeilenfarben alternierend zeichnen:
    Dim rowColor As Color = Color.AliceBlue
    ' Row 0 is white, row 1 AliceBlue, row 2 white, and so on, counted after sorting.
    If (e.ItemIndex Mod 2 = 0) Then
      rowColor = Color.White
    End If
    e.Item.BackColor = rowColor

    ' Grundsätzlich immer Zellen malen:
    e.DrawDefault = True

  End Sub

  Private Sub lvw_DrawSubItem(sender As System.Object, e As DrawListViewSubItemEventArgs) Handles lvw.DrawSubItem
    ' Grundsätzlich immer Zellen malen:
    e.DrawDefault = True
  End Sub

End Class
