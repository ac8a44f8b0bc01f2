' Tracks one polled command: its rate, when and how often it was polled, and when and how often an
' answer updated it, raising a typed property-changed event that carries old and new values.
' Callers report a send through Polled and an answer through Updated, and Updated then folds the
' gap between those two timestamps into AverageUpdateDelay. Items compare equal when command and
' rate match, whatever their counters or timestamps.
Imports SeltaVo.ComponentModel

Public Class PollCommandItem : Implements INotifyPropertyChanged
    Private m_PollCommand As String
    Private m_LastPolled As DateTimeOffset
    Private m_PollRate As TimeSpan
    Private m_PollCount As Long

    Private m_LastUpdated As DateTimeOffset
    Private m_UpdateCount As Long

    ''' <summary>
    ''' MaxValue marks that no delay has been measured yet, so the first sample replaces it instead
    ''' of being averaged with it.
    ''' </summary>
    Private m_AverageUpdateDelay As TimeSpan = TimeSpan.MaxValue

    Public Property PollRate As TimeSpan
        Get
            Return m_PollRate
        End Get
        Set(value As TimeSpan)
            Dim previous = m_PollRate
            m_PollRate = value
            Me.OnPropertyChanged("PollRate", previous, Me.PollRate)
        End Set
    End Property

    Public ReadOnly Property PollCommand As String
        Get
            Return m_PollCommand
        End Get
    End Property
    Public ReadOnly Property PollCount As Long
        Get
            Return m_PollCount
        End Get
    End Property
    Public ReadOnly Property LastPolled As DateTimeOffset
        Get
            Return m_LastPolled
        End Get
    End Property

    Public ReadOnly Property UpdateCount As Long
        Get
            Return m_UpdateCount
        End Get
    End Property
    Public ReadOnly Property LastUpdated As DateTimeOffset
        Get
            Return m_LastUpdated
        End Get
    End Property
    Public ReadOnly Property AverageUpdateDelay As TimeSpan
        Get
            Return m_AverageUpdateDelay
        End Get
    End Property

    Public Event PropertyChanged(sender As Object, e As SeltaVo.ComponentModel.IPropertyChangedEventArgs) _
        Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Wraps the previous and current values in a generic args object so that listeners receive
    ''' both.
    ''' </summary>
    Protected Overloads Sub OnPropertyChanged(Of T)(ByVal propertyName As String, ByVal previous As T, ByVal current As T)
        Dim eventArgs = New PropertyChangedEventArgs(Of T)(propertyName, previous, current)
        RaiseEvent PropertyChanged(Me, eventArgs)
    End Sub

    Public Sub New(command As String, rate As Integer)
        ' The rate is taken as milliseconds, so 500 gives a half-second poll rate.
        Me.New(command, TimeSpan.FromMilliseconds(rate))
    End Sub
    Public Sub New(command As String, rate As TimeSpan)
        ' Both timestamps start at construction time, so LastPolled plus PollRate already gives a
        ' due time before the first poll.
        m_LastPolled = DateTimeOffset.Now
        m_LastUpdated = DateTimeOffset.Now
        ' Nothing is stored as an empty string.
        m_PollCommand = If(String.IsNullOrEmpty(command), String.Empty, command)
        m_PollCount = 0
        m_PollRate = rate
        m_UpdateCount = 0
    End Sub

    Public Sub Polled(Optional ByVal timeStamp As DateTimeOffset = Nothing)
        Dim previous = Me.LastPolled
        ' An omitted timestamp arrives as the default DateTimeOffset and means the current time is
        ' used.
        m_LastPolled = If(timeStamp <> Nothing, timeStamp, DateTimeOffset.Now)
        Me.OnPropertyChanged("LastPolled", previous, Me.LastPolled)

        Dim previousLng = Me.PollCount
        ' The count wraps to 1 at Long.MaxValue instead of overflowing.
        m_PollCount = If(Me.PollCount < Long.MaxValue, Me.PollCount + 1, 1)
        Me.OnPropertyChanged("PollCount", previousLng, Me.PollCount)
    End Sub
    Public Sub Updated(Optional ByVal timeStamp As DateTimeOffset = Nothing)
        Dim previous = Me.LastUpdated
        m_LastUpdated = If(timeStamp <> Nothing, timeStamp, DateTimeOffset.Now)
        Me.OnPropertyChanged("LastUpdated", previous, Me.LastUpdated)

        Dim previousLng = Me.UpdateCount
        m_UpdateCount = If(Me.UpdateCount < Long.MaxValue, Me.UpdateCount + 1, 1)
        Me.OnPropertyChanged("UpdateCount", previousLng, Me.UpdateCount)

        ' UpdateCount was raised first, so the average sees this update: after one poll and one
        ' update, 1 >= 1 lets the sample count, while a second update without a new poll (1 >= 2)
        ' keeps the old average.
        Dim previousTime = Me.AverageUpdateDelay
        Dim newDelay = ComputeAverageUpdateDelay(Me)
        ' The event fires only when the average actually changes.
        If previousTime <> newDelay Then
            m_AverageUpdateDelay = newDelay
            Me.OnPropertyChanged("AverageUpdateDelay", previousTime, Me.AverageUpdateDelay)
        End If
    End Sub

    ''' <summary>
    ''' Averages only while updates have not outnumbered polls. Each new sample is halved
    ''' with the running value rather than averaged over all samples; for example, 200 ms then 100
    ''' ms gives 150 ms.
    ''' </summary>
    Private Shared Function ComputeAverageUpdateDelay(ByVal item As PollCommandItem) As TimeSpan
        If item.PollCount >= item.UpdateCount Then
            ' The sample is the time from the last poll to this update, and it is negative if the
            ' update is stamped before that poll.
            Dim newDelay = item.LastUpdated - item.LastPolled
            Return If(item.AverageUpdateDelay = TimeSpan.MaxValue, newDelay, TimeSpan.FromMilliseconds((item.AverageUpdateDelay + newDelay).TotalMilliseconds / 2.0))
        Else
            Return item.AverageUpdateDelay
        End If
    End Function

    ''' <summary>
    ''' Equality, and this negation of it, compare only PollCommand and PollRate.
    ''' </summary>
    Public Shared Operator <>(ByVal itemOne As PollCommandItem, ByVal itemTwo As PollCommandItem) As Boolean
        Return Not (itemOne = itemTwo)
    End Operator

    Public Shared Operator =(ByVal itemOne As PollCommandItem, ByVal itemTwo As PollCommandItem) As Boolean
        If itemOne.PollCommand = itemTwo.PollCommand AndAlso _
            itemOne.PollRate = itemTwo.PollRate Then
            Return True
        End If
        Return False
    End Operator


End Class
