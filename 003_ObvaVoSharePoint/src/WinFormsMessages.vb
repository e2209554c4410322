''' <summary>Window messages that SharePointView.WndProc looks at.</summary>
Friend Enum WinFormsMessages
    WM_DESTROY = &H2
    WM_SETFOCUS = &H7
    WM_LBUTTONDOWN = &H201
    WM_RBUTTONDOWN = &H204
    WM_PARENTNOTIFY = &H210
End Enum
