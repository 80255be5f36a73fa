' Stand-in for another till on this machine. A till's receiving side (its UDP listener and TCP
' server) is not in this library, so this program plays it for runs and tests. Start it with the
' till's app folder, whose Epos.db holds the till's own TerminalConfig row:
'     MONO_IOMAP=all mono PeerTill.exe FOLDER
' It listens on its IP's port 11000 (UDP and TCP) and on 0.0.0.0:11000 for broadcasts, prints one
' line for each job received and answers from its own record, database and files.
Module PeerTill
    Private Const PORT = 11000
    Private m_szAppPath As String
    Private m_objThisEcr As cECRRec = Nothing
    Private m_objUDP As Socket

    Sub Main(args() As String)
        m_szAppPath = Path.GetFullPath(args(0)).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        cGlobal.gblDatabaseFile = m_szAppPath & "Epos.db"
        Dim objConfig As New cTerminalConfig
        If objConfig.Open("Select * From " & objConfig.TableName, True) AndAlso Not objConfig.EOF Then
            objConfig.LoadEcrRec(m_szAppPath, m_objThisEcr)
        End If
        objConfig.Close()
        If m_objThisEcr Is Nothing Then
            Console.Error.WriteLine("No TerminalConfig row in " & cGlobal.gblDatabaseFile)
            Environment.Exit(1)
        End If
        cGlobal.gblThisEcr = m_objThisEcr

        m_objUDP = BindUDP(m_objThisEcr.IPAddress)
        Dim objBroadcast As Socket = BindUDP("0.0.0.0")
        Dim objListener As New TcpListener(IPAddress.Parse(m_objThisEcr.IPAddress), PORT)
        objListener.Start()
        StartThread(Sub() ListenUDP(m_objUDP))
        StartThread(Sub() ListenUDP(objBroadcast))
        Console.WriteLine("PeerTill ECR " & m_objThisEcr.FormattedDescriptionWithIP & " VLan " & m_objThisEcr.VLan & " listening on port " & PORT)
        Do
            Dim objClient As Socket = objListener.AcceptSocket()
            StartThread(Sub() ServeTCP(objClient))
        Loop
    End Sub

    Private Sub StartThread(objStart As ThreadStart)
        Dim objThread As New Thread(objStart) With {.IsBackground = True}
        objThread.Start()
    End Sub

    Private Function BindUDP(szIP As String) As Socket
        Dim objSocket As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        objSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        objSocket.Bind(New IPEndPoint(IPAddress.Parse(szIP), PORT))
        Return objSocket
    End Function

    Private Sub PrintJob(szVia As String, objPacket As cUDPDataBuffer2, szData As String)
        Console.WriteLine(szVia & " job " & CInt(objPacket.JobCode) & " from ECR " & objPacket.FromEcr & " VLan " & objPacket.VLan & " data " & szData.Replace(vbLf, "||"))
    End Sub

    ''' <summary>
    ''' Answers each datagram, from the socket on this till's own IP, to the endpoint it came from.
    ''' </summary>
    Private Sub ListenUDP(objSocket As Socket)
        Dim arrBuff(65535) As Byte
        Do
            Dim objFrom As EndPoint = New IPEndPoint(IPAddress.Any, 0)
            Dim iRead As Integer = objSocket.ReceiveFrom(arrBuff, objFrom)
            Dim objPacket As New cUDPDataBuffer2
            objPacket.AddData(arrBuff.Take(iRead).ToArray())
            If objPacket.PacketComplete Then
                Dim szData As String = cTCPServer2.ConvertByteArrayToString(objPacket.DataArray)
                PrintJob("UDP", objPacket, szData)
                Dim szAnswer As String = Nothing
                Select Case objPacket.JobCode
                    Case cUDPSender.eIRCJobTypes.eIRCInit, cUDPSender.eIRCJobTypes.eBroadCastConfigChange, cUDPSender.eIRCJobTypes.eGetTerminals,
                         cUDPSender.eIRCJobTypes.eGetVLans, cUDPSender.eIRCJobTypes.eIRCBackupHasBacomeMaster
                        szAnswer = m_objThisEcr.TCPSendString()
                    Case cUDPSender.eIRCJobTypes.eFindTerminal
                        If szData = CStr(m_objThisEcr.EcrNo) Then szAnswer = m_objThisEcr.TCPSendString()
                    Case cUDPSender.eIRCJobTypes.eEOD, cUDPSender.eIRCJobTypes.eLocalRecache, cUDPSender.eIRCJobTypes.eSetSessionNo, cUDPSender.eIRCJobTypes.eSendMessage,
                         cUDPSender.eIRCJobTypes.eReadBioTemplates, cUDPSender.eIRCJobTypes.eReadBackgroundImages, cUDPSender.eIRCJobTypes.eRemoteLogoffClerk
                        szAnswer = String.Empty
                End Select
                If szAnswer IsNot Nothing Then
                    m_objUDP.SendTo(cUDPSender.CreateSendBuff(m_objThisEcr, cTCPServer2.ConvertStringToByteArray(szAnswer), objPacket.JobCode), objFrom)
                End If
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Reads packets from one connection until it closes, answering each one.
    ''' </summary>
    Private Sub ServeTCP(objClient As Socket)
        Dim arrBuff(65535) As Byte
        Try
            Do
                Dim objPacket As New cUDPDataBuffer2
                Do Until objPacket.PacketComplete
                    Dim iRead As Integer = objClient.Receive(arrBuff)
                    If iRead < 1 Then Return
                    objPacket.AddData(arrBuff.Take(iRead).ToArray())
                Loop
                objClient.Send(cUDPSender.CreateSendBuff(m_objThisEcr, TCPAnswer(objPacket), objPacket.JobCode))
            Loop
        Catch ex As Exception

        Finally
            objClient.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The backup-track jobs of cTCPClient2 get their status byte and data; every other job, as
    ''' sent by cTCPClientJobs, gets an empty packet.
    ''' </summary>
    Private Function TCPAnswer(objPacket As cUDPDataBuffer2) As Byte()
        Dim arrData() As Byte = objPacket.DataArray
        Dim szData As String = cTCPServer2.ConvertByteArrayToString(arrData)
        Dim iSplit As Integer = Array.IndexOf(arrData, CByte(cUDPSender.SEPERATOR))
        If objPacket.JobCode = cTCPServer2.IRCJobTypes.SendBackupTrack Then szData = cTCPServer2.ConvertByteArrayToString(arrData.Take(iSplit).ToArray())
        PrintJob("TCP", objPacket, szData)
        Dim objTracks As New cTrackingMaster
        Dim arrSuccess() As Byte = {cTCPServer2.IRCStatuses.Success}
        Select Case CType(objPacket.JobCode, cTCPServer2.IRCJobTypes)
            Case cTCPServer2.IRCJobTypes.RemoveAllBackupTracks
                objTracks.DeleteBackupTracks(m_szAppPath)
                Return arrSuccess
            Case cTCPServer2.IRCJobTypes.SendBackupTrack
                Dim szPath As String = m_szAppPath & "TrackMasterBackup\" & szData & ".Bin"
                Directory.CreateDirectory(Path.GetDirectoryName(szPath))
                File.WriteAllBytes(szPath, arrData.Skip(iSplit + 1).ToArray())
                objTracks.AddBackupTrack(szPath)
                Return arrSuccess
            Case cTCPServer2.IRCJobTypes.RemoveBackupTrack
                cUtilities.DeleteFile(m_szAppPath & "TrackMasterBackup\" & szData & ".Bin")
                objTracks.Execute("Delete From TrackingMaster Where TrackFileName = @p0 And IsBackup = 1", szData)
                Return arrSuccess
            Case cTCPServer2.IRCJobTypes.GetMasterTracksList
                Dim szList As String = String.Empty
                If objTracks.Open("Select TrackFileName From TrackingMaster Where IsBackup = 0 And LocalTrack = 0", True) Then
                    Do While Not objTracks.EOF
                        szList &= objTracks.StringValue("TrackFileName") & Chr(cUDPSender.SEPERATOR)
                        objTracks.MoveNext()
                    Loop
                End If
                objTracks.Close()
                Return arrSuccess.Concat(cTCPServer2.ConvertStringToByteArray(szList)).ToArray()
            Case cTCPServer2.IRCJobTypes.GetMasterTrackFile
                Dim szPath As String = m_szAppPath & "TrackMaster\" & szData & ".Bin"
                If Not File.Exists(szPath) Then Return {cTCPServer2.IRCStatuses.Failed}
                Return arrSuccess.Concat(File.ReadAllBytes(szPath)).ToArray()
        End Select
        Return New Byte() {}
    End Function
End Module
