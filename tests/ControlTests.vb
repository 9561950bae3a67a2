Imports System.Reflection
Imports Microsoft.Win32

''' <summary>
''' The jobs of MiveNix, tried through a form that hosts it.
''' </summary>
Public Class ControlTests

    ''' <summary>
    ''' The default top band lights red and stays gray when unlit, as the pixel checks below expect.
    ''' </summary>
    Private Shared ReadOnly RedLed As Integer = Color.Red.ToArgb()
    Private Shared ReadOnly UnlitRedLed As Integer = Color.Gray.ToArgb()

    <Fact>
    Public Sub HostPaintsLedMeterWithMarksBetweenChannels()
        ' 330 pixels of height hold 33 LEDs of 10 pixels each, which the lit counts in these tests
        ' depend on.
        Using host As New HostedMeter(100, 330)
            host.Control.CenterPad = 24
            Assert.IsType(Of LedMeter)(host.Meter)
            ' A new control starts with exactly these two channels, in this order.
            Assert.Equal({"Left", "Right"}, host.Meter.GetChannels.ConvertAll(Function(c) c.ChannelName))
            Using picture = HostedMeter.Snapshot(host.Meter)
                ' With a 24 pixel pad each channel is (100 - 24) / 2 = 38 wide, so x 19 is mid
                ' left channel and y 5 is in the top LED, unlit because no level was set.
                Assert.Equal(UnlitRedLed, picture.GetPixel(19, 5).ToArgb())
                ' The -50 mark of the linear scale, in the 24 pixel gap that starts at x = 38.
                Assert.Equal(Color.LightGray.ToArgb(), picture.GetPixel(39, 165).ToArgb())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SetLevelLightsEachChannelUpToItsLevel()
        Using host As New HostedMeter(100, 330)
            ' On the default linear scale a level maps to a tenth of its size in percent, so -60
            ' gives 6 and -300 gives 30.
            host.Control.SetLevel(-60, -300)
            Assert.Equal(-60, host.Control.LeftPeak)
            Assert.Equal(-300, host.Control.RightPeak)
            ' 33 LEDs of 10 pixels: -60 leaves the top 6 percent unlit, -300 the top 30 percent.
            Assert.Equal(31, HostedMeter.LitLeds(host.Meter.GetChannel("Left")))
            ' 6 percent of 330 is 19.8 pixels, reaching into the second LED, so 31 stay lit; 30
            ' percent is 99 pixels, reaching into the tenth, so 23 stay lit.
            Assert.Equal(23, HostedMeter.LitLeds(host.Meter.GetChannel("Right")))
            Using picture = HostedMeter.Snapshot(host.Meter)
                Assert.Equal(UnlitRedLed, picture.GetPixel(19, 5).ToArgb())
                ' y 25 falls in the third LED, below the 19.8 pixel line, so it shows the lit red.
                Assert.Equal(RedLed, picture.GetPixel(19, 25).ToArgb())
            End Using

            ' The four-argument form sets left peak, right peak, left RMS and right RMS in that
            ' order.
            host.Control.SetLevel(-10, -20, -30, -40)
            Assert.Equal({-10, -20, -30, -40}, {host.Control.LeftPeak, host.Control.RightPeak, host.Control.LeftRms, host.Control.RightRms})
        End Using
    End Sub

    <Fact>
    Public Sub MeterStyleSwapsBetweenLedAndGradientKeepingLevels()
        Using host As New HostedMeter(100, 330)
            host.Control.SetLevel(-60, -300)
            ' Changing the style swaps in a new meter object, yet the stored level is carried
            ' over, so the left channel still reads 6 percent.
            host.Control.MeterStyle = MiveNix.MeterStyles.Gradient
            Assert.IsType(Of GradientMeter)(host.Meter)
            Assert.Equal(6.0, host.Meter.GetChannel("Left").PercentValue)
            Using picture = HostedMeter.Snapshot(host.Meter)
                ' In gradient style the part above the level, here y 5 against a 19.8 pixel line,
                ' is painted in this flat gray, while y 50 below it is not.
                Assert.Equal(Color.FromArgb(77, 77, 77).ToArgb(), picture.GetPixel(19, 5).ToArgb())
                Assert.NotEqual(Color.FromArgb(77, 77, 77).ToArgb(), picture.GetPixel(19, 50).ToArgb())
            End Using

            ' Switching back rebuilds the LED meter from the same level, giving the same 31 lit
            ' LEDs as before.
            host.Control.MeterStyle = MiveNix.MeterStyles.Led
            Assert.IsType(Of LedMeter)(host.Meter)
            Assert.Equal(31, HostedMeter.LitLeds(host.Meter.GetChannel("Left")))
        End Using
    End Sub

    <Fact>
    Public Sub MeterScaleRemapsStoredPeaksAndDrawsItsMarksAndSegments()
        Using host As New HostedMeter(100, 330)
            host.Control.CenterPad = 24
            host.Control.SetLevel(-125, -125)
            ' Changing the scale remaps the peak already stored: -125 is 12.5 percent on the
            ' linear scale but 32.5 on the standard one.
            host.Control.MeterScale = MeterScales.Standard
            Assert.Equal(32.5, host.Meter.GetChannel("Left").PercentValue, 6)

            host.Control.MeterScale = MeterScales.British
            ' The British scale keeps 33 LEDs; indexes 6 and 7 show where its red top band ends
            ' and yellow begins.
            Dim leds = CType(host.Meter.GetChannel("Left"), LedMeterChannel).LedSegments
            Assert.Equal(33, leds.Count)
            Assert.Equal(Color.Red, CType(leds(6).BrushColorLit, SolidBrush).Color)
            Assert.Equal(Color.Yellow, CType(leds(7).BrushColorLit, SolidBrush).Color)
            Using picture = HostedMeter.Snapshot(host.Meter)
                ' The British "4" mark lies at 51 percent.
                Assert.Equal(Color.LightGray.ToArgb(), picture.GetPixel(39, 168).ToArgb())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DecayDrawsAFallOverTimeUntilTheRateIsZero()
        Using host As New HostedMeter(100, 330)
            host.Control.DecayRate = 1000
            ' Going from 0 to -500 moves the left channel from 0 to 50 percent, a drop that the
            ' nonzero DecayRate draws as a fall over time.
            host.Control.SetLevel(0, 0)
            host.Control.SetLevel(-500, -500)
            ' A steady signal repeats its level while the fall is still drawn.
            host.Control.SetLevel(-500, -500)
            Dim left = host.Meter.GetChannel("Left")
            Dim litSeen As New List(Of Integer)
            ' Sampling while messages run catches frames in the middle of the fall, where fewer
            ' than all 33 but more than 16 LEDs are lit.
            HostedMeter.Pump(900, Sub() litSeen.Add(HostedMeter.LitLeds(left)))
            Assert.Contains(litSeen, Function(lit) lit > 16 AndAlso lit < 33)
            Assert.Equal(50.0, left.DecayProgress)
            ' 50 percent is 165 pixels, reaching into the seventeenth LED, so 16 remain lit once
            ' the fall ends.
            Assert.Equal(16, litSeen.Last)

            ' With the rate at zero a new level is shown at once, with no fall drawn.
            host.Control.DecayRate = 0
            host.Control.SetLevel(-800, -800)
            HostedMeter.Pump(200)
            ' DecayProgress keeps its old 50 because no decay runs.
            Assert.Equal(50.0, left.DecayProgress)
            ' -800 gives 80 percent, 264 pixels, which reaches into the 27th LED and leaves 6 lit.
            Assert.Equal(6, HostedMeter.LitLeds(left))
        End Using
    End Sub

    <Fact>
    Public Sub CenterPadAndResizeLayOutTheMeterAgain()
        Using host As New HostedMeter(100, 330)
            host.Control.CenterPad = 30
            host.Control.Size = New Size(100, 200)
            ' Running pending messages lets the control handle the resize before the meter is
            ' inspected.
            Application.DoEvents()
            Assert.Equal(New Size(100, 200), host.Meter.GetMeterSize)
            Dim leds = CType(host.Meter.GetChannel("Right"), LedMeterChannel).LedSegments
            ' Each channel is (100 - 30) / 2 = 35 wide, so the right channel starts at 35 + 30 =
            ' 65, and its LEDs are resized to fill the new 200 pixel height.
            Assert.Equal(New Rectangle(65, 0, 35, 6), leds.First.Location)
            Assert.Equal(200, leds.Last.Location.Bottom)
        End Using
    End Sub

    <Fact>
    Public Sub OleColoursReachTheMeter()
        Using host As New HostedMeter(100, 330)
            host.Control.CenterPad = 24
            ' OLE colours store red in the low byte, so &HFF is red, &HFF0000 blue and &HFF00
            ' green, which shows as Color.Lime.
            host.Control.ForegroundColor = &HFF
            host.Control.BackgroundColor = &HFF0000
            host.Control.LevelLineColor = &HFF00
            ' The properties return the OLE integers just as they were set.
            Assert.Equal({&HFF, &HFF0000, &HFF00}, {host.Control.ForegroundColor, host.Control.BackgroundColor, host.Control.LevelLineColor})
            Assert.Equal(Color.Red.ToArgb(), host.Meter.FontColor.ToArgb())
            Using picture = HostedMeter.Snapshot(host.Meter)
                ' x 50 lies in the 38 to 62 pixel gap between the channels, where the background
                ' shows.
                Assert.Equal(Color.Blue.ToArgb(), picture.GetPixel(50, 25).ToArgb())
                ' The -50 mark at row 165 that is light gray by default now takes the level line
                ' colour.
                Assert.Equal(Color.Lime.ToArgb(), picture.GetPixel(39, 165).ToArgb())
            End Using

            ' The standard Windows Forms colour properties reach the meter as well as the OLE
            ' ones.
            host.Control.ForeColor = Color.Yellow
            host.Control.BackColor = Color.White
            Assert.Equal(Color.Yellow, host.Meter.FontColor)
            Assert.Equal(Color.White, host.Meter.BackGroundColor)
        End Using
    End Sub

    <Fact>
    Public Sub MouseRaisesComEventsAndGivesTwips()
        Using host As New HostedMeter(100, 330)
            Dim seen As New List(Of String)
            AddHandler host.Control.Click, Sub() seen.Add("Click " & host.Control.LastClickButton.ToString())
            AddHandler host.Control.DblClick, Sub() seen.Add("DblClick")
            AddHandler host.Control.VB6MouseDown, Sub() seen.Add("Down")
            AddHandler host.Control.VB6MouseUp, Sub() seen.Add("Up")
            ' Each press is a single click at client point (5, 5).
            Dim press = Function(button As MouseButtons) New MouseEventArgs(button, 1, 5, 5, 0)

            HostedMeter.Raise(host.Control, "OnMouseDown", press(MouseButtons.Right))
            HostedMeter.Raise(host.Control, "OnMouseUp", press(MouseButtons.Right))
            HostedMeter.Raise(host.Control, "OnClick", press(MouseButtons.Right))
            ' A middle button click is reported to COM hosts as ClickLeft, as the expected list
            ' shows.
            HostedMeter.Raise(host.Control, "OnClick", press(MouseButtons.Middle))
            HostedMeter.Raise(host.Control, "OnDoubleClick", press(MouseButtons.Left))
            Assert.Equal({"Down", "Up", "Click ClickRight", "Click ClickLeft", "DblClick"}, seen)

            Using g = host.Control.CreateGraphics()
                ' MouseX is the screen mouse position in twips, 1440 per inch; at 96 DPI, 100
                ' pixels give 1500 twips.
                Assert.Equal(CInt(Control.MousePosition.X * 1440 / g.DpiX), CInt(host.Control.MouseX))
                Assert.Equal(CInt(Control.MousePosition.Y * 1440 / g.DpiY), CInt(host.Control.MouseY))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Vb6PropertiesReachTheControl()
        Using host As New HostedMeter(100, 330)
            host.Control.Visible = False
            host.Control.Enabled = False
            host.Control.Tag = "meter"
            host.Control.BackgroundImage = Nothing
            ' Reading through the base Control type checks the Windows Forms state itself rather
            ' than the meter's own members.
            Dim asControl As Control = host.Control
            Assert.False(asControl.Visible)
            Assert.False(asControl.Enabled)
            Assert.Equal("meter", host.Control.Tag)
            Assert.Null(host.Control.BackgroundImage)
        End Using
    End Sub

    <Fact>
    Public Sub FocusRaisesEnterThenLeaveAndValidationForHosts()
        ' The child TextBox checks that focus loss inside the control is handled too, since
        ' LostFocus handlers are attached to every child.
        Using control As New MiveNix, child As New TextBox
            control.Controls.Add(child)
            Dim seen As New List(Of String)
            Dim cancel As Boolean = False
            AddHandler control.Enter, Sub() seen.Add("Enter")
            AddHandler control.Leave, Sub() seen.Add("Leave")
            AddHandler control.Validating, Sub(s, e)
                                               seen.Add("Validating")
                                               e.Cancel = cancel
                                           End Sub
            AddHandler control.Validated, Sub() seen.Add("Validated")

            HostedMeter.Raise(child, "OnLostFocus", EventArgs.Empty)
            HostedMeter.Raise(control, "OnLostFocus", EventArgs.Empty)
            ' Losing focus, whether from the child or from the control itself, raises Leave,
            ' Validating and Validated in that order.
            Assert.Equal({"Leave", "Validating", "Validated", "Leave", "Validating", "Validated"}, seen)

            cancel = True
            control.ActiveControl = child
            seen.Clear()
            HostedMeter.Raise(child, "OnLostFocus", EventArgs.Empty)
            ' When Validating cancels, Validated is not raised.
            Assert.Equal({"Leave", "Validating"}, seen)

            seen.Clear()
            ' &H7 is WM_SETFOCUS, the message on which WndProc raises Enter.
            Dim setFocus = Message.Create(control.Handle, &H7, IntPtr.Zero, IntPtr.Zero)
            ' WndProc is protected, so it is called here through reflection.
            GetType(MiveNix).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {setFocus})
            Assert.Equal("Enter", seen.First)
        End Using
    End Sub

    <Fact>
    Public Sub ComRegisterFunctionsWriteAndRemoveControlKeys()
        Dim keyName = "CLSID\{" & MiveNix.ClassId & "}"
        ' The first key that the test makes is removed again at its end.
        Dim created = If(Registry.ClassesRoot.OpenSubKey("CLSID") Is Nothing, "CLSID", If(Registry.ClassesRoot.OpenSubKey(keyName) Is Nothing, keyName, Nothing))
        Dim methods = GetType(MiveNix).GetMethods(BindingFlags.NonPublic Or BindingFlags.Static)
        ' Single fails unless there is exactly one registration method and one unregistration
        ' method.
        Dim register = methods.Single(Function(m) m.IsDefined(GetType(Runtime.InteropServices.ComRegisterFunctionAttribute), False))
        Dim unregister = methods.Single(Function(m) m.IsDefined(GetType(Runtime.InteropServices.ComUnregisterFunctionAttribute), False))
        Try
            register.Invoke(Nothing, {GetType(MiveNix)})
            Assert.NotNull(Registry.ClassesRoot.OpenSubKey(keyName & "\Control"))
            ' 131457 is the four OLEMISC flags added together.
            Assert.Equal("131457", Registry.ClassesRoot.OpenSubKey(keyName & "\MiscStatus").GetValue(""))

            unregister.Invoke(Nothing, {GetType(MiveNix)})
            Assert.Null(Registry.ClassesRoot.OpenSubKey(keyName & "\Control"))
            Assert.Null(Registry.ClassesRoot.OpenSubKey(keyName & "\MiscStatus"))
            ' A second unregister, with the keys already gone, must not throw.
            unregister.Invoke(Nothing, {GetType(MiveNix)})
        Finally
            ' Passing False lets the cleanup pass even when the key is already missing.
            If created IsNot Nothing Then Registry.ClassesRoot.DeleteSubKeyTree(created, False)
        End Try
    End Sub

End Class
