' Provides the shared layout, scale and labelling logic for peak meters that split their drawing
' area into equal-width channel columns. Each scale (Linear, Standard, British) is described by a
' list of LineValue marks, and each mark maps a gain to a percentage measured down from the top of
' the meter. CheckCurrentLineValues builds that list on demand, and it is discarded whenever
' MeterScale changes. GetPercentValueFromDb turns a level given in tenths of a decibel into that
' percentage: Linear uses a formula and the other scales interpolate between marks. Render works
' under the meter lock; it rebuilds channel offsets, colour segments and the base image only when
' the layout flag is set, redraws the value only when the value flag is set, then copies the
' buffer to the target.
Imports System

Namespace DigitalPeakMeter
Public MustInherit Class GenericDigitalPeakMeter
    Inherits GenericMeter

#Region "Local Structures"
    ''' <summary>
    ''' One labelled mark on the scale: Percent is the distance down from the top of the meter (0 at
    ''' the top, 100 at the bottom) and GainValue is the decibel level at that mark.
    ''' </summary>
    Public Structure LineValue

        Public Property Caption As String
        Public Property Percent As Integer
        Public Property GainValue As Double

        Public Sub New(ByVal caption As String, ByVal percent As Integer, ByVal gainValue As Double)
            Me.Caption = caption
            Me.Percent = percent
            Me.GainValue = gainValue
        End Sub

    End Structure
#End Region

#Region "Member Vars"
    ''' <summary>
    ''' Cache of the active scale's marks, which each builder below returns ordered from highest
    ''' gain to lowest; it is replaced with an empty list when MeterScale changes so it is rebuilt
    ''' for the new scale.
    ''' </summary>
    Protected CurrentLineValues As New List(Of LineValue)
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Starts with two channels, Left and Right, and the default colour segments for the current
    ''' scale.
    ''' </summary>
    Public Sub New()
        Me.AddChannel("Left")
        Me.AddChannel("Right")
        Me.SetDefaultColorSegments()
    End Sub

    Public Sub New(ByVal meterSize As System.Drawing.Size, targetGraphics As Graphics)
        Me.New()
        Me.SetMeterSize(targetGraphics, meterSize)
    End Sub

    ''' <summary>
    ''' Replaces the two default channels with the given names in list order; with the derived
    ''' classes shown, a repeated name throws because channels are keyed by name in a dictionary.
    ''' </summary>
    Public Sub New(meterSize As Size, targetGraphics As Graphics, ByVal channelNames As List(Of String))
        Me.New(meterSize, targetGraphics)
        Me.ClearChannels()
        For Each channelName In channelNames
            Me.AddChannel(channelName)
        Next
    End Sub

    ''' <summary>
    ''' Assigned after the channels are set up, so these segments replace the defaults chosen by the
    ''' parameterless constructor.
    ''' </summary>
    Public Sub New(meterSize As Size, targetGraphics As Graphics, ByVal channelnames As List(Of String), ByVal colorSegments As List(Of ColorSegment))
        Me.New(meterSize, targetGraphics, channelnames)
        Me.ColorSegments = colorSegments
    End Sub
#End Region

#Region "Abstract Members"
    Public MustOverride Overrides Sub AddChannel(channelName As String)
    Public MustOverride Overrides Sub RemoveChannel(channelName As String)
    Protected MustOverride Sub GenerateSegments()
    Protected MustOverride Sub DrawBaseMeter()
#End Region

    ''' <summary>
    ''' Each scale gets five bands listed starting with red; the third arguments add up to 33 for
    ''' every scale, so only the split between bands differs. The m_MeterScale field is read
    ''' directly, and a scale with no case here leaves the list empty.
    ''' </summary>
    Protected Overridable Sub SetDefaultColorSegments()
        Me.ColorSegments.Clear()
        Select Case Me.m_MeterScale
            Case MeterScales.Linear
                Me.ColorSegments.Add(New ColorSegment(Color.Red, Color.Gray, 4))
                Me.ColorSegments.Add(New ColorSegment(Color.Yellow, Color.Beige, 7))
                Me.ColorSegments.Add(New ColorSegment(Color.Green, Color.LightGray, 11))
                Me.ColorSegments.Add(New ColorSegment(Color.FromArgb(&H7F, &HC3, &H1C), Color.LightGray, 8))
                Me.ColorSegments.Add(New ColorSegment(Color.FromArgb(&H3C, &H88, &H41), Color.Gray, 3))
            Case MeterScales.Standard
                Me.ColorSegments.Add(New ColorSegment(Color.Red, Color.Gray, 4))
                Me.ColorSegments.Add(New ColorSegment(Color.Yellow, Color.Beige, 4))
                Me.ColorSegments.Add(New ColorSegment(Color.Green, Color.LightGray, 14))
                Me.ColorSegments.Add(New ColorSegment(Color.FromArgb(&H7F, &HC3, &H1C), Color.LightGray, 6))
                Me.ColorSegments.Add(New ColorSegment(Color.FromArgb(&H3C, &H88, &H41), Color.Gray, 5))
            Case MeterScales.British
                Me.ColorSegments.Add(New ColorSegment(Color.Red, Color.Gray, 7))
                Me.ColorSegments.Add(New ColorSegment(Color.Yellow, Color.Beige, 10))
                Me.ColorSegments.Add(New ColorSegment(Color.Green, Color.LightGray, 11))
                Me.ColorSegments.Add(New ColorSegment(Color.FromArgb(&H7F, &HC3, &H1C), Color.LightGray, 4))
                Me.ColorSegments.Add(New ColorSegment(Color.FromArgb(&H3C, &H88, &H41), Color.Gray, 1))
        End Select
    End Sub

    ''' <summary>
    ''' Detaches the change handler from every existing channel before dropping the dictionary, so
    ''' the discarded channels no longer notify this meter.
    ''' </summary>
    Private Sub ClearChannels()
        For Each channel In Me.m_Channels.Values
            RemoveHandler channel.PropertyChanged, AddressOf Me.m_Channels_PropertyChanged
        Next

        Me.m_Channels = New Dictionary(Of String, IChannel)
    End Sub
   
    ''' <summary>
    ''' Example: width 100, ChannelPad 10 and two channels give (100 - 10) / 2 = 45 pixels per
    ''' channel. With no channels the division yields infinity and CInt throws an OverflowException.
    ''' </summary>
    Protected Function GetChannelSize() As System.Drawing.Size
        'Make the drawing area of each channel the same size.
        Dim widthWithoutChannelPads As Double = Me.m_MeterSize.Width - ChannelPad * (Me.m_Channels.Count - 1)
        Dim eachChannelSize As Double = widthWithoutChannelPads / Me.m_Channels.Count
        Dim toReturn As New System.Drawing.Size(CInt(eachChannelSize), Me.m_MeterSize.Height)
        Return toReturn
    End Function

    ''' <summary>
    ''' Places channels left to right in dictionary enumeration order, each one channel width plus
    ''' ChannelPad after the previous; with the example above the offsets are 0 and 55.
    ''' </summary>
    Protected Sub CalculateChannelDrawStarts()
        Dim eachChannelSize = Me.GetChannelSize.Width
        Dim previousPads = 0
        'Determine the draw offset for each channel.
        For Each channel In Me.m_Channels.Values
            channel.DrawStart = New Point(previousPads, 0)
            previousPads += eachChannelSize + Me.ChannelPad
        Next
 
    End Sub

#Region "Get Percents/Positions"
    ''' <summary>
    ''' The value is in tenths of a decibel. The loop keeps the last mark at or above the level as
    ''' nextHighest and stops at the first mark below it, which only works because the list is
    ''' ordered from highest gain down.
    ''' </summary>
    Private Function GetScalePercentFromDbByCurrent(ByVal value As Integer) As Double
        'Interpolates the percentage between the two line values that surround the given gain.

        Call Me.CheckCurrentLineValues()

        Dim returnValue As Double = 100.0
        Dim gainDiff As Double
        Dim percentDiff As Double
        Dim percentOfTotalGain As Double
        Dim percentTotalDiff As Double
        Dim valueNotOver As Boolean = False
        Dim valueNotUnder As Boolean = False
        Dim nextLowest As New LineValue
        Dim nextHighest As New LineValue
        Dim dbValue As Double = 0
        dbValue = value / 10

        For Each lineValue In Me.CurrentLineValues
            If lineValue.GainValue >= dbValue Then
                nextHighest = lineValue
                valueNotOver = True
            Else
                nextLowest = lineValue
                valueNotUnder = True
                'Line values are ordered by value.  As soon as we go under the gain bar then we know we have hit the next lowest in our list
                'Once we set this line to the one next lowest then we can exit the loop.
                Exit For
            End If
        Next

        ' Example on the Standard scale: value -75 gives -7.5 dB, bracketed by -5 dB at 13% and
        ' -10 dB at 26%, so the result is 26 - (2.5 / 5) * 13 = 19.5. A level above 0 dB, or at or
        ' below the lowest mark, leaves the result at 100.
        If valueNotUnder Then
            If valueNotOver Then
                gainDiff = (nextHighest.GainValue - nextLowest.GainValue)
                percentDiff = (nextLowest.Percent - nextHighest.Percent)
                percentOfTotalGain = (dbValue - nextLowest.GainValue)
                percentTotalDiff = (percentOfTotalGain / gainDiff) * percentDiff
                returnValue = (nextLowest.Percent - percentTotalDiff)
            End If
        End If

        Return returnValue
    End Function
#End Region

    ''' <summary>
    ''' Linear maps tenths of a decibel straight to percent: -300 (-30 dB) gives 30 and -1000 gives
    ''' 100, while a positive input yields a negative percentage.
    ''' </summary>
    Public Overrides Function GetPercentValueFromDb(ByVal value As Integer) As Double
        Select Case Me.MeterScale
            Case MeterScales.Linear
                Return value / -1000.0 * 100.0
            Case Else
                Return Me.GetScalePercentFromDbByCurrent(value)
        End Select
    End Function

    ''' <summary>
    ''' Builds the list only when it is empty, so it is computed once per scale until the MeterScale
    ''' setter clears it.
    ''' </summary>
    Protected Overridable Sub CheckCurrentLineValues()
        If Me.CurrentLineValues.Count = 0 Then
            Select Case Me.MeterScale
                Case MeterScales.Linear : Me.CurrentLineValues = Me.GetLinearLineValues
                Case MeterScales.Standard : Me.CurrentLineValues = Me.GetStandardLinePercents
                Case MeterScales.British : Me.CurrentLineValues = Me.GetBritishLinePercents
            End Select
        End If
    End Sub

#Region "Draw/Get values for Metrics on meter"
    ''' <summary>
    ''' Draws each mark as a short line across the gap to the right of the first channel column,
    ''' with its caption centred in that gap but never starting left of the column edge.
    ''' </summary>
    Protected Overridable Sub DrawMetrics(graphicsBuffer As BufferedGraphics)
        Dim xPaddingPercentage As Double = 0.6
        Dim channelWidth As Single = Me.GetChannelSize.Width
        Dim channelRightSide As Single = channelWidth + Me.ChannelPad
        Dim textOffset As Single
        Dim defaultStartX As Single
        Dim defaultStartY As Single
        Dim fontToDraw As New Font("Arial", 1, FontStyle.Regular)
        Dim maxFontSizeToDraw As Integer
        ' Captions must fit within ChannelPad in width and 6% of the meter height in height,
        ' judged by measuring a three-character sample caption.
        Dim maxSpaceToLimit As New System.Drawing.Size(Me.ChannelPad, CInt((Me.m_MeterSize.Height / 10) * xPaddingPercentage))
        Dim textSpace As SizeF
        Dim myPen As Pen
        Dim fontBrush As SolidBrush
        Dim lineHeight As Single

        maxFontSizeToDraw = Me.GetFontSize(maxSpaceToLimit, graphicsBuffer)
        ' Keeps the 1-point placeholder font when nothing fits; the loop below is then skipped, so
        ' no lines or captions are drawn.
        If maxFontSizeToDraw > 0 Then
            fontToDraw.Dispose()
            fontToDraw = New Font("Arial", maxFontSizeToDraw, FontStyle.Regular)
        End If
        textSpace = graphicsBuffer.Graphics.MeasureString("-60", fontToDraw)

        fontBrush = New SolidBrush(Me.FontColor)

        myPen = New Pen(Me.LevelLineColor)

        If maxFontSizeToDraw > 0 Then
            Call Me.CheckCurrentLineValues()
            For Each lineValue In Me.CurrentLineValues
                ' Example: height 200 and a mark at 13% give a line at y = 26. The 100% mark would
                ' land at y = height, just outside the buffer, so it is pulled up one pixel.
                lineHeight = CInt(Me.m_MeterSize.Height * (lineValue.Percent / 100))
                If lineHeight >= Me.m_MeterSize.Height Then
                    lineHeight = Me.m_MeterSize.Height - 1
                End If

                graphicsBuffer.Graphics.DrawLine(myPen, channelWidth, lineHeight, channelRightSide, lineHeight)

                textOffset = ((channelRightSide - channelWidth) / 2)
                textOffset += -(textSpace.Width / 2)
                defaultStartX = channelWidth + textOffset

                If defaultStartX < channelWidth Then
                    defaultStartX = channelWidth
                End If

                defaultStartY = lineHeight

                graphicsBuffer.Graphics.DrawString(lineValue.Caption, fontToDraw, fontBrush, defaultStartX, defaultStartY)
            Next
        End If
        fontToDraw.Dispose()
        fontBrush.Dispose()
        myPen.Dispose()
    End Sub


    ''' <summary>
    ''' Eleven marks from 0 to -100 dB in 10 dB steps, where the percent equals the size of the
    ''' gain, matching the linear formula in GetPercentValueFromDb.
    ''' </summary>
    Protected Function GetLinearLineValues() As List(Of LineValue)
        Dim toReturn As New List(Of LineValue)

        For db = 0 To 100 Step 10
            If db = 0 Then
                toReturn.Add(New LineValue(db.ToString, db, db * -1))
            Else
                toReturn.Add(New LineValue("-" + db.ToString, db, db * -1))
            End If
        Next

        Return toReturn
    End Function

    ''' <summary>
    ''' The marks must stay ordered from highest to lowest gain for the interpolation's early exit;
    ''' spacing is 13% per 5 dB down to -20 dB, then 16% per 10 dB.
    ''' </summary>
    Protected Function GetStandardLinePercents() As List(Of LineValue)
        Dim toReturn As New List(Of LineValue)

        toReturn.Add(New LineValue("0", 0, 0.0))
        toReturn.Add(New LineValue("-5", 13, -5.0))
        toReturn.Add(New LineValue("-10", 26, -10.0))
        toReturn.Add(New LineValue("-15", 39, -15.0))
        toReturn.Add(New LineValue("-20", 52, -20.0))
        toReturn.Add(New LineValue("-30", 68, -30.0))
        toReturn.Add(New LineValue("-40", 84, -40.0))
        toReturn.Add(New LineValue("-100", 100, -100.0))

        Return toReturn
    End Function

    ''' <summary>
    ''' Same ordering rule; the first and last marks have empty captions, so only their lines are
    ''' drawn at 0 and -100 dB.
    ''' </summary>
    Protected Function GetBritishLinePercents() As List(Of LineValue)
        Dim toReturn As New List(Of LineValue)

        toReturn.Add(New LineValue("", 0, 0))
        toReturn.Add(New LineValue("7", 6, -6))
        toReturn.Add(New LineValue("6", 21, -12))
        toReturn.Add(New LineValue("5", 36, -16))
        toReturn.Add(New LineValue("4", 51, -20))
        toReturn.Add(New LineValue("3", 66, -24))
        toReturn.Add(New LineValue("2", 81, -28))
        toReturn.Add(New LineValue("1", 96, -34))
        toReturn.Add(New LineValue("", 100, -100))

        Return toReturn
    End Function

    ''' <summary>
    ''' Returns the largest size from 1 to 16 points at which the sample text is smaller than
    ''' drawSpace in both directions. It returns 0 if even size 1 is too big, and 16 if every size
    ''' fits.
    ''' </summary>
    Private Function GetFontSize(drawSpace As Size, graphicsBuffer As BufferedGraphics) As Integer
        Dim maxFontSize = 16
        Dim maxFontSizeToDraw = 0
        Dim fontToDraw As System.Drawing.Font
        Dim textSpace As SizeF

        For i = 1 To maxFontSize
            fontToDraw = New Font("Arial", i, FontStyle.Regular)
            textSpace = graphicsBuffer.Graphics.MeasureString("-60", fontToDraw)
            fontToDraw.Dispose()

            If textSpace.Width >= drawSpace.Width OrElse textSpace.Height >= drawSpace.Height Then
                maxFontSizeToDraw = i - 1
                Exit For
            ElseIf i = maxFontSize Then
                If maxFontSizeToDraw = 0 Then
                    maxFontSizeToDraw = maxFontSize
                End If
            End If
        Next

        Return maxFontSizeToDraw
    End Function

#End Region

#Region "Properties"
#Region "Public Properties"
    ''' <summary>
    ''' Only a real change discards the cached marks, so setting the same scale again keeps them.
    ''' </summary>
    Public Overrides Property MeterScale As MeterScales
        Get
            Return MyBase.MeterScale
        End Get
        Set(value As MeterScales)
            If Me.MeterScale <> value Then
                Me.CurrentLineValues = New List(Of LineValue)
                MyBase.MeterScale = value
            End If
        End Set
    End Property
#End Region
#End Region

#Region "Render/Present"
    ''' <summary>
    ''' Does nothing until SetMeterSize has allocated the buffer. The value is redrawn only when its
    ''' flag is set, but the buffer is copied to renderToGraphics on every call.
    ''' </summary>
    Public Overrides Sub Render(renderToGraphics As Graphics)
        SyncLock Me.m_LockObject
            If Not Me.m_MeterGraphicsBuffer Is Nothing Then
                If Me.m_MeterLayoutHasChanged Then
                    ' Order matters here. Colour segments must be set before GenerateSegments
                    ' reads them, and the segments must exist before DrawBaseMeter paints them.
                    ' The scale's defaults are used unless ColorSegments was given.
                    ' Flags are cleared before redrawing.
                    Me.m_MeterLayoutHasChanged = False
                    Me.CalculateChannelDrawStarts()
                    If Not Me.m_ColorSegmentsSet Then Me.SetDefaultColorSegments()
                    Me.GenerateSegments()
                    Me.DrawBaseMeter()
                End If

                If Me.m_ValueHasChanged Then
                    Me.m_ValueHasChanged = False
                    Me.DrawValue()
                End If

                Me.m_MeterGraphicsBuffer.Render(renderToGraphics)
            End If
        End SyncLock
    End Sub
#End Region


End Class
End Namespace
