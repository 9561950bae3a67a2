Imports System.ComponentModel
Imports System.Drawing

Partial Public Class GenericChannel
    Implements IChannel, INotifyPropertyChanged

    Private m_ChannelName As String
    Private m_PercentValue As Double
    ''' <summary>
    ''' The level before the latest change. Only the PercentValue setter and this property's own
    ''' setter write it.
    ''' </summary>
    Private m_PreviousPercentValue As Double
    ''' <summary>
    ''' This class writes it only when the level falls. Otherwise outside code sets it through the
    ''' DecayProgress property.
    ''' </summary>
    Private m_DecayProgress As Double
    Private m_DrawStart As Point
    Private m_LastPeak As Double
    ''' <summary>
    ''' Holds DateTimeOffset's default value until the first rise in PercentValue.
    ''' </summary>
    Private m_LastPeakRelease As DateTimeOffset

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' RaiseEvent does nothing when no handler is attached, so this can be called at any time,
    ''' including during construction.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Property ChannelName() As String Implements IChannel.ChannelName
        Get
            Return m_ChannelName
        End Get
        Set(ByVal value As String)
            ' Under VB string comparison, Nothing and an empty string compare equal, so switching
            ' between them stores nothing and raises no event.
            If m_ChannelName <> value Then
                m_ChannelName = value
                OnPropertyChanged("ChannelName")
            End If
        End Set
    End Property
    Public Property PercentValue() As Double Implements IChannel.PercentValue
        Get
            Return m_PercentValue
        End Get
        Set(ByVal value As Double)
            ' Previous is kept when the value is unchanged, so a repeated level lets the decay
            ' animation run on to it.
            Dim mustUpdate As Boolean = False
            ' For example, going from 40 to 70 stores 40 as previous and stamps LastPeakRelease,
            ' leaving LastPeak and DecayProgress untouched. A later change from 70 to 30 stores 70
            ' as previous and sets LastPeak and DecayProgress to 30, with no new stamp.
            If m_PercentValue <> value Then
                m_PreviousPercentValue = m_PercentValue
                m_PercentValue = value
                ' A fall is not animated. LastPeak and DecayProgress jump straight to the new
                ' lower value.
                If value < m_PreviousPercentValue Then
                    m_LastPeak = value
                    m_DecayProgress = value
                End If
                ' A rise stamps the time that the decay timer measures elapsed animation from.
                If value > m_PreviousPercentValue Then
                    m_LastPeakRelease = DateTimeOffset.Now
                End If
                mustUpdate = True
            End If
            ' PropertyChanged fires only when the value actually changed.
            If mustUpdate Then
                OnPropertyChanged("PercentValue")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Unlike PercentValue, this setter and the other state setters below store the value as given,
    ''' with no comparison and no PropertyChanged.
    ''' </summary>
    Public Property PreviousPercentValue() As Double Implements IChannel.PreviousPercentValue
        Get
            Return m_PreviousPercentValue
        End Get
        Set(ByVal value As Double)
            m_PreviousPercentValue = value
        End Set
    End Property


    Public Property DecayProgress() As Double Implements IChannel.DecayProgress
        Get
            Return m_DecayProgress
        End Get
        Set(ByVal value As Double)
            m_DecayProgress = value
        End Set
    End Property

    Public Property LastPeak() As Double Implements IChannel.LastPeak
        Get
            Return m_LastPeak
        End Get
        Set(ByVal value As Double)
            m_LastPeak = value
        End Set
    End Property

    Public Property LastPeakRelease() As DateTimeOffset Implements IChannel.LastPeakRelease
        Get
            Return m_LastPeakRelease
        End Get
        Set(ByVal value As DateTimeOffset)
            m_LastPeakRelease = value
        End Set
    End Property

    Public Property DrawStart() As Point Implements IChannel.DrawStart
        Get
            Return Me.m_DrawStart
        End Get
        Set(ByVal value As Point)
            Me.m_DrawStart = value
        End Set
    End Property


    ''' <summary>
    ''' Leaves every field at its default: a Nothing name, zero levels and a DrawStart of (0,0).
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal channelName As String)
        Me.New()
        ' The field is set directly, so no PropertyChanged is raised during construction.
        Me.m_ChannelName = channelName
    End Sub
    ''' <summary>
    ''' Chains through the name constructor, so the name is set without notification before
    ''' DrawStart is assigned.
    ''' </summary>
    Public Sub New(ByVal channelName As String, ByVal drawStart As Point)
        Me.new(channelName)
        Me.DrawStart = drawStart
    End Sub

End Class
