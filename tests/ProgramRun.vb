''' <summary>
''' Starts the built program with Mono as the README does, in a working folder of its own whose
''' quavitor data folder the test fills, and reads what the program writes there.
''' </summary>
Public Class ProgramRun
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "ddedata-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly DataFolder As String = Path.Combine(Folder, "quavitor")
    Public ReadOnly FeedFile As String = Path.Combine(Folder, "feed.txt")
    Public Process As Process

    Public Sub New()
        Directory.CreateDirectory(DataFolder)
    End Sub

    Public Shared ReadOnly Property ProgramPath As String
        Get
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DdeDataApp.exe")
        End Get
    End Property

    Public Sub WriteData(ByVal fileName As String, ByVal ParamArray lines As String())
        File.WriteAllLines(Path.Combine(DataFolder, fileName), lines)
    End Sub

    Public Sub WriteFeed(ByVal ParamArray lines As String())
        File.WriteAllLines(FeedFile, lines)
    End Sub

    Public Sub Start(ByVal ParamArray args As String())
        Dim info As New ProcessStartInfo("mono", """" & ProgramPath & """ " & String.Join(" ", args)) With {
            .WorkingDirectory = Folder, .UseShellExecute = False}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("FEED_FILE") = FeedFile
        Process = Process.Start(info)
    End Sub

    Public Function ReadData(ByVal fileName As String) As String
        Dim fullName As String = Path.Combine(DataFolder, fileName)
        If Not File.Exists(fullName) Then Return ""
        Using reader As New StreamReader(New FileStream(fullName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete))
            Return reader.ReadToEnd()
        End Using
    End Function

    Public Function OutputLines(Optional ByVal fileIndex As Integer = 0) As String()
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
        Return condition()
    End Function

    ''' <summary>Places haltrans.txt and waits for the program to end; True when it did.</summary>
    Public Function StopWithFile(Optional ByVal seconds As Integer = 10) As Boolean
        File.WriteAllText(Path.Combine(DataFolder, "haltrans.txt"), "")
        Return Process.WaitForExit(seconds * 1000)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Process IsNot Nothing AndAlso Not Process.HasExited Then Process.Kill()
        Process?.WaitForExit()
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
