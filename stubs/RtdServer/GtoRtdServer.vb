' Stand-in for the provider's RTD server (ProgId "gto"). Its data is the feed file named by
' FEED_FILE: "name=value" lines, the name being the topic strings joined with "|", for instance
' "00001234|LastDealTime=10:31". A topic missing from the feed reads "NA".
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Excel

<ProgId("gto")>
Public Class GtoRtdServer
    Implements IRtdServer

    Private Callback As IRTDUpdateEvent
    Private Started As Boolean
    ' Remembered topics: their joined topic strings, and the value last handed out.
    Private ReadOnly TopicNames As New Dictionary(Of Integer, String)
    Private ReadOnly TopicValues As New Dictionary(Of Integer, String)

    Private Shared Function ValueOf(ByVal feed As Dictionary(Of String, String), ByVal name As String) As String
        Return If(feed.ContainsKey(name), feed(name), "NA")
    End Function

    Public Function ServerStart(ByVal CallbackObject As IRTDUpdateEvent) As Integer Implements IRtdServer.ServerStart
        Callback = CallbackObject
        Started = True
        Return 1
    End Function

    Public Function Heartbeat() As Integer Implements IRtdServer.Heartbeat
        Return If(Started AndAlso File.Exists(FeedFile.Path), 1, 0)
    End Function

    Public Function ConnectData(ByVal TopicID As Integer, ByRef Strings As Object(), ByRef GetNewValues As Boolean) As Object Implements IRtdServer.ConnectData
        Dim name As String = String.Join("|", Strings)
        Dim value As String = ValueOf(FeedFile.Read(), name)
        If TopicID <> 0 Then
            SyncLock TopicNames
                TopicNames(TopicID) = name
                TopicValues(TopicID) = value
            End SyncLock
        End If
        Return value
    End Function

    ''' <summary>The remembered topics whose feed value changed since the last call: row 0 the
    ''' topic ID, row 1 the value.</summary>
    Public Function RefreshData(ByRef TopicCount As Integer) As Object(,) Implements IRtdServer.RefreshData
        Dim feed As Dictionary(Of String, String) = FeedFile.Read()
        Dim changed As New List(Of Integer)
        SyncLock TopicNames
            For Each topicId As Integer In TopicNames.Keys
                If ValueOf(feed, TopicNames(topicId)) <> TopicValues(topicId) Then changed.Add(topicId)
            Next
            Dim data(1, changed.Count - 1) As Object
            For i As Integer = 0 To changed.Count - 1
                TopicValues(changed(i)) = ValueOf(feed, TopicNames(changed(i)))
                data(0, i) = changed(i)
                data(1, i) = TopicValues(changed(i))
            Next
            TopicCount = changed.Count
            Return data
        End SyncLock
    End Function

    Public Sub DisconnectData(ByVal TopicID As Integer) Implements IRtdServer.DisconnectData
        SyncLock TopicNames
            TopicNames.Remove(TopicID)
            TopicValues.Remove(TopicID)
        End SyncLock
    End Sub

    Public Sub ServerTerminate() Implements IRtdServer.ServerTerminate
        Started = False
        Callback = Nothing
    End Sub
End Class
