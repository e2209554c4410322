Imports Microsoft.Win32

''' <summary>
''' Registry entries that make a COM-visible class of this assembly an ActiveX control for COM
''' hosts. Called only by the ComRegisterFunction / ComUnregisterFunction methods (regasm).
''' </summary>
Friend Module ComRegistration

    ''' <summary>
    ''' The key is HKEY_CLASSES_ROOT\CLSID\ followed by the class GUID. The "B" format gives the
    ''' braced form "{…}" that COM expects.
    ''' </summary>
    Friend Sub RegisterControl(ByVal t As Type, ByVal bitmapId As String)
        Using key = Registry.ClassesRoot.CreateSubKey("CLSID\" & t.GUID.ToString("B"))
            ' An empty Control subkey marks the class as an ActiveX control. Close releases the
            ' handle because this key is not in a Using block.
            key.CreateSubKey("Control").Close()
            Using misc = key.CreateSubKey("MiscStatus")
                ' The empty value name sets the key's default value.
                misc.SetValue("", "131457")
            End Using
            Using bmp = key.CreateSubKey("ToolboxBitmap32")
                ' The assembly path and the bitmap id, joined by ", ".
                bmp.SetValue("", t.Assembly.Location & ", " & bitmapId)
            End Using
            Using tlb = key.CreateSubKey("TypeLib")
                tlb.SetValue("", Runtime.InteropServices.Marshal.GetTypeLibGuidForAssembly(t.Assembly).ToString("B"))
            End Using
            Using ver = key.CreateSubKey("Version")
                ver.SetValue("", t.Assembly.GetName().Version.Major & "." & t.Assembly.GetName().Version.Minor)
            End Using
        End Using
    End Sub

    Friend Sub UnregisterControl(ByVal t As Type)
        ' Opened writable so that subkeys can be deleted. The result is Nothing when the class was
        ' never registered.
        Using key = Registry.ClassesRoot.OpenSubKey("CLSID\" & t.GUID.ToString("B"), True)
            If key Is Nothing Then Exit Sub
            For Each name In New String() {"Control", "MiscStatus", "ToolboxBitmap32", "TypeLib", "Version"}
                ' With False, a subkey that is already missing is skipped without error. The CLSID
                ' key itself is left in place.
                key.DeleteSubKeyTree(name, False)
            Next
        End Using
    End Sub
End Module
