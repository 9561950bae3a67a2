Imports System
Imports System.Collections.Generic

Namespace DigitalPeakMeter.SegmentedMeters
Public Class LedMeter
    Inherits GenericDigitalPeakMeter

#Region "Constructors"
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(meterSize As Size, targetGraphics As Graphics)
        MyBase.New(meterSize, targetGraphics)
    End Sub
    Public Sub New(meterSize As Size, targetGraphics As Graphics, channelNames As List(Of String))
        MyBase.New(meterSize, targetGraphics, channelNames)
    End Sub
    Public Sub New(meterSize As Size, targetGraphics As Graphics, channelnames As List(Of String), colorSegments As List(Of ColorSegment))
        MyBase.New(meterSize, targetGraphics, channelnames, colorSegments)
    End Sub
#End Region

#Region "Draw Methods"

    ''' <summary>
    ''' LEDs are painted straight into the foreground buffer from their stored LedOn state.
    ''' DrawValue then repaints only the LEDs that change.
    ''' </summary>
    Protected Overrides Sub DrawBaseMeter()
        Dim meterChannel As LedMeterChannel

        'Clear the buffer so we can Draw a new value on it.
        Me.m_MeterGraphicsBuffer.Graphics.Clear(Me.BackGroundColor)

        'Loop through each channel so we can draw a value for the particular channel.  By default this goes from left to right, so if you add a new channel
        'then this routine will still work fine.
        For Each meterChannel In Me.m_Channels.Values
            For Each led In meterChannel.LedSegments
                With led
                    If .LedOn Then
                        Call Me.SetLed(.Location, .BrushColorLit, Pens.Black)
                    Else
                        Call Me.SetLed(.Location, .BrushColorUnlit, Pens.DarkGray)
                    End If
                End With
            Next
        Next

        Me.DrawMetrics(m_MeterGraphicsBuffer)
        Me.DrawValue()
    End Sub


    Protected Overrides Sub DrawValue()
        Dim turnOn As Boolean
        Dim drawHeight As Integer
        'Loop through each channel so we can draw a value for the particular channel.  By default this goes from left to right, so if you add a new channel
        'then this routine will still work fine.
        For Each meterChannel As LedMeterChannel In Me.m_Channels.Values
            ' drawHeight counts down from the top of the meter. With DecayRate above zero, the
            ' decaying level is shown instead of the raw value.
            If Me.DecayRate > 0 Then
                drawHeight = CInt(Me.m_MeterSize.Height * (meterChannel.DecayProgress / 100))
            Else
                drawHeight = CInt(Me.m_MeterSize.Height * (meterChannel.PercentValue / 100))
            End If
            

            'Loop through each Led and determine if we should turn it on or off.  All we have to do is check the location of the Led and we know if
            'to turn it on or off.
            For Each led In meterChannel.LedSegments
                With led
                    ' An LED whose top lies above drawHeight is unlit. For example, height 200 at
                    ' 25 percent turns off the LEDs whose top is under 50.
                    If .Location.Top < drawHeight + meterChannel.DrawStart.Y Then
                        turnOn = False
                    Else
                        turnOn = True
                    End If
                    ' Only LEDs whose state changes are repainted. The rest keep what the buffer
                    ' already holds, which is why DrawBaseMeter must paint them all first.
                    If Not .LedOn = turnOn Then
                        .LedOn = turnOn
                        If turnOn Then
                            Call Me.SetLed(.Location, .BrushColorLit, Pens.Black)
                        Else
                            Call Me.SetLed(.Location, .BrushColorUnlit, Pens.DarkGray)
                        End If
                    End If

                End With
            Next
        Next
    End Sub

    ''' <summary>
    ''' The outline is drawn after the fill so the fill does not cover it.
    ''' </summary>
    Private Sub SetLed(ledRectangle As Rectangle, fillBrush As Brush, linePen As Pen)
        Me.m_MeterGraphicsBuffer.Graphics.FillRectangle(fillBrush, ledRectangle)
        Me.m_MeterGraphicsBuffer.Graphics.DrawRectangle(linePen, ledRectangle)
    End Sub
#End Region

    ''' <summary>
    ''' Rebuilds each channel's LEDs from the current colour segments and channel size. It must run
    ''' after those are set.
    ''' </summary>
    Protected Overrides Sub GenerateSegments()
        For Each meterChannel As LedMeterChannel In Me.m_Channels.Values
            meterChannel.GenerateLedSegments(ColorSegments.ToArray, Me.GetChannelSize)
        Next
    End Sub

#Region "Adding and Removing of Channels"
    Public Overrides Sub AddChannel(channelName As String)
        Dim newChannel As New LedMeterChannel(channelName)
        ' The handler is attached before the Add, so a duplicate name throws and leaves that
        ' handler attached to the discarded channel.
        AddHandler newChannel.PropertyChanged, AddressOf Me.m_Channels_PropertyChanged

        Me.m_Channels.Add(newChannel.ChannelName, newChannel)

        Me.CalculateChannelDrawStarts()

        Me.m_MeterLayoutHasChanged = True
    End Sub
    Public Overrides Sub RemoveChannel(channelName As String)
        If Me.m_Channels.ContainsKey(channelName) Then
            RemoveHandler Me.m_Channels(channelName).PropertyChanged, AddressOf Me.m_Channels_PropertyChanged
            Me.m_Channels.Remove(channelName)
            Me.CalculateChannelDrawStarts()
            Me.m_MeterLayoutHasChanged = True
        End If
    End Sub

#End Region

End Class
End Namespace
