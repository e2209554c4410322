''' <summary>
''' Helpers of the COM-hosted user controls (SharePointView, SharePointTaxonomy): focus
''' hand-over, validation wiring of child controls, and OLE_COLOR conversion.
''' </summary>
Friend NotInheritable Class ActiveXControlHelpers

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Called when the control loses focus. Only an OLE container host (Access) has to be told
    ''' of the focus change; there is no OLE container here, and a WinForms host tracks focus itself.
    ''' </summary>
    Friend Shared Sub HandleFocus(ByVal ctl As Control)
    End Sub

    ''' <summary>
    ''' Hooks the handler to LostFocus of ctl and of every control inside it, now and added later.
    ''' </summary>
    Friend Shared Sub WireUpHandlers(ByVal ctl As Control, ByVal handler As EventHandler)
        AddHandler ctl.LostFocus, handler
        AddHandler ctl.ControlAdded, Sub(sender, e) WireUpHandlers(e.Control, handler)
        For Each child As Control In ctl.Controls
            WireUpHandlers(child, handler)
        Next
    End Sub

    Friend Shared Function GetOleColorFromColor(ByVal color As Color) As Integer
        Return ColorTranslator.ToOle(color)
    End Function

    Friend Shared Function GetColorFromOleColor(ByVal oleColor As Integer) As Color
        Return ColorTranslator.FromOle(oleColor)
    End Function
End Class
