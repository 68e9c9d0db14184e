''' <summary>
''' A first-in first-out queue of packets. One worker thread takes them off in order and raises
''' NextEvent for each, so a service handles one event at a time. The worker is started with the
''' queue; bBackground makes it a background thread, which does not keep the process alive.
''' </summary>
Public Class EventQueue

	Public Event NextEvent(ByVal pEvent As dbPacket)

	Private m_Queue As New Queue(Of dbPacket)
	Private m_Signal As New System.Threading.AutoResetEvent(False)
	Private m_Worker As System.Threading.Thread

	Public Sub New(ByVal bBackground As Boolean)
		m_Worker = New System.Threading.Thread(AddressOf Worker)
		m_Worker.IsBackground = bBackground
		m_Worker.Start()
	End Sub

	Public Sub EnqueuePacket(ByVal Packet As dbPacket)
		SyncLock m_Queue
			m_Queue.Enqueue(Packet)
		End SyncLock
		m_Signal.Set()
	End Sub

	''' <summary>
	''' Queues a packet holding Command and the values "name=value,...". It has no Source.
	''' </summary>
	Public Sub EnqueueCommand(ByVal sCommand As String, ByVal sValues As String)
		Dim Packet As New dbPacket("Packet", sValues)
		Packet.Value("Command") = sCommand
		EnqueuePacket(Packet)
	End Sub

	Private Sub Worker()
		Dim Packet As dbPacket
		Do
			m_Signal.WaitOne()
			Do
				SyncLock m_Queue
					If m_Queue.Count = 0 Then Exit Do
					Packet = m_Queue.Dequeue()
				End SyncLock
				Try
					RaiseEvent NextEvent(Packet)
				Catch ex As Exception
					Common.DealError(ex.Message & "  @  EventQueue.Worker")
				End Try
			Loop
		Loop
	End Sub

End Class
