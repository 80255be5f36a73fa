Namespace EposComms

''' <summary>
''' What a till's TCP server shares with the senders: the jobs and answers of cTCPClient2, and the
''' one text encoding of job data, used both ways.
''' </summary>
Public Class cTCPServer2
    ''' <summary>
    ''' Numbered above eIRCJobTypes, whose jobs come to the same TCP port.
    ''' </summary>
    Public Enum IRCJobTypes As Byte
        RemoveAllBackupTracks = 101
        SendBackupTrack = 102
        RemoveBackupTrack = 103
        GetMasterTracksList = 104
        GetMasterTrackFile = 105
    End Enum

    Public Enum IRCStatuses As Byte
        Failed = 0
        Success = 1
    End Enum

    Public Shared Function ConvertStringToByteArray(szData As String) As Byte()
        Return Text.Encoding.UTF8.GetBytes(szData)
    End Function

    Public Shared Function ConvertByteArrayToString(arrData() As Byte) As String
        Return Text.Encoding.UTF8.GetString(arrData)
    End Function
End Class
End Namespace
