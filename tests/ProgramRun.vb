''' <summary>
''' Starts the built program with Mono as the README does, in a working folder of its own whose
''' quavitor data folder the test fills, and reads what the program writes there.
''' </summary>
Public Class ProgramRun
    Implements IDisposable

    ''' <summary>
    ''' A new folder per run keeps tests from sharing files; Dispose deletes it.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "ddedata-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly DataFolder As String = Path.Combine(Folder, "quavitor")
    Public ReadOnly FeedFile As String = Path.Combine(Folder, "feed.txt")
    Public Process As Process

    ' lbl_ConnStaus texts of the connection states.
    Public Const Init As String = "מאתחל תקשורת"
    Public Const Connecting As String = "יצירת חיבור חם"
    Public Const RunSnapShot As String = "מריץ חיבור ראשוני"
    Public Const Connected As String = "תקשורת מחוברת"
    Public Const Closing As String = "ניתוק תקשורת"
    Public Const Disconnected As String = "תקשורת מנותקת"

    Public Sub New()
        ' Creating the data folder also creates Folder, which is the working directory.
        Directory.CreateDirectory(DataFolder)
    End Sub

    Public Shared ReadOnly Property ProgramPath As String
        Get
            ' The built program is expected next to the test assembly.
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DdeDataApp.exe")
        End Get
    End Property

    Public Sub WriteData(ByVal fileName As String, ByVal ParamArray lines As String())
        File.WriteAllLines(Path.Combine(DataFolder, fileName), lines)
    End Sub

    Public Sub WriteFeed(ByVal ParamArray lines As String())
        File.WriteAllLines(FeedFile, lines)
    End Sub

    ''' <summary>Starts the built program with these arguments.</summary>
    Public Sub Start(ByVal ParamArray args As String())
        Launch(ProgramPath, False, args)
    End Sub

    ''' <summary>Starts the program through Driver, which reports status and takes commands.</summary>
    Public Sub StartDriven(ByVal ParamArray args As String())
        Launch(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DdeDataApp.Tests.exe"), True, args)
    End Sub

    Private Sub Launch(ByVal exe As String, ByVal driven As Boolean, ByVal args As String())
        ' The arguments are joined with spaces and not quoted, so no argument may contain a space.
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args)) With {
            .WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardInput = driven,
            .RedirectStandardOutput = driven}
        ' Output is redirected only when driven, and it matches the UTF-8 that Driver writes.
        If driven Then info.StandardOutputEncoding = Text.Encoding.UTF8
        ' With MONO_IOMAP set to all, Mono matches file names without regard to case and accepts
        ' backslashes in paths.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("FEED_FILE") = FeedFile
        Process = New Process With {.StartInfo = info}
        ' The handler runs on another thread while the tests read Reports, hence the lock; a
        ' Nothing line marks the end of the stream.
        AddHandler Process.OutputDataReceived, Sub(sender, e)
                                                   If e.Data Is Nothing Then Return
                                                   SyncLock Reports
                                                       Reports.Add(e.Data)
                                                   End SyncLock
                                               End Sub
        Process.Start()
        ' Lines are collected only for a driven run; Start leaves Reports empty.
        If driven Then Process.BeginOutputReadLine()
    End Sub

    Public Terminal As Process

    ''' <summary>Starts the terminal stand-in on this run's feed and waits until it listens.</summary>
    Public Sub StartTerminal()
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TerminalServer.exe") & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        info.EnvironmentVariables("FEED_FILE") = FeedFile
        Terminal = Process.Start(info)
        ' TerminalServer prints its first line only after it listens, so reading that line keeps
        ' the program from connecting too early.
        Terminal.StandardOutput.ReadLine()
    End Sub

    ''' <summary>What Driver reported so far, a line each.</summary>
    Public ReadOnly Reports As New List(Of String)

    Public Function Reported(ByVal line As String) As Boolean
        SyncLock Reports
            ' The whole line must match exactly.
            Return Reports.Contains(line)
        End SyncLock
    End Function

    Public Function WaitForReport(ByVal line As String, Optional ByVal seconds As Integer = 30) As Boolean
        Return WaitUntil(Function() Reported(line), seconds)
    End Function

    ''' <summary>Sends a Driver command and returns the state line it answers with.</summary>
    Public Function Command(ByVal name As String) As String
        Dim before As Integer
        SyncLock Reports
            ' Counting the reports before sending means only a state line written after this
            ' command is taken.
            before = Reports.Count
        End SyncLock
        Process.StandardInput.WriteLine(name)
        Process.StandardInput.Flush()
        Dim answer As String = Nothing
        WaitUntil(Function()
                      SyncLock Reports
                          answer = Reports.Skip(before).FirstOrDefault(Function(l) l.StartsWith("state "))
                      End SyncLock
                      Return answer IsNot Nothing
                  End Function, 30)
        ' Nothing when no state line comes within 30 seconds.
        Return answer
    End Function

    Public Function ReadData(ByVal fileName As String) As String
        Dim fullName As String = Path.Combine(DataFolder, fileName)
        ' A missing file reads as empty, so OutputLines then gives an empty array.
        If Not File.Exists(fullName) Then Return ""
        ' Read and delete sharing lets the file be read while the program still holds it open for
        ' writing.
        Using reader As New StreamReader(New FileStream(fullName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete))
            Return reader.ReadToEnd()
        End Using
    End Function

    Public Function OutputLines(Optional ByVal fileIndex As Integer = 0) As String()
        ' Each record is one line; empty entries are dropped, so a trailing line break adds no
        ' line.
        Return ReadData("DdeOutPut" & fileIndex & ".txt").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>Waits up to the given seconds for the first output file to hold the text.</summary>
    Public Function WaitForOutput(ByVal text As String, Optional ByVal seconds As Integer = 30) As Boolean
        Return WaitUntil(Function() ReadData("DdeOutPut0.txt").Contains(text), seconds)
    End Function

    Public Shared Function WaitUntil(ByVal condition As Func(Of Boolean), ByVal seconds As Integer) As Boolean
        Dim deadline As Date = Now.AddSeconds(seconds)
        While Now < deadline
            If condition() Then Return True
            Threading.Thread.Sleep(200)
        End While
        ' One more check after the deadline counts a condition that became true during the last
        ' sleep.
        Return condition()
    End Function

    ''' <summary>Places haltrans.txt and waits for the program to end; True when it did.</summary>
    Public Function StopWithFile(Optional ByVal seconds As Integer = 10) As Boolean
        ' The program ends when haltrans.txt appears in its data folder; False when it is still
        ' running after the given seconds.
        File.WriteAllText(Path.Combine(DataFolder, "haltrans.txt"), "")
        Return Process.WaitForExit(seconds * 1000)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Process IsNot Nothing AndAlso Not Process.HasExited Then Process.Kill()
        ' Waiting for the exit releases the program's files before the folder is deleted; an
        ' IOException while deleting leaves the folder in place.
        Process?.WaitForExit()
        If Terminal IsNot Nothing AndAlso Not Terminal.HasExited Then Terminal.Kill()
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
