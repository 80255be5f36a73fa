<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test plays this till (ECR 1 on 127.0.0.1) in a folder of its own, and starts the other
''' tills as PeerTill processes on 127.0.0.2 and up; Dispose ends them.
''' </summary>
Public MustInherit Class Tills
    Implements IDisposable
    ''' <summary>
    ''' A fresh GUID folder per test instance keeps one test's databases and track files apart from
    ''' the next.
    ''' </summary>
    Protected ReadOnly m_szRoot As String = Path.Combine(Path.GetTempPath(), "tills-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
    Protected ReadOnly m_szAppPath As String = m_szRoot & "1" & Path.DirectorySeparatorChar
    ''' <summary>
    ''' Filled by MakePeer; StartPeers starts each entry and Dispose kills each one.
    ''' </summary>
    Private ReadOnly m_arrPeers As New List(Of Peer)
    ''' <summary>
    ''' Filled by NewSender so that Dispose can close every sender's socket.
    ''' </summary>
    Private ReadOnly m_arrSenders As New List(Of cUDPSender)

    Public Class Peer
        Public Process As Process
        Public AppPath As String
        Public Record As cECRRec
        ''' <summary>
        ''' Each stdout line from the PeerTill, filled on the output-reader thread, in the form "UDP
        ''' job 2 from ECR 1 VLan 0 data raw", judging by the prefixes the tests look for.
        ''' </summary>
        Public ReadOnly Lines As New List(Of String)

        ''' <summary>
        ''' Filters under the same lock the output handler takes and returns a copy, so the caller
        ''' can count or index it while more lines arrive.
        ''' </summary>
        Public Function Jobs(szPrefix As String) As List(Of String)
            SyncLock Lines
                Return Lines.Where(Function(l) l.StartsWith(szPrefix)).ToList()
            End SyncLock
        End Function
    End Class

    Protected Sub New()
        ' Writes ECR 1's TerminalConfig row into this till's database and sets it as the global
        ' this-till record that the senders use.
        cGlobal.gblThisEcr = MakeTill(m_szAppPath, NewEcr(1))
    End Sub

    ''' <summary>
    ''' A till on 127.0.0.iIPNo (its ECR number unless given), location 1, licence 1000 + ECR.
    ''' </summary>
    Protected Shared Function NewEcr(iEcrNo As Integer, Optional iIPNo As Integer = 0, Optional iVLan As Integer = 0, Optional iLocation As Integer = 1,
                                     Optional bOnLine As Boolean = True, Optional iLicenceNo As Integer = 0, Optional bMaster As Boolean = False) As cECRRec
        Return New cECRRec With {.EcrNo = iEcrNo, .Description = "Till " & iEcrNo, .IPAddress = "127.0.0." & If(iIPNo = 0, iEcrNo, iIPNo), .BroadcastAddress = "127.255.255.255",
            .VLan = iVLan, .OnLine = bOnLine, .EcrLocation = iLocation, .LicenceNo = If(iLicenceNo = 0, 1000 + iEcrNo, iLicenceNo), .IsMaster = bMaster}
    End Function

    ''' <summary>
    ''' Runs szSQL on the database of the till at szAppPath; this till's database is set again after.
    ''' </summary>
    Protected Function Execute(szAppPath As String, szSQL As String, ParamArray arrValues() As Object) As Integer
        ' The database path is a process-wide global, so it is switched just for this statement;
        ' tests run one at a time because of this.
        cGlobal.gblDatabaseFile = szAppPath & "Epos.db"
        Try
            ' Values bind in order to @p0, @p1 and so on, as the inserts below expect.
            Return New cRecordset().Execute(szSQL, arrValues)
        Finally
            ' Restored in Finally, so this till's database stays current even if the statement
            ' throws.
            cGlobal.gblDatabaseFile = m_szAppPath & "Epos.db"
        End Try
    End Function

    ''' <summary>
    ''' The TrackingMaster rows of the till at szAppPath as "name IsBackup LocalTrack", read on a
    ''' connection of its own, so a job running in this process keeps this till's database.
    ''' </summary>
    Protected Shared Function Tracks(szAppPath As String) As String()
        Dim arrRows As New List(Of String)
        ' Opens its own connection instead of switching the global database path, so it reads
        ' safely while a job runs.
        Using objConn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & szAppPath & "Epos.db"), objCmd As New Mono.Data.Sqlite.SqliteCommand("Select * From TrackingMaster Order By TrackFileName", objConn)
            objConn.Open()
            Using objReader As Mono.Data.Sqlite.SqliteDataReader = objCmd.ExecuteReader()
                Do While objReader.Read()
                    ' For example, a row T1 with IsBackup 1 and LocalTrack 0 reads "T1 1 0";
                    ' ordering by name makes SequenceEqual checks stable.
                    arrRows.Add(objReader("TrackFileName") & " " & objReader("IsBackup") & " " & objReader("LocalTrack"))
                Loop
            End Using
        End Using
        Return arrRows.ToArray()
    End Function

    Protected Sub AddTrack(szAppPath As String, szFolder As String, szName As String, iIsBackup As Integer, iLocalTrack As Integer)
        Execute(szAppPath, "Insert Into TrackingMaster (TrackFileName, IsBackup, LocalTrack, TimeLastStored) Values (@p0, @p1, @p2, @p3)", szName, iIsBackup, iLocalTrack, "2026-12-01 10:00:00")
        ' A Nothing folder gives a row with no file behind it, as the NOFILE case needs.
        If szFolder IsNot Nothing Then WriteTrack(szAppPath, szFolder, szName)
    End Sub

    Protected Shared Sub WriteTrack(szAppPath As String, szFolder As String, szName As String)
        Directory.CreateDirectory(szAppPath & szFolder)
        ' The content "track " plus the name lets tests prove which file was copied.
        File.WriteAllText(TrackFile(szAppPath, szFolder, szName), "track " & szName)
    End Sub

    Protected Shared Function TrackFile(szAppPath As String, szFolder As String, szName As String) As String
        ' For example, the app path, "TrackMaster" and "T1" give TrackMaster/T1.Bin under that
        ' till's folder.
        Return Path.Combine(szAppPath, szFolder, szName & ".Bin")
    End Function

    ''' <summary>
    ''' Platform is fixed at 0; the nine parameters match the order in which MakeTill and AddIRC
    ''' pass their values.
    ''' </summary>
    Private Const ECRCOLUMNS = "(EcrNo, Description, IPAddress, BroadcastAddress, VLan, OnLine, Platform, IsMaster, EcrLocation, LicenceNo) Values (@p0, @p1, @p2, @p3, @p4, @p5, 0, @p6, @p7, @p8)"

    Protected Function MakeTill(szAppPath As String, objEcr As cECRRec) As cECRRec
        ' The folder must exist before Execute opens the database inside it.
        Directory.CreateDirectory(szAppPath)
        Execute(szAppPath, "Insert Into TerminalConfig " & ECRCOLUMNS, objEcr.EcrNo, objEcr.Description, objEcr.IPAddress, objEcr.BroadcastAddress, objEcr.VLan, objEcr.OnLine, objEcr.IsMaster, objEcr.EcrLocation, objEcr.LicenceNo)
        Return objEcr
    End Function

    ''' <summary>
    ''' Lists objEcr in this till's IRC table.
    ''' </summary>
    Protected Sub AddIRC(objEcr As cECRRec)
        Execute(m_szAppPath, "Insert Into IRC " & ECRCOLUMNS, objEcr.EcrNo, objEcr.Description, objEcr.IPAddress, objEcr.BroadcastAddress, objEcr.VLan, objEcr.OnLine, objEcr.IsMaster, objEcr.EcrLocation, objEcr.LicenceNo)
    End Sub

    Protected Function MakePeer(objEcr As cECRRec, Optional bInIRC As Boolean = True) As Peer
        Dim objPeer As New Peer With {.AppPath = m_szRoot & objEcr.IPAddress & Path.DirectorySeparatorChar, .Record = objEcr}
        MakeTill(objPeer.AppPath, objEcr)
        ' With bInIRC False the peer still has its own database but is left out of this till's IRC
        ' table.
        If bInIRC Then AddIRC(objEcr)
        m_arrPeers.Add(objPeer)
        Return objPeer
    End Function

    ''' <summary>
    ''' Starts every peer made so far and returns once each listens.
    ''' </summary>
    Protected Sub StartPeers()
        For Each objPeer As Peer In m_arrPeers
            ' Set by the first output line, which is the signal that the peer is up; later lines
            ' set it again harmlessly.
            Dim objReady As New ManualResetEvent(False)
            Dim objInfo As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PeerTill.exe") & """ """ & objPeer.AppPath & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
            ' Makes Mono map backslashes and letter case in paths, so Windows-style paths still
            ' resolve in the peer.
            objInfo.EnvironmentVariables("MONO_IOMAP") = "all"
            objPeer.Process = New Process With {.StartInfo = objInfo}
            AddHandler objPeer.Process.OutputDataReceived, Sub(sender, e)
                                                                ' A null line marks the end of the stream and is not
                                                                ' logged.
                                                                If e.Data Is Nothing Then Return
                                                                SyncLock objPeer.Lines
                                                                    objPeer.Lines.Add(e.Data)
                                                                End SyncLock
                                                                objReady.Set()
                                                            End Sub
            objPeer.Process.Start()
            objPeer.Process.BeginOutputReadLine()
            ' Peers start one at a time, so a peer that stays silent for 20 seconds fails the test
            ' before the next peer starts.
            Assert.True(objReady.WaitOne(20000), "PeerTill did not start")
        Next
    End Sub

    Protected Function NewSender(eJob As cUDPSender.eIRCJobTypes, szData As String, Optional bDontBroadcastUDP As Boolean = False) As cUDPSender
        ' A MultiReplyTimeOut of 1 keeps the reply waits short.
        Dim objSender As New cUDPSender(m_szAppPath, eJob, szData, cGlobal.gblThisEcr, bDontBroadcastUDP) With {.MultiReplyTimeOut = 1}
        m_arrSenders.Add(objSender)
        Return objSender
    End Function

    ''' <summary>
    ''' Waits up to 20 seconds for bDone.
    ''' </summary>
    Protected Shared Sub WaitFor(bDone As Func(Of Boolean))
        Dim objWatch As Stopwatch = Stopwatch.StartNew()
        ' Polls every 50 ms; the final Assert evaluates the condition again, so a condition met
        ' right at the deadline still passes.
        Do Until bDone() OrElse objWatch.Elapsed.TotalSeconds > 20
            Thread.Sleep(50)
        Loop
        Assert.True(bDone())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each objSender As cUDPSender In m_arrSenders
            ' Sockets close before peers are killed, so nothing is left bound when the next test
            ' starts.
            objSender.CloseSocket()
        Next
        For Each objPeer As Peer In m_arrPeers
            Try
                ' Kill throws for a process that has already exited or was never started, for
                ' example when a test killed it itself; the exception is swallowed so cleanup goes
                ' on.
                objPeer.Process.Kill()
                ' Waiting for exit before deleting releases the peer's files.
                objPeer.Process.WaitForExit()
            Catch ex As Exception

            End Try
        Next
        ' Deletes every till's folder under the root in one recursive call.
        Directory.Delete(m_szRoot, True)
    End Sub
End Class
