' Draws each channel as a vertical colour gradient whose lit part shows from the bottom up to the
' current level. Two meter-sized buffers work together. The background buffer holds the fully lit
' gradient for every channel plus the scale marks. DrawValue copies that image into the meter
' buffer, then paints the unlit gradient over each channel from the top down to the level. Size
' and channel changes set the layout flag, so the base Render rebuilds the background before the
' next value is shown.
Imports System

Namespace DigitalPeakMeter.Gradient
Public Class GradientMeter
    Inherits GenericDigitalPeakMeter

#Region "Member Vars"
    ''' <summary>
    ''' Holds the static image (lit gradient and marks) that DrawValue copies onto the meter buffer
    ''' before every value update.
    ''' </summary>
    Protected m_BackgroundBuffer As BufferedGraphics
#End Region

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

    ''' <summary>
    ''' Both buffers are disposed and reallocated together under the lock that Render also takes, so
    ''' Render does not use a buffer while it is being replaced; the layout flag makes the next
    ''' Render rebuild the background.
    ''' </summary>
    Public Overrides Sub SetMeterSize(targetGraphics As Graphics, meterSize As Size)
        Me.m_MeterSize = meterSize
        SyncLock Me.m_LockObject
            If Not Me.m_MeterGraphicsBuffer Is Nothing Then Me.m_MeterGraphicsBuffer.Dispose()
            If Not Me.m_BackgroundBuffer Is Nothing Then Me.m_BackgroundBuffer.Dispose()
            Me.m_MeterGraphicsBuffer = BufferedGraphicsManager.Current.Allocate(targetGraphics, New Rectangle(0, 0, meterSize.Width, meterSize.Height))

            'Just set the background buffer to be the same size as the foreground buffer, because for some reason u cannot draw on to a background 
            'buffer with a foreground buffer that has yet been presented
            Me.m_BackgroundBuffer = BufferedGraphicsManager.Current.Allocate(targetGraphics, New Rectangle(0, 0, meterSize.Width, meterSize.Height))
        End SyncLock
        Me.m_MeterLayoutHasChanged = True
    End Sub
    ''' <summary>
    ''' Exactly five entries, matching the five stops from GetPositions, because a GDI+ ColorBlend
    ''' needs equal colour and position counts. GetGradientBrush reads only the colours, so the
    ''' third arguments do not affect this meter's drawing.
    ''' </summary>
    Protected Overrides Sub SetDefaultColorSegments()
        Me.ColorSegments.Clear()
        Me.ColorSegments.Add(New ColorSegment(Color.Red, Color.FromArgb(77, 77, 77), 1))
        Me.ColorSegments.Add(New ColorSegment(Color.Red, Color.FromArgb(77, 77, 77), 1))
        Me.ColorSegments.Add(New ColorSegment(Color.Yellow, Color.FromArgb(77, 77, 77), 1))
        Me.ColorSegments.Add(New ColorSegment(Color.FromArgb(0, 146, 69), Color.FromArgb(77, 77, 78), 1))
        Me.ColorSegments.Add(New ColorSegment(Color.FromArgb(0, 146, 69), Color.FromArgb(77, 77, 78), 7))
    End Sub

#Region "Get Positions and colours"
    ''' <summary>
    ''' Stops run from 0 at the top to 1 at the bottom, as GDI+ requires of the first and last
    ''' positions. Several inner stops sit on scale marks, for example Standard's 0.13 and 0.26 at
    ''' the -5 and -10 dB mark percents.
    ''' </summary>
    Private Function GetPositions() As Single()
        Dim toReturn As Single()
        Me.CheckCurrentLineValues()
        toReturn = {0.0F, 0.1F, 0.2F, 0.3F, 1.0F}
        Select Case Me.m_MeterScale
            Case MeterScales.Linear : toReturn = {0.0F, 0.1F, 0.2F, 0.3F, 1.0F}
            Case MeterScales.Standard : toReturn = {0.0F, 0.08F, 0.13F, 0.26F, 1.0F}
            Case MeterScales.British : toReturn = {0.0F, 0.1F, 0.21F, 0.51F, 1.0F}
        End Select
        Return toReturn
    End Function
#End Region

    ''' <summary>
    ''' drawState True gives the lit colours and False the unlit ones. The gradient runs from y = 0
    ''' to the meter height, and InterpolationColors replaces the two end colours passed to the
    ''' constructor. The caller must dispose the returned brush.
    ''' </summary>
    Private Function GetGradientBrush(ByVal drawState As Boolean) As Drawing2D.LinearGradientBrush
        Dim blend As New Drawing2D.ColorBlend()
        Dim brushCols As Color()
        Dim brushColourLast As Color
        Dim brushColourFirst As Color
        Dim positionArray As Single()
        Dim toReturn As Drawing2D.LinearGradientBrush
        brushColourFirst = System.Drawing.Color.Gray
        brushColourLast = System.Drawing.Color.DarkGray
        brushCols = New Color(Me.ColorSegments.Count - 1) {}

        For i = 0 To Me.ColorSegments.Count - 1
            If drawState = True Then
                brushCols(i) = Me.ColorSegments.Item(i).SegmentColorOn
            Else
                brushCols(i) = Me.ColorSegments.Item(i).SegmentColorOff
            End If

            If i = 0 Then
                brushColourFirst = brushCols(i)
            ElseIf i = Me.ColorSegments.Count - 1 Then
                brushColourLast = brushCols(i)
            End If
        Next

        positionArray = Me.GetPositions()

        blend.Colors = brushCols
        blend.Positions = positionArray

        toReturn = New System.Drawing.Drawing2D.LinearGradientBrush(New System.Drawing.Point(0, 0), New System.Drawing.Point(0, m_MeterSize.Height), brushColourFirst, brushColourLast)
        toReturn.InterpolationColors = blend

        Return toReturn
    End Function

#Region "Drawing routines"
    ''' <summary>
    ''' Runs once per layout change, and the background it builds is reused by every later
    ''' DrawValue. DrawValue is called at the end so the meter buffer reflects the new background at
    ''' once.
    ''' </summary>
    Protected Overrides Sub DrawBaseMeter()
        Dim eachSegmentSize As System.Drawing.Size
        Dim colourOn As Drawing2D.LinearGradientBrush

        If Not Me.m_BackgroundBuffer Is Nothing Then
            Me.m_BackgroundBuffer.Graphics.Clear(Me.BackGroundColor)
            eachSegmentSize = Me.GetChannelSize
            colourOn = Me.GetGradientBrush(True)
            'Loop through each channel and draw the background for that channel.
            For Each channel As GenericChannel In Me.m_Channels.Values
                Me.m_BackgroundBuffer.Graphics.FillRectangle(colourOn, channel.DrawStart.X, channel.DrawStart.Y, eachSegmentSize.Width, Me.m_MeterSize.Height)
            Next
            colourOn.Dispose()

            Call Me.DrawMetrics(Me.m_BackgroundBuffer)
            Me.DrawValue()
        End If
    End Sub

    ''' <summary>
    ''' Copying the background first erases the previous level. Example: height 200 and PercentValue
    ''' 19.5 cover CInt(39) = 39 pixels from the top with the unlit gradient, leaving the lower part
    ''' lit; 0 leaves the column fully lit and 100 fully dark.
    ''' </summary>
    Protected Overrides Sub DrawValue()
        Dim colourOn As Drawing2D.LinearGradientBrush
        Dim drawHeight As Integer
        If Not Me.m_BackgroundBuffer Is Nothing AndAlso Not Me.m_MeterGraphicsBuffer Is Nothing Then
            colourOn = Me.GetGradientBrush(False)

            Me.m_BackgroundBuffer.Render(Me.m_MeterGraphicsBuffer.Graphics)
            For Each channel As GenericChannel In Me.m_Channels.Values
                If Me.DecayRate > 0 Then
                    drawHeight = CInt(Me.m_MeterSize.Height * (channel.DecayProgress / 100))
                Else
                    drawHeight = CInt(Me.m_MeterSize.Height * (channel.PercentValue / 100))
                End If
                Me.m_MeterGraphicsBuffer.Graphics.FillRectangle(colourOn, channel.DrawStart.X, channel.DrawStart.Y, Me.GetChannelSize.Width, drawHeight)
            Next
            colourOn.Dispose()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Channels are keyed by name, so adding an existing name throws an ArgumentException from the
    ''' dictionary.
    ''' </summary>
    Public Overrides Sub AddChannel(channelName As String)
        Dim newChannel As New GenericChannel(channelName)
        AddHandler newChannel.PropertyChanged, AddressOf Me.m_Channels_PropertyChanged

        Me.m_Channels.Add(newChannel.ChannelName, newChannel)

        Me.CalculateChannelDrawStarts()

        Me.m_MeterLayoutHasChanged = True
    End Sub


    ''' <summary>
    ''' Unknown names are ignored; the handler is detached before removal so the removed channel
    ''' stops notifying this meter.
    ''' </summary>
    Public Overrides Sub RemoveChannel(channelName As String)
        If Me.m_Channels.ContainsKey(channelName) Then
            RemoveHandler Me.m_Channels(channelName).PropertyChanged, AddressOf Me.m_Channels_PropertyChanged
            Me.m_Channels.Remove(channelName)
            Me.CalculateChannelDrawStarts()
            Me.m_MeterLayoutHasChanged = True
        End If
    End Sub

    ''' <summary>
    ''' There is nothing to precompute here, because the gradient brushes are built on each draw.
    ''' </summary>
    Protected Overrides Sub GenerateSegments()
    End Sub
End Class
End Namespace
