Imports OblaTec.BW2Global

Namespace Messages
''' <summary>
''' Counts bytes and messages and keeps a rolling latency estimate. Counter updates raise
''' UpdateTrafficEvent while the lock is held, on the calling thread.
''' </summary>
Public Class TrafficUpdater
    Public Event UpdateTrafficEvent(ByVal traffic As TrafficUpdater)

    Dim m_thread As Threading.Thread

    Friend m_sent As Int64
    Friend m_rcvd As Int64
    Friend m_sentUncomp As Int64
    Friend m_rcvdUncomp As Int64
    Friend m_messages As Int64
    Friend m_pending As Integer

    Private m_lastMeasurement As DateTime
    Private m_MinLatency As Double 'stats about the pending addition
    Private m_MaxLatency As Double 'stats about the pending addition
    Private m_LastLatency As Double 'Stat about last added latency
    Private m_RollingAverageLatency As Double 'average latency
    Private m_RollingLatencyVariance As Double 'variance in latency
    Private m_RollingWindowSize As Byte = 1
    Private Const MaxRollingWindowSize As Byte = 10
    Private Const MinRollingAverageWeight As Double = 0.1

    Private Shared ReadOnly MaxSaveInteval As TimeSpan = TimeSpan.FromMinutes(60)
    Private Shared ReadOnly MinSaveInteval As TimeSpan = TimeSpan.FromMinutes(1)
    Private m_lastSave As DateTime
    Private m_lastSavedAverageLatency As Double
    Private m_lastSaveThreshold As Double
    Private Const SignificantAbsoluteThreshold As Double = 10

    Public Const CriticalLatency As Double = 140
    Public Const SatisfactoryLatency As Double = 90

    Friend Sub New()
        ' The constructing thread is kept so IsMainThread can compare against it.
        m_thread = Threading.Thread.CurrentThread
        m_lastMeasurement = DateTime.MinValue
        m_MaxLatency = 0
        ' Min starts at the largest value so the first sample replaces it.
        m_MinLatency = Int64.MaxValue
    End Sub

    Friend Sub RaiseUpdateEvent()
        RaiseEvent UpdateTrafficEvent(Me)
    End Sub

    Public Sub BytesReceiving(ByVal val As Int64)
        ' Negative counts are rejected; zero is accepted.
        If val < 0 Then
            Throw New ArgumentException("value must be > 0")
        End If
        SyncLock Me
            m_rcvd += val
            RaiseUpdateEvent()
        End SyncLock
    End Sub

    Public Sub BytesSending(ByVal val As Int64)
        If val < 0 Then
            Throw New ArgumentException("value must be > 0")
        End If
        SyncLock Me
            m_sent += val
            RaiseUpdateEvent()
        End SyncLock
    End Sub

    Public Sub AddConnectionLatency(ByVal t As Double)
        ' 500ms is considered too long and indicative of a misrepresentative measurement
        If t <= 0 OrElse t >= 500 Then
            Return ' we don't like this measurement
        End If

        SyncLock Me
            ' if the last measurement was 0, we have added nothing that is representative of the latency
            If m_lastMeasurement <> DateTime.MinValue Then

                ' Compute Statistics
                m_LastLatency = t

                ' The weights run 1, 1/2, 1/3 … 1/9 while the window grows, so the first nine
                ' samples give a plain mean. After that the weight stays at 0.1, an exponential
                ' average. For example, samples 100 then 50 give 100, then 0.5*50 + 0.5*100 = 75.
                Dim weight = MinRollingAverageWeight
                If m_RollingWindowSize < TrafficUpdater.MaxRollingWindowSize Then
                    weight = 1 / m_RollingWindowSize
                    m_RollingWindowSize += 1
                End If

                ' Variance is skipped while the average is still 0, so the first sample doesn't
                ' count as a deviation from zero. It uses the average from before this sample is
                ' added.
                If m_RollingAverageLatency > 0 Then
                    m_RollingLatencyVariance = weight * (t - m_RollingAverageLatency) ^ 2 + (1 - weight) * m_RollingLatencyVariance
                End If

                m_RollingAverageLatency = weight * t + (1 - weight) * m_RollingAverageLatency

                If m_MaxLatency < t Then
                    m_MaxLatency = t
                End If
                If m_MinLatency > t Then
                    m_MinLatency = t
                End If

            End If
            ' we still update the last measurement value to note the last time a message was run
            m_lastMeasurement = DateTime.Now
        End SyncLock
    End Sub

    ''' <summary>
    ''' Never true before ten samples. After that it is true if more than 60 minutes have passed
    ''' since the last save. It is also true after 1 minute if the average moved by more than 10 and
    ''' by more than half the last saved average. For example, saved 40 gives a threshold of 20, so
    ''' 55 doesn't save and 65 does.
    ''' </summary>
    Private ReadOnly Property HasDataToSave As Boolean
        Get
            If HasEnoughSamples Then
                ' m_lastSave starts at MinValue, so the first check passes the 60 minute rule as
                ' soon as there are enough samples.
                Dim saveIntervalElapsedTime = DateTime.Now - Me.m_lastSave
                If saveIntervalElapsedTime > MaxSaveInteval Then
                    'if we haven't saved this quickly, we will automatically save the report (i.e. it's been a long time since our last report)
                    Return True
                End If
                If saveIntervalElapsedTime > MinSaveInteval Then
                    'If we have saved relatively recently
                    Dim absoluteDifference = Math.Abs(Me.m_RollingAverageLatency - Me.m_lastSavedAverageLatency)
                    'See if that difference is a significant difference that justifies immediate saving
                    Return absoluteDifference > SignificantAbsoluteThreshold AndAlso absoluteDifference > m_lastSaveThreshold
                End If
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when no save is due or no sample has arrived since the last save; otherwise
    ''' returns {average, deviation, min, max}. Min
    ''' and max are reset, so the next report covers only newer samples. HasDataToSave takes no lock
    ''' of its own and runs under this one.
    ''' </summary>
    Public Function GetDataForSave() As Double()
        SyncLock Me
            If HasDataToSave = False OrElse m_MaxLatency = 0 Then
                Return Nothing
            End If


            Dim data As Double() = {m_RollingAverageLatency, LatencyDeviation, m_MinLatency, m_MaxLatency}
            m_MaxLatency = 0
            m_MinLatency = Int64.MaxValue

            Me.m_lastSave = DateTime.Now
            Me.m_lastSavedAverageLatency = m_RollingAverageLatency
            Me.m_lastSaveThreshold = 0.5 * Me.m_lastSavedAverageLatency

            Return data
        End SyncLock
    End Function

    Public ReadOnly Property HasEnoughSamples As Boolean
        Get
            Return m_RollingWindowSize = TrafficUpdater.MaxRollingWindowSize
        End Get
    End Property

    Public Function IsMainThread() As Boolean
        Return m_thread Is Threading.Thread.CurrentThread
    End Function

    Public ReadOnly Property BytesReceived As Int64
        Get
            Return m_rcvd
        End Get
    End Property
    Public ReadOnly Property BytesSent As Int64
        Get
            Return m_sent
        End Get
    End Property
    Public ReadOnly Property MessageCount As Int64
        Get
            Return m_messages
        End Get
    End Property
    Public ReadOnly Property BytesReceivedUncompressed As Int64
        Get
            Return m_rcvdUncomp
        End Get
    End Property
    Public ReadOnly Property BytesSentUncompressed As Int64
        Get
            Return m_sentUncomp
        End Get
    End Property
    Public ReadOnly Property PendingRequests As Integer
        Get
            ' Only this getter reads under the lock; the others read the fields directly.
            SyncLock Me
                Return m_pending
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property LastLatency As Double
        Get
            Return m_LastLatency
        End Get
    End Property

    Public ReadOnly Property MaxLatency As Double
        Get
            Return m_MaxLatency
        End Get
    End Property

    Public ReadOnly Property MinLatency As Double
        Get
            Return m_MinLatency
        End Get
    End Property

    Public ReadOnly Property AverageLatency As Double
        Get
            Return m_RollingAverageLatency
        End Get
    End Property

    Public ReadOnly Property LatencyVariance As Double
        Get
            Return m_RollingLatencyVariance
        End Get
    End Property
    Public ReadOnly Property LatencyDeviation As Double
        Get
            Return Math.Sqrt(m_RollingLatencyVariance)
        End Get
    End Property

    Public ReadOnly Property LastMeasurement As DateTime
        Get
            Return m_lastMeasurement
        End Get
    End Property
End Class
End Namespace
