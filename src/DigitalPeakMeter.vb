Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.ComponentModel

#Region "Interfaces"

''' <summary>
''' State for one meter channel. Property changes can be observed through
''' INotifyPropertyChanged.
''' </summary>
Public Interface IChannel

    Inherits INotifyPropertyChanged

    Property ChannelName() As String

    Property PercentValue() As Double

    Property PreviousPercentValue() As Double

    Property DecayProgress() As Double

    Property DrawStart() As Point

    ''' <summary>
    ''' Saves the previous highest value for the channel
    ''' </summary>
    Property LastPeak() As Double

    ''' <summary>
    ''' Date and time the lowest peak level was left to start the decay progress
    ''' </summary>
    ''' <remarks>This is used to start the decay progress.</remarks>
    Property LastPeakRelease() As DateTimeOffset

End Interface

''' <summary>
''' Shared by the LED and gradient meters, so the control can swap styles behind a single field.
''' </summary>
Public Interface IMeter

    Property ColorSegments() As List(Of ColorSegment)
    Property FontColor() As System.Drawing.Color
    Property ChannelPad() As Integer
    Property BackGroundColor() As System.Drawing.Color
    Property LevelLineColor() As Color
    Property MeterScale() As MeterScales
    Property DecayRate() As Integer

    Event NeedRender As EventHandler(Of EventArgs)

    Sub SetMeterSize(ByVal targetGraphics As System.Drawing.Graphics, ByVal meterSize As System.Drawing.Size)

    Function GetMeterSize() As Drawing.Size

    Function GetChannels() As List(Of IChannel)

    Function GetChannel(ByVal channelName As String) As IChannel

    Sub AddChannel(ByVal channelName As String)

    Sub RemoveChannel(ByVal channelName As String)

    ''' <summary>
    ''' Values are matched to channels by position. The control passes left first, then right.
    ''' </summary>
    Sub SetValues(ByVal channelValues() As Double)

    Sub SetValues(ByVal channelValues() As IChannel)

    Function GetPercentValueFromDb(ByVal value As Integer) As Double

    Sub Render(ByVal renderToGraphics As Graphics)

End Interface

''' <summary>
''' The numeric values cross COM, so reordering the members changes their meaning for hosts.
''' </summary>
Public Enum MeterScales

    Linear
    Standard
    British

End Enum

#End Region
