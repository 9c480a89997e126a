Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Started by a test as "mono DdeDataApp.Tests.exe provider [OnlySnapShot]", so that the program
''' sees the test's arguments. It runs the program's own start (My.Application) on the default
''' Form1 instance, writes "status text" to standard output each time lbl_ConnStaus changes, and
''' carries out commands read from standard input on the UI thread.
''' </summary>
Public Module Driver
    ''' <summary>
    ''' Status changes on the UI thread, state lines and the final "ended" are written under this
    ''' lock so no two lines mix.
    ''' </summary>
    Private ReadOnly OutLock As New Object

    <STAThread>
    Public Sub Main(ByVal args As String())
        ' UTF-8 without a byte order mark: ProgramRun reads standard output as UTF-8 and compares
        ' the Hebrew status texts exactly.
        Console.OutputEncoding = New Text.UTF8Encoding(False)
        Dim form As DdeDataApp.Form1 = DdeDataApp.My.MyProject.Forms.Form1
        ' The handler is attached before the program starts so that even the first status change
        ' is reported.
        AddHandler form.lbl_ConnStaus.TextChanged, Sub() Report("status " & form.lbl_ConnStaus.Text)
        ' Background, so the blocking read of standard input does not keep the process alive after
        ' the application ends.
        Dim commands As New Threading.Thread(Sub() ReadCommands(form)) With {.IsBackground = True}
        commands.Start()
        ' Blocks until the application exits; "ended" is written only after that.
        DdeDataApp.My.MyApplication.Main(args)
        Report("ended")
    End Sub

    Private Sub Report(ByVal line As String)
        SyncLock OutLock
            Console.WriteLine(line)
        End SyncLock
    End Sub

    Private Sub ReadCommands(ByVal form As DdeDataApp.Form1)
        Dim command As String = Console.ReadLine()
        While command IsNot Nothing
            Dim current As String = command
            ' Invoke needs a window handle, so a command that comes before the form exists waits
            ' in 100 ms steps.
            While Not form.IsHandleCreated
                Threading.Thread.Sleep(100)
            End While
            ' Invoke waits for Run to finish, so commands run one at a time in the order read.
            form.Invoke(New Action(Sub() Run(form, current)))
            command = Console.ReadLine()
        End While
    End Sub

    Private Sub Run(ByVal form As DdeDataApp.Form1, ByVal command As String)
        Select Case command
            Case "stop"
                form.btn_StopDDE.PerformClick()
            Case "start"
                form.btn_StartDDE.PerformClick()
            Case "close"
                form.Close()
            Case "trayclick"
                Dim icon As NotifyIcon = CType(Member(form, "_trayIcon"), NotifyIcon)
                ' NotifyIcon raises its mouse events only through a protected method, so a left
                ' single click is simulated by calling OnMouseUp by reflection.
                GetType(NotifyIcon).GetMethod("OnMouseUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(icon, {New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)})
            Case "trayexit"
                CType(Member(form, "ContextMenu1"), ContextMenu).MenuItems(0).PerformClick()
        End Select
        ' Every command, including an unknown one, answers with a "state" line, and
        ' ProgramRun.Command waits for that line.
        Report(String.Format("state {0} {1} start={2} stop={3} good={4} bad={5}", form.WindowState, form.ShowInTaskbar,
                             form.btn_StartDDE.Enabled, form.btn_StopDDE.Enabled, form.lbl_ConnCount.Text, form.lbl_ConnBadCount.Text))
    End Sub

    Private Function Member(ByVal form As DdeDataApp.Form1, ByVal name As String) As Object
        Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim field As FieldInfo = GetType(DdeDataApp.Form1).GetField(name, Flags)
        If field IsNot Nothing Then Return field.GetValue(form)
        ' A name that is neither a field nor a property leaves GetProperty with Nothing, and this
        ' line throws.
        Return GetType(DdeDataApp.Form1).GetProperty(name, Flags).GetValue(form)
    End Function
End Module
