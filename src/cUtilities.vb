Namespace EposDatabase

Public Class cUtilities
    ''' <summary>
    ''' Copies over any file at szTo, making its folder when missing; False when the copy fails.
    ''' </summary>
    Public Shared Function CopyFile(szFrom As String, szTo As String) As Boolean
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(szTo))
            File.Copy(szFrom, szTo, True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Sub DeleteFile(szPath As String)
        Try
            File.Delete(szPath)
        Catch ex As Exception

        End Try
    End Sub

    Public Shared Sub DeleteFilesFromFolder(szFolder As String, szPattern As String)
        If Directory.Exists(szFolder) Then
            For Each szFile As String In Directory.GetFiles(szFolder, szPattern)
                DeleteFile(szFile)
            Next
        End If
    End Sub
End Class
End Namespace
