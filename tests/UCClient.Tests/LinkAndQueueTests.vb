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

	<Fact>
	Public Sub ACompressedLinkHandsOnEachPacketOnceAndWhole()
		Dim tcpListen As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
		Dim sReceived As String = ""
		tcpListen.Start()

		Dim oLink As New ClientTcpSession("127.0.0.1", CType(tcpListen.LocalEndpoint, Net.IPEndPoint).Port, "", TcpSession.ClientSessionType.Packet)
		oLink.Encrypted = True
		AddHandler oLink.AsyncResponse, Sub(sRequestId, r) sReceived &= sRequestId & Len(r.Packet.Value("Text", "")) & ","
		Using sckServer As Net.Sockets.Socket = tcpListen.AcceptSocket()
			' A packet whose UTF-16 text is over a million bytes, with the first bytes of the next
			' one's start marker in the same write
			Dim aFirst() As Byte = oLink.EncryptData("<Packet><RequestId>a</RequestId><Text>" & New String("x"c, 600000) & "</Text></Packet>")
			ReDim Preserve aFirst(aFirst.Length + 1)
			aFirst(aFirst.Length - 2) = 2 : aFirst(aFirst.Length - 1) = 2
			sckServer.Send(aFirst)
			Threading.Thread.Sleep(500)
			Dim aSecond() As Byte = oLink.EncryptData("<Packet><RequestId>b</RequestId></Packet>")
			sckServer.Send(aSecond, 2, aSecond.Length - 2, Net.Sockets.SocketFlags.None)
			ServerFixture.WaitFor(Function() sReceived.Contains("b"), 5)
		End Using

		Assert.Equal("a600000,b0,", sReceived)
		oLink.Close()
		tcpListen.Stop()
	End Sub

End Class
