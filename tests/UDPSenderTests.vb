Public Class UDPSenderTests
    Inherits Tills

    <Fact>
    Public Sub InitBroadcastCountsRepliesAndReachesIRCTillsFirst()
        Dim objTwo As Peer = MakePeer(NewEcr(2))
        ' Till 3 is left out of the IRC table, so broadcast is its only way to receive the job.
        Dim objThree As Peer = MakePeer(NewEcr(3), False)
        StartPeers()
        Dim objSender As cUDPSender = NewSender(cUDPSender.eIRCJobTypes.eIRCInit, "")
        Dim iData As Integer = 0, iComplete As Integer = 0
        AddHandler objSender.DataRecieved, Sub(s, e) iData += 1
        AddHandler objSender.RunJobComplete, Sub(s, e) iComplete += 1

        Assert.True(objSender.RunJob(Nothing))

        Assert.Equal(2L, objSender.Replys)
        ' ReplyData holds one entry per replying till, so till 2's second answer adds no third
        ' entry.
        Assert.Equal({2, 3}, objSender.ReplyData.Cast(Of cUDPDataBuffer2).Select(Function(r) r.FromEcr).OrderBy(Function(i) i))
        Assert.Equal(3, iData)      'Till 2 answers its unicast and the broadcast
        Assert.Equal(1, iComplete)
        ' Till 2 is in the IRC table and gets the job twice, once unicast and once by broadcast;
        ' till 3 gets it once.
        WaitFor(Function() objTwo.Jobs("UDP job 1 from ECR 1").Count = 2)
        Assert.Single(objThree.Jobs("UDP job 1 from ECR 1"))
        ' The Init data carries this till's number, description and IP address, separated by "||".
        Assert.Contains("data 1||Till 1||127.0.0.1||", objThree.Jobs("UDP job 1")(0))
    End Sub

    <Fact>
    Public Sub InitSpotsTwoTillsWithOneEcrNumber()
        MakePeer(NewEcr(5, 2), False)
        MakePeer(NewEcr(5, 3), False)
        StartPeers()
        Dim objSender As cUDPSender = NewSender(cUDPSender.eIRCJobTypes.eIRCInit, "")

        Assert.True(objSender.RunJob(Nothing))

        ' Two answers from the same ECR number count as one reply, and the clash is reported as 5.
        Assert.Equal(1L, objSender.Replys)
        Assert.Equal(5, objSender.SameTerminalOnNetwork)
    End Sub

    <Fact>
    Public Sub ConfigChangeSpotsTwoTillsWithOneLicence()
        ' Distinct ECR numbers share licence 777, so only the licence clash should be flagged.
        MakePeer(NewEcr(2, iLicenceNo:=777), False)
        MakePeer(NewEcr(3, iLicenceNo:=777), False)
        StartPeers()
        Dim objSender As cUDPSender = NewSender(cUDPSender.eIRCJobTypes.eBroadCastConfigChange, "")

        Assert.True(objSender.RunJob(Nothing))

        Assert.Equal(2L, objSender.Replys)
        Assert.Equal(0, objSender.SameTerminalOnNetwork)
        Assert.Equal(777, objSender.SameLicenceOnNetwork)
    End Sub

    <Fact>
    Public Sub SendsTillByTillInsteadOfBroadcasting()
        Dim objTwo As Peer = MakePeer(NewEcr(2))
        Dim objThree As Peer = MakePeer(NewEcr(3))
        StartPeers()
        ' True here is bDontBroadcastUDP, so the job goes to each IRC till in turn.
        Dim objSender As cUDPSender = NewSender(cUDPSender.eIRCJobTypes.eGetTerminals, "", True)

        Assert.True(objSender.RunJob(Nothing))

        Assert.Equal(2L, objSender.Replys)
        Assert.Single(objTwo.Jobs("UDP job 7"))
        Assert.Single(objThree.Jobs("UDP job 7"))
        ' With both peers gone, a second run can get no answers at all.
        objTwo.Process.Kill()
        objThree.Process.Kill()
        objTwo.Process.WaitForExit()
        objThree.Process.WaitForExit()
        Assert.False(objSender.RunJob(Nothing))     'A second run counts only its own replies
        Assert.Equal(0L, objSender.Replys)
    End Sub

    <Fact>
    Public Sub TillByTillNarrowsToLocationOrWidensToThisTill()
        Dim objTwo As Peer = MakePeer(NewEcr(2))
        Dim objThree As Peer = MakePeer(NewEcr(3, iLocation:=2))
        StartPeers()
        ' This call reaches till 2, which shares this till's location 1, but not till 3 in
        ' location 2.
        Assert.True(NewSender(cUDPSender.eIRCJobTypes.eHelpCall, "loc").RunJobForTerminals(False, cLog.eLogType.EposComms, True))
        WaitFor(Function() objTwo.Jobs("UDP job 2").Count = 1)
        Thread.Sleep(500)
        Assert.Empty(objThree.Jobs("UDP job 2"))

        ' Listing this till in its own IRC table lets SendToAllTerminals send to it as well as to
        ' till 3.
        AddIRC(cGlobal.gblThisEcr)
        Using objThisTill As New UdpClient
            objThisTill.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            objThisTill.Client.Bind(New IPEndPoint(IPAddress.Loopback, 11000))
            Dim objSender As cUDPSender = NewSender(cUDPSender.eIRCJobTypes.eHelpCall, "all", True)
            objSender.SendToAllTerminals = True
            Assert.True(objSender.RunJob(Nothing))
            ' Bytes waiting on port 11000 show that the job reached this till.
            Assert.True(objThisTill.Available > 0)
        End Using
        WaitFor(Function() objThree.Jobs("UDP job 2").Count = 1)
    End Sub

    <Fact>
    Public Sub ReplyJobsSucceedOnAnAnswerFromTheTill()
        MakePeer(NewEcr(2))
        Dim objThree As Peer = MakePeer(NewEcr(3))
        StartPeers()
        Dim objSender As cUDPSender = NewSender(cUDPSender.eIRCJobTypes.eLocalRecache, "x")

        Assert.True(objSender.RunJob(NewEcr(2)))
        ' The response holds the OK status and the answering ECR.
        Assert.Equal(cUDPDataBuffer2.enumStatusTypes.OK, objSender.JobResponse.Status)
        Assert.Equal(2, objSender.JobResponse.FromEcr)
        ' This overload takes an explicit IP address together with the record.
        Assert.True(NewSender(cUDPSender.eIRCJobTypes.eSendMessage, "hi").RunJob("127.0.0.3", objThree.Record))
    End Sub

    <Fact>
    Public Sub ReplyJobWithoutAnswerTimesOut()
        Dim objSender As cUDPSender = NewSender(cUDPSender.eIRCJobTypes.eSetSessionNo, "4")

        Assert.False(objSender.RunJob(NewEcr(2)))
        Assert.Equal(cUDPDataBuffer2.enumStatusTypes.TIMEOUT, objSender.JobResponse.Status)
    End Sub

    <Fact>
    Public Sub FindsATillByItsNumberOnly()
        MakePeer(NewEcr(2))
        Dim objThree As Peer = MakePeer(NewEcr(3))
        StartPeers()
        Dim objSender As cUDPSender = NewSender(cUDPSender.eIRCJobTypes.eFindTerminal, "abc")
        ' "abc" matches no till number, so the search fails.
        Assert.False(objSender.RunJob(Nothing))

        ' The same sender is reused with new data; "3" finds till 3 and fills FoundTerminal.
        objSender.Data = "3"
        Assert.True(objSender.RunJob(Nothing))

        Assert.Equal("127.0.0.3", objSender.FoundTerminal.IPAddress)
        WaitFor(Function() objThree.Jobs("UDP job 24").Count = 1)
        Assert.EndsWith("data 3", objThree.Jobs("UDP job 24")(0))
    End Sub

    <Fact>
    Public Sub SendsUnderAnotherVLan()
        Dim objTwo As Peer = MakePeer(NewEcr(2))
        StartPeers()

        ' The VLan given to RunJob, 7, shows in the peer's log instead of this till's VLan 0.
        Assert.True(NewSender(cUDPSender.eIRCJobTypes.eGetTerminals, "").RunJob(objTwo.Record, 7))

        WaitFor(Function() objTwo.Jobs("UDP job 7 from ECR 1 VLan 7").Count = 1)
    End Sub

    <Fact>
    Public Sub AnswerFromAnotherVLanCountsOnlyWithIgnoreVlan()
        Dim objThree As Peer = MakePeer(NewEcr(3, iVLan:=3))
        StartPeers()
        Dim objSender As cUDPSender = NewSender(cUDPSender.eIRCJobTypes.eGetTerminals, "")

        ' Till 3 on VLan 3 answers, but its reply counts only once IgnoreVlan is set.
        Assert.False(objSender.RunJob(objThree.Record))
        objSender.IgnoreVlan = True
        Assert.True(objSender.RunJob(objThree.Record))
    End Sub

    <Fact>
    Public Sub SendsByTCPToEveryOnlineTill()
        Dim objTwo As Peer = MakePeer(NewEcr(2))
        Dim objThree As Peer = MakePeer(NewEcr(3))
        StartPeers()

        NewSender(cUDPSender.eIRCJobTypes.eHelpCall, "tcp").RunJobTCP(False, cLog.eLogType.EposComms, False, False)
        WaitFor(Function() objTwo.Jobs("TCP job 2 from ECR 1 VLan 0 data tcp").Count = 1 AndAlso objThree.Jobs("TCP job 2").Count = 1)

        ' The data byte 65 appears in the peer's log as "A".
        Dim arrPacket() As Byte = cUDPSender.CreateSendBuff(cGlobal.gblThisEcr, {65}, cUDPSender.eIRCJobTypes.eHelpCall)
        Dim objJob As New cUDPSender.cTCPClientJobs
        ' Start followed by WaitForComplete sends without reading a reply; SendAndWaitReply below
        ' returns till 3's answer with its ECR and address.
        objJob.Start(m_szAppPath, "127.0.0.2", 11000, arrPacket, 5, 2, 1, cLog.eLogType.EposComms)
        Assert.True(objJob.WaitForComplete())
        Dim objReply As cUDPDataBuffer2 = New cUDPSender.cTCPClientJobs().SendAndWaitReply(m_szAppPath, "127.0.0.3", 11000, arrPacket, 5, 3, 1, cLog.eLogType.EposComms)
        Assert.Equal(cUDPDataBuffer2.enumStatusTypes.OK, objReply.Status)
        Assert.Equal(3, objReply.FromEcr)
        Assert.Equal("127.0.0.3", objReply.IPAddress)
        WaitFor(Function() objTwo.Jobs("TCP job 2 from ECR 1 VLan 0 data A").Count = 1)
    End Sub

    <Fact>
    Public Sub TCPSkipsOfflineTillsAndOtherLocationsAndReachesThisTillOnlyWhenAsked()
        Dim objTwo As Peer = MakePeer(NewEcr(2))
        Dim objThree As Peer = MakePeer(NewEcr(3, iLocation:=2))
        Dim objFour As Peer = MakePeer(NewEcr(4, bOnLine:=False))
        StartPeers()
        AddIRC(cGlobal.gblThisEcr)
        Dim objThisTill As New TcpListener(IPAddress.Loopback, 11000)
        objThisTill.Start()
        Try
            ' Only the fourth argument differs between these two calls, and only the second call
            ' reaches this till's listener.
            NewSender(cUDPSender.eIRCJobTypes.eHelpCall, "a").RunJobTCP(False, cLog.eLogType.EposComms, True, False)
            Assert.False(objThisTill.Pending())
            NewSender(cUDPSender.eIRCJobTypes.eHelpCall, "b").RunJobTCP(False, cLog.eLogType.EposComms, True, True)
            Assert.True(objThisTill.Pending())
        Finally
            objThisTill.Stop()
        End Try
        WaitFor(Function() objTwo.Jobs("TCP job 2").Count = 2)
        Thread.Sleep(500)
        ' Till 3 is in location 2 and till 4 is offline, so neither gets a TCP job from either
        ' call.
        Assert.Empty(objThree.Jobs("TCP"))
        Assert.Empty(objFour.Jobs("TCP"))
        Assert.Equal(cUDPDataBuffer2.enumStatusTypes.NOTCONNECTED, New cUDPSender.cTCPClientJobs().SendAndWaitReply(m_szAppPath, "127.0.0.9", 11000, {1}, 1, 9, 1, cLog.eLogType.EposComms).Status)
    End Sub

    <Fact>
    Public Sub SendsRawDataAndReadsReplies()
        Dim objTwo As Peer = MakePeer(NewEcr(2))
        MakePeer(NewEcr(3))
        StartPeers()
        Dim objSender As cUDPSender = NewSender(cUDPSender.eIRCJobTypes.eGetTerminals, "")

        ' Sends a job straight to an address, and GetReply then reads till 2's answer.
        Assert.True(objSender.SendData(cUDPSender.eIRCJobTypes.eLocalRecache, "x", "127.0.0.2"))
        Dim objReply As cUDPDataBuffer2 = objSender.GetReply(2)
        Assert.Equal(cUDPDataBuffer2.enumStatusTypes.OK, objReply.Status)
        Assert.Equal("127.0.0.2", objReply.IPAddress)

        Assert.True(objSender.SendData("y", New IPEndPoint(IPAddress.Parse("127.0.0.3"), 11000)))
        ' One reply is expected from till 3; its data decodes as a cECRRec carrying till 3's
        ' address.
        Assert.Equal(1L, objSender.GetMultiReply(1, 2))
        Dim objRec As New cECRRec
        objRec.DecodePacket(CType(objSender.ReplyData(0), cUDPDataBuffer2).DataArray)
        Assert.Equal("127.0.0.3", objRec.IPAddress)

        Dim arrPacket() As Byte = cUDPSender.CreateSendBuff(cGlobal.gblThisEcr, cTCPServer2.ConvertStringToByteArray("raw"), cUDPSender.eIRCJobTypes.eHelpCall)
        ' DataTransmit sends an already framed packet as it is; the peer logs its data as "raw".
        Assert.True(objSender.DataTransmit(arrPacket, "127.0.0.2"))
        WaitFor(Function() objTwo.Jobs("UDP job 2 from ECR 1 VLan 0 data raw").Count = 1)
        ' An empty address fails without sending anything.
        Assert.False(objSender.DataTransmit(arrPacket, ""))
    End Sub

    <Fact>
    Public Sub CreateSendBuffFramesThePacket()
        Dim arrPacket() As Byte = cUDPSender.CreateSendBuff(New cECRRec With {.EcrNo = 4, .VLan = 6}, {65, 66}, cUDPSender.eIRCJobTypes.eHelpCall)

        ' Built from EcrNo 4, VLan 6 and data {65, 66}, the packet must match this array byte for
        ' byte.
        Assert.Equal(New Byte() {2, 4, 6, 14, 0, 0, 0, 0, 0, 0, 0, 65, 66, 255}, arrPacket)
        ' EcrNo 300 and VLan 400 do not fit in a byte and come out as 255 in the second and third
        ' bytes.
        Assert.Equal(New Byte() {2, 255, 255}, cUDPSender.CreateSendBuff(New cECRRec With {.EcrNo = 300, .VLan = 400}, {}, cUDPSender.eIRCJobTypes.eHelpCall).Take(3))
        ' A VLan of -1 comes out as 0 in the third byte.
        Assert.Equal(0, cUDPSender.CreateSendBuff(New cECRRec With {.EcrNo = 1, .VLan = -1}, {}, cUDPSender.eIRCJobTypes.eHelpCall)(2))
    End Sub

    <Fact>
    Public Sub FormatsJobData()
        ' Fields are joined with Chr(2), and the string "AB" passes through unchanged.
        Assert.Equal("7" & Chr(2) & "1" & Chr(2) & "AB" & Chr(2) & "0" & Chr(2) & "0" & Chr(2) & "0", cUDPSender.FormatIRCSetClerkDeviceData(7, 1, "AB", 0, 0, 0))
        Assert.Equal("1" & Chr(2) & "2" & Chr(2) & "3" & Chr(2) & "4" & Chr(2) & "5", cUDPSender.FormatSetClerkSettings(1, 2, 3, 4, 5))
        ' The 19 arguments yield 20 lines split on vbLf.
        Dim arrLines() As String = cUDPSender.FormatSetPLUStockData(2, 9, 1, True, False, 3, 0, 14, 12, 2026, 10, 30, 0, True, False, False, False, 0, 0).Split(vbLf)
        Assert.Equal(20, arrLines.Length)
        ' The first two Booleans come out as "1" and "0".
        Assert.Equal({"2", "9", "1", "1", "0"}, arrLines.Take(5))
        ' The Booleans at positions 14 and 15 keep their "True" and "False" text.
        Assert.Equal({"True", "False"}, arrLines.Skip(13).Take(2))
    End Sub

    <Fact>
    Public Sub SendSalesSendsNothing()
        ' SendSales returns False for an empty transaction item, and the test expects it to send
        ' nothing.
        Assert.False(NewSender(cUDPSender.eIRCJobTypes.eHelpCall, "").SendSales(New cTransItem))
    End Sub
End Class
