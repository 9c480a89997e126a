' Reports a file's size in bytes, returning -1 when the path does not exist and -2 when the check
' or read throws.
Imports System.IO

Public Class Files_Control

    Public Shared Function GetFileSize(ByVal FileFullPath As String) As Long
        Try
            If System.IO.File.Exists(FileFullPath) Then
                Dim fi As New FileInfo(FileFullPath)
                Return fi.Length
            Else
                Return -1
            End If
        Catch ex As Exception
            Return -2
        End Try
    End Function

End Class
