' Stand-in for the terminal client library: a TCP client of host:port that carries one text
' line per message each way. Only the members that Tlc_terminal calls are here.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace Biz.Common.TerminalProcessCommunicationClient

    Public Delegate Sub NamedMessageCallback(ByVal name As String, ByVal message As String)
    Public Delegate Sub ServerMessageCallback(ByVal message As String)

    Public Class TerminalProcessCommunicationClient
        Private ReadOnly Port As Integer
        Private ReadOnly Host As String
        Private ReadOnly Name As String
        Private ReadOnly MessageReceived As NamedMessageCallback
        Private ReadOnly Connected As NamedMessageCallback
        Private ReadOnly ErrorOccurred As NamedMessageCallback
        Private Client As TcpClient
        Private Writer As StreamWriter
        Private ReadOnly WriteLock As New Object

        ''' <summary>
        ''' The new-server callback and the Boolean are kept for the caller's signature; this stand-in
        ''' talks to one server and uses neither.
        ''' </summary>
        Public Sub New(ByVal port As Integer, ByVal messageCallback As NamedMessageCallback, ByVal newServerCallback As ServerMessageCallback,
                       ByVal connectedCallback As NamedMessageCallback, ByVal errorCallback As NamedMessageCallback,
                       ByVal flag As Boolean, ByVal host As String)
            Me.Port = port
            Me.Host = host
            Me.Name = host & ":" & port
            MessageReceived = messageCallback
            Connected = connectedCallback
            ErrorOccurred = errorCallback
        End Sub

        ''' <summary>
        ''' Connects to host:port. A failure calls the error callback before returning; a success
        ''' calls the connected callback and starts the reader thread.
        ''' </summary>
        Public Sub Connect()
            Try
                Client = New TcpClient()
                Client.Connect(Host, Port)
            Catch ex As SocketException
                Client = Nothing
                ErrorOccurred(Name, "No connection to " & Name & ": " & ex.Message)
                Return
            End Try
            Dim stream As NetworkStream = Client.GetStream()
            Writer = New StreamWriter(stream, New UTF8Encoding(False)) With {.NewLine = vbLf, .AutoFlush = True}
            Dim reader As New StreamReader(stream, Encoding.UTF8)
            Dim readerThread As New Thread(Sub() ReadLines(reader)) With {.IsBackground = True}
            readerThread.Start()
            Connected(Name, "Connection established!")
        End Sub

        Private Sub ReadLines(ByVal reader As StreamReader)
            Try
                Dim line As String = reader.ReadLine()
                While line IsNot Nothing
                    MessageReceived(Name, line)
                    line = reader.ReadLine()
                End While
            Catch ex As IOException
                ErrorOccurred(Name, "Connection lost: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Sends one message as one line. Throws when not connected.
        ''' </summary>
        Public Sub Send(ByVal message As String)
            If Writer Is Nothing Then
                Throw New InvalidOperationException("Not connected to " & Name)
            End If
            SyncLock WriteLock
                Writer.WriteLine(message)
            End SyncLock
        End Sub
    End Class

End Namespace
