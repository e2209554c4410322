' Helpers for SharePoint documents: DownLoadFile copies a URL into a temporary file named with the
' URL's extension, OpenDocument opens a document through the SharePoint OpenDocuments COM control
' with a shell fallback, and LoadIcons fills an ImageList with document icons and checked-out
' variants. LoadIcons finds its folder through msIconPath, which reads the IconPath setting via
' GetApplicationConfigValue, and builds its images with ResizedImage and OverlayImage. Most
' routines catch their own errors and return Nothing, False or an empty string instead of
' throwing.
Imports System.Drawing
Imports System.IO
Imports System.Reflection

<System.Runtime.InteropServices.ComVisible(False)>
Public Module SharePointHelpers
    ''' <summary>
    ''' Returns the downloaded file, already renamed with the extension, or Nothing when any step
    ''' fails; the given credentials go on the request before it is sent.
    ''' </summary>
    Public Function DownLoadFile(ByVal URL As String, ByRef Credentials As System.Net.ICredentials) As FileInfo
        Try
            ' The extension is the text after the last dot, cut at the first "?" or "&". For example,
            ' "f.aspx?id=a.docx&x=1" gives "docx".
            Dim Ext As String = StrReverse(Split(StrReverse(URL), ".")(0))
            If Ext.Contains("?") Then Ext = Split(Ext, "?")(0)
            If Ext.Contains("&") Then Ext = Split(Ext, "&")(0)
            ' GetTempFileName already creates the empty file, so the stream opens it and the
            ' finished download is renamed afterwards.
            Dim Result As New FileInfo(Path.GetTempFileName)
            Dim fs As New FileStream(Result.FullName, FileMode.OpenOrCreate)
            Dim webResponse As System.Net.WebResponse = Nothing
            Try
                Dim webRequest As System.Net.WebRequest
                webRequest = System.Net.WebRequest.Create(New Uri(URL))
                webRequest.Credentials = Credentials
                webResponse = webRequest.GetResponse
                Dim data() As Byte
                Do While 1 = 1
                    ReDim data(4095)
                    Dim chunkSize As Integer
                    chunkSize = webResponse.GetResponseStream().Read(data, 0, 4096)
                    If chunkSize = 0 Then Exit Do
                    fs.Write(data, 0, chunkSize)
                Loop
                webResponse.Close()
                webResponse = Nothing
                webRequest = Nothing
                fs.Flush()
            Catch ex As Exception
                ' The stream is closed before Delete, and Result is set to Nothing so Finally
                ' skips the rename and the function returns Nothing.
                fs.Close()
                Dim TempFile As FileInfo = Result
                Result = Nothing
                TempFile.Delete()
            Finally
                If webResponse IsNot Nothing Then webResponse.Close()
                fs.Close()
                If Result IsNot Nothing Then
                    ' Appends the extension to the temp name, so a name ending in .tmp becomes one
                    ' ending in .tmp.docx for a .docx URL; Refresh reloads cached data such as
                    ' Length.
                    Result.MoveTo(Result.FullName & "." & Ext)
                    Result.Refresh()
                End If
            End Try
            Return Result
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Sub OpenDocumentForEdit(ByVal DocUrl As String)
        OpenDocument(DocUrl, True)
    End Sub
    Public Sub OpenDocumentForView(ByVal DocUrl As String)
        OpenDocument(DocUrl, False)
    End Sub
    ''' <summary>
    ''' Late-binds to the OpenDocuments control and calls EditDocument or ViewDocument with the URL
    ''' and an empty second argument; if the control is not registered, the call returns False or
    ''' anything throws, Process.Start hands the URL to the shell.
    ''' </summary>
    Public Sub OpenDocument(ByVal DocUrl As String, ByVal Edit As Boolean)
        Try
            Dim oType As Type
            oType = moGetTypeOpenDocuments()
            Dim Res As Boolean = False
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
            If oType IsNot Nothing Then
                Dim ox As Object = Activator.CreateInstance(oType)
                Dim args() As Object = New Object() {DocUrl, String.Empty}
                Select Case Edit
                    Case True
                        ' The Object result is converted to Boolean, and False triggers the shell
                        ' fallback below.
                        Res = oType.InvokeMember("EditDocument", BindingFlags.InvokeMethod Or BindingFlags.Public Or BindingFlags.Instance, Nothing, ox, args)
                    Case Else
                        Res = oType.InvokeMember("ViewDocument", BindingFlags.InvokeMethod Or BindingFlags.Public Or BindingFlags.Instance, Nothing, ox, args)
                End Select
            End If
            If Not Res Then System.Diagnostics.Process.Start(DocUrl)
        Catch ex As Exception
            Try
                System.Diagnostics.Process.Start(DocUrl)
            Catch ex3 As Exception
            End Try
        Finally
            System.Windows.Forms.Cursor.Current = Cursors.Default
        End Try
    End Sub
    ''' <summary>
    ''' Tries the ProgIDs from suffix 3 down to 1 and keeps the first one registered;
    ''' GetTypeFromProgID returns Nothing for an unregistered ProgID, which lets the next If run.
    ''' </summary>
    Private Function moGetTypeOpenDocuments() As Type
        Dim oType As Type = Nothing
        Try
            Try
                If oType Is Nothing Then oType = Type.GetTypeFromProgID("SharePoint.OpenDocuments.3")
            Catch ex As Exception
            End Try
            Try
                If oType Is Nothing Then oType = Type.GetTypeFromProgID("SharePoint.OpenDocuments.2")
            Catch ex1 As Exception
            End Try
            Try
                If oType Is Nothing Then oType = Type.GetTypeFromProgID("SharePoint.OpenDocuments.1")
            Catch ex2 As Exception
            End Try
        Catch ex As Exception
        End Try
        Return oType
    End Function

    ''' <summary>
    ''' Clears ImgLst and fills it with square icons from the IC*.gif files in the icon folder,
    ''' keyed by file name, plus a checkedout variant of each when SetOverlayIcons is set; if
    ''' nothing loads, ICGEN.GIF from ImgLstDefault is used. Returns False only when an error
    ''' escapes the inner handlers.
    ''' </summary>
    Public Function LoadIcons(ByRef ImgLst As System.Windows.Forms.ImageList, ByRef ImgLstDefault As System.Windows.Forms.ImageList, ByVal SmallItemHeight As Integer, ByVal SetOverlayIcons As Boolean) As Boolean
        LoadIcons = True
        Try
            ImgLst.Images.Clear()
            ImgLst.ImageSize = New Size(SmallItemHeight, SmallItemHeight)
            Dim oErrorException As System.Exception = Nothing
            ' A path problem is only printed to debug output. If msIconPath fails before it sets a
            ' path it returns an empty string, which DirectoryInfo rejects, so the method returns
            ' False.
            Dim psIconPath As String = msIconPath(oErrorException)
            If oErrorException IsNot Nothing Then
                Debug.Print(oErrorException.Message)
            End If
            Dim oDirIcon As New DirectoryInfo(psIconPath)
            Dim oCheckOutOverlay As System.Drawing.Bitmap = Nothing
            Try
                If SetOverlayIcons Then
                    If oDirIcon.Exists Then oCheckOutOverlay = New Bitmap(psIconPath & "\checkoutoverlay.gif")
                End If
            Catch ex As Exception
                oCheckOutOverlay = Nothing
            End Try
            Try
                If SetOverlayIcons And oCheckOutOverlay Is Nothing Then
                    ' Falls back to the default list's overlay, centred on a 9-pixel canvas; if
                    ' that key is missing the overlay stays Nothing and no checkedout images are
                    ' added.
                    oCheckOutOverlay = CType(ImgLstDefault.Images.Item("checkoutoverlay.gif"), Bitmap)
                    oCheckOutOverlay = CType(ResizedImage(oCheckOutOverlay, 9), Bitmap)
                End If
            Catch ex As Exception
            End Try
            Try
                If oDirIcon.Exists Then
                    For Each ofiFile As FileInfo In oDirIcon.GetFiles("IC*.gif")
                        Try
                            Dim oImgFile As System.Drawing.Bitmap = New Bitmap(ofiFile.FullName)
                            Dim oImgIcon As System.Drawing.Bitmap = CType(ResizedImage(oImgFile, SmallItemHeight), Bitmap)
                            ' ResizedImage returns its input when it fails, so the file bitmap is
                            ' disposed only when a new bitmap came back, keeping the image added
                            ' to the list alive.
                            If oImgIcon IsNot oImgFile Then oImgFile.Dispose()
                            ImgLst.Images.Add(ofiFile.Name, oImgIcon)
                            If SetOverlayIcons Then
                                If Not oCheckOutOverlay Is Nothing Then ImgLst.Images.Add("checkedout" & ofiFile.Name, OverlayImage(oImgIcon, oCheckOutOverlay))
                            End If
                        Catch ex1 As Exception

                        End Try
                    Next
                End If
            Catch ex As Exception
            End Try
            Try
                If ImgLst.Images.Count = 0 Then
                    Dim oImgIcon As Bitmap = CType(ImgLstDefault.Images("ICGEN.GIF"), Bitmap)
                    oImgIcon = CType(ResizedImage(oImgIcon, SmallItemHeight), Bitmap)
                    ImgLst.Images.Add("ICGEN.GIF", oImgIcon)
                    If SetOverlayIcons Then
                        If Not oCheckOutOverlay Is Nothing Then ImgLst.Images.Add("checkedout" & "ICGEN.GIF", OverlayImage(oImgIcon, oCheckOutOverlay))
                    End If
                End If
            Catch ex As Exception
            End Try
        Catch ex As Exception
            LoadIcons = False
        End Try
    End Function

    ''' <summary>
    ''' Does not scale: draws the original unscaled and centred on a white Size by Size canvas,
    ''' cropping anything larger. The / result is rounded to Integer with banker's rounding, so a
    ''' 17-pixel image on 20 pixels gets offset (20 - 17) / 2 = 1.5, which becomes 2.
    ''' </summary>
    Friend Function ResizedImage(ByRef OriginalImage As Bitmap, ByVal Size As Integer) As Image
        ResizedImage = OriginalImage
        Try
            Dim NewImage As New Bitmap(Size, Size)
            Using TargetCanvas As Graphics = Graphics.FromImage(NewImage)

                'fill the background white
                TargetCanvas.FillRectangle(Brushes.White, 0, 0, Size, Size)


                'calculate a new position for the image
                Dim PosX As Integer = (Size - OriginalImage.Width) / 2
                Dim PosY As Integer = (Size - OriginalImage.Height) / 2

                TargetCanvas.DrawImageUnscaled(OriginalImage, PosX, PosY)
            End Using
            ResizedImage = NewImage
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Draws onto a copy of BaseImg, so the plain icon passed in stays as it is. Returns BaseImg if
    ''' anything fails.
    ''' </summary>
    Private Function OverlayImage(ByRef BaseImg As Bitmap, ByRef OverlayImg As Bitmap) As Image
        OverlayImage = BaseImg
        Try
            Dim NewImage As New Bitmap(BaseImg)
            Using TargetCanvas As Graphics = Graphics.FromImage(NewImage)

                'calculate a new position for the image
                Dim PosX As Integer = (BaseImg.Width - 12) / 2 + 7
                Dim PosY As Integer = (BaseImg.Height - 12) / 2 + 7

                TargetCanvas.DrawImageUnscaled(OverlayImg, PosX, PosY)
            End Using
            OverlayImage = NewImage
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Resolves the icon folder from the IconPath setting, relative to the executable's folder
    ''' unless rooted, or else ..\GmRes\DOCICON beside it. A missing folder still returns its path
    ''' and is reported only through the ByRef exception.
    ''' </summary>
    Private Function msIconPath(ByRef exception As System.Exception) As String
        msIconPath = ""
        Try
            Dim fi As New FileInfo(Application.ExecutablePath)
            Dim oDir As New DirectoryInfo(fi.Directory.FullName)
            Dim sIconPath As String = ""
            Try
                sIconPath = GetApplicationConfigValue("", "IconPath")
            Catch ex As Exception
            End Try
            Dim oDirIcon As DirectoryInfo
            If sIconPath <> "" Then
                If IO.Path.IsPathRooted(sIconPath) Then
                    oDirIcon = New DirectoryInfo(sIconPath)
                Else
                    oDirIcon = New DirectoryInfo(oDir.FullName & "\" & sIconPath)
                End If
            Else
                oDirIcon = New DirectoryInfo(oDir.FullName & "\..\GmRes\DOCICON")
            End If
            If Not oDirIcon Is Nothing Then
                msIconPath = oDirIcon.FullName
                If Not oDirIcon.Exists Then Throw New System.Exception("Der Pfad zu den Dokument-Icons '" & oDirIcon.FullName & "' ist nicht vorhanden.")
            Else
                Throw New System.Exception("Der Pfad zu den Dokument-Icons ist nicht festgelegt.")
            End If
            fi = Nothing
            oDir = Nothing
            oDirIcon = Nothing
        Catch ex As Exception
            exception = ex
        End Try
    End Function
    ''' <summary>
    ''' Returns the value of the first add element under configuration/applicationSettings whose key
    ''' matches Key ignoring case, or an empty string when there is no file, no match or any error.
    ''' On return xsFileName holds the full path used.
    ''' </summary>
    Public Function GetApplicationConfigValue(ByRef xsFileName As String, ByVal Key As String) As String
        GetApplicationConfigValue = ""
        Try
            ' The executing assembly is the one holding this module, so a library X.dll reads
            ' X.dll.config.
            If xsFileName = "" Then xsFileName = Reflection.Assembly.GetExecutingAssembly().Location & ".config"
            Dim fi As New FileInfo(xsFileName)
            xsFileName = fi.FullName
            If fi.Exists Then
                Dim doc As New System.Xml.XmlDocument
                doc.XmlResolver = Nothing
                doc.Load(fi.FullName)
                Try
                    ' If either element is missing, Item returns Nothing, For Each throws and the
                    ' result stays empty.
                    For Each node As System.Xml.XmlNode In doc.Item("configuration").Item("applicationSettings")
                        With node
                            If .Name = "add" Then
                                Dim KeyValue As String = ""
                                Try
                                    ' An add element without a key attribute throws here and the
                                    ' scan moves on to the next node.
                                    KeyValue = .Attributes.GetNamedItem("key").Value
                                    If KeyValue.ToLower = Key.ToLower Then
                                        Try : GetApplicationConfigValue = .Attributes.GetNamedItem("value").Value : Catch ex As Exception : End Try
                                        Exit For
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                        End With
                    Next
                Catch ex As Exception
                End Try

            End If
        Catch ex As Exception
        End Try
    End Function
End Module
