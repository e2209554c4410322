' Shows a modal progress dialog for one file download or upload, and reports through Canceled
' whether the transfer should count as aborted. ShowDialog sets captions and progress style for
' the chosen direction, then blocks until the form closes. Other threads end or hide the form
' through CloseForm, CancelForm or Invisible, each of which first moves itself onto the form's
' thread with Invoke. CloseForm raises mbClosedByCloseForm so that the FormClosing handler can
' tell a normal finish from any other close and set Canceled accordingly.
Option Strict On

Imports System.Runtime.InteropServices

Partial Friend Class CopyDialog

#Region " Const and Enum "
    Public Enum CopyDialogType
        Download = 0
        Upload = 1
    End Enum
#End Region

#Region " Delegates "
    Delegate Sub CancelFormDelegate()
    Delegate Sub CloseFormDelegate()
    Delegate Sub InvisibleDelegate()
#End Region

#Region " Declarations "
    ''' <summary>
    ''' The caller reads this after ShowDialog returns: true means the user or CancelForm ended the
    ''' dialog, false means CloseForm finished it or the application is exiting.
    ''' </summary>
    Public Property Canceled() As Boolean = False
    Private moCopyDialogType As CopyDialogType
    ''' <summary>
    ''' One-shot flag set by CloseForm just before Close. The FormClosing handler consumes and
    ''' resets it, so a later close counts as a cancel again.
    ''' </summary>
    Private mbClosedByCloseForm As Boolean = False
#End Region

    ''' <summary>
    ''' Only an application exit or CloseForm leaves Canceled false. Every other close, including the
    ''' title bar button, marks the transfer as canceled.
    ''' </summary>
    Private Sub CopyDialog_FormClosing(ByVal sender As Object, _
            ByVal e As System.Windows.Forms.FormClosingEventArgs) _
            Handles MyBase.FormClosing
        Select Case e.CloseReason
            Case CloseReason.ApplicationExitCall
                Canceled = False
            Case Else
                If mbClosedByCloseForm Then
                    mbClosedByCloseForm = False
                Else
                    Canceled = True
                End If
        End Select
    End Sub

    Private Sub Form_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

    ''' <summary>
    ''' Shadows the base ShowDialog with a version that takes the direction, the file title and a
    ''' size text that is already formatted, and returns nothing. Callers read Canceled afterwards.
    ''' </summary>
    Public Sub ShowDialog(ByVal CopyDialogType As CopyDialogType, _
                ByVal FileTitle As String, ByVal FileSize As String)
        Try
            Dim oErr As Exception
            Dim sFileTitle As String
            Dim asParts() As String

            moCopyDialogType = CopyDialogType

            ' == Dateiname aufbereiten (soll nicht zu lang sein) ==

            sFileTitle = FileTitle
            ' Only titles over 80 characters are shortened, to their last path segment, splitting
            ' first on backslash and then on slash, so "lib\sub/report.docx" becomes
            ' "report.docx". Shorter titles are shown whole, including any path.
            If Len(sFileTitle) > 80 Then
                asParts = sFileTitle.Split(CChar("\"))
                sFileTitle = asParts(asParts.Length - 1)
                asParts = sFileTitle.Split(CChar("/"))
                sFileTitle = asParts(asParts.Length - 1)
            End If

            Select Case moCopyDialogType
                Case CopyDialogType.Download
                    Me.Text = "Dokumentdownload"
                    Me.lblTime.Visible = True
                    Me.lblTimeLabel.Visible = True
                    Me.lblFrom.Text = sFileTitle
                    Me.lblTitle.Text = "Herunterladen einer Datei"
                    Me.pro.Style = ProgressBarStyle.Blocks

                Case CopyDialogType.Upload
                    Me.Text = "Dokumentupload"
                    Me.lblTime.Visible = False
                    Me.lblTimeLabel.Visible = False
                    Me.lblFrom.Text = sFileTitle
                    ' An empty FileSize only drops the size suffix from the heading.
                    If FileSize <> "" Then
                        Me.lblTitle.Text = "Hochladen einer Datei (" + FileSize + ")"
                    Else
                        Me.lblTitle.Text = "Hochladen einer Datei"
                    End If
                    ' Upload reports no measurable progress, so the bar is filled and switched to
                    ' Marquee to show ongoing activity.
                    pro.Minimum = 1
                    pro.Maximum = 100
                    pro.Value = 100
                    pro.Style = ProgressBarStyle.Marquee
            End Select

            ' An exception from showing the form is swallowed, so the caller sees a normal return
            ' and Canceled keeps whatever value it had.
            Try
                MyBase.ShowDialog()
            Catch oErr
            End Try
        Catch oExc As Exception
            ' Dialog konnte nicht geöffnet werden
        End Try
    End Sub

    Public Sub CloseForm()
        ' When called from a worker thread, the method calls itself again on the UI thread through
        ' Invoke and waits for it. The flag must be set before Close because Close raises
        ' FormClosing, which reads it.
        If Me.InvokeRequired Then
            Dim d As New CloseFormDelegate(AddressOf CloseForm)
            Me.Invoke(d)
        Else
            Me.Canceled = False
            mbClosedByCloseForm = True
            Me.Close()
        End If
    End Sub

    Public Sub CancelForm()
        If Me.InvokeRequired Then
            Dim d As New CancelFormDelegate(AddressOf CancelForm)
            Me.Invoke(d)
        Else
            Me.Canceled = True
            Me.Close()
        End If
    End Sub

    Public Sub Invisible()
        If Me.InvokeRequired Then
            Dim d As New InvisibleDelegate(AddressOf Invisible)
            Me.Invoke(d)
        Else
            ' Only hides the form and leaves Canceled unchanged.
            Me.Visible = False
        End If
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Canceled = True
        CancelForm()
    End Sub

End Class
