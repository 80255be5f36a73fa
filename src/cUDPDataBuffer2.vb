Namespace EposComms

''' <summary>
''' One packet in the framing of cUDPSender.CreateSendBuff: job, ECR and VLan bytes, the length of
''' the whole packet in 8 bytes, the data, then ENDMARKER. Over TCP it may arrive in pieces.
''' </summary>
Public Class cUDPDataBuffer2
    Public Enum enumStatusTypes
        OK
        TIMEOUT
        NOTCONNECTED
    End Enum

    Private Const HEADERSIZE = 11
    Private m_arrBuff() As Byte = {}

    Public Property IPAddress As String = String.Empty
    ''' <summary>
    ''' OK once the packet is complete; until then TIMEOUT, unless the reader sets another.
    ''' </summary>
    Public Property Status As enumStatusTypes = enumStatusTypes.TIMEOUT

    Public Sub Reset()
        m_arrBuff = New Byte() {}
        Status = enumStatusTypes.TIMEOUT
    End Sub

    Public Sub AddData(arrData() As Byte)
        Dim iOld As Integer = m_arrBuff.Length
        ReDim Preserve m_arrBuff(iOld + arrData.Length - 1)
        Array.Copy(arrData, 0, m_arrBuff, iOld, arrData.Length)
        If PacketComplete Then Status = enumStatusTypes.OK
    End Sub

    Private ReadOnly Property PacketLength As Long
        Get
            If m_arrBuff.Length < HEADERSIZE Then Return 0
            Return BitConverter.ToInt64(m_arrBuff, 3)
        End Get
    End Property

    Public ReadOnly Property PacketComplete As Boolean
        Get
            Return PacketLength > HEADERSIZE AndAlso m_arrBuff.Length >= PacketLength AndAlso m_arrBuff(PacketLength - 1) = cUDPSender.ENDMARKER
        End Get
    End Property

    Public ReadOnly Property JobCode As cUDPSender.eIRCJobTypes
        Get
            Return m_arrBuff(0)
        End Get
    End Property

    Public ReadOnly Property FromEcr As Integer
        Get
            Return m_arrBuff(1)
        End Get
    End Property

    Public ReadOnly Property VLan As Integer
        Get
            Return m_arrBuff(2)
        End Get
    End Property

    ''' <summary>
    ''' The data bytes alone; empty until the packet is complete.
    ''' </summary>
    Public ReadOnly Property DataArray As Byte()
        Get
            If Not PacketComplete Then Return New Byte() {}
            Dim arrData(PacketLength - HEADERSIZE - 2) As Byte
            Array.Copy(m_arrBuff, HEADERSIZE, arrData, 0, arrData.Length)
            Return arrData
        End Get
    End Property
End Class
End Namespace
