' Links a market-data source to text output files: a DDE service chosen by ConnectType, or the
' Tlc_terminal or RTD_API objects for Terminal_API and TradeOne. StartConnection drives the
' sequence. It calls init, then either the terminal or TradeOne start method, or RunSnapShot
' followed by StartHotConnection. GetBondsList and GetBondFieldsList load BondsListDic and
' FieldsList from CSV files under TempDir, and the snapshot loop and every advise handler read
' these two collections. Every result goes through write2File as a numbered line in rolling output
' files. In the payload, -99 marks an error, 99 marks the end of a snapshot and -1 marks an
' instrument without data.
Imports System.IO
Public Class Connection_Control
    ''' <summary>
    ''' Selects the data source. The constructor maps the DDE types to a service and topic, while
    ''' TradeOne and Terminal_API use their own objects in init.
    ''' </summary>
    Public Enum ConnectType
        Auto = 0
        Bizportal = 1
        Terminal = 2
        Megama = 3
        Tiker = 4
        TradeOne = 5
        Terminal_API = 6
    End Enum
    ''' <summary>
    ''' Category of an instrument, set by the section headers in BondList.csv; its number is the
    ''' first payload field of each data line, so a Bond line starts with "1,".
    ''' </summary>
    Public Enum ConnectDataType
        Bond = 1
        Convs = 2
        FxRates = 3
        DollarFuture = 4
        ETF = 5
        Books = 6
    End Enum
    ''' <summary>
    ''' Raised through ConnectionStatusChanged as a connection moves through its stages; each err
    ''' value names the stage that failed.
    ''' </summary>
    Public Enum ConnectStatus
        Init = 0
        connecting = 1
        connected = 2
        RunSnapShot = 3
        closeing = 4
        disconnected = 5
        errInit = 6
        errHotAdvisesConn = 7
        errSnapShot = 8
        errConn = 9
    End Enum
    ''' <summary>
    ''' Read by the OutPutFileName and CloseConnectionFileName initializers, so it must be set
    ''' before an instance is created; it is concatenated directly with "quavitor\", so it needs a
    ''' trailing separator.
    ''' </summary>
    Public Shared TempDir As String = ""
    ''' <summary>
    ''' write2File forces a flush when more than one second has passed since this time.
    ''' </summary>
    Private LastTimeWrite2File As Date = Now
    Private WithEvents Hot_DDE As DDE_Control
    Private WithEvents Cold_DDE As DDE_Control
    ''' <summary>
    ''' Number prefixed to each output line; it returns to 1 when write2File moves to the next file
    ''' at 10000.
    ''' </summary>
    Private LineIndex As Integer = 1
    ''' <summary>
    ''' Substituted for {0} in OutPutFileName; each rollover increments it, and ClearAllOutPutFile
    ''' does not reset it.
    ''' </summary>
    Private FileIndex As Integer = 0
    Private WithEvents Terminal As Tlc_terminal
    Private WithEvents TradeOne As RTD_API
    Private iConnectionType As ConnectType = Nothing
    ''' <summary>
    ''' Maps instrument key to category; the first occurrence of a key wins. Drives the snapshot
    ''' loop and hot advises, and filters the items the terminal and TradeOne handlers accept.
    ''' </summary>
    Private BondsListDic As New Dictionary(Of String, ConnectDataType)
    ''' <summary>
    ''' Field names in file order; this order fixes the column order of every row built by
    ''' GetColdDataLine.
    ''' </summary>
    Private FieldsList As New List(Of String)
    Private OutPutFileName As String = TempDir & "quavitor\DdeOutPut{0}.txt"
    ' Built with Path.Combine: File.Exists does not map a backslash path under Mono.
    Private CloseConnectionFileName As String = Path.Combine(TempDir, "quavitor", "haltrans.txt")
    ''' <summary>
    ''' Current output writer, opened lazily in append mode by write2File; fs and sr are shared by
    ''' both CSV readers and are also closed by close.
    ''' </summary>
    Private wf As StreamWriter = Nothing
    Private fs As FileStream
    Private sr As StreamReader
    ''' <summary>
    ''' Work queue drained by CheckUpdates; reads and removals are done under a lock on the list
    ''' itself.
    ''' </summary>
    Private NeededUpdateList As New List(Of String)
    Private TrdupdateData As New System.Threading.Thread(AddressOf CheckUpdates)
    Friend Event ConnectionStatusChanged(ByVal Status As ConnectStatus)
    Private Dde_Topic As String
    Private Dde_Service As String
    ''' <summary>
    ''' Set by close before anything else; the advise handlers test it and drop updates once
    ''' shutdown has begun.
    ''' </summary>
    Private RunExit As Boolean = False
    ''' <summary>
    ''' When True, init opens no hot channel and StartConnection reports connected right after the
    ''' snapshot; set it before calling StartConnection.
    ''' </summary>
    Friend OnlySnapshot As Boolean = False
    ''' <summary>
    ''' Total counters exposed by GetgoodData and GetBadData; the two Checked counters below form a
    ''' streak window used by GetBondLineData.
    ''' </summary>
    Private iGetgoodData As Integer = 0
    Private iGetBadData As Integer = 0
    Private iBadDataChecked As Integer = 0
    Private iGoodDataChecked As Integer = 0
    ''' <summary>
    ''' Stores only the service/topic pair and the type; no connection is opened until init.
    ''' Bizportal and Terminal share one pair, Auto gets empty strings and Terminal_API sets none.
    ''' </summary>
    Public Sub New(ByVal ConnectType As ConnectType)
        Select Case ConnectType
            Case Connection_Control.ConnectType.Bizportal
                Me.Dde_Service = "STAR32"
                Me.Dde_Topic = "DDE"
            Case Connection_Control.ConnectType.Terminal
                Me.Dde_Service = "STAR32"
                Me.Dde_Topic = "DDE"
            Case Connection_Control.ConnectType.Megama
                Me.Dde_Service = "Megama"
                Me.Dde_Topic = "tbl"
            Case Connection_Control.ConnectType.Tiker
                Me.Dde_Service = "Mivzak"
                Me.Dde_Topic = "onl"
            Case Connection_Control.ConnectType.TradeOne
                Me.Dde_Service = "tradeone"
                Me.Dde_Topic = "GTO"
            Case Connection_Control.ConnectType.Auto
                Me.Dde_Service = ""
                Me.Dde_Topic = ""
            Case Connection_Control.ConnectType.Terminal_API

        End Select
        Me.iConnectionType = ConnectType
    End Sub
    Public Function init() As Boolean
        Try
            ' Runs outside the inner Try, so a failure while deleting old files (for example a
            ' missing folder) is logged by the outer handler, which writes its -99 line without
            ' forcing a flush.
            ClearAllOutPutFile()
            Try
                RaiseEvent ConnectionStatusChanged(ConnectStatus.Init)
                ' The TradeOne and Terminal_API branches only create their objects and fall
                ' through to the final Return True; data starts flowing in their own Start
                ' methods.
                If Me.iConnectionType = ConnectType.TradeOne Then
                    Me.TradeOne = New RTD_API()
                ElseIf Me.iConnectionType = ConnectType.Terminal_API Then
                    Me.Terminal = New Tlc_terminal
                    ' A False result is turned into an exception so that the inner handler reports
                    ' errInit and writes the -99 line.
                    If Me.Terminal.Tlc_Init() = True Then
                    Else
                        Throw New Exception("Terminal Not Init")
                    End If
                Else
                    ' The cold channel serves one-off requests for the snapshot; the hot channel
                    ' opened next carries the live advises.
                    Me.Cold_DDE = New DDE_Control(Me.Dde_Service, Me.Dde_Topic)
                    If Me.Cold_DDE.IsConnected = True Then

                        If OnlySnapshot = False Then
                            Me.Hot_DDE = New DDE_Control(Me.Dde_Service, Me.Dde_Topic)
                            If Me.Hot_DDE.IsConnected = True Then
                                Me.Hot_DDE.IsHot = True
                            Else
                                ' A failed hot channel is reported here, yet init still returns
                                ' True; StartHotConnection then returns False on its IsConnected
                                ' check.
                                RaiseEvent ConnectionStatusChanged(ConnectStatus.errInit)
                                Me.write2File("-99,Cannaot Init3", True)
                            End If
                        End If

                        RaiseEvent ConnectionStatusChanged(ConnectStatus.connecting)
                        Return True
                    Else
                        RaiseEvent ConnectionStatusChanged(ConnectStatus.errInit)
                        Me.write2File("-99,Cannaot Init2", True)
                        Return False
                    End If
                End If

            Catch ex As Exception
                RaiseEvent ConnectionStatusChanged(ConnectStatus.errInit)
                Me.write2File("-99,Cannaot Init1", True)
                Log_Control.Write2Log("Connection_Control init New DDE_Control ERR :  " & ex.Message & " Place : " & ex.StackTrace, True, True)
                Return False
            End Try
        Catch ex As Exception
            Log_Control.Write2Log("Connection_Control init ERR :  " & ex.Message & " Place : " & ex.StackTrace, True, True)
            RaiseEvent ConnectionStatusChanged(ConnectStatus.errInit)
            Me.write2File("-99,Cannaot Init2", False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Subscribes every key on the hot channel. iErr counts consecutive failures and resets on each
    ''' success, so 10 failures, one success and 10 more failures carry on, while 16 failures in a
    ''' row abort with errHotAdvisesConn. With no hot channel (OnlySnapshot), the IsConnected call
    ''' throws and the handler returns False.
    ''' </summary>
    Public Function StartHotConnection() As Boolean
        Try
            If Me.Hot_DDE.IsConnected = True Then
                Dim iErr As Integer = 0
                For Each Bond As String In Me.BondsListDic.Keys
                    If Me.Hot_DDE.DDE_StartAdvise(Bond, False) = True Then
                        iErr = 0
                    Else
                        iErr += 1
                    End If
                    If iErr > 15 Then
                        RaiseEvent ConnectionStatusChanged(ConnectStatus.errHotAdvisesConn)
                        Me.write2File("-99,Bad Too Much Start Advise", True)
                        Return False
                    End If
                Next
            Else
                Return False
            End If
        Catch ex As Exception
            Log_Control.Write2Log("Connection_Control StartHotConnection ERR :  " & ex.Message & " Place : " & ex.StackTrace, True, True)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Reloads both lists and hands them to the terminal. The snapshot end arrives later through
    ''' Terminal_EndSnapShot, which writes the 99 line and raises connected.
    ''' </summary>
    Public Function StartTerminalConnection() As Boolean
        Try
            RaiseEvent ConnectionStatusChanged(ConnectStatus.connecting)
            GetBondsList()
            GetBondFieldsList()
            Terminal.ConnectList2Terminal(Me.BondsListDic, Me.FieldsList)
            RaiseEvent ConnectionStatusChanged(ConnectStatus.RunSnapShot)
            Return True
        Catch ex As Exception
            RaiseEvent ConnectionStatusChanged(ConnectStatus.errConn)
            Me.write2File("-99,Cannaot StartTerminalConnection", True)
            Log_Control.Write2Log("Connection_Control StartTerminalConnection ERR :  " & ex.Message & " Place : " & ex.StackTrace, True, True)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The 99 marker is written only if SnapShot returns True, but ConnectData2RTD subscribes in
    ''' either case; live values then arrive through TradeOne_Advise.
    ''' </summary>
    Public Function StartTradeOneConnection() As Boolean
        Try
            GetBondsList()
            GetBondFieldsList()
            If Me.TradeOne.StartConnection = True Then
                If Me.TradeOne.SnapShot(Me.BondsListDic) = True Then
                    Me.write2File("99,Finish SnapShot", True)
                End If
                Me.TradeOne.ConnectData2RTD(Me.BondsListDic)
            Else
                RaiseEvent ConnectionStatusChanged(ConnectStatus.errConn)
                Me.write2File("-99,Cannaot Init", True)
                Return False
            End If
        Catch ex As Exception
            RaiseEvent ConnectionStatusChanged(ConnectStatus.errConn)
            Me.write2File("-99,Cannaot StartTradeOneConnection", True)
            Log_Control.Write2Log("Connection_Control StartTradeOneConnection ERR :  " & ex.Message & " Place : " & ex.StackTrace, True, True)
            Return False
        End Try
        Return True

    End Function
    Public Sub close(Optional ByVal CloseAdvises As Boolean = True)
        ' Set first so that advise handlers run during the DoEvents loop below return immediately
        ' instead of writing to a writer that is being closed.
        Me.RunExit = True
        If Me.Hot_DDE IsNot Nothing Then
            Me.Hot_DDE.IsHot = False
            ' fs and sr are closed too, in case a CSV read was left open by an exception inside
            ' GetBondsList or GetBondFieldsList.
            If Me.fs IsNot Nothing Then
                Me.fs.Close()
            End If
            If Me.sr IsNot Nothing Then
                Me.sr.Close()
            End If
            If Me.wf IsNot Nothing Then
                Me.wf.Close()
            End If
            ' Lets pending window messages, and any handler runs they trigger, finish before the
            ' advises are stopped and the channel is disposed.
            For i As Integer = 1 To 50
                Application.DoEvents()
            Next
            RaiseEvent ConnectionStatusChanged(ConnectStatus.closeing)
            ' RunSnapShot passes False when a snapshot fails; the advises are then left, but the
            ' hot channel is still disposed.
            If CloseAdvises Then
                Me.Hot_DDE.DDE_StopAllAdvises()
            End If
            Me.Hot_DDE.Dispose()

        ElseIf Me.wf IsNot Nothing Then
            Me.wf.Close()
        End If
        If Me.Cold_DDE IsNot Nothing Then
            Me.Cold_DDE.Dispose()
        End If
        RaiseEvent ConnectionStatusChanged(ConnectStatus.disconnected)
    End Sub
    ''' <summary>
    ''' A header line switches the current category, and any other line is added as a key of that
    ''' category; lines before any header count as Bond. For example "--ETF--", "1234", "--Bonds--",
    ''' "5678" gives 1234→ETF and 5678→Bond. Matching is exact, so a header with extra spaces
    ''' becomes a key, and an empty line adds the key "". A missing file throws to the caller's
    ''' handler.
    ''' </summary>
    Public Function GetBondsList()
        Dim BondFileName As String = TempDir & "quavitor\BondList.csv"
        ' FileShare.ReadWrite lets another process keep the file open for writing while it is
        ' read.
        fs = New FileStream(BondFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        sr = New StreamReader(fs)
        Me.BondsListDic.Clear()
        Dim iType As ConnectDataType = ConnectDataType.Bond
        Dim Line As String = sr.ReadLine
        While Line IsNot Nothing
            Select Case Line
                Case "--Bonds--"
                    iType = ConnectDataType.Bond
                Case "--Convs--"
                    iType = ConnectDataType.Convs
                Case "--FxRates--"
                    iType = ConnectDataType.FxRates
                Case "--DollarFuture--"
                    iType = ConnectDataType.DollarFuture
                Case "--ETF--"
                    iType = ConnectDataType.ETF
                Case "--Books--"
                    iType = ConnectDataType.Books
                Case Else
                    If Me.BondsListDic.ContainsKey(Line) = False Then
                        Me.BondsListDic.Add(Line, iType)
                    End If
            End Select
            Line = sr.ReadLine
        End While
        sr.Close()
        fs.Close()
        sr.Dispose()
        fs.Dispose()
        Return True
    End Function
    ''' <summary>
    ''' Fetches one value set per key. A Bond row comes from GetBondLineData, and an "Error" result
    ''' closes without stopping advises and raises errSnapShot. Other categories request the key
    ''' itself as a single DDE item. Books keys match no Case and are skipped. A value of "ERROR" is
    ''' still written.
    ''' </summary>
    Public Function RunSnapShot() As Boolean
        Try
            GetBondsList()
            GetBondFieldsList()
            RaiseEvent ConnectionStatusChanged(ConnectStatus.RunSnapShot)
            For Each Key As String In Me.BondsListDic.Keys
                Select Case Me.BondsListDic(Key)
                    Case ConnectDataType.Bond
                        Dim Line As String = Me.GetBondLineData(Key)
                        If Line = "Error" Then
                            Me.close(False)
                            RaiseEvent ConnectionStatusChanged(ConnectStatus.errSnapShot)
                            Return False
                        Else
                            Me.write2File(Line)
                        End If
                    Case ConnectDataType.Convs, ConnectDataType.ETF, ConnectDataType.FxRates, ConnectDataType.DollarFuture
                        Dim Value As String = ""
                        ' These two services need an advise started before the request answers, so
                        ' each key is advised, requested and stopped in turn.
                        If Me.iConnectionType = ConnectType.Bizportal OrElse Me.iConnectionType = ConnectType.Terminal Then
                            If Me.Cold_DDE.DDE_StartAdvise(Key, True) Then
                                Value = Me.Cold_DDE.DDE_Request(Key)
                                Me.Cold_DDE.DDE_StopAdvise(Key)
                            Else
                                Value = "ERROR"
                            End If
                        Else
                            Value = Me.Cold_DDE.DDE_Request(Key)
                        End If
                        If Value = "ERROR" Then
                        End If
                        ' For example, ETF key X with value 12.3 gives "5,X,12.3", which
                        ' write2File then prefixes with the line number.
                        Me.write2File(Me.BondsListDic(Key) & "," & Key & "," & Value)
                End Select
            Next
            ' A forced flush makes the end marker visible to readers of the file at once.
            Me.write2File("99,Finish SnapShot", True)
            Return True
        Catch ex As Exception
            RaiseEvent ConnectionStatusChanged(ConnectStatus.errSnapShot)
            Me.write2File("-99,Cannaot RunSnapShot", True)
            Log_Control.Write2Log("Connection_Control RunSnapShot ERR :  " & ex.Message & " Place : " & ex.StackTrace, True, True)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Each stage raises its own error status and writes its own -99 line on failure, so the empty
    ''' Else branches need nothing more. Only the DDE branch raises connected here; the terminal
    ''' path raises it from Terminal_EndSnapShot.
    ''' </summary>
    Public Sub StartConnection()
        If Me.iConnectionType = ConnectType.Terminal_API Then
            If Me.init() = True Then
                Me.StartTerminalConnection()
            Else

            End If
        ElseIf Me.iConnectionType = ConnectType.TradeOne Then
            If Me.init() = True Then
                Me.StartTradeOneConnection()
            Else

            End If
        Else
            If Me.init() = True Then
                If Me.RunSnapShot() = True Then
                    If Me.OnlySnapshot = False Then
                        If Me.StartHotConnection() = True Then
                            RaiseEvent ConnectionStatusChanged(ConnectStatus.connected)
                        Else

                        End If
                    Else
                        RaiseEvent ConnectionStatusChanged(ConnectStatus.connected)
                    End If
                Else

                End If
            Else

            End If
        End If

    End Sub
    ''' <summary>
    ''' Normalizes the key by stripping "UTIM" for Bizportal/Terminal, or by keeping the part before
    ''' the first underscore ("1234_A" → "1234"); the stripped key is what gets written. Good data
    ''' needs a nonempty value without "ERROR". The bad streak is cleared only after more than 10
    ''' good rows in a row, and one bad row restarts the good count. So 101 bad rows without 11
    ''' consecutive good ones return "Error", and later bad rows keep returning it until a clear
    ''' happens.
    ''' </summary>
    Public Function GetBondLineData(ByVal Key As String) As String
        Dim DataLine As String = ""
        Dim Value As String = ""
        Dim strKey As String
        If Me.iConnectionType = ConnectType.Bizportal OrElse Me.iConnectionType = ConnectType.Terminal Then
            strKey = Key.Replace("UTIM", "")
            Value = GetColdDataLine(strKey, True)
        Else
            strKey = Key.Split("_"c)(0)
            Value = GetColdDataLine(strKey, False)
        End If
        ' DDE values can carry line breaks, which would split one output record across lines.
        Value = Value.Replace(Environment.NewLine, "")

        If Value.Length > 0 AndAlso Value.Contains("ERROR") = False Then
            DataLine = ConnectDataType.Bond & "," & strKey & "," & Value
            iGetgoodData += 1
            iGoodDataChecked += 1
            If iGoodDataChecked > 10 Then
                iGoodDataChecked = 0
                iBadDataChecked = 0
            End If
        Else
            ' "-1,key" tells the reader that this instrument returned no usable data.
            DataLine = "-1" & "," & strKey
            iGetBadData += 1
            iBadDataChecked += 1
            iGoodDataChecked = 0
            If iBadDataChecked > 100 Then
                Me.write2File("-99,100 Bad GetBondLineData Emety", True)
                Log_Control.Write2Log("Connection Problem GetBondLineData Emepty > 100", True, True)
                Return "Error"
            End If
        End If
        Return DataLine
    End Function
    ''' <summary>
    ''' Each line is one field name; duplicates are skipped, so the first occurrence fixes the
    ''' column position.
    ''' </summary>
    Public Function GetBondFieldsList()
        Dim BondFieldsFileName As String = TempDir & "quavitor\DdeFields.csv"
        fs = New FileStream(BondFieldsFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        sr = New StreamReader(fs)
        Me.FieldsList.Clear()
        Dim Line As String = sr.ReadLine
        While Line IsNot Nothing
            If Me.FieldsList.Contains(Line) = False Then
                Me.FieldsList.Add(Line)
            End If
            Line = sr.ReadLine
        End While
        sr.Close()
        fs.Close()
        sr.Dispose()
        fs.Dispose()
        Return True
    End Function
    ''' <summary>
    ''' Works only when DDE_Pause returns True, and calls DDE_Resume afterward unless closing began.
    ''' For a Bond, the pushed value is ignored and the full row is read again through the cold
    ''' channel. Other categories write the pushed value, trimmed and without line breaks. An
    ''' "Error" from the bond path raises errConn but does not close.
    ''' </summary>
    Private Sub Hot_DDE_Advise(ByVal Item As String, ByVal Value As String) Handles Hot_DDE.Advise
        If RunExit Then
            Exit Sub
        End If
        If Me.Hot_DDE.DDE_Pause = True Then
            Select Case Me.BondsListDic(Item)
                Case ConnectDataType.Bond
                    Dim Line As String = Me.GetBondLineData(Item)
                    If Line = "Error" Then
                        RaiseEvent ConnectionStatusChanged(ConnectStatus.errConn)

                    Else
                        Me.write2File(Line)
                    End If
                Case ConnectDataType.Convs, ConnectDataType.ETF, ConnectDataType.FxRates, ConnectDataType.DollarFuture
                    Dim Line As String = Me.BondsListDic(Item) & "," & Item & "," & Value.Trim.Replace(Environment.NewLine, "")
                    write2File(Line)
                    iGetgoodData += 1
            End Select
            If RunExit = False AndAlso Me.Hot_DDE.DDE_Resume = False Then
                Application.DoEvents()
                Exit Sub
            End If
        Else
            Application.DoEvents()
        End If
    End Sub
#Region "Event terminal"
    ''' <summary>
    ''' Adds the book subscriptions with the field list only after the snapshot finishes, then
    ''' writes the forced-flush end marker.
    ''' </summary>
    Private Sub Terminal_EndSnapShot() Handles Terminal.EndSnapShot
        Terminal.AddBookBluks(Me.FieldsList)
        Me.write2File("99,Finish SnapShot", True)
        RaiseEvent ConnectionStatusChanged(ConnectStatus.connected)
    End Sub
    ''' <summary>
    ''' Skips "NA" and values starting with "Short_Name=##". An unknown item is retried left-padded
    ''' with zeros to eight characters ("12345" → "00012345"); longer keys stay unchanged, and items
    ''' still unknown are dropped. An empty value is written as "-1,item".
    ''' </summary>
    Private Sub Terminal_Advise(ByVal Item As String, ByVal Value As String) Handles Terminal.Advise
        If RunExit = False AndAlso Value <> "NA" Then
            If Value.StartsWith("Short_Name=##") = False Then
                If Me.BondsListDic.ContainsKey(Item) = False Then
                    Item = Item.PadLeft(8, "0"c)

                End If
                If Me.BondsListDic.ContainsKey(Item) Then
                    Dim Line As String = ""
                    If Value <> "" Then
                        Line = Me.BondsListDic(Item) & "," & Item & "," & Value
                        iGetgoodData += 1
                    Else
                        Line = "-1" & "," & Item
                    End If

                    Me.write2File(Line)
                Else
                    Application.DoEvents()
                End If
            End If
        End If
    End Sub
#End Region
#Region "Event Tradeone"
    ''' <summary>
    ''' Drops updates after close and those with "NA" or empty values, and applies the same
    ''' zero-padding lookup as Terminal_Advise. A Bond row is rebuilt from getFullBondData over
    ''' FieldsList instead of the pushed value; every other category writes the pushed value.
    ''' </summary>
    Private Sub TradeOne_Advise(ByVal Item As String, ByVal Value As String) Handles TradeOne.Advise
        If RunExit = True Then
            Application.DoEvents()
            Exit Sub
        End If
        If Value = "NA" OrElse Value = "" Then
            Application.DoEvents()
            Exit Sub
        End If
        If Me.BondsListDic.ContainsKey(Item) = False Then
            Item = Item.PadLeft(8, "0"c)
        End If
        If Me.BondsListDic.ContainsKey(Item) Then
            Dim Line As String = ""
            Select Case Me.BondsListDic(Item)
                Case ConnectDataType.Bond
                    If Value <> "" Then
                        Line = Me.BondsListDic(Item) & "," & Item & "," & Me.TradeOne.getFullBondData(Item, Me.FieldsList)
                        iGetgoodData += 1
                    Else
                        Line = "-1" & "," & Item
                    End If
                Case ConnectDataType.Convs
                    Line = Me.BondsListDic(Item) & "," & Item & "," & Value
                    iGetgoodData += 1
                Case ConnectDataType.ETF
                    Line = Me.BondsListDic(Item) & "," & Item & "," & Value
                    iGetgoodData += 1
                Case Else
                    Line = Me.BondsListDic(Item) & "," & Item & "," & Value
                    iGetgoodData += 1
            End Select

            Me.write2File(Line)
        Else
            Application.DoEvents()
        End If

    End Sub
#End Region
    ''' <summary>
    ''' Polls every 200 ms without end. Each pass processes as many items as were queued when it
    ''' began, so items added during a pass wait for the next one. The lock covers only the list
    ''' access, not the DDE request. Remove deletes the first equal entry, so a duplicate is handled
    ''' once per entry.
    ''' </summary>
    Public Sub CheckUpdates()
        While True
            If Me.NeededUpdateList.Count > 0 Then
                For i As Integer = 0 To Me.NeededUpdateList.Count - 1
                    Dim Item As String
                    SyncLock Me.NeededUpdateList
                        Item = Me.NeededUpdateList(0)
                    End SyncLock
                    If CStr(GetColdDataLine(Item)) IsNot Nothing Then
                        Application.DoEvents()
                    End If
                    SyncLock Me.NeededUpdateList
                        Me.NeededUpdateList.Remove(Item)
                    End SyncLock
                Next
            End If
            System.Threading.Thread.Sleep(200)
        End While
    End Sub
    ''' <summary>
    ''' Builds one comma-joined row of field values in FieldsList order. The DDE item is field+key
    ''' for Bizportal/Terminal and key+field otherwise; fields P and Y with key 1234 on Bizportal
    ''' request P1234 and Y1234. When NeedAdvise is set, a failed advise start yields "ERROR" for
    ''' that field.
    ''' </summary>
    Public Function GetColdDataLine(ByVal Item As String, Optional ByVal NeedAdvise As Boolean = False) As Object
        Dim DataLine As String = ""
        Dim strKey As String
        If Me.iConnectionType = ConnectType.Bizportal OrElse Me.iConnectionType = ConnectType.Terminal Then
            strKey = Item.Replace("UTIM", "")
        Else
            strKey = Item.Split("_"c)(0)
        End If
        For i As Integer = 0 To Me.FieldsList.Count - 1
            If i > 0 Then
                DataLine &= ","
            End If
            Dim Value As String
            Dim DdeItem As String = ""
            If Me.iConnectionType = ConnectType.Bizportal OrElse Me.iConnectionType = ConnectType.Terminal Then
                DdeItem = Me.FieldsList(i) & strKey
            Else
                DdeItem = strKey & Me.FieldsList(i)
            End If
            If NeedAdvise Then
                If Me.Cold_DDE.DDE_StartAdvise(DdeItem, True) Then
                    Value = Me.Cold_DDE.DDE_Request(DdeItem)
                    Me.Cold_DDE.DDE_StopAdvise(DdeItem)
                Else
                    Value = "ERROR"
                End If
            Else
                Value = Me.Cold_DDE.DDE_Request(DdeItem)
            End If
            ' Commas inside a value are removed so that they cannot shift the columns of the
            ' output line.
            If Value.Contains(",") Then
                Value = Value.Replace(",", "")
            End If
            If Value.Length = 1 AndAlso Value = " " Then
                Value = ""
            End If
            DataLine &= Value
        Next
        ' With 3 fields, a row of empty values ",," (length 2) or "5,," (length 3) returns "",
        ' while "12,," (length 4) is kept; with no fields the result is "".
        If DataLine.Length > Me.FieldsList.Count Then
            Return DataLine
        Else
            Return ""
        End If
    End Function
#Region "Cold DDE"
    Private Sub Cold_DDE_Advise(ByVal Item As String, ByVal Value As String) Handles Cold_DDE.Advise
    End Sub
#End Region
    Public Sub ClearAllOutPutFile()
        ' The writer is closed first so that the current output file can be deleted; the closed
        ' writer then reports a null BaseStream, so write2File opens a new one.
        If wf IsNot Nothing Then
            Me.wf.Close()
            Me.wf.Dispose()
        End If
        ' The last segment, with {0} turned into *, is the pattern and the segments before it the
        ' folder, for example "quavitor" and "DdeOutPut*.txt".
        Dim ClearFiles() As String = Me.OutPutFileName.Split("\"c)
        ' Directory.GetFiles throws if the folder does not exist; init's outer handler catches
        ' that.
        For Each File As String In Directory.GetFiles(String.Join("\", ClearFiles, 0, ClearFiles.Length - 1), ClearFiles(ClearFiles.Length - 1).Replace("{0}", "*"))
            System.IO.File.Delete(File)
        Next
    End Sub
    ''' <summary>
    ''' Deletes any leftover file for the current index, because write2File opens the next file in
    ''' append mode.
    ''' </summary>
    Public Sub ClearCurrectOutPutFile()
        Dim ClearFile As String = Me.OutPutFileName.Replace("{0}", Me.FileIndex)
        If System.IO.File.Exists(ClearFile) Then
            System.IO.File.Delete(ClearFile)
        End If
    End Sub
    ''' <summary>
    ''' The literal "Error" is refused and returns False. Each line becomes "index,payload,#", for
    ''' example "42,5,X,12.3,#". A flush happens when FlashFile is set or more than one second has
    ''' passed since the last timed flush.
    ''' </summary>
    Public Function write2File(ByVal LineStr As String, Optional ByVal FlashFile As Boolean = False) As Boolean
        If Me.wf Is Nothing OrElse Me.wf.BaseStream Is Nothing Then
            Me.wf = New StreamWriter(Me.OutPutFileName.Replace("{0}", Me.FileIndex), True)
        End If
        If LineStr <> "Error" Then
            If DateDiff(DateInterval.Second, Me.LastTimeWrite2File, Now) > 1 Then
                LastTimeWrite2File = Now
                FlashFile = True
            End If

            Dim Line As String = Me.LineIndex & "," & LineStr & ",#"
            Me.LineIndex += 1
            wf.WriteLine(Line)
            If Me.LineIndex = 10000 Then
                wf.WriteLine("EndOfFile,#")
                wf.Flush()
                wf.Close()
                wf.Dispose()
                Me.FileIndex += 1
                Me.LineIndex = 1
                ClearCurrectOutPutFile()
                wf = New StreamWriter(Me.OutPutFileName.Replace("{0}", Me.FileIndex), True)
            Else
                If FlashFile Then
                    wf.Flush()
                End If
            End If
            Return True
        Else
            Return False
        End If
    End Function
#Region "Update DB from CSV file"
    ''' <summary>
    ''' The existence of haltrans.txt is a halt signal, and deleting it means each created file
    ''' yields True only once.
    ''' </summary>
    Public Function ChkClose() As Boolean
        If File.Exists(Me.CloseConnectionFileName) Then
            File.Delete(Me.CloseConnectionFileName)
            Return True
        Else
            Return False
        End If
    End Function
#End Region
    ''' <summary>
    ''' Counts rows written with data by the snapshot and all advise paths; it is never reset.
    ''' </summary>
    Public ReadOnly Property GetgoodData() As Integer
        Get
            Return Me.iGetgoodData
        End Get
    End Property
    ''' <summary>
    ''' Counts empty or "ERROR" bond rows seen by GetBondLineData; it is never reset.
    ''' </summary>
    Public ReadOnly Property GetBadData() As Integer
        Get
            Return Me.iGetBadData
        End Get
    End Property
End Class
