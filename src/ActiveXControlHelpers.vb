Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Helpers for hosting MiveNix as an ActiveX control: OLE colours, and the focus exit and
''' validation that COM hosts do not raise themselves.
''' </summary>
Friend NotInheritable Class ActiveXControlHelpers

    ''' <summary>
    ''' An OLE colour is &amp;H00BBGGRR, so &amp;HFF is red.
    ''' </summary>
    Public Shared Function GetOleColorFromColor(ByVal inColor As Color) As Integer
        Return ColorTranslator.ToOle(inColor)
    End Function

    Public Shared Function GetColorFromOleColor(ByVal oleColor As Integer) As Color
        Return ColorTranslator.FromOle(oleColor)
    End Function

    ''' <summary>
    ''' Attaches the handler to the LostFocus of the control and of every control inside it.
    ''' </summary>
    Public Shared Sub WireUpHandlers(ByVal ctl As Control, ByVal handler As EventHandler)
        AddHandler ctl.LostFocus, handler
        For Each child As Control In ctl.Controls
            WireUpHandlers(child, handler)
        Next
    End Sub

    ''' <summary>
    ''' Runs Leave and validation once focus has left the control, the exit that matches WndProc
    ''' raising Enter on WM_SETFOCUS.
    ''' </summary>
    Public Shared Sub HandleFocus(ByVal meter As MiveNix)
        meter.ValidationHandler(meter, EventArgs.Empty)
    End Sub

End Class
