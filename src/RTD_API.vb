' Wraps an Excel real-time-data server created through COM, plus a terminal communication client,
' and turns the values from both into Advise(item, value) events. In the RTD wrapper,
' StartConnection/Init must run first to create the server and hand it a callback object. SnapShot
' then reads first values and assigns topic ids, ConnectData2RTD subscribes, and a one-second
' timer calls DataRefresh to poll for changes. Three dictionaries carry topic ids and last values
' across these calls, and DataRefresh serializes its work through a lock. The terminal class sends
' subscription lines from a fields list, raises Advise for each parsed message, and raises
' EndSnapShot after a fixed message count.
Imports Microsoft.Office.Interop.Excel
Imports System.Threading

Public Class RTD_API

    ''' <summary>
    ''' Callback object passed to ServerStart; it only stores the heartbeat interval, and its
    ''' UpdateNotify and Disconnect do nothing, so changes are picked up by the timer polling in
    ''' DataRefresh.
    ''' </summary>
    Class RTDUpdateEvent
        Implements Microsoft.Office.Interop.Excel.IRTDUpdateEvent

        Private _HeartBeatInterval As Integer

        Public Property HeartBeatInterval() As Integer Implements IRTDUpdateEvent.HeartbeatInterval
            Get
                Return _HeartBeatInterval
            End Get
            Set(ByVal value As Integer)
                _HeartBeatInterval = value
            End Set
        End Property

        Private Sub UpdateNotify() Implements IRTDUpdateEvent.UpdateNotify
        End Sub

        Private Sub Disconnect() Implements IRTDUpdateEvent.Disconnect
        End Sub
    End Class

    ''' <summary>
    ''' ProgID that Init passes to CreateObject to instantiate the RTD server.
    ''' </summary>
    Const RTDProgID As String = "gto"

    Const RTDUpdateEventProgID As String = "MyRTD.UpdateEvent"
    Const RTDEXEProgID As String = "MyRTDEXE.RTD"
    Const RTDEXEUpdateEventProgID As String = "MyRTDEXE.UpdateEvent"

    ''' <summary>
    ''' Second topic string for Convs papers, used by both SnapShot and ConnectData2RTD.
    ''' </summary>
    Const topic As String = "LastDealRate"


    Private lockObj As New Object
    ''' <summary>
    ''' Last known value per paper id; DataRefresh compares incoming bond values against it so that
    ''' Advise fires only on change. ConnectData2RTD clears it before resubscribing.
    ''' </summary>
    Private updateDataListDic As New Dictionary(Of String, String)
    ''' <summary>
    ''' Holds both directions of the fx/ETF mapping in one dictionary: topic id string to paper id,
    ''' and paper id to topic id. SnapShot fills it; ConnectData2RTD and DataRefresh read it.
    ''' </summary>
    Private updateDataFxRatesListDic As New Dictionary(Of String, String)
    ''' <summary>
    ''' Convs paper ids seen in SnapShot; DataRefresh checks membership here to route Convs updates.
    ''' </summary>
    Private updateDataConvListDic As New Dictionary(Of String, String)
    Private WithEvents _callback As New RTDUpdateEvent()

    Private rtdServer As IRtdServer

    Private TestConncetionCounter As Integer
    Private WithEvents iTimer As New System.Timers.Timer

    Friend Event Advise(ByVal Item As String, ByVal Value As String)


#Region "Advc"

    ''' <summary>
    ''' Next topic id for fx/ETF papers. It starts at 1000 and is incremented per subscription in
    ''' SnapShot, which keeps these ids apart from the 0 used for one-off reads.
    ''' </summary>
    Private fxCounter As Integer = 1000
#End Region


    Public Function StartConnection() As Boolean
        ' Polling is stopped while the server is being created.
        iTimer.Enabled = False
        ' The interval is set before Init passes the callback to ServerStart.
        _callback.HeartBeatInterval = 1
        If Init() Then
            Return True
        End If
        Return False
    End Function

    Public Function Init() As Boolean
        Try
            ' If creating the COM object fails, the Catch below runs and the method returns False.
            rtdServer = CType(CreateObject(RTDProgID), IRtdServer)

            If rtdServer Is Nothing = False Then
                rtdServer.ServerStart(_callback)
                If rtdServer Is Nothing = False Then
                    ' A heartbeat of 0 is treated as a dead server, which is terminated and
                    ' released. Returning the Integer converts any nonzero result to True and 0 to
                    ' False.
                    Dim result As Integer = rtdServer.Heartbeat()
                    If result = 0 Then
                        rtdServer.ServerTerminate()
                        rtdServer.DisconnectData(0)
                        rtdServer = Nothing
                    End If
                    Return result
                Else
                    Return False
                End If
            Else
                Return False
            End If

        Catch e As Exception
            Console.WriteLine("Error: {0} ", e.Message)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Reads a first value for every paper and raises Advise for each. It also assigns the fx/ETF
    ''' topic ids that ConnectData2RTD later reuses. Bond and Convs reads use topic 0 and disconnect
    ''' it right away. Running it twice for the same fx/ETF or Convs paper throws on the duplicate
    ''' dictionary key.
    ''' </summary>
    Public Function SnapShot(ByVal dicList As Dictionary(Of String, Connection_Control.ConnectDataType)) As Boolean
        Dim result As Object = Nothing
        For Each PaperId As String In dicList.Keys
            Dim PaperType As Connection_Control.ConnectDataType = dicList(PaperId)
            Select Case PaperType
                Case Connection_Control.ConnectDataType.Bond
                    ' Bond papers are read with the LastDealTime field.
                    Dim data = New Object() {PaperId, "LastDealTime"}
                    result = rtdServer.ConnectData(0, data, False)
                    RaiseEvent Advise(PaperId, result.ToString)
#Region "TestConnection"
                    TestConncetionCounter = TestConncetionCounter + 1
                    rtdServer.DisconnectData(0)
#End Region
                Case Connection_Control.ConnectDataType.FxRates, Connection_Control.ConnectDataType.ETF
#Region "Advc"
                    ' Fx/ETF ids are expected as two parts joined by an underscore, e.g. "A_B"
                    ' becomes the data pair {A, B}. Any other shape skips the read and leaves
                    ' result Nothing, so neither Advise nor an update entry follows.
                    Dim parts As String() = PaperId.Split("_"c)
#End Region
                    result = Nothing
                    If parts.Length = 2 Then
                        Dim data = New Object() {parts(0), parts(1)}
#Region "Advc"
                        ' On the first call, the first fx paper gets topic 1000, stored as
                        ' "1000"→paper and paper→1000; the next paper gets 1001.
                        result = rtdServer.ConnectData(fxCounter, data, False)
                        updateDataFxRatesListDic.Add(fxCounter.ToString, PaperId)
                        updateDataFxRatesListDic.Add(PaperId, fxCounter)
                        fxCounter += 1
#End Region
                    End If
                    If result IsNot Nothing Then RaiseEvent Advise(PaperId, result.ToString)
#Region "TestConnection"
                    TestConncetionCounter = TestConncetionCounter + 1
                    ' Only topic 0 is disconnected, so the fx topic stays registered for
                    ' ConnectData2RTD and DataRefresh.
                    rtdServer.DisconnectData(0)
#End Region
                Case Connection_Control.ConnectDataType.Convs
#Region "from file"
                    Dim data = New Object() {PaperId, topic}
                    result = rtdServer.ConnectData(0, data, False)
                    updateDataConvListDic.Add(PaperId, result.ToString)
                    RaiseEvent Advise(PaperId, result.ToString)
#End Region
#Region "TestConnection"
                    TestConncetionCounter = TestConncetionCounter + 1
                    rtdServer.DisconnectData(0)
#End Region
            End Select
            ' Every non-Nothing first value is recorded so DataRefresh can detect later changes.
            If Not result Is Nothing Then
                updateDataListDic.Add(PaperId, result.ToString)
            End If
            ' Short spin between papers before the next server call.
            Thread.SpinWait(15)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Subscribes each paper with GetNewValues set to True, then starts the timer that drives
    ''' DataRefresh. Fx/ETF papers depend on SnapShot having run, because their topic ids come from
    ''' updateDataFxRatesListDic. A missing entry throws, which is printed to the console, and the
    ''' loop ends before the timer starts.
    ''' </summary>
    Public Sub ConnectData2RTD(ByVal dicList As Dictionary(Of String, Connection_Control.ConnectDataType))
        Try
            Dim updateFrom As Boolean = True
            Dim result As Object = Nothing

            ' Clearing lets the Bond and FxRates Add calls below run without duplicate-key errors
            ' from SnapShot's entries.
            updateDataListDic.Clear()

            For Each PaperId As String In dicList.Keys
                Dim PaperType As Connection_Control.ConnectDataType = dicList(PaperId)
                Dim data() As Object
                Select Case PaperType
                    Case Connection_Control.ConnectDataType.Bond
                        data = New Object() {PaperId, "Timestamp"}
                        ' Bond ids double as topic ids, so they must parse as integers; a
                        ' non-numeric id throws.
                        result = rtdServer.ConnectData(CInt(PaperId), data, updateFrom)
                        updateDataListDic.Add(PaperId, result.ToString)
#Region "Advc Not Needed"
                    Case Connection_Control.ConnectDataType.Convs
                        data = New Object() {PaperId, topic}
                        result = rtdServer.ConnectData(CInt(PaperId), data, updateFrom)
#End Region
                    Case Connection_Control.ConnectDataType.ETF
#Region "Advc Not Needed"
                        Dim parts As String() = PaperId.Split("_"c)
#End Region
                        If parts.Length = 2 Then
                            data = New Object() {parts(0), parts(1)}
#Region "Advc Not Needed"
                            ' ETF papers reuse their SnapShot topic id but, unlike FxRates, are
                            ' not added back to updateDataListDic.
                            result = rtdServer.ConnectData(updateDataFxRatesListDic(PaperId), data, updateFrom)
#End Region
                        End If
                    Case Connection_Control.ConnectDataType.FxRates
                        Dim parts As String() = PaperId.Split("_"c)
                        If parts.Length = 2 Then
                            data = New Object() {parts(0), parts(1)}
                            result = rtdServer.ConnectData(updateDataFxRatesListDic(PaperId), data, updateFrom)
                            updateDataListDic.Add(PaperId, result.ToString)
                        End If
                End Select
            Next
            ' Interval in milliseconds, so DataRefresh runs about once per second.
            iTimer.Interval = 1000
            iTimer.Start()
        Catch e As Exception
            Console.WriteLine("Error: {0} ", e.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Polls the server for changed topics, maps each one to a paper id, and raises Advise. The
    ''' lock keeps timer callbacks from overlapping, since System.Timers.Timer can raise Elapsed on
    ''' several threads.
    ''' </summary>
    Public Sub DataRefresh()
        SyncLock lockObj
            Try
                ' A zero heartbeat skips this poll.
                If rtdServer.Heartbeat <> 0 Then
                    Dim rowCount As Integer = 0
                    Dim FrontData As Object(,)
                    ' RefreshData returns a 2-D array with topic ids in row 0 and values in row 1,
                    ' one column per changed topic.
                    FrontData = rtdServer.RefreshData(rowCount)
                    Dim PaperID As String
                    If FrontData.Length > 0 Then
                        For i As Integer = 0 To FrontData.GetUpperBound(1)
                            ' Fx/ETF topics are found by topic id in the reverse map and always
                            ' raise Advise, even when the value is unchanged.
                            If updateDataFxRatesListDic.ContainsKey(FrontData(0, i)) Then 'Advc
                                PaperID = updateDataFxRatesListDic(FrontData(0, i))
                                updateDataListDic(PaperID) = FrontData(1, i).ToString
                                RaiseEvent Advise(PaperID, updateDataListDic(PaperID))
#Region "TestConnection"
                                TestConncetionCounter = TestConncetionCounter + 1
#End Region

                            ElseIf updateDataConvListDic.ContainsKey(FrontData(0, i).ToString.PadLeft(8, "0"c)) Then 'Convs
                                PaperID = FrontData(0, i)
                                updateDataListDic(PaperID) = FrontData(1, i).ToString
                                RaiseEvent Advise(PaperID, updateDataListDic(PaperID))
#Region "TestConnection"
                                TestConncetionCounter = TestConncetionCounter + 1
#End Region

                            Else 'LastDealprice
                                ' Other topics are treated as bonds. The padded id must already be
                                ' in updateDataListDic, and Advise fires only when the value
                                ' differs from the stored one; unknown ids are skipped.
                                PaperID = FrontData(0, i).ToString.PadLeft(8, "0"c)

                                If updateDataListDic.ContainsKey(PaperID) Then
                                    'LastDealtime and others
                                    If Not updateDataListDic(PaperID) = FrontData(1, i).ToString Then
                                        updateDataListDic(PaperID) = FrontData(1, i).ToString
                                        RaiseEvent Advise(PaperID, updateDataListDic(PaperID))
#Region "TestConnection"
                                        TestConncetionCounter = TestConncetionCounter + 1
#End Region

                                    End If
                                Else
                                    Continue For
                                End If
                            End If

                        Next
                    End If


                End If
            Catch e As Exception
                Console.WriteLine("Error: {0} ", e.Message)
            End Try

        End SyncLock

    End Sub

    ''' <summary>
    ''' Reads each requested field of one bond on topic 0 and returns the values joined by commas,
    ''' e.g. fields {X, Y} give "vx,vy". An empty list yields an empty string.
    ''' </summary>
    Public Function getFullBondData(ByVal bondID As String, ByRef Fields As List(Of String)) As String
        Dim myDataList As New List(Of String)
        Dim result As String = ""
        Dim data As Object()
        For Each FieldName As String In Fields
            data = New Object() {bondID, FieldName}
            result = rtdServer.ConnectData(0, data, False)
            myDataList.Add(result)
        Next
        ' Topic 0 is disconnected once, after all reads.
        rtdServer.DisconnectData(0)
        Return String.Join(",", myDataList.ToArray)
    End Function

    Public Sub Disconnect()
        ' The timer is stopped first so DataRefresh does not poll a terminated server.
        iTimer.Stop()
        rtdServer.ServerTerminate()
    End Sub


    Private Sub iTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles iTimer.Elapsed
        DataRefresh()
    End Sub
End Class


#Region "Tlc_Terminal"
''' <summary>
''' Terminal client that sends subscription command lines, parses "id|value" messages into Advise
''' events, and raises EndSnapShot when its message counter reaches AddBookConnect_Num.
''' </summary>
Friend Class Tlc_terminal


    Private BizTerminalCon As Biz.Common.TerminalProcessCommunicationClient.TerminalProcessCommunicationClient

    ''' <summary>
    ''' Counts messages whose id parses; an unparseable id decrements it.
    ''' </summary>
    Private Number_Line As Integer = 0

    Friend Event Advise(ByVal Item As String, ByVal Value As String)
    Friend Event EndSnapShot()

    Private Const ConvertPriceField As String = "Shaar"

    Private Shared charSeparators() As Char = {"#"c}
    ''' <summary>
    ''' Set by ErrorCallback on a "No connection" error. ServerStart reads it right after Connect,
    ''' so it only affects that result if the error arrived by then.
    ''' </summary>
    Private FailConn As Boolean = False
    ''' <summary>
    ''' Counter value at which EndSnapShot is raised.
    ''' </summary>
    Private AddBookConnect_Num As Integer = 850

    Public Function Tlc_Init() As Boolean
        Try
            Return ServerStart()
        Catch ex As Exception
            Log_Control.Write2Log("Tlc Tlc_Load ERR : " & ex.Message & " Place :" & ex.StackTrace, True, True)
            Return False
        End Try
    End Function

    Public Function ServerStart() As Boolean
        Try
            ' Builds the client with this class's callbacks for messages, new connections,
            ' connection status and errors.
            BizTerminalCon = New Biz.Common.TerminalProcessCommunicationClient.TerminalProcessCommunicationClient(7170, AddressOf MessageRecievedFromServerCallback, AddressOf NewServertConnectedCallBack, AddressOf ConnectedToTerminalCallback, AddressOf ErrorCallback, True, "127.0.0.1")

            BizTerminalCon.Connect()
            If FailConn Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    Private Sub MessageRecievedFromServerCallback(ByVal name As String, ByVal message As String)
        Try
            Dim PaperId As Integer
            Dim Value As String() = message.Split("|"c)

            ' Messages split on "|" with the paper id at position 0 and data at position 1, e.g.
            ' "0123|45.6" raises Advise("123", "45.6") because the id passes through an Integer.
            ' "NA" data is ignored, and a message without "|" throws an index error that is
            ' logged.
            If Value(Commands.DataPos) <> "NA" Then
                If Integer.TryParse(Value(Commands.PaperIdPos), PaperId) Then
                    RaiseEvent Advise(PaperId, Value(Commands.DataPos))
                    ' With no decrements, EndSnapShot fires on the 851st valid message, when the
                    ' counter is 850 before incrementing.
                    If Number_Line = AddBookConnect_Num Then
                        SnapShotEnd()
                    End If
                    Number_Line = Number_Line + 1
                Else
                    Number_Line = Number_Line - 1
                End If
            End If
        Catch ex As Exception
            Log_Control.Write2Log("Terminal MessageRecievedFromServerCallback Err :" & ex.Message & " Place :" & ex.StackTrace, True, True)
        End Try
    End Sub

    Private Sub SnapShotEnd()
        RaiseEvent EndSnapShot()
    End Sub

    Private Sub ConnectedToTerminalCallback(ByVal name As String, ByVal message As String)
        Select Case message
            Case "Connection established!"
            Case Else
                ' Any status other than the established text pumps the Windows Forms message
                ' queue.
                System.Windows.Forms.Application.DoEvents()
        End Select
    End Sub

    Private Sub ErrorCallback(ByVal name As String, ByVal message As String)
        ' A "No connection" error marks the connection failed and sends unsubscribe-all; other
        ' errors are only logged.
        If message.Contains("No connection") Then
            Msg2Clint("ישנה תקלה בתקשורת טרמינל", "אנא וודאו שתוכנת טרמינל פועלת כראוי")
            FailConn = True
            StopConnection()
            Exit Sub
        End If
        Log_Control.Write2Log("Terminal ErrorCallback Err : " & message, True, True)
    End Sub


    Private Sub NewServertConnectedCallBack(ByVal message As String)
    End Sub

    Delegate Sub SnapShotEndDelegate()
    Delegate Sub UpdateNumberLinesDelegate()

    ''' <summary>
    ''' Command codes and message field positions shared by sending and parsing.
    ''' </summary>
    Public Structure Commands
        Const Subscribe As String = "S"
        Const Unsubscribe As String = "U"
        Const UnsubscribeAll As String = "X"
        Const PaperIdPos As Integer = 0
        Const DataPos As Integer = 1
        Public i As Integer
    End Structure


    ''' <summary>
    ''' Sends each line of FieldsList up to the "--Books--" marker, pausing one second after each
    ''' send. Other lines starting with "--" are skipped.
    ''' </summary>
    Friend Sub ConnectList2Terminal(ByVal BondsDic As Dictionary(Of String, Connection_Control.ConnectDataType), ByVal FieldsList As List(Of String))

        Try
            For Each str1 As String In FieldsList
                If Not str1.StartsWith("--") Then
                    BizTerminalCon.Send(str1)
                    Threading.Thread.Sleep(1000)
                ElseIf str1 = "--Books--" Then
                    Exit For
                End If
            Next
        Catch ex As Exception
            Msg2Clint(" תוכנת מסחר - ביזפורטל", "אנא בדוק הגדרות תקשורת")
        End Try

    End Sub

    ''' <summary>
    ''' Returns the keys whose type equals criteria, in dictionary enumeration order.
    ''' </summary>
    Public Function FindInDict(ByVal BondsListDic As Dictionary(Of String, Connection_Control.ConnectDataType), ByVal criteria As Connection_Control.ConnectDataType) As List(Of String)
        Dim MyList As New List(Of String)
        For Each str As String In BondsListDic.Keys
            If BondsListDic(str).Equals(criteria) Then
                MyList.Add(str)
            End If
        Next
        Return MyList
    End Function

    Public Class MyUpdateData

        Private iTopicId As Integer
        Private iTopicData() As String

        Public Property topicId As Integer
            Get
                Return iTopicId
            End Get
            Set(ByVal value As Integer)
                iTopicId = value
            End Set
        End Property

        Public Property topicData As String()
            Get
                Return iTopicData
            End Get
            Set(ByVal value As String())
                iTopicData = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Sends every line after "--Books--" without pausing between them, then waits once;
    ''' ConnectList2Terminal handles the lines before the marker. Returns True even when sending
    ''' fails.
    ''' </summary>
    Public Function AddBookBluks(ByVal FieldsList As List(Of String)) As Boolean
        Dim BookStart As Boolean

        Try
            BookStart = False
            For Each str As String In FieldsList
                If str = "--Books--" Then
                    BookStart = True
                Else
                    If BookStart Then
                        BizTerminalCon.Send(str)

                    End If
                End If
            Next
            Threading.Thread.Sleep(1000)
        Catch ex As Exception
            Msg2Clint(" תוכנת מסחר - ביזפורטל", "אנא בדוק הגדרות תקשורת")
        End Try
        Return True
    End Function

    Public Sub UpdateNumberLines()

    End Sub

    Public Function StopConnection() As Boolean
        Try
            ' Sends the single code "X".
            BizTerminalCon.Send(Commands.UnsubscribeAll)
        Catch ex As Exception
            Log_Control.Write2Log("Tlc StopConnection ERR : " & ex.Message & " Place :" & ex.StackTrace, True, True)
        End Try
        Return True
    End Function


    Public Sub DisconnectData(ByVal topicId As Integer)
        ' e.g. topicId 7 sends "U|7".
        BizTerminalCon.Send(Commands.Unsubscribe + "|" + topicId.ToString)
    End Sub

    Public Function Msg2Clint(ByVal msg As String, ByVal title As String) As Object
        Return ""
    End Function

End Class
#End Region
