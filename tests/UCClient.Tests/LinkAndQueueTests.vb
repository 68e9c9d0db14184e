Public Class LinkAndQueueTests

	<Fact>
	Public Sub EventQueueRaisesInOrderOnOneWorker()
		Dim qMaster As New EventQueue(True)
		Dim sOrder As String = ""
		Dim aThreads As New HashSet(Of Integer)
		Dim mrDone As New Threading.ManualResetEvent(False)
		AddHandler qMaster.NextEvent, Sub(pEvent)
										  sOrder &= pEvent.Value("Command", "")
										  aThreads.Add(Threading.Thread.CurrentThread.ManagedThreadId)
										  If Len(sOrder) = 3 Then mrDone.Set()
									  End Sub

		qMaster.EnqueueCommand("A", "")
		qMaster.EnqueuePacket(New dbPacket("Packet", "Command=B"))
		qMaster.EnqueueCommand("C", "")

		Assert.True(mrDone.WaitOne(5000))
		Assert.Equal("ABC", sOrder)
		Assert.Equal(1, aThreads.Count)
		Assert.DoesNotContain(Threading.Thread.CurrentThread.ManagedThreadId, aThreads)
	End Sub

	<Fact>
	Public Sub ABinaryLinkHandsOnExactlyTheBytesReceived()
		Dim tcpListen As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
		Dim bReceived() As Byte = Nothing
		Dim mrData As New Threading.ManualResetEvent(False)
		tcpListen.Start()

		Dim oLink As New ClientTcpSession("127.0.0.1", CType(tcpListen.LocalEndpoint, Net.IPEndPoint).Port, "Connect", TcpSession.ClientSessionType.Binary)
		AddHandler oLink.AsyncData, Sub(Bytes)
										bReceived = Bytes
										mrData.Set()
									End Sub
		Using sckPbx As Net.Sockets.Socket = tcpListen.AcceptSocket()
			sckPbx.Send(New Byte() {0, 3, 1, 2, 3})
			Assert.True(mrData.WaitOne(5000))
		End Using

		Assert.Equal(New Byte() {0, 3, 1, 2, 3}, bReceived)
		oLink.Close()
		tcpListen.Stop()
	End Sub

End Class
