Imports Mono.Data.Sqlite

Namespace EposDatabase

''' <summary>
''' The rows of one query on the database file cGlobal.gblDatabaseFile. Open reads them all, so no
''' connection stays open; a new file gets the tables of Schema.sql first.
''' </summary>
Public Class cRecordset
    Private m_arrRows As List(Of Dictionary(Of String, String)) = Nothing
    Private m_iRow As Integer = 0

    Public Function Open(szSQL As String, bReadOnly As Boolean) As Boolean
        Close()
        Try
            Using objConn As SqliteConnection = Connect(), objCmd As New SqliteCommand(szSQL, objConn), objReader As SqliteDataReader = objCmd.ExecuteReader()
                Dim arrRows As New List(Of Dictionary(Of String, String))
                Do While objReader.Read()
                    Dim objRow As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    For i As Integer = 0 To objReader.FieldCount - 1
                        objRow(objReader.GetName(i)) = Convert.ToString(objReader.GetValue(i), Globalization.CultureInfo.InvariantCulture)
                    Next
                    arrRows.Add(objRow)
                Loop
                m_arrRows = arrRows
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs a statement whose values are passed as @p0, @p1, ...; returns the rows changed, -1 on failure.
    ''' </summary>
    Public Function Execute(szSQL As String, ParamArray arrValues() As Object) As Integer
        Try
            Using objConn As SqliteConnection = Connect(), objCmd As New SqliteCommand(szSQL, objConn)
                For i As Integer = 0 To arrValues.Length - 1
                    objCmd.Parameters.AddWithValue("@p" & i, arrValues(i))
                Next
                Return objCmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Return -1
        End Try
    End Function

    Public ReadOnly Property EOF As Boolean
        Get
            Return m_arrRows Is Nothing OrElse m_iRow >= m_arrRows.Count
        End Get
    End Property

    Public Sub MoveNext()
        m_iRow += 1
    End Sub

    Public Function StringValue(szField As String) As String
        Return m_arrRows(m_iRow)(szField)
    End Function

    Public Sub Close()
        m_arrRows = Nothing
        m_iRow = 0
    End Sub

    Private Shared Function Connect() As SqliteConnection
        Dim bNew As Boolean = Not File.Exists(cGlobal.gblDatabaseFile)
        Dim objConn As New SqliteConnection("Data Source=" & cGlobal.gblDatabaseFile)
        objConn.Open()
        If bNew Then
            Using objSchema As New StreamReader(GetType(cRecordset).Assembly.GetManifestResourceStream("Schema.sql")), objCmd As New SqliteCommand(objSchema.ReadToEnd(), objConn)
                objCmd.ExecuteNonQuery()
            End Using
        End If
        Return objConn
    End Function
End Class

''' <summary>
''' The IRC table: one row for each till on the network.
''' </summary>
Public Class cIRCFile
    Inherits cRecordset

    ''' <summary>
    ''' Every IRC row as a cECRRec, keyed by EcrNo; read from the database on each call.
    ''' </summary>
    Public Function GetAllIRCCache(bReload As Boolean) As Hashtable
        Dim objHash As New Hashtable
        If Open("Select * From IRC", True) Then
            Do While Not EOF
                Dim objRec As New cECRRec
                objRec.InitFromIRCDatabase(Me)
                objHash(objRec.EcrNo) = objRec
                MoveNext()
            Loop
        End If
        Close()
        Return objHash
    End Function

    Public Function GetCache(bReload As Boolean) As Hashtable
        Return GetAllIRCCache(bReload)
    End Function
End Class

''' <summary>
''' The TerminalConfig table: this till's own row.
''' </summary>
Public Class cTerminalConfig
    Inherits cRecordset

    Public ReadOnly Property TableName As String = "TerminalConfig"

    ''' <summary>
    ''' This till's record from the config row that Open has reached.
    ''' </summary>
    Public Sub LoadEcrRec(szAppPath As String, ByRef objEcrRec As cECRRec)
        objEcrRec = New cECRRec
        objEcrRec.InitFromIRCDatabase(Me)
    End Sub
End Class

Public Class cTrackMasterRec
    Public m_szFileName As String = String.Empty
End Class

''' <summary>
''' The TrackingMaster table: one row for each track file, own (IsBackup = 0) or a backup copy
''' from the master in TrackMasterBackup\ (IsBackup = 1).
''' </summary>
Public Class cTrackingMaster
    Inherits cRecordset
    Public Const TIMEFORMAT = "yyyy-MM-dd HH:mm:ss"

    ''' <summary>
    ''' The latest time in szField of the rows that szWhere picks; Date.MinValue when there is none.
    ''' </summary>
    Public Function MaxTime(szField As String, szWhere As String) As Date
        Dim dtMax As Date = Date.MinValue
        If Open("Select Max(" & szField & ") As MaxTime From TrackingMaster Where " & szWhere, True) AndAlso Not EOF Then
            Date.TryParseExact(StringValue("MaxTime"), TIMEFORMAT, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtMax)
        End If
        Close()
        Return dtMax
    End Function

    Public Sub DeleteBackupTracks(szAppPath As String)
        If Open("Select TrackFileName From TrackingMaster Where IsBackup = 1", True) Then
            Do While Not EOF
                cUtilities.DeleteFile(szAppPath & "TrackMasterBackup\" & StringValue("TrackFileName") & ".Bin")
                MoveNext()
            Loop
        End If
        Close()
        Execute("Delete From TrackingMaster Where IsBackup = 1")
    End Sub

    ''' <summary>
    ''' Registers the backup track file at szPath under its name without ".Bin", in place of any
    ''' earlier row of that name.
    ''' </summary>
    Public Sub AddBackupTrack(szPath As String)
        Dim szName As String = Path.GetFileNameWithoutExtension(szPath)
        Execute("Delete From TrackingMaster Where TrackFileName = @p0", szName)
        Execute("Insert Into TrackingMaster (TrackFileName, IsBackup, LocalTrack, TimeLastStored) Values (@p0, 1, 0, @p1)", szName, Now.ToString(TIMEFORMAT, Globalization.CultureInfo.InvariantCulture))
    End Sub
End Class
End Namespace
