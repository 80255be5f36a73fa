Namespace EposComms

''' <summary>
''' A TCP connection to another till.
''' </summary>
Public Class cSocket
    ''' <summary>
    ''' Nothing until Connect succeeds, and Nothing again after Close. The members below catch the
    ''' exception this causes, so Send returns False, Available and RecieveFrom return 0, and
    ''' ConnectedIP returns an empty string.
    ''' </summary>
    Private m_objSocket As Socket = Nothing

    Public Property TimeOutSeconds As Integer = cUDPSender.TIMEOUT_SECONDS

    ''' <summary>
    ''' False when the till does not accept within TimeOutSeconds.
    ''' </summary>
    Public Function Connect(szIP As String, iPort As Integer) As Boolean
        ' Any earlier socket is dropped first, so the same object can connect again and the old
        ' connection does not stay open.
        Close()
        Try
            m_objSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            Dim objResult As IAsyncResult = m_objSocket.BeginConnect(IPAddress.Parse(szIP), iPort, Nothing, Nothing)
            ' The wait is in milliseconds, so 5 seconds waits 5000 ms. A refused connection
            ' appears as an exception from EndConnect, which ends in the Close below.
            If objResult.AsyncWaitHandle.WaitOne(TimeOutSeconds * 1000) Then
                m_objSocket.EndConnect(objResult)
                Return True
            End If
        Catch ex As Exception

        End Try
        ' Reached on a timeout or an error, so a connect still pending is closed and later calls
        ' see no socket.
        Close()
        Return False
    End Function

    ''' <summary>
    ''' True once every byte is sent.
    ''' </summary>
    Public Function Send(arrData() As Byte) As Boolean
        Dim iSent As Integer = 0
        Try
            ' Socket.Send may take fewer bytes than asked, so the loop sends the rest from iSent.
            ' A call that sends nothing ends the loop and gives False.
            Do While iSent < arrData.Length
                Dim iNow As Integer = m_objSocket.Send(arrData, iSent, arrData.Length - iSent, SocketFlags.None)
                If iNow < 1 Then Exit Do
                iSent += iNow
            Loop
        Catch ex As Exception
            Return False
        End Try
        Return iSent >= arrData.Length
    End Function

    Public ReadOnly Property Available As Integer
        Get
            Try
                Return m_objSocket.Available
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns nothing; afterwards the caller must check Available itself to tell arrived bytes
    ''' from a timeout.
    ''' </summary>
    Public Sub WaitForBytes(iTimeOutSeconds As Integer, szAppPath As String)
        Using objWait As New cWaitBytes(szAppPath)
            objWait.Start(m_objSocket, iTimeOutSeconds)
        End Using
    End Sub

    ''' <summary>
    ''' Reads what has arrived, and sets objEndPoint to the till it comes from.
    ''' </summary>
    Public Function RecieveFrom(arrBuff() As Byte, iOffset As Integer, iSize As Integer, eFlags As SocketFlags, ByRef objEndPoint As IPEndPoint) As Integer
        Try
            ' objEndPoint is set before the read, so it still holds the peer when Receive then
            ' fails and 0 is returned, the same value a closed connection gives.
            objEndPoint = m_objSocket.RemoteEndPoint
            Return m_objSocket.Receive(arrBuff, iOffset, iSize, eFlags)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public ReadOnly Property ConnectedIP As String
        Get
            Try
                Return CType(m_objSocket.RemoteEndPoint, IPEndPoint).Address.ToString
            Catch ex As Exception
                Return String.Empty
            End Try
        End Get
    End Property

    Public Sub Close()
        If m_objSocket IsNot Nothing Then
            Try
                m_objSocket.Close()
            Catch ex As Exception

            End Try
            m_objSocket = Nothing
        End If
    End Sub
End Class
End Namespace
