''' <summary>
''' A command queue with its own worker thread: messages are handled one at a time, in order.
''' Each session has one; Queue.InitQueues makes the Master queue for internal commands.
''' </summary>
Friend Class QueueInfo
	Public Name As String
	Public Messages As Generic.Queue(Of QueueMessage)
	Public Signal As Threading.ManualResetEvent
	Private m_Worker As Threading.Thread = Nothing
	Private m_Closed As Boolean = False

	Public Sub New(ByVal sName As String, ByVal qMessages As Generic.Queue(Of QueueMessage), ByVal mrSignal As Threading.ManualResetEvent)
		Name = sName
		Messages = qMessages
		Signal = mrSignal
	End Sub

	Public Sub Enqueue(ByVal Msg As QueueMessage)
		SyncLock Messages
			If m_Closed Then Exit Sub
			Messages.Enqueue(Msg)
			Signal.Set()
			If m_Worker Is Nothing Then
				m_Worker = New Threading.Thread(AddressOf Work)
				m_Worker.IsBackground = True
				m_Worker.Name = "Queue " & Name
				m_Worker.Start()
			End If
		End SyncLock
	End Sub

	Private Sub Work()
		Dim Msg As QueueMessage
		Do
			Signal.WaitOne()
			SyncLock Messages
				If Messages.Count = 0 Then
					Signal.Reset()
					Continue Do
				End If
				Msg = Messages.Dequeue()
			End SyncLock
			If UCase(Msg.Item("Command", "")) = "CLOSEQUEUE" Then
				SyncLock Messages
					m_Closed = True
					Messages.Clear()
				End SyncLock
				Exit Do
			End If
			Queue.ProcessQueueMessage(Msg)
		Loop
	End Sub
End Class
