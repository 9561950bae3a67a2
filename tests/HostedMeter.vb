Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A shown form that hosts a MiveNix control, as a host program would, with ways to look at what
''' the control draws.
''' </summary>
Friend NotInheritable Class HostedMeter
    Implements IDisposable

    Public ReadOnly Form As New Form
    Public ReadOnly Control As New MiveNix

    Public Sub New(ByVal width As Integer, ByVal height As Integer)
        Me.Control.Size = New Size(width, height)
        Me.Form.ClientSize = New Size(width + 20, height + 20)
        Me.Form.Controls.Add(Me.Control)
        Me.Form.Show()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' The meter the control currently draws with.
    ''' </summary>
    Public ReadOnly Property Meter As IMeter
        Get
            Return CType(GetType(MiveNix).GetField("_m_Meter", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Me.Control), IMeter)
        End Get
    End Property

    Public Shared Function Snapshot(ByVal meter As IMeter) As Bitmap
        Dim picture As New Bitmap(meter.GetMeterSize.Width, meter.GetMeterSize.Height)
        Using g = Graphics.FromImage(picture)
            meter.Render(g)
        End Using
        Return picture
    End Function

    Public Shared Function LitLeds(ByVal channel As IChannel) As Integer
        Return CType(channel, LedMeterChannel).LedSegments.FindAll(Function(led) led.LedOn).Count
    End Function

    ''' <summary>
    ''' Lets the control's timers and messages run for the given time.
    ''' </summary>
    Public Shared Sub Pump(ByVal milliseconds As Integer, Optional ByVal everyStep As Action = Nothing)
        Dim watch = Diagnostics.Stopwatch.StartNew()
        While watch.ElapsedMilliseconds < milliseconds
            Application.DoEvents()
            everyStep?.Invoke()
            Threading.Thread.Sleep(2)
        End While
    End Sub

    Public Shared Sub Raise(ByVal target As Control, ByVal onEventName As String, ByVal e As EventArgs)
        GetType(Control).GetMethod(onEventName, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, {e})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Form.Dispose()
    End Sub

End Class
