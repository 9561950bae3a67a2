''' <summary>
''' The meter classes on their own, and the rules the control rests on.
''' </summary>
Public Class MeterTests

    Private Shared Function BuildMeter(ByVal style As String, ByVal g As Graphics) As IMeter
        Dim names As New List(Of String)({"A", "B", "C"})
        ' Five segments, as the gradient needs, with colours unlike any scale's defaults.
        Dim segments As New List(Of ColorSegment)
        ' The five counts add up to 33 LEDs.
        For Each count In {1, 1, 1, 1, 29}
            segments.Add(New ColorSegment(Color.Blue, Color.Navy, count))
        Next
        If style = "Led" Then Return New LedMeter(New Size(99, 200), g, names, segments)
        Return New GradientMeter(New Size(99, 200), g, names, segments)
    End Function

    <Theory>
    <InlineData("Led")>
    <InlineData("Gradient")>
    Public Sub MeterWithOwnChannelsAndColoursTakesValuesAndRendersToBitmap(ByVal style As String)
        Using picture As New Bitmap(99, 200), g = Graphics.FromImage(picture)
            Dim meter = BuildMeter(style, g)
            meter.AddChannel("D")
            ' A second channel with the same name is refused with an ArgumentException.
            Assert.Throws(Of ArgumentException)(Sub() meter.AddChannel("D"))
            ' Removing a name that does not exist is ignored.
            meter.RemoveChannel("X")
            meter.RemoveChannel("A")
            Assert.Equal({"B", "C", "D"}, meter.GetChannels.ConvertAll(Function(c) c.ChannelName))
            Assert.Null(meter.GetChannel("X"))

            ' A plain array fills channels by position, so B gets 10 and C gets 20 while D keeps
            ' its value.
            meter.SetValues({10.0, 20.0})
            ' Channel objects are matched by name; D takes 40, and Q, which has no channel, is
            ' ignored.
            meter.SetValues({New GenericChannel("D") With {.PercentValue = 40}, New GenericChannel("Q") With {.PercentValue = 5}})
            Assert.Equal({10.0, 20.0, 40.0}, meter.GetChannels.ConvertAll(Function(c) c.PercentValue))
            Assert.Equal(25.0, meter.GetPercentValueFromDb(-250))

            meter.Render(g)
            ' The top of channel B is above its 10 percent line, so it shows the unlit Navy, while
            ' y 190 near the bottom shows the lit Blue.
            Assert.Equal(Color.Navy.ToArgb(), picture.GetPixel(16, 5).ToArgb())
            Assert.Equal(Color.Blue.ToArgb(), picture.GetPixel(16, 190).ToArgb())
        End Using
    End Sub

    <Theory>
    <InlineData(MeterScales.Linear, -250, 25.0)>
    <InlineData(MeterScales.Standard, -125, 32.5)>
    <InlineData(MeterScales.British, -140, 28.5)>
    <InlineData(MeterScales.Standard, 10, 100.0)>
    <InlineData(MeterScales.British, -1200, 100.0)>
    Public Sub PercentFromDbFollowsTheScale(ByVal scale As MeterScales, ByVal tenthsOfDb As Integer, ByVal percent As Double)
        Dim meter As New LedMeter With {.MeterScale = scale}
        ' The comparison allows for rounding to six decimal places.
        Assert.Equal(percent, meter.GetPercentValueFromDb(tenthsOfDb), 6)
    End Sub

    <Fact>
    Public Sub ChannelStartsDecayOnlyWhenTheLevelFalls()
        Dim channel As New GenericChannel("Left")
        Dim before = DateTimeOffset.Now
        channel.PercentValue = 50
        Assert.Equal(0.0, channel.DecayProgress)
        Assert.Equal(0.0, channel.PreviousPercentValue)
        ' The release time is stamped at or after the moment taken before the first assignment.
        Assert.True(channel.LastPeakRelease >= before)

        channel.PercentValue = 20
        ' A move from 50 to 20 sets both DecayProgress and LastPeak to 20.
        Assert.Equal(20.0, channel.DecayProgress)
        Assert.Equal(20.0, channel.LastPeak)
        channel.PercentValue = 20
        ' Setting the same value 20 again leaves the previous value at 50, so a repeat does not
        ' count as a new change.
        Assert.Equal(50.0, channel.PreviousPercentValue)
    End Sub

End Class
