' Opens a document URL for editing or viewing through the SharePoint OpenDocuments COM control
' when it is registered, and otherwise hands the URL to the shell. OpenDocument gets the COM type
' from moGetTypeOpenDocuments, creates an instance late-bound and calls EditDocument or
' ViewDocument by reflection. A false result, a missing type or any exception leads to
' Process.Start with the same URL, and the wait cursor is reset in every case.
Imports System.Runtime.InteropServices

Module Main
#Region "Dokument bearbeiten oder anzeigen"
    Public Sub OpenDocumentForEdit(ByVal DocUrl As String)
        OpenDocument(DocUrl, True)
    End Sub
    Public Sub OpenDocumentForView(ByVal DocUrl As String)
        OpenDocument(DocUrl, False)
    End Sub
    Public Sub OpenDocument(ByVal DocUrl As String, ByVal Edit As Boolean)
        Try
            Dim oTypeOpenDocuments As Type
            Dim oOpenDocuments As Object
            Dim args() As Object
            Dim bRes As Boolean

            Try
                oTypeOpenDocuments = moGetTypeOpenDocuments()
                bRes = False
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

                If Not oTypeOpenDocuments Is Nothing Then
                    oOpenDocuments = Activator.CreateInstance(oTypeOpenDocuments)
                    args = New Object() {DocUrl, String.Empty}
                    If Edit Then
                        ' Bearbeitung erlaubt
                        bRes = CBool(oTypeOpenDocuments.InvokeMember("EditDocument", _
                            System.Reflection.BindingFlags.InvokeMethod Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance, _
                            Nothing, oOpenDocuments, args))
                    Else
                        ' Bearbeitung nicht erlaubt, nur anzeigen:
                        bRes = CBool(oTypeOpenDocuments.InvokeMember("ViewDocument", _
                            System.Reflection.BindingFlags.InvokeMethod Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance, _
                            Nothing, oOpenDocuments, args))
                    End If
                End If

                ' Fallback: Eigene Anwendung öffnen
                If Not bRes Then
                    ' The COM call returned false or no type was found, so the shell opens the URL
                    ' with its associated application.
                    Process.Start(DocUrl)
                End If

            Catch oExc1 As Exception
                Try
                    ' Errors from the COM path fall back to the shell. If the shell start also
                    ' fails, that error is ignored, so callers never receive an exception.
                    Process.Start(DocUrl)
                Catch oExc2 As Exception
                    ' Damit kann derzeit leben
                End Try
            End Try
        Finally
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Tries the ProgIDs from version 3 down to 1 and keeps the first that resolves. Each later
    ''' attempt runs only while no type has been found yet, and Nothing is returned when none
    ''' resolves.
    ''' </summary>
    Private Function moGetTypeOpenDocuments() As Type
        Dim oRes As Type

        oRes = Nothing
        Try
            Try
                If oRes Is Nothing Then oRes = Type.GetTypeFromProgID("SharePoint.OpenDocuments.3")
            Catch oExc0 As Exception
            End Try
            Try
                If oRes Is Nothing Then oRes = Type.GetTypeFromProgID("SharePoint.OpenDocuments.2")
            Catch oExc1 As Exception
            End Try
            Try
                If oRes Is Nothing Then oRes = Type.GetTypeFromProgID("SharePoint.OpenDocuments.1")
            Catch oExc2 As Exception
            End Try
        Catch oExc As Exception
        End Try

        Return oRes
    End Function
#End Region

End Module
