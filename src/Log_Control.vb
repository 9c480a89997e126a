' Appends lines to a shared log file under Connection_Control.TempDir. A single StreamWriter is
' opened on the first write and kept for later calls. Before it opens, a file over 500000 by
' Files_Control.GetFileSize is deleted so logging starts fresh. Writes are serialized by a shared
' lock and flushed each time.
Imports System.IO

Public Class Log_Control


    ''' <summary>
    ''' When False, Write2Log returns False without touching the file.
    ''' </summary>
    Private Shared GWriteLog As Boolean = True
    Private Shared objLocker As New Object
    Private Shared objWriter As StreamWriter = Nothing
    Private Shared File_Name As String = Connection_Control.TempDir + "quavitor/Log.Txt"

    Public Shared Function Write2Log(ByVal Str As String, Optional ByVal NewLine As Boolean = True, Optional ByVal ShowTime As Boolean = True) As Boolean
        Try
            If Not GWriteLog Then Return False

            SyncLock objLocker
                ' The size check runs only when the writer is opened, so the file is not trimmed
                ' again while the writer stays open.
                If objWriter Is Nothing Then

                    If Not IO.File.Exists(File_Name) Then
                        IO.File.CreateText(File_Name).Close()
                    Else
                        If Files_Control.GetFileSize(File_Name) > 500000 Then
                            IO.File.Delete(File_Name)
                        End If
                    End If

                    objWriter = New StreamWriter(File_Name, True)
                End If

                SyncLock objWriter
                    Dim ST As String = ""
                    If ShowTime Then
                        ' For example, a line reads as the short date, " | ", the long time, " =
                        ' ", then the message.
                        ST = Now.ToShortDateString + " | " + Now.ToLongTimeString + " = " + Str
                    Else
                        ST = Str
                    End If
                    If NewLine Then
                        objWriter.WriteLine(ST)
                    Else
                        objWriter.Write(ST)

                    End If
                    objWriter.Flush()
                End SyncLock

            End SyncLock
        Catch ex As Exception
            ' Errors are shown in a message box, and the function still reaches Return True.
            MsgBox("שגיאה בעת כתיבת לוג : " + ex.Message + " Place :" + ex.StackTrace)
        End Try

        Return True
    End Function
End Class
