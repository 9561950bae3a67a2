Imports System.Drawing

Namespace DigitalPeakMeter.SegmentedMeters
    ''' <summary>
    ''' A channel that also holds the LED segments drawn for it. The list starts empty, and the
    ''' setter replaces it outright, even with Nothing.
    ''' </summary>
    Public Class LedMeterChannel
        Inherits GenericChannel

        Public Sub New()
            MyBase.new()
        End Sub


        Public Sub New(ByVal channelName As String)
            MyBase.new(channelName)
        End Sub

        Public Sub New(ByVal channelName As String, ByVal drawStart As Point)
            MyBase.new(channelName, drawStart)
        End Sub

        Private m_LedSegments As New List(Of LedSegment)

        Public Property LedSegments() As List(Of LedSegment)
            Get
                Return m_LedSegments
            End Get
            Set(ByVal value As List(Of LedSegment))
                m_LedSegments = value
            End Set
        End Property
    End Class
End Namespace
