Namespace EposDatabase

''' <summary>
''' One till: this till's own from TerminalConfig, another from the IRC table or from its reply.
''' TCPSendString joins the fields, in the order of FIELDS and then LastTableStoredTime, with
''' cUDPSender.SEPERATOR between them; DecodePacket reads them back.
''' </summary>
Public Class cECRRec
    Public Enum eNumPlatform
        IPType = 0
    End Enum

    Private Shared ReadOnly FIELDS() As String = {"EcrNo", "Description", "IPAddress", "BroadcastAddress", "VLan", "OnLine", "Platform", "IsMaster", "EcrLocation", "LicenceNo"}

    Public Property EcrNo As Integer
    Public Property Description As String = String.Empty
    Public Property IPAddress As String = String.Empty
    Public Property BroadcastAddress As String = String.Empty
    Public Property VLan As Integer
    Public Property OnLine As Boolean
    Public Property Platform As eNumPlatform = eNumPlatform.IPType
    Public Property IsMaster As Boolean
    Public Property EcrLocation As Integer
    Public Property LicenceNo As Integer
    Public Property LastTableStoredTime As Date = Date.MinValue

    Public ReadOnly Property FormattedDescriptionWithIP As String
        Get
            Return EcrNo & " " & Description & " (" & IPAddress & ")"
        End Get
    End Property

    Public Function CreateCopy() As cECRRec
        Return CType(MemberwiseClone(), cECRRec)
    End Function

    ''' <summary>
    ''' Reads the row that objRecordset has reached in the IRC or TerminalConfig table.
    ''' </summary>
    Public Sub InitFromIRCDatabase(objRecordset As cRecordset)
        SetFields(Array.ConvertAll(FIELDS, Function(szField) objRecordset.StringValue(szField)))
    End Sub

    Public Function TCPSendString() As String
        Return String.Join(Chr(cUDPSender.SEPERATOR), EcrNo, Description, IPAddress, BroadcastAddress, VLan, If(OnLine, 1, 0), CInt(Platform), If(IsMaster, 1, 0), EcrLocation, LicenceNo, LastTableStoredTime.ToString(cTrackingMaster.TIMEFORMAT, Globalization.CultureInfo.InvariantCulture))
    End Function

    ''' <summary>
    ''' Reads another till's record from the data of its reply, made by its TCPSendString.
    ''' </summary>
    Public Sub DecodePacket(arrData() As Byte)
        Dim arrFields() As String = cTCPServer2.ConvertByteArrayToString(arrData).Split(Chr(cUDPSender.SEPERATOR))
        SetFields(arrFields)
        Date.TryParseExact(arrFields(FIELDS.Length), cTrackingMaster.TIMEFORMAT, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, LastTableStoredTime)
    End Sub

    Private Sub SetFields(arrValues() As String)
        EcrNo = Val(arrValues(0))
        Description = arrValues(1)
        IPAddress = arrValues(2)
        BroadcastAddress = arrValues(3)
        VLan = Val(arrValues(4))
        OnLine = Val(arrValues(5)) <> 0
        Platform = Val(arrValues(6))
        IsMaster = Val(arrValues(7)) <> 0
        EcrLocation = Val(arrValues(8))
        LicenceNo = Val(arrValues(9))
    End Sub
End Class
End Namespace
