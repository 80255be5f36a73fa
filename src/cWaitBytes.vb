Namespace EposComms

''' <summary>
''' Waits for bytes to read on a socket.
''' </summary>
Public Class cWaitBytes
    Implements IDisposable
    Private Const POLL_MS = 10
    Private m_szAppPath As String

    Public Sub New(szAppPath As String)
        m_szAppPath = szAppPath
    End Sub

    ''' <summary>
    ''' Returns once bytes wait on objSocket or iTimeOutSeconds have passed.
    ''' </summary>
    Public Sub Start(objSocket As Socket, iTimeOutSeconds As Integer)
        Dim objTimer As New cTimer(iTimeOutSeconds)
        Try
            Do While objSocket.Available < 1
                If objTimer.TimerNowDue Then
                    cLog.Log(m_szAppPath, cLog.eLogType.EposComms, "cWaitBytes no bytes after " & iTimeOutSeconds & " seconds")
                    Exit Do
                End If
                Thread.Sleep(POLL_MS)
            Loop
        Catch ex As Exception

        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
End Namespace
