''' <summary>
''' Hosts a tray-resident window that starts a Connection_Control chosen by command-line arguments,
''' shows its status in labels and the tray icon, and shows its good and bad data counters. Load
''' builds the tray menu, starts the connection automatically and minimizes. The Start and Stop
''' buttons create or close that connection, and every handler checks the shared iConn field for
''' Nothing. Status events are passed to the UI thread before they touch controls, because
''' InvokeRequired can be true when they arrive. The close button only minimizes the window; a real
''' close happens through ExitWin, the timer's ChkClose check, or a Windows shutdown.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' Declared WithEvents so the MouseUp handler stays attached when ShowTrayIcon assigns a new
    ''' NotifyIcon to this field.
    ''' </summary>
    Dim WithEvents _trayIcon As New NotifyIcon
    Private ContextMenu1 As New System.Windows.Forms.ContextMenu
    Dim iConn As Connection_Control

    ''' <summary>
    ''' Once this is True, FormClosing lets the close go through, and the timer stops running its
    ''' ChkClose test.
    ''' </summary>
    Dim isExitWin As Boolean = False
    ''' <summary>
    ''' The close button only minimizes to the tray. The form really closes only after isExitWin is
    ''' set, which the tray Exit item and the timer do, or when Windows shuts down or logs off.
    ''' </summary>
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If isExitWin OrElse e.CloseReason = CloseReason.WindowsShutDown Then
            CloseConnection()
            e.Cancel = False
        Else
            e.Cancel = True
            ' Minimizing raises Resize, which hides the taskbar button, so only the tray icon
            ' remains.
            Me.WindowState = FormWindowState.Minimized
        End If

    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Load may fire again when the handle is re-created (ShowInTaskbar); its work runs once.
        Static Loaded As Boolean
        If Loaded Then Exit Sub
        Loaded = True
        ' The Exit item goes through ExitWin, so the connection is closed and the flag is set
        ' before Close runs.
        ContextMenu1.MenuItems.Add("E&xit", Sub(a, b) ExitWin())
        ShowTrayIcon()
        btn_StartDDE.Enabled = False
        StartConnection()
        btn_StopDDE.Enabled = True
        Me.WindowState = FormWindowState.Minimized


    End Sub
    Sub ExitWin()
        ' FormClosing calls CloseConnection again, but by then iConn is Nothing, so that call only
        ' resets the buttons.
        CloseConnection()
        isExitWin = True
        Me.Close()

    End Sub

    Private Sub Form1_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        HideTrayIcon()
    End Sub

    Private Sub btn_StartDde_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_StartDDE.Click
        btn_StartDDE.Enabled = False
        StartConnection()
        btn_StopDDE.Enabled = True


    End Sub

    Private Sub btn_StopDDE_Click(sender As Object, e As EventArgs) Handles btn_StopDDE.Click
        CloseConnection()

    End Sub
    ''' <summary>
    ''' GetCommandLineArgs puts the executable path at index 0, so index 1 selects the connection
    ''' type. An unknown name still connects in Auto mode and shows that name in the label. With no
    ''' argument the label keeps its designer text. For example, "app.exe Megama OnlySnapShot" gives
    ''' Megama with OnlySnapshot set.
    ''' </summary>
    Sub StartConnection()
        Dim Params As String() = System.Environment.GetCommandLineArgs
        Dim tp As Connection_Control.ConnectType
        If Params.Length >= 2 Then
            Select Case Params(1)
                Case "Bizportal"
                    tp = Connection_Control.ConnectType.Bizportal
                    lbl_ConnName.Text = "חיבור לביזפורטל"
                Case "Megama"
                    tp = Connection_Control.ConnectType.Megama
                    lbl_ConnName.Text = "חיבור למגמה 2000"
                Case "Tiker"
                    tp = Connection_Control.ConnectType.Tiker
                    lbl_ConnName.Text = "חיבור לטיקר / מבזק"
                Case "Terminal"
                    tp = Connection_Control.ConnectType.Terminal
                    lbl_ConnName.Text = "חיבור לטרמינל"
                Case "TradeOne"
                    tp = Connection_Control.ConnectType.TradeOne
                    lbl_ConnName.Text = "חיבור לTradeOne - גלובס"
                Case "TerminalApi"
                    tp = Connection_Control.ConnectType.Terminal_API
                    lbl_ConnName.Text = "חיבור לטרמינל Api"
                Case Else
                    tp = Connection_Control.ConnectType.Auto
                    lbl_ConnName.Text = "חיבור ל" & Params(1) & " -מצב אוטומטי"

            End Select
            lbl_ConnName.ForeColor = Color.DarkGreen
        Else
            tp = Connection_Control.ConnectType.Auto
        End If


        iConn = New Connection_Control(tp)
        ' The snapshot flag is read only when there are exactly two user arguments; adding a third
        ' one means the flag is not checked.
        If Params.Length = 3 Then
            If Params(2) = "OnlySnapShot" Then
                iConn.OnlySnapshot = True
            End If
        End If

        ' The handler is attached before StartConnection, so status changes raised while the
        ' connection starts are not missed.
        AddHandler iConn.ConnectionStatusChanged, AddressOf iConn_ConnectionStatusChanged
        iConn.StartConnection()

    End Sub

    ''' <summary>
    ''' Both branches leave Stop disabled and Start enabled, so repeated calls are harmless.
    ''' </summary>
    Sub CloseConnection()
        If Not iConn Is Nothing Then
            iConn.close(True)
            ' With iConn cleared, the timer stops polling counters, and the next Start builds a
            ' new instance.
            iConn = Nothing
            btn_StopDDE.Enabled = False

            btn_StartDDE.Enabled = True

        Else
            btn_StopDDE.Enabled = False
            btn_StartDDE.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' The icon is built from a bitmap resource through GetHicon. Status changes replace it with
    ''' the same method.
    ''' </summary>
    Sub ShowTrayIcon()
        _trayIcon = New NotifyIcon
        Dim Bmp As New Bitmap(My.Resources._200)
        Dim Ic As Icon = Icon.FromHandle(Bmp.GetHicon)
        _trayIcon.Icon = Ic
        _trayIcon.ContextMenu = ContextMenu1

        _trayIcon.Visible = True
    End Sub
    Sub HideTrayIcon()
        _trayIcon.Visible = False
    End Sub

    Delegate Sub iConn_ConnectionStatusChangedDelegate(ByVal Status As Connection_Control.ConnectStatus)
    Private Sub iConn_ConnectionStatusChanged(ByVal Status As Connection_Control.ConnectStatus)
        ' Invoke blocks the caller until the UI thread runs this method again; on that second run
        ' InvokeRequired is False.
        If Me.InvokeRequired Then
            Dim di As New iConn_ConnectionStatusChangedDelegate(AddressOf iConn_ConnectionStatusChanged)
            Me.Invoke(di, New Object() {Status})
            Exit Sub
        End If
        ' Bitmap _200 is the default icon for every status that does not assign its own bitmap
        ' below.
        Dim Bmp As New Bitmap(My.Resources._200)
        Select Case Status
            Case Connection_Control.ConnectStatus.Init
                Bmp = New Bitmap(My.Resources._201)
                lbl_ConnStaus.Text = "מאתחל תקשורת"
            Case Connection_Control.ConnectStatus.connecting
                Bmp = New Bitmap(My.Resources._202)
                lbl_ConnStaus.Text = "יצירת חיבור חם"
            Case Connection_Control.ConnectStatus.connected
                Bmp = New Bitmap(My.Resources._203)
                lbl_ConnStaus.Text = "תקשורת מחוברת"
            Case Connection_Control.ConnectStatus.closeing
                lbl_ConnStaus.Text = "ניתוק תקשורת"

            Case Connection_Control.ConnectStatus.disconnected
                lbl_ConnStaus.Text = "תקשורת מנותקת"
            Case Connection_Control.ConnectStatus.RunSnapShot
                lbl_ConnStaus.Text = "מריץ חיבור ראשוני"
            ' Error statuses close the connection without changing the status label text.
            Case Connection_Control.ConnectStatus.errInit, Connection_Control.ConnectStatus.errConn
                iConn.close(True)
            Case Connection_Control.ConnectStatus.errHotAdvisesConn
                iConn.close(True)
            Case Else
                ' Any other status is shown by its enum name after the prefix text.
                lbl_ConnStaus.Text = "תקשורת " & Status.ToString
        End Select
        Dim ic As Icon = Icon.FromHandle(Bmp.GetHicon)
        _trayIcon.Icon = ic
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' The counters refresh on every tick while a connection exists.
        If Not iConn Is Nothing Then
            lbl_ConnCount.Text = iConn.GetgoodData
            lbl_ConnBadCount.Text = iConn.GetBadData

            If Not isExitWin Then
                If iConn.ChkClose() Then
                    ' The flag is set before Close, so FormClosing lets the close go through and
                    ' this branch does not run again.
                    isExitWin = True
                    iConn.close(True)
                    Me.Close()
                End If
            End If

        End If

    End Sub

  
    Private Sub Form1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        If Me.WindowState = FormWindowState.Minimized Then
            ' Hiding the taskbar button while minimized leaves the tray icon as the only way to
            ' restore the window.
            Me.ShowInTaskbar = False
        Else
            Me.ShowInTaskbar = True
        End If

    End Sub

    Private Sub ContextMenuStrip1_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

    Private Sub _trayIcon_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles _trayIcon.MouseUp
        ' Only clicks other than the right button restore the window; a right click opens the tray
        ' context menu.
        If e.Button <> Windows.Forms.MouseButtons.Right Then
            Me.WindowState = FormWindowState.Normal
            Me.ShowInTaskbar = True
        End If

    End Sub
End Class
