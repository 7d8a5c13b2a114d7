''' <summary>
''' Lets InteropAnalyticsControl behave as an ActiveX control: OLE_COLOR conversion, and the
''' LostFocus wiring that raises its validation when focus leaves.
''' </summary>
Friend Module ActiveXControlHelpers

    Public Function GetOleColorFromColor(ByVal color As Color) As Integer
        Return ColorTranslator.ToOle(color)
    End Function

    Public Function GetColorFromOleColor(ByVal oleColor As Integer) As Color
        Return ColorTranslator.FromOle(oleColor)
    End Function

    ''' <summary>
    ''' Attaches the handler to LostFocus of the control and of every control under it.
    ''' </summary>
    Public Sub WireUpHandlers(ByVal ctl As Control, ByVal handler As EventHandler)
        AddHandler ctl.LostFocus, handler
        For Each child As Control In ctl.Controls
            WireUpHandlers(child, handler)
        Next
    End Sub

End Module
