Namespace EposComms

Public Class cLog
    Public Enum eLogType
        EposComms
    End Enum

    Private Shared m_objLock As New Object

    ''' <summary>
    ''' Appends a time-stamped line to the log file of eType (EposComms.log) in szAppPath.
    ''' </summary>
    Public Shared Sub Log(szAppPath As String, eType As eLogType, szText As String)
        SyncLock m_objLock
            Try
                File.AppendAllText(szAppPath & eType.ToString & ".log", Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & szText & Environment.NewLine)
            Catch ex As Exception

            End Try
        End SyncLock
    End Sub
End Class
End Namespace
