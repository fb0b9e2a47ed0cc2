Imports System.Threading

Namespace NetComm
''' <summary>
''' Provides a store for network data traffic.
''' </summary>
Friend Class MsgQueue
    Implements IDisposable

    ''' <summary>
    ''' Sleep period between response checks for WaitForIdleMsg.
    ''' </summary>
    Const RESPONSE_WAIT_MS As Integer = 20

    'Data queue and controls.
    Private m_QueueLock As Object
    Private m_Disposed As Boolean
    Private m_DataSignal As ManualResetEvent
    Private m_MsgQueue As Generic.Queue(Of MsgReceived)

    ''' <summary>
    ''' Continuously add data to the queue.
    ''' </summary>
    Property BufferData As Boolean     'True to store received data in the queue.

    ''' <summary>
    ''' Gets or sets the message type to expect. 0 for any type.
    ''' </summary>
    Property RequiredMsgType As Byte   'Message type byte to look for.


    ''' <summary>
    ''' Initialize class members.
    ''' </summary>
    Public Sub New()

        ' BufferData starts False, so nothing is queued until a caller turns it on.
        BufferData = False
        RequiredMsgType = 0

        Try

            m_Disposed = False
            m_QueueLock = New Object
            m_DataSignal = New ManualResetEvent(False)
            m_MsgQueue = New Generic.Queue(Of MsgReceived)

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Releases the resources used by this object.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        Try

            If Not m_Disposed Then

                'Stop any further data buffering.
                m_Disposed = True
                ' Cleared before taking the lock, so AddMsgToQueue's check inside the lock rejects
                ' items once m_MsgQueue is released.
                _BufferData = False

                SyncLock m_QueueLock

                    If Not m_MsgQueue Is Nothing Then
                        m_MsgQueue.Clear()
                        m_MsgQueue = Nothing
                    End If

                    m_DataSignal.Dispose()
                    m_DataSignal = Nothing

                End SyncLock

            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the current count of messages in the read queue.
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get

            Dim IntResult As Integer
            Try
                ' Read without the lock. After Dispose m_MsgQueue is Nothing and the exception
                ' yields 0.
                IntResult = m_MsgQueue.Count
            Catch ex As Exception
                IntResult = 0
            End Try

            Return IntResult
        End Get
    End Property

    ''' <summary>
    ''' Add a received message to the queue.
    ''' </summary>
    ''' <param name="MsgItem">New message to add to queue.</param>
    Public Function AddMsgToQueue(ByVal MsgItem As MsgReceived) As Boolean

        Dim boolResult As Boolean

        Try

            boolResult = False

            ' The flag is tested once to skip the lock cheaply, and again inside the lock because
            ' Dispose may have cleared it in between.
            If _BufferData AndAlso Not MsgItem Is Nothing AndAlso IsValidPacket(MsgItem.MsgPacket) Then

                SyncLock m_QueueLock

                    If _BufferData Then

                        m_MsgQueue.Enqueue(MsgItem)
                        ' The signal stays set while any message is queued. Only
                        ' TryResetDataSignal clears it, and only when the queue is empty.
                        m_DataSignal.Set()

                        boolResult = True

                    End If

                End SyncLock

            End If

        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return boolResult

    End Function

    ''' <summary>
    ''' Removes all messages from the queue.
    ''' </summary>
    Public Function ClearQueue() As Boolean

        Dim blnResult As Boolean

        Try

            blnResult = False

            SyncLock m_QueueLock

                ' After Dispose m_MsgQueue is Nothing. The exception is traced and False is
                ' returned.
                m_MsgQueue.Clear()
                TryResetDataSignal()

                blnResult = True

            End SyncLock

        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return blnResult

    End Function

    ''' <summary>
    ''' Returns all buffered messages from the queue. An empty list will be returned if no messages are buffered.
    ''' Returns nothing if an error occurred.
    ''' </summary>
    Public Function GetAllMsgsFromQueue() As Generic.List(Of MsgReceived)

        Dim objResultList As Generic.List(Of MsgReceived)

        Try

            objResultList = New Generic.List(Of MsgReceived)

            SyncLock m_QueueLock

                'Add all items to results.
                If m_MsgQueue.Count > 0 Then

                    ' Copy and clear happen under one lock, so a message arriving meanwhile is
                    ' neither lost nor returned twice.
                    objResultList.AddRange(m_MsgQueue)
                    m_MsgQueue.Clear()

                End If

                TryResetDataSignal()

            End SyncLock

            Return objResultList

        Catch ex As Threading.ThreadAbortException
            ' Callers must tell Nothing (error) apart from an empty list (no messages).
            Return Nothing
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the next message from the queue. Returns nothing if no messages are buffered, or an error occurred.
    ''' </summary>
    Public Function GetMsgFromQueue() As MsgReceived

        Dim objResult As MsgReceived

        Try

            objResult = Nothing

            SyncLock m_QueueLock

                'Get the next message from the queue.
                If m_MsgQueue.Count > 0 Then objResult = m_MsgQueue.Dequeue()
                TryResetDataSignal()

            End SyncLock

            Return objResult

        Catch ex As Threading.ThreadAbortException
            Return Nothing
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Checks the validity of a received message type against the required message type.
    ''' </summary>
    Public Function IsValidPacket(ByVal MsgPacket() As Byte) As Boolean

        Dim blnResult As Boolean

        Try

            'Look for any data received by default.
            If (Not MsgPacket Is Nothing AndAlso MsgPacket.Length > 0) Then

                '0 is the 'No Type' required value.
                If RequiredMsgType = 0 Then
                    blnResult = True

                    'First byte of a message packet is message type, check for a match.
                ElseIf MsgPacket(0) = RequiredMsgType Then
                    blnResult = True

                End If

            End If

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return blnResult


    End Function


    ''' <summary>
    ''' Resets the data signal if the data queue is empty.
    ''' Call within a thread locking operation.
    ''' </summary>
    Private Sub TryResetDataSignal()
        ' Caller must hold m_QueueLock. Otherwise a message enqueued between the count check and
        ' Reset could leave data queued with the signal clear.
        If m_MsgQueue.Count = 0 Then m_DataSignal.Reset()
    End Sub

    ''' <summary>
    ''' Wait for data to become available. Returns true if data became available within the specified timeout.
    ''' </summary>
    Public Function WaitForData(ByVal Timeout As Integer) As Boolean

        Dim boolResult As Boolean

        Try

            'Reset the data signal if necessary before waiting.
            SyncLock m_QueueLock
                ' Clearing a stale signal first means WaitOne returns True only for data queued
                ' now or arriving later.
                TryResetDataSignal()
            End SyncLock

            'Return the result.
            If Timeout > 0 Then boolResult = m_DataSignal.WaitOne(Timeout)

        Catch ex As Exception
        End Try

        Return boolResult

    End Function

    ''' <summary>
    ''' Waits for messages in the queue to delay receipt.
    ''' This function allows the last message added to the queue to remain longer than the IdleTimeout.
    ''' </summary>
    ''' <param name="IdleTimeout">Time without new messages after which the wait ends.</param>
    ''' <param name="AbsTimeout">Maximum timeout regardless of messages received.</param>
    Public Sub WaitForIdleMsg(ByVal IdleTimeout As Integer, ByVal AbsTimeout As Integer)

        Try

            ' Starting at 0 means an empty queue counts as unchanged at once. A queue already
            ' holding messages restarts the idle timer on the first pass.
            Dim intLastCount As Integer = 0
            Dim intNextCount As Integer = 0
            Dim blnWaitDone As Boolean = False
            Dim absTimer As Stopwatch = New Stopwatch
            Dim idleTimer As Stopwatch = New Stopwatch
            absTimer.Start()
            idleTimer.Start()

            'Wait until idle for a specified time.
            While (Not blnWaitDone)

                'Get the current count of buffered messages.
                intNextCount = m_MsgQueue.Count

                ' Polls every 20 ms. Any change in count restarts idle timing, including messages
                ' removed by a reader. With IdleTimeout 200, AbsTimeout 1000 and a reply every 150
                ' ms, the wait ends only at about 1000 ms.
                If intLastCount = intNextCount Then
                    'If the count is equal to before, check the timer for an idle duration.
                    If idleTimer.ElapsedMilliseconds > IdleTimeout Then blnWaitDone = True

                Else
                    'Count changed, restart the idle timer.
                    intLastCount = intNextCount
                    idleTimer.Restart()

                End If

                'Check the abstimer.
                If absTimer.ElapsedMilliseconds > AbsTimeout Then blnWaitDone = True

                'Wait before checking again.
                If Not blnWaitDone Then Thread.Sleep(RESPONSE_WAIT_MS)

            End While

            'Clean up.
            idleTimer = Nothing
            absTimer = Nothing

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

    End Sub


End Class
End Namespace
