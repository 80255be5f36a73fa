Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports EposDatabase

Namespace EposComms

Public Class cUDPSender
    Public Const FILEDATABUFF = 65000
    Public Const TIMEOUT_SECONDS = 6
    Dim m_objSocket As System.Net.Sockets.Socket = Nothing
    Public Const ENDMARKER = 255
    Public Const SEPERATOR = 10
    Private Const NOBYTES_DELAY_TIME = 100
    Private Shared m_objLock As Object = New Object

#Region "Event Definitions"
    Event RunJobComplete(sender As Object, e As RunJobEventArgs)    'When a complete Run of the job is ended.
    Event DataRecieved(ByVal sender As Object, ByVal e As UDPSenderEventArgs)   'When a relies is recieved.
#End Region
    Private m_iPort As Integer
    Private m_iBindPort As Integer
    Private m_eJobCode As eIRCJobTypes  'What type of Ecr job is being set.
    Private m_objEcrEndPoint As IPEndPoint     'Enderpoint of the ECR that is being talked to.
    Private m_szData As String   'Data for the message
    Private m_objThisEcr As cECRRec     'The ecr that is being sent from.
    Private m_objVLanEcr As cECRRec = Nothing     'This ecr with the VLan given to RunJob(ECRRec, iVlan).
    Private m_lReplys As Long           'Var to store how many replys have been been recieved back
    Private m_bDontBroadcastUDP As Boolean      'Do we want to send the UDP there will be TCP sent to terminals instead
    Private m_szAppPath As String = String.Empty
    Private m_eLogType As cLog.eLogType = cLog.eLogType.EposComms
    Private m_objTCPToEcr As cECRRec = Nothing
    Private m_bLocationOnly As Boolean
    Private m_bIncludeThisEcr As Boolean = False
    Private m_iSameTerminalOnNetwork As Integer = 0
    Private m_iSameLicenceOnNetwork As Integer = 0
    Private m_objJobResponse As EposComms.cUDPDataBuffer2 = Nothing
    Private m_objFoundTerminal As cECRRec = Nothing

    'Constructor
    'Param - IRC Job to be performed
    'Param - Data to be transfered
    'Param - This ecr record for this terminal
    'Param - Are we bradcasting this on UDP or sending it from the terminals using TCP
    Public Sub New(ByVal szAppPath As String, eIRCJob As eIRCJobTypes, szData As String, objThisEcr As cECRRec, bDontBroadcastUDP As Boolean, Optional lSendPort As Integer = 11000, Optional lListenPort As Integer = 12000)
        m_objThisEcr = objThisEcr
        m_iPort = lSendPort
        m_iBindPort = lListenPort
        InitSocket()        'Init the socket
        'Copy in the varible values.....
        m_eJobCode = eIRCJob
        m_szData = szData
        m_lReplys = 0
        m_bDontBroadcastUDP = bDontBroadcastUDP
        m_szAppPath = szAppPath
    End Sub

    ''' <summary>
    ''' Set only by a successful eFindTerminal run and cleared at the start of each one.
    ''' </summary>
    Public ReadOnly Property FoundTerminal() As cECRRec
        Get
            Return m_objFoundTerminal
        End Get
    End Property


    'Property Data - The data that is to be sent
    Public Property Data() As String
        Get
            Return m_szData
        End Get
        Set(ByVal value As String)
            m_szData = value
        End Set
    End Property

    Public Property IgnoreVlan() As Boolean
    Public ReadOnly Property Replys As Long
        Get
            Return m_lReplys
        End Get
    End Property


    'Public FUnction SendData
    'This is to be used for senign UDP data straight fromthe same UDP port as it is listeing on.
    Public Function SendData(ByVal eJobCode As EposComms.cUDPSender.eIRCJobTypes, szData As String, szIP As String) As Boolean
        Return DataTransmit(eJobCode, szData, szIP)
    End Function
    ''' <summary>
    ''' Uses the job code given to the constructor.
    ''' </summary>
    Public Function SendData(szData As String, objRemoteIPEndPoint As System.Net.IPEndPoint) As Boolean
        Return DataTransmit(Me.m_eJobCode, szData, objRemoteIPEndPoint)
    End Function

    'Create a buffer to send in chunks
    Public Shared Function CreateSendBuff(objThisEcr As cECRRec, arrDataBuff() As Byte, ByVal eJobCode As EposComms.cUDPSender.eIRCJobTypes) As Byte()
        Dim lECRNo As Integer = 0
        Dim lVLAN As Integer = 0
        If objThisEcr IsNot Nothing Then
            lECRNo = objThisEcr.EcrNo
            lVLAN = objThisEcr.VLan
        End If

        ' The header keeps one byte per number, so ECR numbers and VLANs above 255 are all sent as
        ' 255, the same value as ENDMARKER. Terminal 300 and terminal 255 look alike to the
        ' receiver.
        If lECRNo > ENDMARKER Then
            lECRNo = ENDMARKER
        End If
        If lVLAN > ENDMARKER Then
            lVLAN = ENDMARKER
        End If

        Dim lDataSize As Long = arrDataBuff.Length      'Actual data size
        Dim lLengthFieldSize As Long = 8                'Size of lenght field - Fixed
        Dim lHeadderSize As Long = 3                    'Size of headder - FIxed    -1st byte, is eEpos job code. 2nd byte, is the Ecr Number.
        Dim arrLengthDataBuff() As Byte = New Byte(lLengthFieldSize - 1) {}      'Buff to hold the lenght characters
        Dim arrSendDataBuff() As Byte         'Buff to send
        ' The length written is the whole packet, not the data alone. For 10 data bytes: 3 header
        ' + 8 length + 10 data + 1 end marker = 22, so the field holds 22 and the buffer is 22
        ' bytes long.
        Dim lDataToSendSize As Long = lHeadderSize + lLengthFieldSize + lDataSize + 1        '1 for the end marker. So header +lenght + data + .... endmarker   (#define)

        arrLengthDataBuff = BitConverter.GetBytes(lDataToSendSize)     'Fill in the lenght buff
        ReDim arrSendDataBuff(lDataToSendSize - 1)       'Create the buff to send with the right size
        arrSendDataBuff(0) = eJobCode       'Fill in the header byte
        arrSendDataBuff(1) = lECRNo
        ' Storing a negative VLAN in a Byte overflows; the catch writes 0 in its place.
        Try
            arrSendDataBuff(2) = lVLAN
        Catch ex As Exception
            arrSendDataBuff(2) = 0
        End Try

        Array.Copy(arrLengthDataBuff, 0, arrSendDataBuff, lHeadderSize, arrLengthDataBuff.Length)       'Add the Lenght Field
        Array.Copy(arrDataBuff, 0, arrSendDataBuff, lLengthFieldSize + lHeadderSize, lDataSize)         'Now all that is left is to add the data
        arrSendDataBuff(lDataToSendSize - 1) = ENDMARKER        'ENdMarker
        CreateSendBuff = arrSendDataBuff       'Send as a UDP packet the complete packet of data as above.

    End Function

    ''Transmit
    'Param - The data to transmit
    'Return - True if the data was sent, else false
    'Purpose - Transmit the Ecr Record
    Private Function TransmitSales(szData As String, szIP As String) As Boolean
        Dim lSent As Integer           'Count of number of bytes sent
        Dim lTotalSent As Integer = 0  'Total number of bytes sent so far
        'Go through updating the data
        If szData Is Nothing Then szData = String.Empty

        'Create the buffer to send the data
        Dim arrSendBuff() As Byte
        Try
            m_objEcrEndPoint = New IPEndPoint(IPAddress.Parse(szIP), m_iPort)
        Catch ex As Exception
            TransmitSales = False
            Exit Function
        End Try


        arrSendBuff = cTCPServer2.ConvertStringToByteArray(szData)


        ' As in DataTransmit, a datagram goes whole or not at all, so any throw ends the loop as a
        ' failure.
        Do While lTotalSent < arrSendBuff.Length        'Go through sending the bytes (This shouldnt be inside the file lock though as there may be data that is locked as well !)
            Try
                lSent = m_objSocket.SendTo(arrSendBuff, 0, arrSendBuff.Length, System.Net.Sockets.SocketFlags.None, m_objEcrEndPoint)
            Catch ex As Exception
                lSent = 0
            End Try
            If lSent < 1 Then Exit Do
            lTotalSent += lSent
        Loop
        If lTotalSent >= arrSendBuff.Length Then        'We've send all of the data
            TransmitSales = True
            Exit Function
        End If
        TransmitSales = False
        'End of Sub
    End Function


#Region "TransmitData"
    ''Transmit
    'Param - The data to transmit
    'Return - True if the data was sent, else false
    'Purpose - Transmit the Ecr Record
    Private Function DataTransmit(eJobCode As EposComms.cUDPSender.eIRCJobTypes, szData As String, szIP As String) As Boolean
        Dim lSent As Integer = 0  'Count of number of bytes sent
        Dim lTotalSent As Integer = 0  'Total number of bytes sent so far
        'Go through updating the data
        If szData Is Nothing Then szData = String.Empty

        'Create the buffer to send the data
        Dim arrDataBuff() As Byte
        Dim arrSendBuff() As Byte
        Try
            m_objEcrEndPoint = New IPEndPoint(IPAddress.Parse(szIP), m_iPort)
        Catch ex As Exception
            DataTransmit = False
            Exit Function
        End Try


        arrDataBuff = cTCPServer2.ConvertStringToByteArray(szData)
        ' After RunJob(ECRRec, iVlan) the header carries that VLAN instead of this ECR's.
        If m_objVLanEcr IsNot Nothing Then
            arrSendBuff = CreateSendBuff(m_objVLanEcr, arrDataBuff, eJobCode)		'Buff to send
        Else
            arrSendBuff = CreateSendBuff(m_objThisEcr, arrDataBuff, eJobCode)		'Buff to send
        End If

        ' A datagram is sent whole or not at all, so this loop normally runs once. A throw counts
        ' as failure, including the one after CloseSocket. IPv4 UDP carries at most 65507 bytes,
        ' so data over 65507 − 12 = 65495 bytes cannot fit one framed datagram, and the send
        ' fails.
        Do While lTotalSent < arrSendBuff.Length        'Go through sending the bytes (This shouldnt be inside the file lock though as there may be data that is locked as well !)
            Try
                lSent = m_objSocket.SendTo(arrSendBuff, 0, arrSendBuff.Length, System.Net.Sockets.SocketFlags.None, m_objEcrEndPoint)
            Catch ex As Exception
                lSent = 0
            End Try
            If lSent < 1 Then Exit Do
            lTotalSent += lSent
        Loop
        If lTotalSent >= arrSendBuff.Length Then        'We've send all of the data
            ' The log line holds the full data text.
            cLog.Log(Me.m_szAppPath, m_eLogType, "DataTransmit To: " & szIP & " DATA: " & szData & " JOB: " & eJobCode & " OK")
            DataTransmit = True
            Exit Function
        Else
            cLog.Log(Me.m_szAppPath, m_eLogType, "DataTransmit To: " & szIP & " DATA: " & szData & " JOB: " & eJobCode & " FAIL")
            DataTransmit = False
        End If
        'End of Sub
    End Function

    'Private function - For transmitting a buffer of data
    'Param - The data to be transmitted
    Private Function DataTransmit(eJobCode As EposComms.cUDPSender.eIRCJobTypes, szData As String, objEndPoint As System.Net.IPEndPoint) As Boolean
        Dim lSent As Integer = 0           'Count of number of bytes sent
        Dim lTotalSent As Integer = 0  'Total number of bytes sent so far
        'Go through updating the data
        If szData Is Nothing Then szData = String.Empty
        Dim arrDataBuff() As Byte = cTCPServer2.ConvertStringToByteArray(szData)     'Buff to send
        'Create the buffer to send the data
        Dim arrSendBuff() As Byte = CreateSendBuff(m_objThisEcr, arrDataBuff, eJobCode)           'Buff to send
        Do While lTotalSent < arrSendBuff.Length        'Go through sending the bytes (This shouldnt be inside the file lock though as there may be data that is locked as well !)
            Try
                lSent = m_objSocket.SendTo(arrSendBuff, 0, arrSendBuff.Length, System.Net.Sockets.SocketFlags.None, objEndPoint)
            Catch ex As Exception
                lSent = 0
            End Try
            If lSent < 1 Then Exit Do
            lTotalSent += lSent
        Loop
        If lTotalSent >= arrSendBuff.Length Then        'We've send all of the data
            DataTransmit = True
        Else
            DataTransmit = False
        End If
        'End of Sub
    End Function
#End Region

    Public Function SendSales(objTransItem As cTransItem) As Boolean

        Dim szData As String = String.Empty

        If szData.Length > 0 Then
            If m_bDontBroadcastUDP Then
                'Ok, send to all the terminals using TCP
                Dim objIRCFile As New cIRCFile
                Dim objHash As Hashtable = objIRCFile.GetCache(True)
                Dim objEntry As DictionaryEntry
                If objHash IsNot Nothing Then
                    Dim objEnumerator As IDictionaryEnumerator = objHash.GetEnumerator
                    Do While objEnumerator.MoveNext
                        objEntry = objEnumerator.Current
                        'Now pass the subroutine the hashcode stuff and recache
                        Dim ecrDest As cECRRec = objEntry.Value
                        Dim bSend As Boolean = False
                        If ecrDest IsNot Nothing Then
                            If ecrDest.OnLine = True Then bSend = True
                            If ecrDest.EcrNo <> m_objThisEcr.EcrNo Then bSend = True
                        End If
                        If bSend = True Then
                            Return TransmitSales(szData, ecrDest.IPAddress)
                        End If
                    Loop
                End If
            Else
                'Do a simple broadcast 
                Return TransmitSales(szData, m_objThisEcr.BroadcastAddress)
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Each RunJob starts here, so Replys counts only that run's replies. DoRunJob also resets
    ''' it for the init and config-change jobs.
    ''' </summary>
    Private Sub ClearReplys()
        m_arrReplys.Clear()
        m_lReplys = 0
        m_iSameTerminalOnNetwork = 0
        m_iSameLicenceOnNetwork = 0
    End Sub

    'Dont use UDP but do a TCP into a terminals IP
    Public Sub RunJobTCP(ByVal bOnThread As Boolean, eLogType As cLog.eLogType, bLocationOnly As Boolean, bIncludeThisEcr As Boolean)
        m_eLogType = eLogType
        m_bLocationOnly = bLocationOnly
        m_objTCPToEcr = Nothing
        m_bIncludeThisEcr = bIncludeThisEcr
        If bOnThread Then
            'Call things off in a new thread....
            Dim objThread As New System.Threading.Thread(AddressOf DoProcessTCP) With {.Name = "cUDPSender.RunJobTCP", .Priority = System.Threading.ThreadPriority.Lowest}
            Try
                ' A failed thread start is swallowed, so the job then does not run and nothing is
                ' reported.
                objThread.Start()
            Catch ex As Exception

            End Try
        Else    'Run the job immediately
            DoProcessTCP()
        End If

    End Sub

    ''' <summary>
    ''' The lock is Shared, so only one DoProcessTCP runs at a time across all instances. Each
    ''' chosen terminal gets its own cTCPClientJobs thread to port 11000, whatever send port the
    ''' constructor got, with a 5-second timeout and 2 tries. All are started before any is waited
    ''' on, so the waits overlap. The UDP socket is closed at the end.
    ''' </summary>
    Private Sub DoProcessTCP()
        SyncLock m_objLock
            Dim objIRCFile As New cIRCFile

            Dim hashAllIRCEcrs As Hashtable = objIRCFile.GetAllIRCCache(True)


            Dim objEntry As DictionaryEntry
            Dim ecrDest As cECRRec
            Dim arrData() As Byte = cTCPServer2.ConvertStringToByteArray(m_szData)
            Dim arrBuff() As Byte = CreateSendBuff(Me.m_objThisEcr, arrData, Me.m_eJobCode)

            Dim arrTCPClientJobs As New ArrayList

            ' LF becomes "||" only in the log text, which keeps multi-line data such as
            ' FormatSetPLUStockData output on one log line. m_szData must not be Nothing here.
            Dim szLogData As String = m_szData.Replace(vbLf, "||")

            cLog.Log(m_szAppPath, m_eLogType, "In DoProcessTCP JOB: " & m_eJobCode & " Data: " & szLogData)

            If m_objTCPToEcr Is Nothing Then       'Do it for all the Ecrs on the same location as this one.
                'Do each terminal off a new call
                Dim bOK As Boolean
                If hashAllIRCEcrs IsNot Nothing Then
                    For Each objEntry In hashAllIRCEcrs
                        ecrDest = objEntry.Value
                        If ecrDest IsNot Nothing Then
                            cLog.Log(m_szAppPath, m_eLogType, "In DoProcessTCP Check ECR: " & ecrDest.FormattedDescriptionWithIP)
                            If ecrDest.OnLine = True Then
                                If m_bLocationOnly = True Then
                                    If ecrDest.EcrLocation <> m_objThisEcr.EcrLocation Then 'Not at the same Epos System
                                        bOK = False
                                    Else
                                        bOK = True
                                    End If
                                Else
                                    bOK = True
                                End If
                                If bOK Then
                                    cLog.Log(m_szAppPath, m_eLogType, "In DoProcessTCP OK True")
                                    ' This ECR is sent to only when bIncludeThisEcr is set.
                                    ' Otherwise a terminal must differ in ECR number and IP and
                                    ' not be on loopback.
                                    Dim bSkip As Boolean = True
                                    If m_bIncludeThisEcr = True Then bSkip = False
                                    If ecrDest.EcrNo <> m_objThisEcr.EcrNo Then
                                        If ecrDest.IPAddress <> m_objThisEcr.IPAddress Then
                                            If ecrDest.IPAddress <> "127.0.0.1" Then bSkip = False
                                        End If
                                    End If

                                    If bSkip = False Then
                                        cLog.Log(m_szAppPath, m_eLogType, "In DoProcessTCP Processing For: " & ecrDest.FormattedDescriptionWithIP)

                                        Dim objThread As New cTCPClientJobs()
                                        objThread.Start(m_szAppPath, ecrDest.IPAddress, 11000, arrBuff, 5, ecrDest.EcrNo, 2, m_eLogType)
                                        arrTCPClientJobs.Add(objThread)
                                    End If
                                Else
                                    cLog.Log(m_szAppPath, m_eLogType, "In DoProcessTCP Not OK For: " & ecrDest.FormattedDescriptionWithIP)
                                End If
                            Else
                                cLog.Log(m_szAppPath, m_eLogType, "ECR : " & ecrDest.EcrNo & " OFFLine")
                            End If
                        Else
                            cLog.Log(m_szAppPath, m_eLogType, "ECR NULL")
                        End If
                    Next
                End If
                objIRCFile.Close()
                objIRCFile = Nothing
            Else
                cLog.Log(m_szAppPath, m_eLogType, "In DoProcessTCP Processing For: " & m_objTCPToEcr.FormattedDescriptionWithIP)

                Dim objThread As New cTCPClientJobs()
                m_objJobResponse = objThread.SendAndWaitReply(m_szAppPath, m_objTCPToEcr.IPAddress, 11000, arrBuff, 5, m_objTCPToEcr.EcrNo, 2, m_eLogType)
            End If


            If arrTCPClientJobs.Count > 0 Then

                For Each objThread As cTCPClientJobs In arrTCPClientJobs
                    ' Each wait is bounded by that job's timeout, so a slow job is logged as not
                    ' complete while its thread may still finish afterwards.
                    If objThread.WaitForComplete = False Then
                        cLog.Log(m_szAppPath, m_eLogType, "Client Did not Complete For: " & objThread.m_szTOIP & " Data: " & m_szData)
                    End If
                Next
                arrTCPClientJobs.Clear()
            End If
            CloseSocket()
        End SyncLock
    End Sub

    'This version gets a list of ecrs from the THIS ECR table and sends this data to each terminal on the network....
    'Must call the close socket function to shut the socket after the instance of this object has finished!
    Public Function RunJobForTerminals(ByVal bOnThread As Boolean, eLogType As cLog.eLogType, bLocationOnly As Boolean) As Boolean
        m_eLogType = eLogType
        m_bLocationOnly = bLocationOnly
        m_bDontBroadcastUDP = True

        If bOnThread Then
            'Call things off in a new thread....
            Try
                Dim objThread As New System.Threading.Thread(AddressOf RunJobForTerminalsProc)
                objThread.Start()
                Return True
            Catch ex As Exception
                Return False
            End Try
        Else    'Run the job immediately
            RunJobForTerminals = RunJob(Nothing)
            Me.CloseSocket()
        End If
    End Function
    Private Sub RunJobForTerminalsProc()
        RunJob(Nothing)
        Me.CloseSocket()
    End Sub

    Public Function RunJob(szIP As String, objECRRec As cECRRec) As Boolean
        ClearReplys()
        RunJob = DoRunJob(szIP, objECRRec, MultiReplyTimeOut)
    End Function

    Public Property SendToAllTerminals() As Boolean


    'If nothing is passed then do the MULTI CASTSend a buffer of data by UDP  
    Public Function RunJob(ECRRec As cECRRec, iVlan As Integer) As Boolean
        Dim objNewECRRec As cECRRec = Nothing
        If ECRRec IsNot Nothing Then
            objNewECRRec = ECRRec.CreateCopy
            objNewECRRec.VLan = iVlan
        End If
        If m_objThisEcr IsNot Nothing Then
            m_objVLanEcr = m_objThisEcr.CreateCopy
            m_objVLanEcr.VLan = iVlan
        End If

        Return RunJob(objNewECRRec)
    End Function

    ''' <summary>
    ''' With a record, sends only to that terminal. Without one, terminal-by-terminal mode
    ''' (m_bDontBroadcastUDP) sends to each terminal from GetAllIRCCache and succeeds if DoRunJob
    ''' succeeded for at least one. Otherwise it broadcasts to this ECR's broadcast address.
    ''' RunJobComplete is raised after every path.
    ''' </summary>
    Public Function RunJob(ECRRec As cECRRec) As Boolean
        ClearReplys()
        Dim bReturn As Boolean = False

        If ECRRec IsNot Nothing Then
            bReturn = DoRunJob(ECRRec.IPAddress, ECRRec, MultiReplyTimeOut)
        Else
            '1. if m_bDontBroadcastUDP is true then go through each terminal in the location and send to them (return true if one is succesful)
            '2. if m_bDontBroadcastUDP is false then get broadcast address and send to that.

            Dim bRunBroadCastTOThisTerminal As Boolean = False
            Select Case m_eJobCode
                Case eIRCJobTypes.eIRCInit
                    bRunBroadCastTOThisTerminal = True
                Case eIRCJobTypes.eIRCInitNoReply
                    bRunBroadCastTOThisTerminal = True
            End Select
            If Me.m_bDontBroadcastUDP Then
                Dim iTerminalCount As Integer = 0
                Dim objIRCFile As New cIRCFile
                Dim objHash As Hashtable = objIRCFile.GetAllIRCCache(True)
                ' Init jobs also go to the broadcast address first, so terminals missing from the
                ' cache still receive them; the result of that send is not used.
                If bRunBroadCastTOThisTerminal AndAlso m_objThisEcr IsNot Nothing Then
                    DoRunJob(m_objThisEcr.BroadcastAddress, ECRRec, MultiReplyTimeOut)
                End If

                If objHash IsNot Nothing AndAlso objHash.Count > 0 Then
                    Dim objEntry As DictionaryEntry
                    Dim ecrDest As cECRRec
                    Dim objEnumerator As IDictionaryEnumerator = objHash.GetEnumerator
                    Do While objEnumerator.MoveNext
                        objEntry = objEnumerator.Current
                        'Now pass the subroutine the hashcode stuff and recache
                        ecrDest = objEntry.Value
                        If ecrDest IsNot Nothing Then
                            Dim bOK As Boolean = False
                            ' SendToAllTerminals includes this terminal itself. Otherwise a
                            ' terminal is skipped if it shares this ECR's number or IP address or
                            ' is on loopback. m_bLocationOnly then narrows the list to the same
                            ' EcrLocation either way.
                            If SendToAllTerminals = True Then
                                bOK = True
                            ElseIf ecrDest.EcrNo <> m_objThisEcr.EcrNo Then
                                If ecrDest.IPAddress <> m_objThisEcr.IPAddress Then
                                    If ecrDest.IPAddress <> "127.0.0.1" Then
                                        bOK = True
                                    End If
                                End If
                            End If
                            If bOK Then
                                If m_bLocationOnly Then
                                    If ecrDest.EcrLocation <> m_objThisEcr.EcrLocation Then 'Not at the same Epos System
                                        bOK = False
                                    Else
                                        bOK = True
                                    End If
                                Else
                                    bOK = True
                                End If
                            End If

                            If bOK Then
                                ' For init jobs each terminal may wait about 2 seconds for its
                                ' reply, so 10 silent terminals add roughly 20 seconds.
                                If DoRunJob(ecrDest.IPAddress, ecrDest, 2) Then
                                    iTerminalCount += 1
                                End If

                            End If
                        End If
                    Loop
                    If iTerminalCount > 0 Then bReturn = True
                End If
            Else
                'Do a simple broadcast 
                If m_objThisEcr IsNot Nothing Then
                    If bRunBroadCastTOThisTerminal Then
                        Dim objIRCFile As New cIRCFile
                        Dim objHash As Hashtable = objIRCFile.GetAllIRCCache(True)
                        If objHash IsNot Nothing AndAlso objHash.Count > 0 Then
                            Dim objEntry As DictionaryEntry
                            Dim ecrDest As cECRRec
                            Dim objEnumerator As IDictionaryEnumerator = objHash.GetEnumerator
                            Do While objEnumerator.MoveNext
                                objEntry = objEnumerator.Current
                                'Now pass the subroutine the hashcode stuff and recache
                                ecrDest = objEntry.Value
                                If ecrDest IsNot Nothing Then
                                    If ecrDest.EcrNo <> m_objThisEcr.EcrNo Then
                                        If ecrDest.IPAddress <> m_objThisEcr.IPAddress Then
                                            If ecrDest.IPAddress <> "127.0.0.1" Then
                                                ' Init jobs are unicast to each other terminal
                                                ' without reading replies. Any replies stay queued
                                                ' on the socket and are read by the broadcast wait
                                                ' below.
                                                DoRunJob(ecrDest.IPAddress, ecrDest, 0)
                                            End If
                                        End If
                                    End If
                                End If
                            Loop
                        End If
                    End If
                    ' In broadcast mode only this broadcast decides the result.
                    bReturn = DoRunJob(m_objThisEcr.BroadcastAddress, ECRRec, MultiReplyTimeOut)
                End If
            End If
        End If
        'Now all the code is run, and we can detect if there are terminals that have the same This Terminal ECR number as this one....
        RaiseEvent RunJobComplete(Me, New RunJobEventArgs)
        RunJob = bReturn
    End Function

    ''' <summary>
    ''' Holds the clashing ECR number from the last reply read, 0 when there is none.
    ''' </summary>
    Public ReadOnly Property SameTerminalOnNetwork() As Integer
        Get
            SameTerminalOnNetwork = m_iSameTerminalOnNetwork
        End Get
    End Property
    Public ReadOnly Property SameLicenceOnNetwork() As Integer
        Get
            SameLicenceOnNetwork = m_iSameLicenceOnNetwork
        End Get
    End Property
    ''' <summary>
    ''' Holds the last reply read by DoRunJob; cleared at the start of each DoRunJob.
    ''' </summary>
    Public ReadOnly Property JobResponse() As cUDPDataBuffer2
        Get
            JobResponse = m_objJobResponse
        End Get
    End Property
    ''' <summary>
    ''' Sends m_szData, or this ECR's own record for the init, config-change and get-terminals jobs,
    ''' to szIP and decides success per job. Some jobs only need the send to work, some need one
    ''' reply with Status OK, and the multi-reply jobs need at least one reply. ECRRec Nothing marks
    ''' a broadcast and waits for all replies; otherwise it waits for one.
    ''' </summary>
    Private Function DoRunJob(szIP As String, ECRRec As cECRRec, iTimeOutSeconds As Integer) As Boolean
        Dim szCacheData As String
        m_objJobResponse = Nothing
        Select Case m_eJobCode
            Case EposComms.cUDPSender.eIRCJobTypes.eFindTerminal
                m_objFoundTerminal = Nothing
                Dim lEcrNo As Long = 0
                Try
                    lEcrNo = CLng(m_szData)
                Catch ex As Exception

                End Try
                ' m_szData must parse to a positive ECR number; anything else returns False
                ' without sending.
                If lEcrNo > 0 Then
                    If Me.SendData(m_eJobCode, m_szData, szIP) = True Then
                        m_objJobResponse = GetReply(2)
                        If m_objJobResponse IsNot Nothing Then
                            If m_objJobResponse.Status = cUDPDataBuffer2.enumStatusTypes.OK Then
                                Dim objRec As New cECRRec
                                objRec.DecodePacket(m_objJobResponse.DataArray)
                                ' Only a reply decoding to the requested ECR number counts as
                                ' found; FoundTerminal stays Nothing otherwise.
                                If objRec.EcrNo = lEcrNo Then
                                    Me.m_objFoundTerminal = objRec
                                    Return True
                                End If
                            End If
                        End If
                    End If
                End If
                Return False


            Case EposComms.cUDPSender.eIRCJobTypes.eHelpCall      'All other Data is just send to the specified ECR
                DoRunJob = SendData(m_eJobCode, m_szData, szIP)

            Case EposComms.cUDPSender.eIRCJobTypes.eSimulateTrans      'All other Data is just send to the specified ECR
                DoRunJob = SendData(m_eJobCode, m_szData, szIP)

            Case EposComms.cUDPSender.eIRCJobTypes.eHelpCallAcknoledged      'All other Data is just send to the specified ECR
                DoRunJob = SendData(m_eJobCode, m_szData, szIP)

            Case EposComms.cUDPSender.eIRCJobTypes.eHelpCallCancel      'All other Data is just send to the specified ECR
                DoRunJob = SendData(m_eJobCode, m_szData, szIP)

            Case EposComms.cUDPSender.eIRCJobTypes.eIRCInit
                Dim objTrackingMaster As New cTrackingMaster      'Now get last update time for this Data alone....
                ' LastTableStoredTime is stamped before TCPSendString so the outgoing record
                ' carries the latest value.
                m_objThisEcr.LastTableStoredTime = objTrackingMaster.MaxTime("TimeLastStored", "LocalTrack=0 AND IsBackup=0")
                szCacheData = m_objThisEcr.TCPSendString()
                If (SendData(m_eJobCode, szCacheData, szIP)) Then
                    System.Threading.Thread.Sleep(200)		'Need a small pause be for reading replys to let some on come back.. (Otherwise first is sometimes missed on TCP)
                    Me.m_lReplys = 0
                    If ECRRec Is Nothing Then       'Multicast
                        Me.m_lReplys += Me.GetMultiReply(0, iTimeOutSeconds)
                    Else
                        ' A timeout of 0 sends to one terminal without reading its reply. RunJob
                        ' uses this when it unicasts ahead of a broadcast.
                        If iTimeOutSeconds > 0 Then
                            Me.m_lReplys += Me.GetMultiReply(1, iTimeOutSeconds)
                        End If
                    End If

                    If Me.m_lReplys > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If

            Case EposComms.cUDPSender.eIRCJobTypes.eBroadCastConfigChange
                Dim objTrackingMaster As New cTrackingMaster      'Now get last update time for this Data alone....
                m_objThisEcr.LastTableStoredTime = objTrackingMaster.MaxTime("TimeLastStored", "LocalTrack=0 AND IsBackup=0")
                szCacheData = m_objThisEcr.TCPSendString()
                If (SendData(m_eJobCode, szCacheData, szIP)) Then
                    Me.m_lReplys = 0
                    If ECRRec Is Nothing Then       'Multicast
                        Me.m_lReplys += Me.GetMultiReply(0, iTimeOutSeconds)
                    Else
                        Me.m_lReplys += Me.GetMultiReply(1, iTimeOutSeconds)
                    End If
                    If Me.m_lReplys > 0 Then
                        Return True
                    Else
                        Return False
                    End If

                Else
                    Return False
                End If

            Case EposComms.cUDPSender.eIRCJobTypes.eGetTerminals

                szCacheData = m_objThisEcr.TCPSendString()
                If (SendData(m_eJobCode, szCacheData, szIP)) Then

                    If ECRRec Is Nothing Then       'Multicast
                        Me.m_lReplys += Me.GetMultiReply(0, iTimeOutSeconds)
                    Else
                        Me.m_lReplys += Me.GetMultiReply(1, iTimeOutSeconds)
                    End If
                    If Me.m_lReplys > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If

            Case EposComms.cUDPSender.eIRCJobTypes.eGetVLans
                ' The VLAN number is sent as its text form.
                szCacheData = m_objThisEcr.VLan
                If (SendData(m_eJobCode, szCacheData, szIP)) Then

                    If ECRRec Is Nothing Then       'Multicast
                        Me.m_lReplys += Me.GetMultiReply(0, iTimeOutSeconds)
                    Else
                        Me.m_lReplys += Me.GetMultiReply(1, iTimeOutSeconds)
                    End If
                    If Me.m_lReplys > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If


            Case EposComms.cUDPSender.eIRCJobTypes.eStartCheckStockNetUpdates      'All other Data is just send to the specified ECR
                DoRunJob = SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eIRCBackupHasBacomeMaster
                If SendData(m_eJobCode, m_szData, szIP) Then
                    If ECRRec Is Nothing Then       'Multicast
                        Me.m_lReplys += Me.GetMultiReply(0, iTimeOutSeconds)
                    Else
                        Me.m_lReplys += Me.GetMultiReply(1, iTimeOutSeconds)
                    End If
                    If Me.m_lReplys > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If

            Case eIRCJobTypes.eIRCBroadcastNextNo
                DoRunJob = SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eIRCBroadcastTableTabSeqNo
                DoRunJob = SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eDisableTimedEvent
                DoRunJob = SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eBroadCastMasterChange
                DoRunJob = SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eRemovePosFromIRC
                DoRunJob = SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eEOD
                If SendData(m_eJobCode, m_szData, szIP) Then
                    ' End of day waits up to 30 seconds for its reply; any status other than OK
                    ' leaves the result False.
                    m_objJobResponse = GetReply(30)
                    If m_objJobResponse.Status = cUDPDataBuffer2.enumStatusTypes.OK Then
                        DoRunJob = True
                    End If
                Else
                    DoRunJob = False
                End If

            Case EposComms.cUDPSender.eIRCJobTypes.eIRCInitNoReply

                Dim objTrackingMaster As New cTrackingMaster      'Now get last update time for this Data alone....
                m_objThisEcr.LastTableStoredTime = objTrackingMaster.MaxTime("TimeLastStored", "LocalTrack=0 AND IsBackup=0")
                szCacheData = m_objThisEcr.TCPSendString()
                DoRunJob = SendData(m_eJobCode, szCacheData, szIP)

            Case EposComms.cUDPSender.eIRCJobTypes.eIRCSetItemEnabledDisabled
                DoRunJob = SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eIRCSetPluStock      'All other Data is just send to the specified ECR
                DoRunJob = SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eIRCSetPluStockAdvanced      'All other Data is just send to the specified ECR
                DoRunJob = SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eSetFoodWaitingTime
                DoRunJob = SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eRefreshAfterFile
                DoRunJob = SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eIRCSetExchRate
                DoRunJob = SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eIRCSetClerkDevice
                DoRunJob = SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eIRCSetClerkSettings
                DoRunJob = SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eSetTableEnabledDisabled      'All other Data is just send to the specified ECR
                DoRunJob = SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eLocalRecache      'All other Data is just send to the specified ECR
                If SendData(m_eJobCode, m_szData, szIP) Then
                    ' These jobs wait up to 6 seconds for one reply and succeed only on Status OK.
                    ' A timeout gives False, and the reply stays in JobResponse.
                    m_objJobResponse = GetReply(TIMEOUT_SECONDS)
                    If m_objJobResponse.Status = cUDPDataBuffer2.enumStatusTypes.OK Then
                        Return True
                    End If
                    Return False
                Else
                    Return False
                End If

            Case eIRCJobTypes.eSetSessionNo
                If SendData(m_eJobCode, m_szData, szIP) Then
                    m_objJobResponse = GetReply(TIMEOUT_SECONDS)
                    If m_objJobResponse.Status = cUDPDataBuffer2.enumStatusTypes.OK Then
                        Return True
                    End If
                    Return False
                Else
                    Return False
                End If

            Case eIRCJobTypes.eSendMessage
                If SendData(m_eJobCode, m_szData, szIP) Then
                    m_objJobResponse = GetReply(TIMEOUT_SECONDS)
                    If m_objJobResponse.Status = cUDPDataBuffer2.enumStatusTypes.OK Then
                        Return True
                    End If
                    Return False
                Else
                    Return False
                End If

            Case eIRCJobTypes.eReadBioTemplates      'All other Data is just send to the specified ECR
                If SendData(m_eJobCode, m_szData, szIP) Then
                    m_objJobResponse = GetReply(TIMEOUT_SECONDS)
                    If m_objJobResponse.Status = cUDPDataBuffer2.enumStatusTypes.OK Then
                        Return True
                    End If
                    Return False
                Else
                    Return False
                End If

            Case eIRCJobTypes.eReadBackgroundImages      'All other Data is just send to the specified ECR
                If SendData(m_eJobCode, m_szData, szIP) Then
                    m_objJobResponse = GetReply(TIMEOUT_SECONDS)
                    If m_objJobResponse.Status = cUDPDataBuffer2.enumStatusTypes.OK Then
                        Return True
                    End If
                    Return False
                Else
                    Return False
                End If


            Case eIRCJobTypes.eRemoteLogoffClerk      'All other Data is just send to the specified ECR
                If SendData(m_eJobCode, m_szData, szIP) Then
                    m_objJobResponse = GetReply(TIMEOUT_SECONDS)
                    If m_objJobResponse.Status = cUDPDataBuffer2.enumStatusTypes.OK Then
                        Return True
                    End If
                    Return False
                Else
                    Return False
                End If

            Case eIRCJobTypes.eSetTALogonStatus      'All other Data is just send to the specified ECR
                DoRunJob = SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eSetKVCompleteItem      'All other Data is just send to the specified ECR
                DoRunJob = SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eTrackUpdated      'All other Data is just send to the specified ECR
                If SendData(m_eJobCode, m_szData, szIP) Then
                    Return True
                Else
                    Return False
                End If
            Case eIRCJobTypes.eKioskOrderUpdated      'All other Data is just send to the specified ECR
                If SendData(m_eJobCode, m_szData, szIP) Then
                    Return True
                Else
                    Return False
                End If


            ' Job codes without a case here, including eIRCNoJobSpecified, send nothing and return
            ' False.
            Case Else
                DoRunJob = False
        End Select
    End Function


    Public Property ThisEcr() As cECRRec
        Get
            Return m_objThisEcr
        End Get
        Set(ByVal value As cECRRec)
            m_objThisEcr = value
        End Set
    End Property
    Private m_arrReplys As New ArrayList
    'Property Replys - Arraylist of cUDPDataBuffer2 Objects
    Public ReadOnly Property ReplyData() As ArrayList
        Get
            ReplyData = m_arrReplys
        End Get
    End Property
    Private m_iMultiReplyTimeOut As Integer = 5

    ''' <summary>
    ''' Seconds used by RunJob for the broadcast and directed reply waits; 5 unless set.
    ''' </summary>
    Public Property MultiReplyTimeOut() As Integer
        Get
            MultiReplyTimeOut = m_iMultiReplyTimeOut
        End Get
        Set(ByVal value As Integer)
            m_iMultiReplyTimeOut = value
        End Set
    End Property
    'Function GetMultiReply( iMaxReplys, iTimeOut)
    'Returns - Number of replys
    'Param - Maxumim number of relys. if 0 then is until time out
    Public Function GetMultiReply(lMaxReplys As Long, iTimeOutSeconds As Integer) As Long
        Dim lReplys As Long = 0
        Dim objECRRec As cECRRec
        Dim arrFoundTerminals As New ArrayList
        Dim objDataBuffer As cUDPDataBuffer2
        Dim objTimer As New cTimer(0)
        Do
            Dim bFound As Boolean
            objTimer.TimeOutSeconds = iTimeOutSeconds
            Do While Me.Available < 1 AndAlso objTimer.TimerNowDue = False    'for each byte
                Thread.Sleep(NOBYTES_DELAY_TIME)
            Loop
            Dim iAvail As Integer = Me.Available
            If iAvail < 1 Then
                Me.DetectSameTerminal(arrFoundTerminals)
                Return lReplys
            Else
                Dim sBuff(iAvail - 1) As Byte      'get a block of the record
                Dim lActual As Integer
                Try
                    ' On a datagram socket Available counts all queued bytes, but ReceiveFrom
                    ' returns just one datagram, hence the trim to lActual below. m_objEcrEndPoint is
                    ' overwritten with the sender's endpoint, which is where IPAddress and the
                    ' event's endpoint come from.
                    lActual = Me.m_objSocket.ReceiveFrom(sBuff, 0, sBuff.Length, SocketFlags.None, m_objEcrEndPoint)
                Catch ex As SocketException
                    lActual = 0
                End Try
                If lActual > 0 Then
                    ReDim Preserve sBuff(lActual - 1)
                    ' Each datagram starts a fresh buffer, so a reply has to be complete in one
                    ' datagram. A partial one is dropped, not joined to the next.
                    objDataBuffer = New cUDPDataBuffer2
                    objDataBuffer.Reset()
                    objDataBuffer.AddData(sBuff)
                    objDataBuffer.IPAddress = m_objEcrEndPoint.Address.ToString
                    If objDataBuffer.PacketComplete Then
                        'Work out if it is the same VLan as the one sending this.....
                        bFound = False
                        ' Replies from another VLAN are ignored unless IgnoreVlan is set. The
                        ' comparison is always against m_objThisEcr.VLan, even after
                        ' RunJob(ECRRec, iVlan) stamped another VLAN on the outgoing header.
                        ' m_objThisEcr must not be Nothing here.
                        If objDataBuffer.VLan = m_objThisEcr.VLan Then
                            bFound = True
                        End If
                        If Me.IgnoreVlan Then
                            bFound = True
                        End If

                        If bFound = True Then
                            ' Only init and config-change replies are decoded into ECR records for
                            ' the duplicate check. A packet that fails to decode is left out of
                            ' that check but still counted below.
                            If objDataBuffer.JobCode = EposComms.cUDPSender.eIRCJobTypes.eIRCInit Then
                                'just incase we need to confiogure the ECR form here......

                                Try
                                    objECRRec = New cECRRec
                                    objECRRec.DecodePacket(objDataBuffer.DataArray)
                                    arrFoundTerminals.Add(objECRRec)
                                Catch ex As Exception

                                End Try
                            End If
                            If objDataBuffer.JobCode = EposComms.cUDPSender.eIRCJobTypes.eBroadCastConfigChange Then
                                'just incase we need to confiogure the ECR form here......

                                Try
                                    objECRRec = New cECRRec
                                    objECRRec.DecodePacket(objDataBuffer.DataArray)
                                    arrFoundTerminals.Add(objECRRec)
                                Catch ex As Exception

                                End Try
                            End If

                            ' A reply is counted once per sending ECR number and VLAN. Repeats
                            ' still raise DataRecieved but add nothing to m_arrReplys or the
                            ' count, so a wait for one reply carries on past a repeat.
                            Dim bAlreadyGot As Boolean = False
                            Dim objExistingData As cUDPDataBuffer2
                            For Each objExistingData In m_arrReplys
                                If objDataBuffer.FromEcr = objExistingData.FromEcr Then
                                    If objDataBuffer.VLan = objExistingData.VLan Then
                                        bAlreadyGot = True
                                    End If
                                End If
                            Next
                            If bAlreadyGot = False Then
                                lReplys += 1
                                m_arrReplys.Add(objDataBuffer)      'Add the data buffer
                            End If
                            RaiseEvent DataRecieved(Me, New UDPSenderEventArgs(Me.m_objEcrEndPoint, objDataBuffer))
                        End If
                    End If
                End If
            End If
        Loop Until lMaxReplys > 0 AndAlso (lReplys >= lMaxReplys And Me.Available < 1)        'this is in case more than one thing has been sent to the computer
        DetectSameTerminal(arrFoundTerminals)
        Return lReplys
    End Function
    ''' <summary>
    ''' Compares every decoded record with every other. Two records with the same ECR number but
    ''' different IP addresses set SameTerminalOnNetwork to that number; licence numbers set
    ''' SameLicenceOnNetwork the same way. It stops at the first clash, so at most one of the two is
    ''' non-zero, and each holds the clashing number, not a count. ECR 3 replying from two IPs gives
    ''' SameTerminalOnNetwork = 3. A record never clashes with itself because its IP is the same.
    ''' </summary>
    Private Sub DetectSameTerminal(arrRecs As ArrayList)
        Me.m_iSameTerminalOnNetwork = 0           '0 signifies No terminals with the same can num
        Me.m_iSameLicenceOnNetwork = 0            '0 signifies No terminals with the same can num
        If arrRecs IsNot Nothing Then
            For Each objRecEcr As cECRRec In arrRecs
                If objRecEcr IsNot Nothing Then
                    ' Records with ECR number 0 are skipped entirely, including their licence
                    ' check.
                    If objRecEcr.EcrNo > 0 Then
                        For Each objCheck As cECRRec In arrRecs
                            If objCheck IsNot Nothing Then
                                If objCheck.EcrNo > 0 AndAlso objCheck.IPAddress.Length > 0 Then
                                    If objCheck.EcrNo = objRecEcr.EcrNo Then
                                        If objCheck.IPAddress.Length > 0 Then
                                            If objCheck.IPAddress <> objRecEcr.IPAddress Then
                                                Me.m_iSameTerminalOnNetwork = objCheck.EcrNo
                                                Exit Sub
                                            End If
                                        End If
                                    End If
                                End If
                                If objCheck.LicenceNo > 0 AndAlso objCheck.IPAddress.Length > 0 Then
                                    If objCheck.LicenceNo = objRecEcr.LicenceNo Then
                                        If objCheck.IPAddress.Length > 0 Then
                                            If objCheck.IPAddress <> objRecEcr.IPAddress Then
                                                Me.m_iSameLicenceOnNetwork = objCheck.LicenceNo
                                                Exit Sub
                                            End If
                                        End If
                                    End If
                                End If

                            End If
                        Next
                    End If
                End If
            Next
        End If
    End Sub


        'Property Available
        'Returns - The number of bytes available to read
    Private ReadOnly Property Available() As Integer
            Get
                If Me.m_objSocket IsNot Nothing Then
                    Try
                        Return Me.m_objSocket.Available
                    Catch ex As Exception
                        Return 0
                    End Try

                End If
                Return 0
            End Get
        End Property
        'Read a reply from the ECR feeding back
        'Param - TimeOut
        Public Function GetReply(Optional ByVal iTimeOut As Integer = TIMEOUT_SECONDS) As cUDPDataBuffer2
            Dim objReply As New cUDPDataBuffer2      'Object for returning data
            Dim sBuff() As Byte      'Buff for storing data to be received
            Dim iActual As Integer      'variable for ineraction al level
            Do
                If Me.Available < 1 Then		'for each byte
                    cLog.Log(m_szAppPath, cLog.eLogType.EposComms, "In cUDPSender.GetReply cWaitBytes Timeout: " & iTimeOut)
                    Dim objBytesWait As New cWaitBytes(m_szAppPath)
                    objBytesWait.Start(m_objSocket, iTimeOut)
                    Try
                        objBytesWait.Dispose()
                    Catch ex As Exception

                    End Try
                    objBytesWait = Nothing
                    cLog.Log(m_szAppPath, cLog.eLogType.EposComms, "Out cUDPSender.GetReply cWaitBytes")
                End If
                If Me.Available < 1 Then
                    objReply.Status = cUDPDataBuffer2.enumStatusTypes.TIMEOUT
                    Exit Do
                End If
                ReDim sBuff(Me.Available - 1)      'get a block of the record
                Try
                    iActual = Me.m_objSocket.ReceiveFrom(sBuff, 0, sBuff.Length, SocketFlags.None, m_objEcrEndPoint)       'Read from the socket
                Catch ex As SocketException
                    iActual = 0
                End Try

                If iActual > 0 Then
                    ReDim Preserve sBuff(iActual - 1)
                    objReply.IPAddress = m_objEcrEndPoint.Address.ToString
                    objReply.AddData(sBuff)
                End If
            Loop Until objReply.PacketComplete
            Return objReply

        End Function

#Region "Data Transmit Sub"
        'Public FUnction DataTransmit
        'This is to be used for senign UDP data straight fromthe same UDP port as it is listeing on.
        Public Function DataTransmit(sBuff() As Byte, szIP As String) As Boolean

            Dim iSent As Integer = 0           'Count of number of bytes sent
            Dim iTotalSent As Integer = 0  'Total number of bytes sent so far
            If szIP Is Nothing Then szIP = String.Empty
            If szIP.Length = 0 Then
                Return False
            End If
            Try
                m_objEcrEndPoint = New IPEndPoint(IPAddress.Parse(szIP), m_iPort)
            Catch ex As Exception
                m_objEcrEndPoint = Nothing
                Return False
            End Try
            ' A datagram goes whole or not at all; a throw or zero-byte send ends the loop as a
            ' failure.
            Do While iTotalSent < sBuff.Length        'Go through sending the bytes (This shouldnt be inside the file lock though as there may be data that is locked as well !)
                Try
                    iSent = m_objSocket.SendTo(sBuff, 0, sBuff.Length, System.Net.Sockets.SocketFlags.None, m_objEcrEndPoint)
                Catch ex As Exception
                    iSent = 0
                End Try
                If iSent < 1 Then Exit Do
                iTotalSent += iSent
            Loop
            If iTotalSent >= sBuff.Length Then        'We've send all of the data
                cLog.Log(m_szAppPath, cLog.eLogType.EposComms, "DataTransmit To: " & szIP & " OK")
                Return True
            Else
                cLog.Log(m_szAppPath, cLog.eLogType.EposComms, "DataTransmit To: " & szIP & " FAIL")
                Return False
            End If
            'End of Sub
        End Function
#End Region
#Region "cUDPSenderEventArgs"
        'Event variable called when a UDP packet has been recieved and the buffer is full
        Public Class UDPSenderEventArgs
            Inherits EventArgs
            Private m_objRemoteIpEndPoint As IPEndPoint
            Private m_objPacket As cUDPDataBuffer2
            'Property RemoteEndPoint()
            Public ReadOnly Property RemoteEndPoint() As IPEndPoint
                Get
                    Return m_objRemoteIpEndPoint
                End Get
            End Property
            Public ReadOnly Property Packet As cUDPDataBuffer2
                Get
                    Return m_objPacket
                End Get
            End Property

            Public Sub New(objRemoteIpEndPoint As IPEndPoint, objPacket As cUDPDataBuffer2)
                m_objRemoteIpEndPoint = objRemoteIpEndPoint
                m_objPacket = objPacket

            End Sub

        End Class
#End Region
        'Sub InitSocket() Sets up the Socket, Listening Port, Port to talk etc....
        Private Sub InitSocket()
            m_objSocket = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Dgram, Net.Sockets.ProtocolType.Udp)
            Try
                ' These timeouts apply to blocking Send and Receive calls only. The reply loops
                ' poll Available first, so these timeouts do not limit them.
                m_objSocket.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.ReceiveTimeout, 10000)
                m_objSocket.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.SendTimeout, 10000)
            Catch ex As Exception

            End Try
            If m_iBindPort > 0 Then
                Try
                    Me.m_objSocket.Bind(New IPEndPoint(IPAddress.Any, m_iBindPort))
                Catch ex As Exception

                End Try
            End If
            ' Without EnableBroadcast, SendTo to a broadcast address throws and the broadcast send
            ' returns False.
            m_objSocket.EnableBroadcast = True
            m_objSocket.SendBufferSize = 65010
            m_objSocket.ReceiveBufferSize = 65010
        End Sub

    'Sub CloseSocket()
    'closes the socket
    Public Sub CloseSocket()
        If m_objSocket IsNot Nothing Then
            Try
                m_objSocket.Shutdown(Sockets.SocketShutdown.Both)
            Catch ex As Exception

            End Try
            Try
                m_objSocket.Close()
            Catch ex As Exception

            End Try

            m_objSocket = Nothing
        End If
    End Sub

    ''' <summary>
    ''' One TCP delivery of a prebuilt packet. Start sends on its own thread and WaitForComplete
    ''' waits for it. SendAndWaitReply sends on the caller's thread and reads one reply.
    ''' </summary>
    Public Class cTCPClientJobs
        Public m_objTCPClient As New cSocket	'The TCP client to use
        Public m_szTOIP As String = String.Empty	'The IP To send to
        Public m_szAppPath As String = String.Empty
        Private m_eLogType As cLog.eLogType
        Private m_iTillNo As Integer
        Private m_iRetrys As Integer = 1
        Private m_objEcrEndPoint As IPEndPoint     'Enderpoint of the ECR that is being talked to.
        Public m_iPort As Integer
        Public m_arrData() As Byte
        Public m_bSent As Boolean = False
        Private m_iTimeOut As Integer       'Timeout in seconds

        Private m_objWaitHandle As AutoResetEvent   'The wait handle for waiting for the thread to end

        'Property TillNo - The TILL number that is talking
        Public Property TillNo() As Integer
            Get
                Return m_iTillNo
            End Get
            Set(ByVal value As Integer)
                m_iTillNo = value
            End Set
        End Property

        Public Sub Start(szAppPath As String, szToIP As String, iPortNo As Integer, arrData() As Byte, iTimeOut As Integer, iTillNo As Integer, iRetrys As Integer, eLogType As cLog.eLogType)
            m_iTimeOut = iTimeOut
            m_iTillNo = iTillNo
            m_iRetrys = iRetrys
            ' Fewer than 1 try becomes 1.
            If m_iRetrys < 1 Then m_iRetrys = 1
            m_objTCPClient = New cSocket With {.TimeOutSeconds = iTimeOut}
            m_szTOIP = szToIP
            m_iPort = iPortNo
            m_szAppPath = szAppPath
            m_eLogType = eLogType
            m_arrData = arrData
            m_objWaitHandle = New AutoResetEvent(False)
            cLog.Log(m_szAppPath, m_eLogType, "In TCPClientJOB For: " & m_szTOIP)
            'Start a thread.. This is self contained, so it can dispose of the object when done.....
            Dim objThread As New Thread(AddressOf DoProc)
            objThread.Start()        'Start the thread running
        End Sub

        'TimeOut In Seconds
        Public Function GetReply(Optional ByVal iTimeOut As Integer = TIMEOUT_SECONDS) As cUDPDataBuffer2
            Dim objReply As New cUDPDataBuffer2      'Object for returning data
            Dim sBuff() As Byte      'Buff for storing data to be received
            Dim iActual As Integer      'variable for ineraction al level
            Do
                If Me.m_objTCPClient.Available < 1 Then		'for each byte
                    cLog.Log(m_szAppPath, cLog.eLogType.EposComms, "In cUDPSender.GetReply cWaitBytes Timeout: " & iTimeOut)
                    Me.m_objTCPClient.WaitForBytes(iTimeOut, m_szAppPath)
                    cLog.Log(m_szAppPath, cLog.eLogType.EposComms, "Out cUDPSender.GetReply cWaitBytes")
                End If
                If Me.m_objTCPClient.Available < 1 Then
                    objReply.Status = cUDPDataBuffer2.enumStatusTypes.TIMEOUT
                    Exit Do
                End If
                ReDim sBuff(Me.m_objTCPClient.Available - 1)      'get a block of the record
                iActual = Me.m_objTCPClient.RecieveFrom(sBuff, 0, sBuff.Length, SocketFlags.None, m_objEcrEndPoint)       'Read from the socket
                If iActual > 0 Then
                    ReDim Preserve sBuff(iActual - 1)
                    objReply.IPAddress = m_objTCPClient.ConnectedIP
                    objReply.AddData(sBuff)
                End If
            Loop Until objReply.PacketComplete
            Return objReply

        End Function


        Public Function SendAndWaitReply(szAppPath As String, szToIP As String, iPortNo As Integer, arrData() As Byte, iTimeOut As Integer, iTillNo As Integer, iRetrys As Integer, eLogType As cLog.eLogType) As cUDPDataBuffer2
            m_iTimeOut = iTimeOut
            m_iTillNo = iTillNo
            m_iRetrys = iRetrys
            Try
                m_objEcrEndPoint = New IPEndPoint(IPAddress.Parse(szToIP), iPortNo)
            Catch ex As Exception
                m_objEcrEndPoint = Nothing
            End Try
            If m_iRetrys < 1 Then m_iRetrys = 1
            m_objTCPClient = New cSocket With {.TimeOutSeconds = iTimeOut}
            m_szTOIP = szToIP
            m_iPort = iPortNo
            m_szAppPath = szAppPath
            m_eLogType = eLogType
            m_arrData = arrData

            cLog.Log(m_szAppPath, m_eLogType, "In TCPClientJOB For: " & m_szTOIP)
            cLog.Log(m_szAppPath, m_eLogType, "In TCPClientJOB.DoProc For: " & m_szTOIP & " timeOut: " & m_objTCPClient.TimeOutSeconds)
            For i As Integer = 1 To m_iRetrys
                If m_objTCPClient.Connect(m_szTOIP, m_iPort) = True Then     'Connect worked
                    cLog.Log(m_szAppPath, m_eLogType, "In TCPClientJOB.DoProc Connected: " & m_szTOIP)
                    m_bSent = m_objTCPClient.Send(m_arrData)
                Else
                    m_bSent = False
                    cLog.Log(m_szAppPath, m_eLogType, "In TCPClientJOB.DoProc NOT Connected: " & m_szTOIP)
                End If
                If m_bSent = True Then
                    cLog.Log(m_szAppPath, m_eLogType, "In TCPClientJOB.DoProc SENT: " & m_szTOIP)
                    Exit For
                End If
                cLog.Log(m_szAppPath, m_eLogType, "Failed To Connect to: " & m_szTOIP & " Port: " & m_iPort & " To Send PLU Stocks Try: " & i)
            Next
            If m_bSent Then
                ' The reply wait is fixed at TIMEOUT_SECONDS, whatever iTimeOut was passed.
                SendAndWaitReply = GetReply(TIMEOUT_SECONDS)
            Else
                SendAndWaitReply = New cUDPDataBuffer2
                ' Never returns Nothing: a failed send gives Status NOTCONNECTED.
                SendAndWaitReply.Status = cUDPDataBuffer2.enumStatusTypes.NOTCONNECTED
            End If
            m_objTCPClient.Close()
            m_objTCPClient = Nothing
        End Function

        ''' <summary>
        ''' Waits at most m_iTimeOut seconds in total, not per try, so a job still retrying reads as
        ''' not sent. Once DoProc has finished, m_objTCPClient is Nothing and m_bSent is returned
        ''' without waiting. A handle closed in between makes WaitOne throw, which is caught.
        ''' </summary>
        Public Function WaitForComplete() As Boolean
            If m_objTCPClient IsNot Nothing AndAlso m_objWaitHandle IsNot Nothing Then
                Try
                    m_objWaitHandle.WaitOne(m_iTimeOut * 1000, False)
                Catch ex As Exception

                End Try
            End If
            WaitForComplete = m_bSent
        End Function

        Private Sub DoProc()
            cLog.Log(m_szAppPath, m_eLogType, "In TCPClientJOB.DoProc For: " & m_szTOIP & " timeOut: " & m_objTCPClient.TimeOutSeconds)
            For i As Integer = 1 To m_iRetrys
                If m_objTCPClient.Connect(m_szTOIP, m_iPort) = True Then     'Connect worked
                    cLog.Log(m_szAppPath, m_eLogType, "In TCPClientJOB.DoProc Connected: " & m_szTOIP)
                    m_bSent = m_objTCPClient.Send(m_arrData)
                Else
                    m_bSent = False
                    cLog.Log(m_szAppPath, m_eLogType, "In TCPClientJOB.DoProc NOT Connected: " & m_szTOIP)
                End If
                If m_bSent = True Then
                    cLog.Log(m_szAppPath, m_eLogType, "In TCPClientJOB.DoProc SENT: " & m_szTOIP)
                    Exit For
                End If
                cLog.Log(m_szAppPath, m_eLogType, "Failed To Connect to: " & m_szTOIP & " Port: " & m_iPort & " To Send PLU Stocks Try: " & i)
            Next
            m_objTCPClient.Close()
            m_objTCPClient = Nothing      'Set the Tcp client to null
            ' The handle is set before it is closed so a caller already inside WaitOne is
            ' released.
            If m_objWaitHandle IsNot Nothing Then	'See if the wait handle is Nothing then set the wait handle to completed
                Try
                    m_objWaitHandle.Set()
                Catch ex As Exception

                End Try
            End If
            If m_objWaitHandle IsNot Nothing Then	'See if the wait handle is Nothing then set the wait handle to completed
                Try
                    m_objWaitHandle.Close()
                Catch ex As Exception

                End Try
            End If
        End Sub
    End Class

    Public Class RunJobEventArgs
        Inherits EventArgs
        Public Sub New()
        End Sub
    End Class

    'User commands, and job allocation bytes for sending data and job requirements across the network
    Public Enum eIRCJobTypes As Byte
        eIRCNoJobSpecified = 0
        eIRCInit = 1            'Long message, startup init message
        eHelpCall = 2
        eIRCInitNoReply = 3
        eHelpCallAcknoledged = 4
        eHelpCallCancel = 5
        eGetTerminals = 7
        eIRCSetItemEnabledDisabled = 8
        eIRCSetPluStock = 9				'First PLU Stock nos just sent in a buff, Thne a list of number of Brands and store Nos
        eIRCBackupHasBacomeMaster = 10
        eIRCBroadcastNextNo = 11
        eIRCSetExchRate = 12
        eIRCSetClerkDevice = 13
        eLocalRecache = 16
        eRemoteLogoffClerk = 17
        eReadBioTemplates = 18
        eSetFoodWaitingTime = 19
        eRefreshAfterFile = 20
        eReadBackgroundImages = 21
        eIRCSetClerkSettings = 23
        eFindTerminal = 24
        eBroadCastConfigChange = 25
        eStartCheckStockNetUpdates = 26
        eSetTALogonStatus = 27
        eSetKVCompleteItem = 28
        eIRCBroadcastTableTabSeqNo = 29  'For incrimenting NO Ranges that are specific to terminals
        eDisableTimedEvent = 30				'Disable a Timed Event
        eEOD = 31   'End of day
        eBroadCastMasterChange = 32     'Ip of  a change of master
        eSendMessage = 33   'Send a message to a certain ecr
        eRemovePosFromIRC = 34
        eGetVLans = 35
        eSetTableEnabledDisabled = 36
        eSetSessionNo = 37
        eSimulateTrans = 38
        eTrackUpdated = 39
        eKioskOrderUpdated = 40
        eIRCSetPluStockAdvanced = 41				'First PLU Stock nos just sent in a buff, Thne a list of number of Brands and store Nos
    End Enum

    ''' <summary>
    ''' Six fields joined by Chr(2), with none after the last. szData must not contain Chr(2), or
    ''' the fields after it shift. Clerk 7, method 1, data "AB" and three zeros give
    ''' 7&lt;2&gt;1&lt;2&gt;AB&lt;2&gt;0&lt;2&gt;0&lt;2&gt;0, where &lt;2&gt; stands for Chr(2).
    ''' </summary>
    Public Shared Function FormatIRCSetClerkDeviceData(lClerk As Long, iMethod As Integer, szData As String, iTerminalRestriction As Integer, lLocationRestriction As Long, iPaymentRestrict As Integer) As String
        Return lClerk.ToString & Chr(2) & iMethod.ToString & Chr(2) & szData & Chr(2) & iTerminalRestriction.ToString & Chr(2) & lLocationRestriction.ToString & Chr(2) & iPaymentRestrict.ToString
    End Function

    ''' <summary>
    ''' Five fields joined by Chr(2) in this fixed order, with no separator after the last.
    ''' </summary>
    Public Shared Function FormatSetClerkSettings(lSelectedClerk As Long, iOnlyAllowedOnEcr As Integer, iCashDrawer As Integer, lOnlyAllowedOnPosLocation As Long, iPaymentOnlyOnECR As Integer) As String
        Return lSelectedClerk & Chr(2) & iOnlyAllowedOnEcr & Chr(2) & iCashDrawer & Chr(2) & lOnlyAllowedOnPosLocation & Chr(2) & iPaymentOnlyOnECR
    End Function

    ''' <summary>
    ''' Nineteen fields in a fixed order, each followed by vbLf, the last one included. The two
    ''' countdown flags go as "1" or "0", but the four later Booleans go as "True" or "False"
    ''' through string concatenation. Doubles use the current culture, so the decimal separator
    ''' follows the machine's settings. Both enums are written as numbers.
    ''' </summary>
    Public Shared Function FormatSetPLUStockData(eMode As Integer, lOffset As Long, dQtyToDeduct As Double, bEnablePluCountdown As Boolean,
                                                 bPhohibitSaleBelowZero As Boolean, dPluCountDownQty As Double, eType As cPluStockRec.eNumCountDownType,
                                                 iLastUpdatedDate_Day As Integer, iLastUpdatedDate_Month As Integer, iLastUpdatedDate_Year As Integer,
                                                 iLastUpdatedDate_Hour As Integer, iLastUpdatedDate_Min As Integer, iLastUpdatedDate_Sec As Integer,
                                                 bResetDatabase As Boolean, bAdvancedSystem As Boolean, bSetQtyNotDeduction As Boolean,
                                                 bClearStockEntry As Boolean, dPrevBalanceQty As Double, eNotifyApiState As cPluStockQtyBalance.cEngine.cBalanceRec.eNotifyApiState) As String

        Dim szReturn As String = String.Empty
        Dim iCountDownType As Integer = eType
        szReturn &= eMode & vbLf
        szReturn &= lOffset.ToString & vbLf
        szReturn &= dQtyToDeduct.ToString & vbLf
        If bEnablePluCountdown = True Then
            szReturn &= "1" & vbLf
        Else
            szReturn &= "0" & vbLf
        End If
        If bPhohibitSaleBelowZero = True Then
            szReturn &= "1" & vbLf
        Else
            szReturn &= "0" & vbLf
        End If
        szReturn &= dPluCountDownQty.ToString & vbLf
        szReturn &= iCountDownType & vbLf
        szReturn &= iLastUpdatedDate_Day & vbLf
        szReturn &= iLastUpdatedDate_Month & vbLf
        szReturn &= iLastUpdatedDate_Year & vbLf
        szReturn &= iLastUpdatedDate_Hour & vbLf
        szReturn &= iLastUpdatedDate_Min & vbLf
        szReturn &= iLastUpdatedDate_Sec & vbLf
        szReturn &= bResetDatabase & vbLf
        szReturn &= bAdvancedSystem & vbLf
        szReturn &= bSetQtyNotDeduction & vbLf
        szReturn &= bClearStockEntry & vbLf
        szReturn &= dPrevBalanceQty & vbLf
        szReturn &= eNotifyApiState & vbLf

        Return szReturn
    End Function

End Class
End Namespace
