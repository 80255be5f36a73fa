Namespace EposDatabase

''' <summary>
''' Set by the program at its start: this till's database file and this till's own record.
''' </summary>
Public Class cGlobal
    Public Shared gblDatabaseFile As String = String.Empty
    Public Shared gblThisEcr As cECRRec = Nothing
End Class
End Namespace
