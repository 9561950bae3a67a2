''' <summary>
''' A host form: a MiveNix meter fed with changing levels from a timer.
''' </summary>
Public Class ExampleForm
    Inherits Form

    ''' <summary>
    ''' The 50 ms interval gives about twenty new levels a second, which keeps the meter's display
    ''' changing all the time.
    ''' </summary>
    Private WithEvents m_LevelTimer As New Timer With {.Interval = 50}
    Private ReadOnly m_Meter As New Global.MiveNix.MiveNix With {.Dock = DockStyle.Fill}
    Private ReadOnly m_Random As New Random()

    Public Sub New()
        Me.Text = "MiveNix example"
        Me.ClientSize = New System.Drawing.Size(120, 330)
        Me.Controls.Add(m_Meter)
        m_Meter.CenterPad = 24
        m_LevelTimer.Start()
    End Sub

    Private Sub m_LevelTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_LevelTimer.Tick
        ' Random.Next excludes its upper bound, so each channel gets its own value from 0 down to
        ' -599 on every tick.
        m_Meter.SetLevel(-m_Random.Next(0, 600), -m_Random.Next(0, 600))
    End Sub

    Public Shared Sub Main()
        Application.Run(New ExampleForm())
    End Sub

End Class
