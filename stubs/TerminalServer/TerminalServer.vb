' Stand-in for the provider's terminal program: listens on 127.0.0.1:7170 and serves the feed
' file named by FEED_FILE ("paperId=value" lines), one text line per message each way.
'   S|<paperId>[,<paperId>...]  subscribes the papers and answers each with "<paperId>|<value>"
'                               ("<paperId>|NA" for a paper missing from the feed); a later
'                               change of a subscribed paper's value in the feed is sent again.
'   U|<paperId>                 unsubscribes the paper.
'   X                           unsubscribes all.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Module TerminalServer
    Private Const Port As Integer = 7170

    Public Sub Main()
        Dim listener As New TcpListener(IPAddress.Loopback, Port)
        listener.Start()
        Console.WriteLine("Listening on 127.0.0.1:" & Port)
        While True
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            session.Start()
        End While
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Dim stream As NetworkStream = client.GetStream()
        Dim reader As New StreamReader(stream, Encoding.UTF8)
        Dim writer As New StreamWriter(stream, New UTF8Encoding(False)) With {.NewLine = vbLf, .AutoFlush = True}
        ' Subscribed papers and the value last sent for each.
        Dim sent As New Dictionary(Of String, String)
        Dim watcher As New Thread(Sub() Watch(sent, writer)) With {.IsBackground = True}
        watcher.Start()
        Try
            Dim command As String = reader.ReadLine()
            While command IsNot Nothing
                Dim parts As String() = command.Split("|"c)
                SyncLock sent
                    Select Case parts(0)
                        Case "S"
                            Dim feed As Dictionary(Of String, String) = FeedFile.Read()
                            For Each paperId As String In parts(1).Split(","c)
                                Dim value As String = If(feed.ContainsKey(paperId), feed(paperId), "NA")
                                sent(paperId) = value
                                writer.WriteLine(paperId & "|" & value)
                            Next
                        Case "U"
                            sent.Remove(parts(1))
                        Case "X"
                            sent.Clear()
                    End Select
                End SyncLock
                command = reader.ReadLine()
            End While
        Catch ex As IOException
        End Try
        client.Close()
    End Sub

    ''' <summary>Sends each subscribed paper whose feed value changed, until the client goes.</summary>
    Private Sub Watch(ByVal sent As Dictionary(Of String, String), ByVal writer As StreamWriter)
        Try
            While True
                Thread.Sleep(200)
                Dim feed As Dictionary(Of String, String) = FeedFile.Read()
                SyncLock sent
                    For Each paperId As String In New List(Of String)(sent.Keys)
                        If feed.ContainsKey(paperId) AndAlso feed(paperId) <> sent(paperId) Then
                            sent(paperId) = feed(paperId)
                            writer.WriteLine(paperId & "|" & feed(paperId))
                        End If
                    Next
                End SyncLock
            End While
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        End Try
    End Sub
End Module
