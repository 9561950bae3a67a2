' A meter channel drawn as a column of LED rectangles, each carrying a lit and an unlit brush. The
' constructors pass straight to GenericChannel, whose DrawStart anchors the column.
' GenerateLedSegments turns color segment definitions and a channel size into that list.
Imports System.Drawing

Namespace DigitalPeakMeter.SegmentedMeters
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

        ''' <summary>
        ''' One LED per count of each segment, in list order from the top of the channel down, with
        ''' the channel height split evenly among all the LEDs.
        ''' </summary>
        Public Sub GenerateLedSegments(ByVal colorSegments() As ColorSegment, ByVal channelSize As Size)
            Dim ledCount As Integer = 0
            For Each colorSegment In colorSegments
                ledCount += colorSegment.SegmentCount
            Next
            ' With no LEDs this divides by zero as a Double and gives no exception, and the loops
            ' below add nothing, so the list ends up empty.
            Dim ledHeight As Double = channelSize.Height / ledCount
            Dim ledIndex As Integer = 0
            Dim segments As New List(Of LedSegment)
            For Each colorSegment In colorSegments
                ' One pair of brushes is made per color segment and shared by every LED in that
                ' segment.
                Dim brushLit As New SolidBrush(colorSegment.SegmentColorOn)
                Dim brushUnlit As New SolidBrush(colorSegment.SegmentColorOff)
                For i = 1 To colorSegment.SegmentCount
                    ' Each edge is rounded on its own, so LEDs meet with no gaps and the last
                    ' bottom equals the height. For example, height 100 with 3 LEDs gives edges 0,
                    ' 33, 67, 100 and heights 33, 34, 33.
                    Dim top As Integer = CInt(ledIndex * ledHeight)
                    Dim bottom As Integer = CInt((ledIndex + 1) * ledHeight)
                    segments.Add(New LedSegment(brushLit, brushUnlit, New Rectangle(Me.DrawStart.X, Me.DrawStart.Y + top, channelSize.Width, bottom - top)))
                    ledIndex += 1
                Next
            Next
            ' The whole list is replaced, so repeated calls never accumulate LEDs.
            Me.m_LedSegments = segments
        End Sub
    End Class
End Namespace
