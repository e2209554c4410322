''' <summary>
''' A modal dialog that lists SharePoint search hits as a one-column list view. It is entered in one
''' of two ways: ShowForm renders a DataSet that was already fetched, while SearchForm shows a
''' search box and runs queries through the client, whose QueryExCompleted event repaints the list.
''' Each document row becomes a bold title line, one line per summary fragment and a URL line, and
''' all of them carry the row's Path in Tag so a double-click on any of them hands it to
''' OpenDocumentForEdit. The entry methods set msErrorMessage, msSite and msSearchfilter before
''' ShowDialog, and the list builder and the query code read them later.
''' </summary>
Public Class frmSharePointSearchResult

    Private Const SmallItemHeight As Integer = 24
    Private msErrorMessage As String = ""
    Private mbSearchForm As Boolean = False
    Private msSite As String = ""
    Private msSearchfilter As String = ""

    Private WithEvents moClient As SharePointClient = Nothing

#Region "Public"

    Public Sub ShowForm(ByVal Searchstring As String, _
                        ByVal dataSet As DataSet, ByVal errorMessage As String)
        Try
            mbSearchForm = False
            Me.Text = "Suchergebnis: " & Searchstring
            Me.txtSearch.Visible = False
            Me.cmdSearch.Visible = False
            Me.Label1.Visible = False
            ' This is stored before DataSetToListView runs, because that method shows it in place
            ' of the default text when no items were added.
            msErrorMessage = errorMessage

            Dim oException As Exception = Nothing
            ' The icons must be loaded first, because DataSetToListView looks up image keys in
            ' imgDocIcon.
            SharePointHelpers.LoadIcons(Me.imgDocIcon, Me.imgDefault, SmallItemHeight, False)
            DataSetToListView(dataSet)
            Me.ShowDialog()

        Catch ex As Exception

        End Try
    End Sub

    Public Sub SearchForm(ByRef Client As SharePointClient, ByVal Site As String, ByVal Searchfilter As String)
        Try
            ' moClient is declared WithEvents, so this assignment is what connects the
            ' QueryExCompleted handler to the given client.
            moClient = Client
            msSite = Site
            msSearchfilter = Searchfilter

            Dim oException As Exception = Nothing
            SharePointHelpers.LoadIcons(Me.imgDocIcon, Me.imgDefault, SmallItemHeight, False)

            Me.Text = "Suchergebnis: "
            Me.txtSearch.Visible = True
            Me.cmdSearch.Visible = True
            Me.Label1.Visible = True
            Me.txtSearch.Focus()

            Me.StartPosition = FormStartPosition.CenterParent
            Me.ShowDialog()

        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "private"

    Private Sub DataSetToListView(ByVal dataSet As DataSet)

        Try

            lvw.Clear()
            lvw.View = View.Details

            lvw.Columns.Add("Resultat")
            lvw.HeaderStyle = ColumnHeaderStyle.None

            ' The single column fills the list width less 25 pixels, and the Resize handler
            ' recomputes the same value.
            lvw.Columns(0).Width = lvw.Width - 25


            Dim item As System.Windows.Forms.ListViewItem

            lvw.Font = New System.Drawing.Font("Segoe UI", 8.25!)
            lvw.HideSelection = False

            lvw.SmallImageList = Me.imgDocIcon


            For Each dr As DataRow In dataSet.Tables(0).Rows

                ' Rows with IsDocument false add nothing. Any exception inside the loop jumps to
                ' the Catch, and the items already added stay in the list.
                If CBool(dr("IsDocument")) = True Then

                    item = Nothing
                    item = lvw.Items.Add(dr("Title").ToString)
                    item.Tag = dr("Path").ToString

                    Dim sType As String
                    sType = ""

                    ' Takes the text after the last dot, so a path ending in "report.docx" gives
                    ' "docx" and the key "icdocx.gif". With no dot, InStrRev returns 0, so the
                    ' whole path is used and no icon matches.
                    sType = Mid(dr("Path").ToString, InStrRev(dr("Path").ToString, ".") + 1)
                    Dim oimage As System.Drawing.Image = Nothing
                    Try
                        oimage = Me.imgDocIcon.Images("ic" & sType & ".gif")
                    Catch ex As Exception

                    End Try
                    ' A missing key yields no image, so the item falls back to the generic icon.
                    If oimage Is Nothing = True Then
                        item.ImageKey = "icgen.gif"
                    Else
                        item.ImageKey = "ic" & sType & ".gif"
                    End If

                    item.Font = New Font(lvw.Font.Name, lvw.Font.Size + 1)
                    item.Font = New Font(item.Font, FontStyle.Bold Or FontStyle.Underline)

                    Dim lsSummaryTrim As String = Trim(dr("HitHighlightedSummary").ToString)

                    ' The summary is split on "<ddd/>" and the <c0> markers are removed, so "a
                    ' <c0>x</c0><ddd/>b" becomes the lines "a x…" and "b…", where Chr(133) is the
                    ' ellipsis.
                    Dim lsArrayString() As String = lsSummaryTrim.Split(New [String]() {"<ddd/>"}, StringSplitOptions.RemoveEmptyEntries)

                    For Each lsHit As String In lsArrayString
                        lsHit = Replace(lsHit, "<c0>", "")
                        lsHit = Replace(lsHit, "</c0>", "")

                        item = lvw.Items.Add(Trim(lsHit) & Chr(133))
                        item.Tag = dr("Path").ToString
                        item.Font = New Font(lvw.Font, FontStyle.Regular)

                    Next


                    Dim lsPropsTrim As String = Trim(dr("HitHighlightedProperties").ToString)

                    Dim lsUrlParts() As String = lsPropsTrim.Split(New [String]() {"<HHUrl>"}, StringSplitOptions.RemoveEmptyEntries)

                    ' The URL is the text after the last "<HHUrl>" and before the next "</HHUrl>".
                    ' Empty properties give an empty array, so this index throws and ends the loop
                    ' in the Catch.
                    Dim sProp As String = lsUrlParts(lsUrlParts.Length - 1)

                    Dim lsUrlEndParts() As String = sProp.Split(New [String]() {"</HHUrl>"}, StringSplitOptions.RemoveEmptyEntries)

                    sProp = lsUrlEndParts(0)

                    item = lvw.Items.Add(sProp)
                    item.Tag = dr("Path").ToString
                    item.Font = New Font(lvw.Font, FontStyle.Underline)

                End If

            Next


            If lvw.Items.Count = 0 Then
                If msErrorMessage = "" Then
                    lvw.Items.Add("Es wurden keine übereinstimmende Dokumente gefunden.")
                Else
                    lvw.Items.Add(msErrorMessage)
                End If
            End If

        Catch ex As Exception
            ' This repeats the empty-list message for failures. When rows were added before the
            ' failure, no message is shown.
            If lvw.Items.Count = 0 Then
                If msErrorMessage = "" Then
                    lvw.Items.Add("Es wurden keine übereinstimmende Dokumente gefunden.")
                Else
                    lvw.Items.Add(msErrorMessage)
                End If
            End If
        End Try
    End Sub

#End Region

#Region "Control Events"

    Private Sub frmSharePointSearchResult_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        If txtSearch.Visible = True Then
            txtSearch.Focus()
        End If
    End Sub

    Private Sub frmSharePointSearchResult_Resize(sender As Object, e As System.EventArgs) Handles Me.Resize

        Try
            lvw.Columns(0).Width = lvw.Width - 25
        Catch ex As Exception
        End Try

    End Sub

    Private Sub lvw_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvw.DoubleClick

        Try

            If lvw.SelectedItems.Count = 0 Then Exit Sub

            Dim sPath As String = lvw.SelectedItems(0).Tag.ToString

            SharePointHelpers.OpenDocumentForEdit(sPath)

        Catch ex As Exception

        End Try

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub txtSearch_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles txtSearch.KeyPress
        ' Chr(13) is Enter, so pressing Enter in the box searches just as the button does.
        If e.KeyChar = Chr(13) Then
            m_Search()
        End If
    End Sub

    Private Sub cmdSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSearch.Click
        m_Search()
    End Sub

    Private Sub m_Search()

        Try
            Me.Cursor = Cursors.WaitCursor

            Dim lsSearchString As String = ""

            ' With site "Team", filter "F" and typed text "budget", the query is SITE:"Team" F
            ' budget.
            If msSite <> "" Then lsSearchString = "SITE:""" & msSite & """ "
            If msSearchfilter <> "" Then lsSearchString = lsSearchString & msSearchfilter & " "

            lsSearchString = lsSearchString & txtSearch.Text

            ' The call returns at once, and the wait cursor is reset in moClient_QueryExCompleted.
            ' It is reset here only if starting the query fails.
            moClient.QueryExAsync(lsSearchString)
        Catch ex As Exception
            Me.Cursor = Cursors.Default
        End Try

    End Sub

#End Region


#Region "Present Result"

    Private Sub moClient_QueryExCompleted(ByVal searchString As String, ByVal dataSet As DataSet, ByVal errorMessage As String) Handles moClient.QueryExCompleted
        Try
            ' The SITE prefix added by m_Search is removed, so the title shows only the filter and
            ' the typed text.
            Me.Text = "Suchergebnis: " & Replace(searchString, "SITE:""" & msSite & """ ", "")

            If errorMessage = "" Then
                DataSetToListView(dataSet)
                Me.Cursor = Cursors.Default
            Else
                ' Passing Nothing clears and configures the list. Its own Catch then adds the
                ' fallback message, which Items.Clear removes so that only errorMessage is shown.
                DataSetToListView(Nothing)
                Me.lvw.Items.Clear()
                Me.lvw.Items.Add(errorMessage)
                Me.Cursor = Cursors.Default
            End If


        Catch ex As Exception
            Me.Cursor = Cursors.Default
        End Try
    End Sub

#End Region

End Class
