' Wraps a two-channel level meter as a Windows Forms user control exposed to COM, with VB6-style
' properties and events. Callers push integer levels through SetLevel. SetMeters converts the two
' peaks to percentages through the IMeter's GetPercentValueFromDb, and RenderLed draws onto a
' fresh Graphics under m_ControlLockObject. The IMeter is built on Load and rebuilt by
' SetMeterStyle, taking its settings from the control's fields; setters forward changes to it once
' it exists. Paint, Resize and the meter's NeedRender event all end in RenderLed.
Option Explicit On
Option Strict On

Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Runtime.InteropServices

<Microsoft.VisualBasic.ComClass("f58db4c9-cac2-401f-8a37-09ba4ab776d9", "958750a2-930a-4beb-b832-ab615ad7aa05", "058ed029-2f16-49c4-9300-65077b20ff65")> _
Partial Public Class MiveNix

    ''' <summary>
    ''' These three constants repeat the GUIDs given in the ComClass attribute above, and must stay
    ''' identical to those strings.
    ''' </summary>
    Public Const ClassId As String = "f58db4c9-cac2-401f-8a37-09ba4ab776d9"
    Public Const InterfaceId As String = "958750a2-930a-4beb-b832-ab615ad7aa05"
    Public Const EventsId As String = "058ed029-2f16-49c4-9300-65077b20ff65"

    ''' <summary>
    ''' Runs when the assembly is registered for COM; it is hidden from the editor and hands the
    ''' work to ComRegistration.RegisterControl.
    ''' </summary>
    <ComRegisterFunctionAttribute(), _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Shared Sub Register(ByVal t As Type)
        ComRegistration.RegisterControl(t)
    End Sub

    ''' <summary>
    ''' Counterpart of Register, run when the assembly is unregistered for COM.
    ''' </summary>
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never), _
     ComUnregisterFunctionAttribute()> _
     Private Shared Sub Unregister(ByVal t As Type)
        ComRegistration.UnregisterControl(t)
    End Sub

    ''' <summary>
    ''' Shadows the base Click and DoubleClick with argument-less events for COM hosts; the button
    ''' that was pressed is exposed through LastClickButton instead.
    ''' </summary>
    Public Shadows Event Click()

    Public Shadows Event DblClick()

    ''' <summary>
    ''' Records the button before raising Click, so a handler reading LastClickButton sees the
    ''' current click. The type test is exact, so only a plain MouseEventArgs updates the field and
    ''' otherwise the previous value stays. Any button other than right, middle included, counts as
    ''' left.
    ''' </summary>
    Private Sub InteropUserControl_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        '============================
        '== Set button clicked
        '============================
        If e.GetType Is GetType(System.Windows.Forms.MouseEventArgs) Then
            Dim evntArgs As System.Windows.Forms.MouseEventArgs = DirectCast(e, System.Windows.Forms.MouseEventArgs)

            If evntArgs.Button = Windows.Forms.MouseButtons.Right Then
                m_LastClickButton = ButtonClicks.ClickRight
            Else
                m_LastClickButton = ButtonClicks.ClickLeft
            End If
        End If
        RaiseEvent Click()
    End Sub
    Private Sub InteropUserControl_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DoubleClick
        RaiseEvent DblClick()
    End Sub

    Public Shadows Property Visible() As Boolean
        Get
            Return MyBase.Visible
        End Get
        Set(ByVal value As Boolean)
            MyBase.Visible = value
        End Set
    End Property

    Public Shadows Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal value As Boolean)
            MyBase.Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes ForeColor as an OLE color integer. Setting the base ForeColor also raises
    ''' ForeColorChanged, whose handler forwards the color to the meter as well.
    ''' </summary>
    Public Shadows Property ForegroundColor() As System.Int32
        Get
            Return ActiveXControlHelpers.GetOleColorFromColor(MyBase.ForeColor)
        End Get
        Set(ByVal value As System.Int32)
            MyBase.ForeColor = ActiveXControlHelpers.GetColorFromOleColor(value)
            If (Not m_Meter Is Nothing) Then m_Meter.FontColor = MyBase.ForeColor
        End Set
    End Property

    Public Shadows Property BackgroundColor() As System.Int32
        Get
            Return ActiveXControlHelpers.GetOleColorFromColor(MyBase.BackColor)
        End Get
        Set(ByVal value As System.Int32)
            MyBase.BackColor = ActiveXControlHelpers.GetColorFromOleColor(value)
            If (Not m_Meter Is Nothing) Then m_Meter.BackGroundColor = MyBase.BackColor
        End Set
    End Property

    ''' <summary>
    ''' Background images are refused: the getter always returns Nothing, a non-null value shows a
    ''' message box, and the base image is cleared either way.
    ''' </summary>
    Public Overrides Property BackgroundImage() As System.Drawing.Image
        Get
            Return Nothing
        End Get
        Set(ByVal value As System.Drawing.Image)
            If Not value Is Nothing Then
                MsgBox("Setting the background image of an Interop UserControl is not supported, please use a PictureBox instead.", MsgBoxStyle.Information)
            End If
            MyBase.BackgroundImage = Nothing
        End Set
    End Property

    Public Overrides Sub Refresh()
        MyBase.Refresh()
    End Sub

    Private Sub UserControl_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus
        ActiveXControlHelpers.HandleFocus(Me)
    End Sub

#Region "New"

    ''' <summary>
    ''' The lock object must exist before InitializeComponent, because Paint and NeedRender reach
    ''' RenderLed, which locks on it before checking for a meter.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Me.m_ControlLockObject = New Object

        ' This call is required By the Windows Form Designer.
        InitializeComponent()
        ' Sets the default levels, click button and pad after the designer code has run.
        NewAddition()

        ' Add any initialization after the InitializeComponent() call.
        Me.OnCreateControl()
    End Sub

#End Region

#Region "Focus Exiting"

    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.LinkDemand, Flags:=System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode)> _
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' Message &H7 raises Enter directly; &H210 with WParam 513 or 516 raises Enter only when
        ' focus is not already inside, so Enter is not raised twice.
        If (m.Msg = &H7) Then
            Me.OnEnter(New System.EventArgs)
        ElseIf (m.Msg = &H210) AndAlso (m.WParam.ToInt32 = 513 OrElse m.WParam.ToInt32 = 516) Then
            If Not Me.ContainsFocus Then
                Me.OnEnter(New System.EventArgs)
            End If
        ElseIf m.Msg = &H2 AndAlso Not Me.IsDisposed AndAlso Not Me.Disposing Then
            Me.Dispose()
            GC.Collect()
        End If

        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' Each added child gets ValidationHandler wired up, so leaving a child can run this control's
    ''' own Leave and validation sequence.
    ''' </summary>
    Private Sub InteropUserControl_ControlAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlAdded
        ActiveXControlHelpers.WireUpHandlers(e.Control, AddressOf ValidationHandler)
    End Sub

    ''' <summary>
    ''' Nothing happens while focus stays anywhere inside the control. Otherwise Leave is raised,
    ''' then Validating if CausesValidation is set; a cancel refocuses the active child when there
    ''' is one, and in every other case Validated follows.
    ''' </summary>
    Friend Sub ValidationHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        If Me.ContainsFocus Then Return
        Me.OnLeave(e)
        If Me.CausesValidation Then
            Dim args As New System.ComponentModel.CancelEventArgs
            Me.OnValidating(args)
            If args.Cancel AndAlso Not Me.ActiveControl Is Nothing Then
                Me.ActiveControl.Focus()
            Else
                Me.OnValidated(e)
            End If
        End If
    End Sub

#End Region


#Region "Properties"

    Public Enum MeterStyles
        Led
        Gradient
    End Enum

    Public Enum ButtonClicks
        ClickLeft
        ClickRight
    End Enum
    ''' <summary>
    ''' Declared WithEvents so NeedRender from whichever meter is assigned triggers RenderLed;
    ''' assigning Nothing or a new meter detaches the old one.
    ''' </summary>
    Private WithEvents m_Meter As IMeter
    Private m_MeterStyle As MeterStyles
    Private m_MeterScale As MeterScales
    Private m_LevelLineColor As Color

    ''' <summary>
    ''' Levels as passed to SetLevel. Only the peaks are drawn; the RMS values are just returned by
    ''' their properties.
    ''' </summary>
    Private m_LeftPeak As System.Int32
    Private m_RightPeak As System.Int32
    Private m_LeftRms As System.Int32
    Private m_RightRms As System.Int32

    Private m_LastClickButton As ButtonClicks
    Private m_CenterPad As System.Int32

    Private m_Tag As String
    Private m_DecayRate As System.Int32


#Region "VB6 Properties"

    ''' <summary>
    ''' Holds a string in its own field, hiding the base Control.Tag.
    ''' </summary>
    Public Property Tag() As String
        Get
            Return m_Tag
        End Get
        Set(ByVal value As String)
            m_Tag = value
        End Set
    End Property

    ''' <summary>
    ''' Unchanged values exit early. A change goes to the meter's ChannelPad, then the values are
    ''' reapplied and redrawn; before a meter exists the value is only stored and read when one is
    ''' built.
    ''' </summary>
    Public Property CenterPad() As System.Int32
        Get
            Return m_CenterPad
        End Get
        Set(ByVal value As System.Int32)
            If (value = m_CenterPad) Then Exit Property

            m_CenterPad = value

            If (Not m_Meter Is Nothing) Then
                m_Meter.ChannelPad = value
                SetMeters()
                RenderLed()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set by the Click handler; defaults to ClickLeft.
    ''' </summary>
    ReadOnly Property LastClickButton() As MiveNix.ButtonClicks
        Get
            Return m_LastClickButton
        End Get
    End Property

#End Region

#Region "New Properties"

    ''' <summary>
    ''' A different style discards the current meter and builds the other kind through
    ''' SetMeterStyle; the same style does nothing.
    ''' </summary>
    Public Property MeterStyle() As MiveNix.MeterStyles
        Get
            Return m_MeterStyle
        End Get
        Set(ByVal value As MiveNix.MeterStyles)
            If (m_MeterStyle = value) Then Exit Property
            m_MeterStyle = value
            SetMeterStyle()
        End Set
    End Property

    Public ReadOnly Property LeftPeak() As System.Int32
        Get
            Return m_LeftPeak
        End Get
    End Property

    Public ReadOnly Property RightPeak() As System.Int32
        Get
            Return m_RightPeak
        End Get
    End Property

    Public ReadOnly Property LeftRms() As System.Int32
        Get
            Return m_LeftRms
        End Get
    End Property

    Public ReadOnly Property RightRms() As System.Int32
        Get
            Return m_RightRms
        End Get
    End Property

    ''' <summary>
    ''' Converts MousePosition, which is in screen pixels, to twips with the horizontal DPI; at 96
    ''' DPI an X of 96 gives 1440.
    ''' </summary>
    Public ReadOnly Property MouseX() As Single
        Get
            Return PixelsToTwipsH(Me, MousePosition.X)
        End Get
    End Property

    Public ReadOnly Property MouseY() As Single
        Get
            Return PixelsToTwipsV(Me, MousePosition.Y)
        End Get
    End Property

    ''' <summary>
    ''' The color is always stored but only reaches the meter when one exists; Load resets it to
    ''' LightGray.
    ''' </summary>
    Public Property LevelLineColor() As System.Int32
        Get
            Return ActiveXControlHelpers.GetOleColorFromColor(m_LevelLineColor)
        End Get
        Set(ByVal value As System.Int32)
            m_LevelLineColor = ActiveXControlHelpers.GetColorFromOleColor(value)

            If (Not m_Meter Is Nothing) Then
                m_Meter.LevelLineColor = m_LevelLineColor
            End If
        End Set
    End Property

    ''' <summary>
    ''' The field always takes the value, but the meter is updated and redrawn only when its own
    ''' scale differs.
    ''' </summary>
    Public Property MeterScale() As MeterScales
        Get
            Return m_MeterScale
        End Get
        Set(ByVal value As MeterScales)
            m_MeterScale = value
            If (Not m_Meter Is Nothing) AndAlso (m_Meter.MeterScale <> value) Then
                m_Meter.MeterScale = value
                SetMeters()
                RenderLed()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Forwarded to the meter without a redraw.
    ''' </summary>
    Public Property DecayRate() As Integer
        Get
            Return m_DecayRate
        End Get
        Set(ByVal value As Integer)
            m_DecayRate = value
            If Not m_Meter Is Nothing Then
                m_Meter.DecayRate = value
            End If
        End Set
    End Property

#End Region

#End Region

#Region "Events"

#Region "New Events"

    ''' <summary>
    ''' Raised from MouseDown and MouseUp with no arguments for COM hosts.
    ''' </summary>
    Public Event VB6MouseDown()
    Public Event VB6MouseUp()

#End Region

#End Region

#Region "Susbs"


    ''' <summary>
    ''' Twips are 1/1440 inch, so pixels = twips / 1440 * DPI; at 96 DPI, 720 twips gives 48 pixels.
    ''' CInt rounds halves to even. Each call creates and disposes its own Graphics to read the DPI.
    ''' </summary>
    Private Function TwipsToPixelsH(ByVal host As Control, ByVal twips As Int32) As Int32

        Dim g As Graphics = host.CreateGraphics()

        Dim result As Double = twips / 1440 * g.DpiX

        g.Dispose()

        Return CInt(result)

    End Function

    ''' <summary>
    ''' Inverse of TwipsToPixelsH: at 96 DPI, 10 pixels gives 10 * 1440 / 96 = 150 twips.
    ''' </summary>
    Private Function PixelsToTwipsH(ByVal host As Control, ByVal pixels As Int32) As Int32

        Dim g As Graphics = host.CreateGraphics()

        Dim result As Double = (pixels * 1440) / g.DpiX

        g.Dispose()

        Return CInt(result)

    End Function


    ''' <summary>
    ''' Vertical counterparts of the two functions above, using DpiY.
    ''' </summary>
    Private Function TwipsToPixelsV(ByVal host As Control, ByVal twips As Int32) As Int32

        Dim g As Graphics = host.CreateGraphics()

        Dim result As Double = twips / 1440 * g.DpiY

        g.Dispose()

        Return CInt(result)

    End Function

    Private Function PixelsToTwipsV(ByVal host As Control, ByVal pixels As Int32) As Int32

        Dim g As Graphics = host.CreateGraphics()

        Dim result As Double = (pixels * 1440) / g.DpiY

        g.Dispose()

        Return CInt(result)

    End Function

    ''' <summary>
    ''' Converts both stored peaks through the meter and passes them as one array, index 0 for left
    ''' and 1 for right. RMS values are not used, and nothing happens before a meter exists.
    ''' </summary>
    Private Sub SetMeters()
        Dim values(1) As Double
        If Not m_Meter Is Nothing Then
            values(0) = m_Meter.GetPercentValueFromDb(LeftPeak)
            values(1) = m_Meter.GetPercentValueFromDb(RightPeak)
            m_Meter.SetValues(values)
        End If
    End Sub

    ''' <summary>
    ''' Clearing m_Meter first detaches NeedRender from the old meter. Both branches copy scale,
    ''' decay rate, colors, pad and level line color from the control, so the new meter keeps the
    ''' old settings; current levels are then reapplied and drawn.
    ''' </summary>
    Private Sub SetMeterStyle()
        m_Meter = Nothing
        If (m_MeterStyle = MeterStyles.Led) Then
            m_Meter = New DigitalPeakMeter.SegmentedMeters.LedMeter(Me.Size, Me.CreateGraphics)

            'Set the meter scale
            m_Meter.MeterScale = Me.MeterScale

            'Set the decay rate
            m_Meter.DecayRate = Me.DecayRate

            'Set the background color of the meter
            m_Meter.BackGroundColor = MyBase.BackColor

            'Set the channel pad
            m_Meter.ChannelPad = m_CenterPad

            'Font color
            m_Meter.FontColor = Me.ForeColor

            'Set the level line color
            m_Meter.LevelLineColor = m_LevelLineColor
        Else
            Dim channels As New List(Of String)
            channels.Add("Left") : channels.Add("Right")
            ' This gradient meter gets explicit channel names and the segment list, unlike the one
            ' built in Load.
            m_Meter = New DigitalPeakMeter.Gradient.GradientMeter(Me.Size, Me.CreateGraphics, channels, GetOrigGradientColorSegments)

            m_Meter.MeterScale = Me.MeterScale
            m_Meter.DecayRate = Me.DecayRate
            m_Meter.BackGroundColor = MyBase.BackColor
            m_Meter.FontColor = Me.ForeColor
            m_Meter.ChannelPad = m_CenterPad
            m_Meter.LevelLineColor = m_LevelLineColor
        End If

        SetMeters()
        RenderLed()
    End Sub

    ''' <summary>
    ''' Five segments in list order: two red, one yellow and two of the same green, each paired with
    ''' the same dark gray; the last passes 7 as the third argument where the others pass 1.
    ''' </summary>
    Private Function GetOrigGradientColorSegments() As List(Of ColorSegment)
        Dim col As Color = Color.FromArgb(77, 77, 77)
        Dim colSections As New List(Of ColorSegment)

        Dim colSeg As New ColorSegment(Color.Red, col, 1)
        colSections.Add(colSeg)
        colSeg = New ColorSegment(Color.Red, col, 1)
        colSections.Add(colSeg)
        colSeg = New ColorSegment(Color.Yellow, col, 1)
        colSections.Add(colSeg)
        colSeg = New ColorSegment(Color.FromArgb(0, 146, 69), col, 1)
        colSections.Add(colSeg)
        colSeg = New ColorSegment(Color.FromArgb(0, 146, 69), col, 7)
        colSections.Add(colSeg)

        Return colSections
    End Function

    ''' <summary>
    ''' Both overloads store the levels and then convert and draw at once; this two-argument form
    ''' leaves the RMS values unchanged.
    ''' </summary>
    Public Sub SetLevel(ByVal leftPeak As System.Int32, ByVal rightPeak As System.Int32)
        m_LeftPeak = leftPeak
        m_RightPeak = rightPeak
        SetMeters()
        RenderLed()

    End Sub

    Public Sub SetLevel(ByVal leftPeak As System.Int32, ByVal rightPeak As System.Int32, ByVal leftRms As System.Int32, ByVal rightRms As System.Int32)
        m_LeftPeak = leftPeak
        m_RightPeak = rightPeak
        m_LeftRms = leftRms
        m_RightRms = rightRms
        SetMeters()
        RenderLed()
    End Sub

    ''' <summary>
    ''' All four levels start at -1000; how that draws depends on the meter's GetPercentValueFromDb.
    ''' </summary>
    Private Sub NewAddition()
        m_LeftPeak = -1000
        m_RightPeak = -1000
        m_LeftRms = -1000
        m_RightRms = -1000
        m_LastClickButton = ButtonClicks.ClickLeft
        m_CenterPad = 2
    End Sub

#Region "ON Events Subs"

    ''' <summary>
    ''' The lock keeps a resize from interleaving with a render; RenderLed takes the same lock
    ''' again, which a Monitor allows on the same thread.
    ''' </summary>
    Private Sub MiveNix_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        If (Not m_Meter Is Nothing) Then
            SyncLock m_ControlLockObject
                Dim g As Graphics = Me.CreateGraphics
                m_Meter.SetMeterSize(g, Me.Size)
                g.Dispose()
                RenderLed()
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Builds the first meter from the current style. Setting ForeColor here raises
    ''' ForeColorChanged while m_Meter is still Nothing, so the meter gets the color from the
    ''' assignment below. Levels are not applied here; they show after the next SetLevel, pad, scale
    ''' or style change.
    ''' </summary>
    Private Sub MiveNix_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.ForeColor = Color.Black
        m_LevelLineColor = Color.LightGray

        If (m_MeterStyle = MeterStyles.Led) Then
            m_Meter = New DigitalPeakMeter.SegmentedMeters.LedMeter(Me.Size, Me.CreateGraphics)
        Else
            m_Meter = New DigitalPeakMeter.Gradient.GradientMeter(Me.Size, Me.CreateGraphics)
        End If
        m_Meter.MeterScale = m_MeterScale

        m_Meter.BackGroundColor = Me.BackColor
        m_Meter.FontColor = Me.ForeColor
        m_Meter.ChannelPad = m_CenterPad
        m_Meter.DecayRate = m_DecayRate
        m_Meter.LevelLineColor = m_LevelLineColor

        RenderLed()
    End Sub

    Private Sub MiveNix_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        RenderLed()
    End Sub

    ''' <summary>
    ''' Drops the meter, which also detaches its NeedRender handler.
    ''' </summary>
    Private Sub MiveNix_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        m_Meter = Nothing
    End Sub

    Private Sub MiveNix_BackColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.BackColorChanged
        If (Not m_Meter Is Nothing) Then m_Meter.BackGroundColor = Me.BackColor
    End Sub

    Private Sub MiveNix_ForeColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ForeColorChanged
        If (Not m_Meter Is Nothing) Then m_Meter.FontColor = Me.ForeColor
    End Sub


    Private m_ControlLockObject As Object

    ''' <summary>
    ''' Every draw path ends here. Under the lock it creates a Graphics on the control, resizes the
    ''' meter first when its size differs from the control's, renders, then disposes the Graphics;
    ''' the Paint event's own Graphics is not used.
    ''' </summary>
    Private Sub RenderLed()
        SyncLock m_ControlLockObject
            If (Not m_Meter Is Nothing) Then
                Dim g As Graphics = Me.CreateGraphics
                If (Not Size.Equals(Me.Size, m_Meter.GetMeterSize)) Then m_Meter.SetMeterSize(g, Me.Size)
                m_Meter.Render(g)
                g.Dispose()
            End If
        End SyncLock
    End Sub

    Private Sub MiveNix_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        RaiseEvent VB6MouseDown()
    End Sub

    Private Sub MiveNix_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        RaiseEvent VB6MouseUp()
    End Sub


#End Region

#Region "On Events Forwarded"

    ''' <summary>
    ''' The meter asks for a redraw through this event, which leads to RenderLed.
    ''' </summary>
    Private Sub m_Meter_NeedRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Meter.NeedRender
        RenderLed()
    End Sub

#End Region


#End Region


End Class
