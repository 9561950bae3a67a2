' A plain holder for one LED: the brushes for its two states, whether it is lit, and the rectangle
' it fills.
Imports System.Drawing

Namespace DigitalPeakMeter.SegmentedMeters
    Public Class LedSegment
        Public BrushColorLit As Brush
        Public BrushColorUnlit As Brush
        Public LedOn As Boolean

        Public Location As Rectangle

        Public Sub New(ByVal brushColorLit As Brush, ByVal brushColorUnlit As Brush, ByVal location As Rectangle)
            Me.BrushColorLit = brushColorLit
            Me.BrushColorUnlit = brushColorUnlit
            Me.Location = location
        End Sub

        Public Sub New(ByVal brushColorLit As Brush, ByVal brushColorUnlit As Brush, ByVal location As Rectangle, ByVal ledOn As Boolean)
            ' Chains to the three-argument constructor, then sets the initial lit state.
            Me.new(brushColorLit, brushColorUnlit, location)
            Me.LedOn = ledOn
        End Sub
    End Class
End Namespace
