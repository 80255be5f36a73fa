Namespace EposComms

''' <summary>
''' Backup-track jobs sent by TCP to one other till, several on one connection. A request is
''' framed by cUDPSender.CreateSendBuff; the answer, read like a cTCPClientJobs reply, holds its
''' IRCStatuses in the first data byte and its data after it.
''' </summary>
Public Class cTCPClient2
    Private Const TCPPORT = 11000
    Private m_szAppPath As String
    Private m_objThisEcr As cECRRec
    Private m_objJob As New cUDPSender.cTCPClientJobs

    Public Class cJobReply
        Public Status As cTCPServer2.IRCStatuses = cTCPServer2.IRCStatuses.Failed
        Public Data() As Byte = {}
    End Class

    Public Sub New(szAppPath As String, objThisEcr As cECRRec)
        m_szAppPath = szAppPath
        m_objThisEcr = objThisEcr
        m_objJob.m_szAppPath = szAppPath
    End Sub

    Public Function Connect(objEcrRec As cECRRec, iTimeOutMs As Integer) As Boolean
        m_objJob.m_objTCPClient = New cSocket With {.TimeOutSeconds = Math.Ceiling(iTimeOutMs / 1000)}
        Return m_objJob.m_objTCPClient.Connect(objEcrRec.IPAddress, TCPPORT)
    End Function

    Public Sub Disconnect()
        m_objJob.m_objTCPClient.Close()
    End Sub

    ''' <summary>
    ''' The till's answer; Status Failed when the job could not be sent or had no answer.
    ''' </summary>
    Public Function InitJob(eJob As cTCPServer2.IRCJobTypes, szData As String, iTimeOutSeconds As Integer) As cJobReply
        Return DoJob(eJob, cTCPServer2.ConvertStringToByteArray(szData), iTimeOutSeconds)
    End Function

    Private Function DoJob(eJob As cTCPServer2.IRCJobTypes, arrData() As Byte, iTimeOutSeconds As Integer) As cJobReply
        Dim objReply As New cJobReply
        If m_objJob.m_objTCPClient.Send(cUDPSender.CreateSendBuff(m_objThisEcr, arrData, eJob)) Then
            Dim arrAnswer() As Byte = m_objJob.GetReply(iTimeOutSeconds).DataArray
            If arrAnswer.Length > 0 Then
                objReply.Status = arrAnswer(0)
                objReply.Data = arrAnswer.Skip(1).ToArray()
            End If
        End If
        Return objReply
    End Function

    ''' <summary>
    ''' Sends BackupToSend\szName.Bin: its name, SEPERATOR, then its bytes.
    ''' </summary>
    Public Function SendBackupTrack(szName As String) As Boolean
        Dim arrFile() As Byte
        Try
            arrFile = File.ReadAllBytes(m_szAppPath & "BackupToSend\" & szName & ".Bin")
        Catch ex As Exception
            Return False
        End Try
        Dim arrData() As Byte = cTCPServer2.ConvertStringToByteArray(szName & Chr(cUDPSender.SEPERATOR)).Concat(arrFile).ToArray()
        Return DoJob(cTCPServer2.IRCJobTypes.SendBackupTrack, arrData, cUDPSender.TIMEOUT_SECONDS).Status = cTCPServer2.IRCStatuses.Success
    End Function

    Public Function RemoveBackupTrack(szName As String) As Boolean
        Return InitJob(cTCPServer2.IRCJobTypes.RemoveBackupTrack, szName, cUDPSender.TIMEOUT_SECONDS).Status = cTCPServer2.IRCStatuses.Success
    End Function

    ''' <summary>
    ''' The master's own tracks, from its names separated by SEPERATOR; Nothing without an answer.
    ''' </summary>
    Public Function GetMasterTracksList() As List(Of cTrackMasterRec)
        Dim objReply As cJobReply = InitJob(cTCPServer2.IRCJobTypes.GetMasterTracksList, String.Empty, cUDPSender.TIMEOUT_SECONDS)
        If objReply.Status <> cTCPServer2.IRCStatuses.Success Then Return Nothing
        Dim arrNames() As String = cTCPServer2.ConvertByteArrayToString(objReply.Data).Split({Chr(cUDPSender.SEPERATOR)}, StringSplitOptions.RemoveEmptyEntries)
        Return arrNames.Select(Function(szName) New cTrackMasterRec With {.m_szFileName = szName}).ToList()
    End Function

    ''' <summary>
    ''' True once the master's track file szName is written at szLocalPath.
    ''' </summary>
    Public Function GetMasterTrackFile(szName As String, szLocalPath As String) As Boolean
        Dim objReply As cJobReply = InitJob(cTCPServer2.IRCJobTypes.GetMasterTrackFile, szName, cUDPSender.TIMEOUT_SECONDS)
        If objReply.Status <> cTCPServer2.IRCStatuses.Success Then Return False
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(szLocalPath))
            File.WriteAllBytes(szLocalPath, objReply.Data)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
End Namespace
