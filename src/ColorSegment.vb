Imports System.Drawing

''' <summary>
''' One coloured band of a meter: the colour of its LEDs when lit and when unlit, and how many LEDs
''' the band takes.
''' </summary>
Public Class ColorSegment

    Public Property SegmentColorOn As Color
    Public Property SegmentColorOff As Color
    Public Property SegmentCount As Integer

    Public Sub New(ByVal segmentColorOn As Color, ByVal segmentColorOff As Color, ByVal segmentCount As Integer)
        Me.SegmentColorOn = segmentColorOn
        Me.SegmentColorOff = segmentColorOff
        Me.SegmentCount = segmentCount
    End Sub

End Class
