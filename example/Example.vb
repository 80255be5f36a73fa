' Plays the point-of-sale program that calls this library, and no more: it starts this till from
' its app folder, announces it to the other tills and sends them one track.
'     MONO_IOMAP=all mono Example.exe FOLDER TRACK
Module Example
    Sub Main(args() As String)
        Dim szAppPath As String = Path.GetFullPath(args(0)).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        cGlobal.gblDatabaseFile = szAppPath & "Epos.db"
        Dim objConfig As New cTerminalConfig
        If objConfig.Open("Select * From " & objConfig.TableName, True) AndAlso Not objConfig.EOF Then
            objConfig.LoadEcrRec(szAppPath, cGlobal.gblThisEcr)
        End If
        objConfig.Close()
        If cGlobal.gblThisEcr Is Nothing Then
            Console.Error.WriteLine("No TerminalConfig row in " & cGlobal.gblDatabaseFile)
            Environment.Exit(1)
        End If
        Console.WriteLine("This till: " & cGlobal.gblThisEcr.FormattedDescriptionWithIP)

        Dim objSender As New cUDPSender(szAppPath, cUDPSender.eIRCJobTypes.eIRCInit, String.Empty, cGlobal.gblThisEcr, False)
        objSender.RunJob(Nothing)
        For Each objReply As cUDPDataBuffer2 In objSender.ReplyData
            Dim objTill As New cECRRec
            objTill.DecodePacket(objReply.DataArray)
            Console.WriteLine("Reply from till " & objTill.FormattedDescriptionWithIP & " at " & objReply.IPAddress)
        Next
        Console.WriteLine("SameTerminalOnNetwork: " & objSender.SameTerminalOnNetwork)
        objSender.CloseSocket()

        Console.WriteLine("Sending track " & args(1))
        Call New SendRemoveBackupTrack(szAppPath, args(1), 0).StartSendBackupTrack()
    End Sub
End Module
