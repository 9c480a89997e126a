''' <summary>
''' Tests drive the program from outside through ProgramRun: each writes BondList.csv, DdeFields.csv
''' and a feed, starts the program, then checks its reports, its output lines and its replies to
''' commands. Reports is shared state that the tests read only under SyncLock. One test instead
''' builds Form1 directly and calls its protected closing handler.
''' </summary>
Public Class WindowTests

    ''' <summary>
    ''' Only 00001111 has a Last value in the feed, so 00009999 is the bond that fails. Returns
    ''' whether the Connected status was reported.
    ''' </summary>
    Private Shared Function StartOneBond(ByVal run As ProgramRun) As Boolean
        run.WriteData("BondList.csv", "00001111", "00009999")
        run.WriteData("DdeFields.csv", "Last")
        run.WriteFeed("00001111Last=101.5", "00001111=a")
        run.StartDriven("Megama")
        Return run.WaitForReport("status " & ProgramRun.Connected)
    End Function

    ''' <summary>
    ''' Counts exact matches while holding the lock on Reports, so repeated statuses such as a
    ''' second Connected can be detected.
    ''' </summary>
    Private Shared Function Count(ByVal run As ProgramRun, ByVal line As String) As Integer
        SyncLock run.Reports
            Return run.Reports.Where(Function(l) l = line).Count()
        End SyncLock
    End Function

    <Fact>
    Public Sub StopClosesTheConnectionAndStartOpensANewOne()
        Using run As New ProgramRun()
            Assert.True(StartOneBond(run))
            Assert.Contains("start=True stop=False", run.Command("stop"))
            Assert.True(run.Reported("status " & ProgramRun.Closing))
            Assert.True(run.Reported("status " & ProgramRun.Disconnected))
            ' The new price is written while stopped, so after the pause the output must still
            ' hold 101.5.
            run.WriteFeed("00001111Last=102", "00001111=b")
            Threading.Thread.Sleep(1500)
            ' Output lines are the sequence number, the code (1 for a value, -1 for a bond not in
            ' the feed, 99 for the end) and the text.
            Assert.Equal({"1,1,00001111,101.5,#", "2,-1,00009999,#", "3,99,Finish SnapShot,#"}, run.OutputLines())
            Assert.Contains("start=False stop=True", run.Command("start"))
            Assert.True(ProgramRun.WaitUntil(Function() Count(run, "status " & ProgramRun.Connected) = 2, 30))
            ' After the restart, numbering begins again at 1 and the output shows the new price.
            Assert.Equal({"1,1,00001111,102,#", "2,-1,00009999,#", "3,99,Finish SnapShot,#"}, run.OutputLines())
        End Using
    End Sub

    <Fact>
    Public Sub StopFileEndsTheProgramAndIsDeleted()
        Using run As New ProgramRun()
            run.WriteData("BondList.csv", "00001111")
            run.WriteData("DdeFields.csv", "Last")
            run.WriteFeed("00001111Last=101.5", "00001111=a")
            run.Start("Megama")
            Assert.True(run.WaitForOutput("Finish SnapShot"))
            Assert.True(run.StopWithFile(5))
            ' Stopping by file must also remove haltrans.txt from the data folder.
            Assert.False(File.Exists(Path.Combine(run.DataFolder, "haltrans.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub CloseButtonKeepsTheProgramAndTrayExitEndsIt()
        Using run As New ProgramRun()
            Assert.True(StartOneBond(run))
            ' Closing the window must not end the process, which is checked by the absence of an
            ' "ended" report.
            Assert.Contains("stop=True", run.Command("close"))
            Assert.False(run.Reported("ended"))
            Assert.StartsWith("state Normal True", run.Command("trayclick"))
            run.Process.StandardInput.WriteLine("trayexit")
            Assert.True(run.WaitForReport("ended"))
            Assert.True(run.Process.WaitForExit(10000))
            ' Exiting from the tray must still produce a Disconnected status before the process
            ' ends.
            Assert.True(run.Reported("status " & ProgramRun.Disconnected))
        End Using
    End Sub

    <Fact>
    Public Sub StatusFollowsTheConnectionAndCountersShowReads()
        Using run As New ProgramRun()
            Assert.True(StartOneBond(run))
            Dim statuses As String()
            SyncLock run.Reports
                statuses = run.Reports.Where(Function(l) l.StartsWith("status ")).ToArray()
            End SyncLock
            ' The statuses must appear in exactly this order, with no extra ones.
            Assert.Equal({ProgramRun.Init, ProgramRun.Connecting, ProgramRun.RunSnapShot, ProgramRun.Connected}.Select(Function(s) "status " & s), statuses)
            Threading.Thread.Sleep(1500)
            ' Gives the reads time to arrive; there is one good bond and one bad bond.
            Assert.EndsWith("good=1 bad=1", run.Command("state"))
        End Using
    End Sub

    <Fact>
    Public Sub SixteenFailedAdvisesInARowCloseTheConnection()
        Using run As New ProgramRun()
            ' Codes run from 00000001 to 00000016, and the feed has none of them, so every advise
            ' fails.
            run.WriteData("BondList.csv", Enumerable.Range(1, 16).Select(Function(i) i.ToString("D8")).ToArray())
            run.WriteData("DdeFields.csv", "Last")
            run.WriteFeed("other=1")
            run.StartDriven("Megama")
            Assert.True(run.WaitForReport("status " & ProgramRun.Disconnected))
            Assert.False(run.Reported("status " & ProgramRun.Connected))
            Assert.Equal("17,99,Finish SnapShot,#", run.OutputLines()(16))
            Assert.Equal("18,-99,Bad Too Much Start Advise,#", run.OutputLines()(17))
        End Using
    End Sub

    <Fact>
    Public Sub SessionEndLetsTheFormClose()
        Using form As New DdeDataApp.Form1()
            Dim closing As New Windows.Forms.FormClosingEventArgs(Windows.Forms.CloseReason.WindowsShutDown, False)
            ' OnFormClosing is protected, so it is called through reflection. With a
            ' WindowsShutDown reason, Cancel must remain False.
            GetType(Windows.Forms.Form).GetMethod("OnFormClosing", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form, {closing})
            Assert.False(closing.Cancel)
        End Using
    End Sub
End Class
