' A modal picker for choosing one taxonomy term from a tree, with a filter box that narrows the
' tree as the user types. ShowForm clones the unfiltered root, caches it under the empty key and
' may seed the filter, which runs txtFilter_TextChanged. Each filter text's pruned copy is cached
' by that text, and a new filter starts from the cached copy for the text minus its last
' character. Selecting or double-clicking a non-root node stores its label and Tag id in
' moSelectedValue, which ShowForm returns through the ByRef arguments on OK.
Imports System.Windows.Forms

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class frmSharePointTaxonomy

    Private moBaseNode As TreeNode
    Private moSearchResults As New Collection
    Private moSelectedValue As TaxonomyValue
    Private miSearchResultCount As Integer
    Private moSearchNode As TreeNode

    Private Class TaxonomyValue
        Public Property TermID As String
        Public Property TermLabel As String
        Public Sub New(TermLabel As String, TermID As String)
            Me.TermID = TermID
            Me.TermLabel = TermLabel
        End Sub
    End Class

    Public Function ShowForm(ByVal parent As Control, ByVal currentValue As String, ByRef seletedValue As String, ByRef selectedId As String) As System.Windows.Forms.DialogResult
        Try
            ' Cloned before any filtering, so moBaseNode keeps the full tree and every uncached
            ' search without a cached prefix starts from it.
            moBaseNode = CType(tvw.Nodes(0).Clone, TreeNode)
            Me.Text = moBaseNode.Text
            moSearchResults.Add(moBaseNode, "")
            ' Setting the text raises TextChanged before the dialog appears, so it opens already
            ' filtered.
            If currentValue <> "" Then txtFilter.Text = currentValue
            Dim result As DialogResult = Me.ShowDialog()
            If result = DialogResult.OK Then
                ' OK with no term selected leaves both ByRef outputs as the caller passed them.
                If moSelectedValue IsNot Nothing Then
                    seletedValue = moSelectedValue.TermLabel
                    selectedId = moSelectedValue.TermID
                End If
            End If
            Return result
        Catch ex As Exception
            Return DialogResult.None
        End Try
    End Function

    Private Sub frmSharePointTaxonomy_Activated(sender As Object, e As System.EventArgs) Handles Me.Activated
        txtFilter.Focus()
    End Sub

    Private Sub frmSharePointTaxonomy_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        tvw.ItemHeight = 20
        tvw.Font = New System.Drawing.Font("Segoe UI", 8.25)
        tvw.HideSelection = False
    End Sub

    Private Sub tvw_DoubleClick(sender As Object, e As System.EventArgs) Handles tvw.DoubleClick
        ' The root node stands for the taxonomy itself, so choosing it or nothing clears the
        ' selection instead of returning a term.
        If tvw.SelectedNode Is Nothing OrElse tvw.SelectedNode Is tvw.Nodes(0) Then
            tvw.SelectedNode = Nothing
            moSelectedValue = Nothing
            txtValue.Text = ""
        Else
            ' The node's Tag is taken as the term id; the double-click commits at once through the
            ' OK button's click.
            moSelectedValue = New TaxonomyValue(tvw.SelectedNode.Text, tvw.SelectedNode.Tag.ToString)
            txtValue.Text = moSelectedValue.TermLabel
            cmdOK.PerformClick()
        End If
    End Sub

    Private Sub tvw_AfterSelect(sender As Object, e As System.Windows.Forms.TreeViewEventArgs) Handles tvw.AfterSelect
        If tvw.SelectedNode Is tvw.Nodes(0) Then
            tvw.SelectedNode = Nothing
            moSelectedValue = Nothing
            txtValue.Text = ""
        Else
            moSelectedValue = New TaxonomyValue(tvw.SelectedNode.Text, tvw.SelectedNode.Tag.ToString)
            txtValue.Text = moSelectedValue.TermLabel
        End If
    End Sub

    Private Sub txtFilter_TextChanged(sender As Object, e As System.EventArgs) Handles txtFilter.TextChanged
        Dim oResult As TreeNode
        Dim Filter As String = txtFilter.Text
        Try
            oResult = Nothing
            Try
                ' Collection.Item throws on an unknown key; swallowing it leaves oResult as
                ' Nothing, meaning a cache miss.
                oResult = moSearchResults.Item(Filter)
            Catch ex As Exception
            End Try
            If oResult IsNot Nothing Then
                tvw.Nodes.Clear()
                tvw.Nodes.Add(oResult)
            Else
                Try
                    ' For "oak" this looks up "oa"; any node containing "oak" also contains "oa",
                    ' so pruning the cached "oa" tree loses no match.
                    Dim sFilter As String = Mid(Filter, 1, Len(Filter) - 1)
                    oResult = moSearchResults.Item(sFilter)
                Catch ex As Exception
                End Try

                Dim oCopy As TreeNode = Nothing
                If oResult Is Nothing Then
                    oCopy = CType(moBaseNode.Clone, TreeNode)
                Else
                    oCopy = CType(oResult.Clone, TreeNode)
                End If
                tvw.Nodes.Clear()
                tvw.Nodes.Add(oCopy)

                If Trim(txtFilter.Text) <> "" Then
                    ' A blank filter skips pruning, so the copy keeps every node.
                    miSearchResultCount = 0
                Call m_FilterTreeView(oCopy, txtFilter.Text, True)
                End If
                oCopy.Expand()
                moSearchResults.Add(oCopy, Filter)
                ' Exactly one match gets selected, and AfterSelect then fills moSelectedValue and
                ' txtValue.
                If miSearchResultCount = 1 Then
                    oCopy.TreeView.SelectedNode = moSearchNode
                End If
            End If
            oResult.Expand()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub m_FilterTreeView(ByVal voBaseNode As TreeNode, ByVal Filter As String, ByRef Visible As Boolean)
        ' Walking backward keeps indexes valid while nodes are removed, and recursing first lets a
        ' parent whose children were all pruned be judged as a leaf by its own text.
        For X As Integer = voBaseNode.Nodes.Count - 1 To 0 Step -1
            Dim oNode As TreeNode = voBaseNode.Nodes(X)
            m_FilterTreeView(oNode, Filter, Visible)

            If oNode.Nodes.Count = 0 Then
                ' no child nodes so should we keep this node
                If oNode.Text.ToLower.Contains(Filter.ToLower) Then
                    ' One or two characters match too widely, so expanding and highlighting start
                    ' from three.
                    If Filter.Length > 2 Then
                        oNode.Parent.Expand()
                    End If
                Else
                    oNode.Remove()
                End If
            End If

            ' if item has children we need to expand
            If oNode.Nodes.Count <> 0 Then
                If Filter.Length > 2 Then
                    oNode.Expand()
                End If
            End If

            ' read value in current node
            If oNode.Text.ToLower.Contains(Filter.ToLower) Then
                miSearchResultCount += 1
                If miSearchResultCount = 1 Then
                    moSearchNode = oNode
                End If
                If Filter.Length > 2 Then
                    oNode.BackColor = Color.Gold
                End If
            End If
        Next
    End Sub

End Class
