''' <summary>
''' Drives SendRemoveBackupTrack from this till (ECR 1) against PeerTill processes and checks each
''' till's TrackingMaster rows and TrackMasterBackup files afterwards. A send copies the TrackMaster
''' file into the other tills' TrackMasterBackup folders and adds the row there as a backup. A
''' removal drops one backup and keeps the others. A resync on the master pushes its own tracks,
''' while a resync on another till pulls the master's. Results arrive in other processes, so each
''' test polls with WaitFor before asserting.
''' </summary>
Public Class BackupTrackTests
    Inherits Tills

    <Fact>
    Public Sub SendsANewBackupTrackToTheTills()
        Dim arrPeers() As Peer = {MakePeer(NewEcr(2)), MakePeer(NewEcr(3))}
        StartPeers()
        WriteTrack(m_szAppPath, "TrackMaster", "T1")

        ' A target of 0 reaches both peers; the next test shows that 3 reaches only till 3.
        Call New SendRemoveBackupTrack(m_szAppPath, "T1", 0).StartSendBackupTrack()

        ' The wait also requires that no T1.Bin is left in this till's BackupToSend folder, so the
        ' expected state includes that folder being cleared.
        WaitFor(Function() arrPeers.All(Function(p) Tracks(p.AppPath).Contains("T1 1 0")) AndAlso Not File.Exists(TrackFile(m_szAppPath, "BackupToSend", "T1")))
        For Each objPeer As Peer In arrPeers
            ' Each file holds "track T1", as WriteTrack wrote it, which proves the master's own
            ' file was copied.
            Assert.Equal("track T1", File.ReadAllText(TrackFile(objPeer.AppPath, "TrackMasterBackup", "T1")))
        Next
    End Sub

    <Fact>
    Public Sub SendNeedsTheSourceTrackAndKeepsToTheTargetTill()
        Dim objTwo As Peer = MakePeer(NewEcr(2))
        Dim objThree As Peer = MakePeer(NewEcr(3))
        StartPeers()
        WriteTrack(m_szAppPath, "TrackMaster", "T1")

        ' "NONE" has a name but no TrackMaster file, so this send must reach no till; the pause
        ' gives any stray job time to show up in a peer's log before the real send.
        Call New SendRemoveBackupTrack(m_szAppPath, "NONE", 0).StartSendBackupTrack()
        Thread.Sleep(500)
        Call New SendRemoveBackupTrack(m_szAppPath, "T1", 3).StartSendBackupTrack()

        WaitFor(Function() Tracks(objThree.AppPath).Contains("T1 1 0"))
        ' Exactly one TCP line on till 3 and none on till 2 shows that the failed send sent
        ' nothing and that target 3 left till 2 alone.
        Assert.Single(objThree.Jobs("TCP"))
        Assert.Empty(objTwo.Jobs("TCP"))
    End Sub

    <Fact>
    Public Sub RemovesABackupTrackFromTheTills()
        Dim arrPeers() As Peer = {MakePeer(NewEcr(2)), MakePeer(NewEcr(3))}
        For Each objPeer As Peer In arrPeers
            AddTrack(objPeer.AppPath, "TrackMasterBackup", "T1", 1, 0)
            AddTrack(objPeer.AppPath, "TrackMasterBackup", "T2", 1, 0)
        Next
        StartPeers()

        Call New SendRemoveBackupTrack(m_szAppPath, "T1", 0).StartRemoveBackupTrack()

        ' SequenceEqual against T2 alone proves that T1's row went and T2's stayed on both tills.
        WaitFor(Function() arrPeers.All(Function(p) Tracks(p.AppPath).SequenceEqual({"T2 1 0"})))
        Assert.False(arrPeers.Any(Function(p) File.Exists(TrackFile(p.AppPath, "TrackMasterBackup", "T1"))))
    End Sub

    <Fact>
    Public Sub ResyncOnTheMasterReplacesEachTillsBackupsWithItsOwnTracks()
        Dim arrPeers() As Peer = {MakePeer(NewEcr(2)), MakePeer(NewEcr(3))}
        For Each objPeer As Peer In arrPeers
            AddTrack(objPeer.AppPath, "TrackMasterBackup", "OLD", 1, 0)
        Next
        StartPeers()
        ' Makes this till the master, so this resync is the pushing kind.
        Execute(m_szAppPath, "Update TerminalConfig Set IsMaster = 1")
        ' Of these four rows only T1 should reach the tills: LOCAL has LocalTrack 1, B1 is already
        ' a backup, and NOFILE has a row but no file.
        AddTrack(m_szAppPath, "TrackMaster", "T1", 0, 0)
        AddTrack(m_szAppPath, "TrackMaster", "LOCAL", 0, 1)
        AddTrack(m_szAppPath, "TrackMasterBackup", "B1", 1, 0)
        AddTrack(m_szAppPath, Nothing, "NOFILE", 0, 0)

        Call New SendRemoveBackupTrack(m_szAppPath, "", 0).StartResync()

        WaitFor(Function() arrPeers.All(Function(p) Tracks(p.AppPath).SequenceEqual({"T1 1 0"})) AndAlso Not File.Exists(TrackFile(m_szAppPath, "BackupToSend", "T1")))
        For Each objPeer As Peer In arrPeers
            Assert.False(File.Exists(TrackFile(objPeer.AppPath, "TrackMasterBackup", "OLD")))
            Assert.Equal("track T1", File.ReadAllText(TrackFile(objPeer.AppPath, "TrackMasterBackup", "T1")))
        Next
    End Sub

    <Fact>
    Public Sub ResyncOnAnotherTillFetchesTheMastersTracks()
        ' Here till 2 is the master, so this till's resync must fetch from it rather than push.
        Dim objMaster As Peer = MakePeer(NewEcr(2, bMaster:=True))
        Dim objThree As Peer = MakePeer(NewEcr(3))
        ' The name "..\x" climbs out of the folder; the checks below confirm that no x.Bin lands
        ' in this till's app folder and that the master logs no request naming it.
        AddTrack(objMaster.AppPath, "TrackMaster", "..\x", 0, 0)
        AddTrack(objMaster.AppPath, "TrackMaster", "M1", 0, 0)
        AddTrack(objMaster.AppPath, "TrackMasterBackup", "MB", 1, 0)
        AddTrack(m_szAppPath, "TrackMasterBackup", "OLD", 1, 0)
        StartPeers()

        Call New SendRemoveBackupTrack(m_szAppPath, "", 0).StartResync()

        WaitFor(Function() Tracks(m_szAppPath).Contains("M1 1 0"))
        ' The whole table is only M1: MB is a backup on the master and is not fetched, and the
        ' local OLD row is cleared.
        Assert.Equal({"M1 1 0"}, Tracks(m_szAppPath))
        Assert.Equal("track M1", File.ReadAllText(TrackFile(m_szAppPath, "TrackMasterBackup", "M1")))
        Assert.False(File.Exists(TrackFile(m_szAppPath, "TrackMasterBackup", "OLD")))
        Assert.False(File.Exists(m_szAppPath & "x.Bin"))
        ' Till 3 is not the master, so a pulling resync must not contact it.
        Assert.Empty(objThree.Jobs("TCP"))
        Assert.Empty(objMaster.Jobs("TCP job 105 from ECR 1 VLan 0 data ..\x"))
    End Sub

    <Fact>
    Public Sub ResyncSkipsThisTillAndTillsThatDoNotClearTheirBackups()
        Dim objTwo As Peer = MakePeer(NewEcr(2))
        StartPeers()
        ' Till 4 is listed in this till's IRC table but has no PeerTill; the listener below
        ' answers at its address on port 11000.
        AddIRC(NewEcr(4))
        Execute(m_szAppPath, "Update TerminalConfig Set IsMaster = 1")
        AddTrack(m_szAppPath, "TrackMaster", "T1", 0, 0)
        Dim objRefusing As New TcpListener(IPAddress.Parse("127.0.0.4"), 11000)
        objRefusing.Start()
        ' Stays -1 unless the thread gets past its refusal, so a never-contacted till 4 fails the
        ' final check.
        Dim iAfterRefusal As Integer = -1
        Dim objThread As New Thread(Sub()
                                        Using objClient As Socket = objRefusing.AcceptSocket()
                                            Dim arrBuff(65535) As Byte
                                            Dim objPacket As New cUDPDataBuffer2
                                            Do Until objPacket.PacketComplete
                                                objPacket.AddData(arrBuff.Take(objClient.Receive(arrBuff)).ToArray())
                                            Loop
                                            ' Answers the job with a Failed status under the same
                                            ' job code, as a till that will not clear its backups.
                                            objClient.Send(cUDPSender.CreateSendBuff(NewEcr(4), {cTCPServer2.IRCStatuses.Failed}, objPacket.JobCode))
                                            Dim iRead As Integer = 0
                                            ' Counts every byte received after the refusal until
                                            ' the sender closes; 0 means the resync sent till 4
                                            ' nothing more.
                                            iAfterRefusal = 0
                                            Do
                                                iRead = objClient.Receive(arrBuff)
                                                iAfterRefusal += iRead
                                            Loop While iRead > 0
                                        End Using
                                    End Sub)
        objThread.Start()

        ' A target of 1 is this till's own number, so this resync must send nothing; till 2 shows
        ' no TCP job after half a second.
        Call New SendRemoveBackupTrack(m_szAppPath, "", 1).StartResync()
        Thread.Sleep(500)
        Assert.Empty(objTwo.Jobs("TCP"))

        Call New SendRemoveBackupTrack(m_szAppPath, "", 0).StartResync()
        ' Joining within 20 seconds proves that till 4 was contacted and that its connection was
        ' closed.
        Assert.True(objThread.Join(20000))
        objRefusing.Stop()
        Assert.Equal(0, iAfterRefusal)
        ' Till 2 still gets T1 even though till 4 refused.
        WaitFor(Function() Tracks(objTwo.AppPath).Contains("T1 1 0"))
    End Sub
End Class
