' Abstract base for meters. It keeps channels by name, holds appearance settings, and owns an
' off-screen BufferedGraphics that is sized by SetMeterSize. Setters and SetMeterSize raise
' m_MeterLayoutHasChanged, and value changes and decay ticks raise m_ValueHasChanged. Nothing in
' this class lowers either flag. A Windows Forms timer runs only while DecayRate is positive. It
' moves each channel's DecayProgress toward PercentValue and raises NeedRender. Derived classes
' supply channel management, Render, DrawValue and the dB-to-percent mapping.
Imports System.Drawing
Imports System.Windows.Forms

Public MustInherit Class GenericMeter
    Implements IMeter
    Private m_BackGroundColor As Color
    Private m_ChannelPad As Integer
    Private m_ColorSegments As List(Of ColorSegment)
    Protected m_ColorSegmentsSet As Boolean

    Protected m_Channels As Dictionary(Of String, IChannel)
    Protected m_MeterLayoutHasChanged As Boolean
    Protected m_ValueHasChanged As Boolean

    Protected m_MeterSize As Size
    Protected m_MeterGraphicsBuffer As BufferedGraphics
    Protected m_FontColor As Color
    Protected m_LevelLineColor As Color
    Protected m_MeterScale As MeterScales
    Protected m_DecayRate As Integer
    Private WithEvents m_DecayTimer As Timer

    Protected m_LockObject As Object

    Public Sub New()
        Me.m_Channels = New Dictionary(Of String, IChannel)
        Me.m_ColorSegments = New List(Of ColorSegment)
        Me.m_LockObject = New Object
        ' A 10 ms timer that stays off until DecayRate is set above zero.
        Me.m_DecayTimer = New Timer With {.Interval = 10}
    End Sub


#Region " Properties "
    Public Property FontColor() As Color Implements IMeter.FontColor
        Get
            Return m_FontColor
        End Get
        Set(ByVal value As Color)
            ' Layout is flagged only on a real change, so setting the same color costs no
            ' relayout.
            If Me.m_FontColor <> value Then
                Me.m_FontColor = value
                Me.m_MeterLayoutHasChanged = True
            End If
        End Set
    End Property

    Public Property BackGroundColor() As Color Implements IMeter.BackGroundColor
        Get
            Return m_BackGroundColor
        End Get
        Set(ByVal value As Color)
            If Me.m_BackGroundColor <> value Then
                Me.m_BackGroundColor = value
                Me.m_MeterLayoutHasChanged = True
            End If
        End Set
    End Property

    Public Property ChannelPad() As Integer Implements IMeter.ChannelPad
        Get
            Return Me.m_ChannelPad
        End Get
        Set(ByVal value As Integer)
            If Me.m_ChannelPad <> value Then
                Me.m_ChannelPad = value
                Me.m_MeterLayoutHasChanged = True
            End If
        End Set

    End Property

    Public Property ColorSegments() As List(Of ColorSegment) Implements IMeter.ColorSegments
        Get
            Return m_ColorSegments
        End Get
        Set(ByVal value As List(Of ColorSegment))
            ' Unlike the other setters, this one always flags layout, even for the same list. It
            ' also records that segments were supplied explicitly. Editing the list returned by
            ' the getter flags nothing.
            Me.m_ColorSegments = value
            Me.m_ColorSegmentsSet = True
            Me.m_MeterLayoutHasChanged = True
        End Set
    End Property

    Public Property LevelLineColor() As Color Implements IMeter.LevelLineColor
        Get
            Return Me.m_LevelLineColor
        End Get
        Set(ByVal value As Color)
            If Me.m_LevelLineColor <> value Then
                Me.m_LevelLineColor = value
                Me.m_MeterLayoutHasChanged = True
            End If
        End Set
    End Property

    Public Overridable Property MeterScale() As MeterScales Implements IMeter.MeterScale
        Get
            Return Me.m_MeterScale
        End Get
        Set(ByVal value As MeterScales)
            If Me.m_MeterScale <> value Then
                Me.m_MeterScale = value
                Me.m_MeterLayoutHasChanged = True
            End If
        End Set
    End Property

    Public Property DecayRate() As Integer Implements IMeter.DecayRate
        Get
            Return Me.m_DecayRate
        End Get
        Set(ByVal value As Integer)
            If Me.m_DecayRate <> value Then
                Me.m_DecayRate = value
            End If
            ' The timer state is reapplied on every set, even when the rate is unchanged. Zero or
            ' a negative rate stops the animation.
            If value > 0 Then
                'LET THE METER KNOW THAT IT NEEDS 
                'TO KEEP POSTING MESSAGES TO ANIMATE DECAY
                Me.m_DecayTimer.Enabled = True
            Else
                'LET THE METER KNOW THAT NO MORE DECAY 
                'MESSAGES WILL COME IN
                Me.m_DecayTimer.Enabled = False
            End If
        End Set
    End Property

    Protected Sub m_Channels_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Other property names are ignored, so only a PercentValue change marks the value dirty.
        If e.PropertyName = "PercentValue" Then
            Me.m_ValueHasChanged = True
        End If
    End Sub

#End Region

#Region " MustOverride Definitions "
    Public MustOverride Sub AddChannel(ByVal channelName As String) Implements IMeter.AddChannel
    Public MustOverride Sub RemoveChannel(ByVal channelName As String) Implements IMeter.RemoveChannel

    Public MustOverride Sub Render(ByVal renderToGraphics As Graphics) Implements IMeter.Render
    Protected MustOverride Sub DrawValue()

    Public MustOverride Function GetPercentValueFromDb(ByVal value As Integer) As Double Implements IMeter.GetPercentValueFromDb

#End Region

    Public Event NeedRender As EventHandler(Of EventArgs) Implements IMeter.NeedRender
    Private Sub OnNeedRender()
        RaiseEvent NeedRender(Me, New EventArgs)
    End Sub

    Private Sub m_DecayTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_DecayTimer.Tick
        Dim valueSpan As Double
        Dim decayTime As Double
        Dim maxDecayTime As Double
        Dim now As DateTimeOffset = DateTimeOffset.Now

        'Make sure the message that hit the timer is posted before the next message comes in, 
        'or the timer event occurs:
        Me.m_DecayTimer.Enabled = False

        For Each channel As IChannel In Me.m_Channels.Values()
            ' Only channels whose value rose since the previous value are animated, and only until
            ' DecayProgress reaches PercentValue.
            If channel.PreviousPercentValue < channel.PercentValue Then
                If channel.DecayProgress < channel.PercentValue Then
                    valueSpan = channel.PercentValue - channel.PreviousPercentValue
                    ' The time allowed in ms scales with the span. DecayRate 200 and a span of 30
                    ' give 60 ms. Since the span is positive here and the timer runs only for
                    ' positive rates, this is above zero.
                    maxDecayTime = Me.DecayRate / 100 * valueSpan

                    decayTime = now.Subtract(channel.LastPeakRelease).TotalMilliseconds()

                    If decayTime > maxDecayTime Then
                        decayTime = maxDecayTime
                    End If

                    'Calculate the current level:
                    If decayTime < maxDecayTime Then
                        ' Linear interpolation. At 15 ms of 60 with a span of 30, level is 7.5, so
                        ' progress is the previous value plus 7.5. Once the elapsed time reaches
                        ' the maximum, progress snaps to PercentValue.
                        Dim level As Double = (valueSpan) / maxDecayTime * decayTime

                        channel.DecayProgress = channel.PreviousPercentValue + level
                    Else
                        channel.DecayProgress = channel.PercentValue
                    End If
                    Me.m_ValueHasChanged = True
                    ' NeedRender fires once per channel updated, so several channels give several
                    ' events in one tick.
                    OnNeedRender()
                End If
            End If
        Next
        ' The timer is restarted only if the rate was not set to zero during the tick.
        If Me.m_DecayRate > 0 Then Me.m_DecayTimer.Enabled = True
    End Sub

    Public Function GetChannel(ByVal channelName As String) As IChannel Implements IMeter.GetChannel
        ' Returns Nothing for an unknown name instead of throwing.
        Dim channel As IChannel = Nothing
        If Me.m_Channels.ContainsKey(channelName) = True Then
            channel = Me.m_Channels(channelName)
        End If
        Return channel
    End Function

    Public Function GetChannels() As List(Of IChannel) Implements IMeter.GetChannels
        ' A new list each call, so callers can change it without touching the dictionary.
        Dim channelList As New List(Of IChannel)
        Dim channel As IChannel
        For Each channel In Me.m_Channels.Values
            channelList.Add(channel)
        Next
        Return channelList
    End Function

    Public Function GetMeterSize() As Size Implements IMeter.GetMeterSize
        Return Me.m_MeterSize
    End Function

    Public Overridable Sub SetMeterSize(ByVal targetGraphics As System.Drawing.Graphics, ByVal meterSize As Size) Implements IMeter.SetMeterSize
        Me.m_MeterSize = meterSize
        ' The old buffer is disposed before a new one is allocated, both under the lock. Drawing
        ' code holding the same lock never sees a disposed buffer. The size itself is stored
        ' outside the lock.
        SyncLock m_LockObject
            If Not Me.m_MeterGraphicsBuffer Is Nothing Then Me.m_MeterGraphicsBuffer.Dispose()
            Me.m_MeterGraphicsBuffer = BufferedGraphicsManager.Current.Allocate(targetGraphics, New Rectangle(0, 0, meterSize.Width, meterSize.Height))
        End SyncLock

        Me.m_MeterLayoutHasChanged = True
    End Sub

    Public Sub SetValues(ByVal channelValues() As Double) Implements IMeter.SetValues
        Dim index As Integer = 0
        ' Values are matched to channels by position in dictionary enumeration order. Extra values
        ' are ignored, and channels beyond the array keep their current value.
        For Each channel As IChannel In Me.m_Channels.Values

            If channelValues.GetUpperBound(0) >= index Then
                channel.PercentValue = channelValues(index)
            End If
            index += 1
        Next
    End Sub
    Public Sub SetValues(ByVal channelValues() As IChannel) Implements IMeter.SetValues
        For Each channelValue As IChannel In channelValues
            ' Matches by channel name and copies only PercentValue. Names the meter does not have
            ' are skipped.
            If Me.m_Channels.ContainsKey(channelValue.ChannelName) = True Then
                Me.m_Channels.Item(channelValue.ChannelName).PercentValue = channelValue.PercentValue
            End If
        Next
    End Sub

End Class
