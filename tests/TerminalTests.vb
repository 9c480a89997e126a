''' <summary>
''' Runs the program with the TerminalApi provider against TerminalServer, which serves the feed,
''' and checks the records for papers and books, the start errors, and what stop writes out. In
''' these tests DdeFields.csv holds "S|" subscribe lines of the terminal protocol rather than field
''' names.
''' </summary>
Public Class TerminalTests

    <Fact>
    Public Sub TerminalApiWritesPapersThenFinishesAfter851AndSendsBooks()
        Using run As New ProgramRun()
            ' 900 papers, 00010000 to 00010899, subscribed in two lines of 450.
            Dim ids As String() = Enumerable.Range(10000, 900).Select(Function(i) i.ToString("D8")).ToArray()
            run.WriteData("BondList.csv", {"--Bonds--"}.Concat(ids).Concat({"--Books--", "00020001"}).ToArray())
            run.WriteData("DdeFields.csv", "S|" & String.Join(",", ids.Take(450)), "S|" & String.Join(",", ids.Skip(450)), "--Books--", "S|00020001")
            ' 00010001 has an empty value and 00010002 none (NA).
            run.WriteFeed(ids.Where(Function(id) id <> "00010002").Select(Function(id) id & "=" & If(id = "00010001", "", "v" & id)).
                          Concat({"00020001=book"}).ToArray())
            run.StartTerminal()
            run.StartDriven("TerminalApi")
            ' Up to 60 seconds, since 900 papers are subscribed before the status turns Connected.
            Assert.True(run.WaitForReport("status " & ProgramRun.Connected, 60))
            ' Lines are flushed when one is written two seconds after the last flush: a change does it.
            Threading.Thread.Sleep(2000)
            ' The server sends only values that changed, so this rewrite produces one record, for
            ' 00010000.
            run.WriteFeed({"00010000=changed"})
            Assert.True(run.WaitForOutput("902,1,00010000,changed,#"))
            Dim lines As String() = run.OutputLines()
            Assert.Equal("1,1,00010000,v00010000,#", lines(0))
            ' An empty value gives kind -1, while 00010002, which the server answers with NA,
            ' gives no record, so 00010003 is record 3.
            Assert.Equal("2,-1,00010001,#", lines(1))
            Assert.Equal("3,1,00010003,v00010003,#", lines(2))
            ' Finish SnapShot comes after 851 paper records; the other 48 follow it, so the book
            ' is record 901 and the change record 902.
            Assert.Equal("852,99,Finish SnapShot,#", lines(851))
            Assert.Equal("901,6,00020001,book,#", lines(900))
        End Using
    End Sub

    <Theory>
    <InlineData(False, "1,-99,Cannaot Init1,#", "Terminal Not Init")>
    <InlineData(True, "1,-99,Cannaot StartTerminalConnection,#", "StartTerminalConnection ERR")>
    Public Sub TerminalApiThatCannotStartEndsInError(ByVal withTerminal As Boolean, ByVal expected As String, ByVal logged As String)
        Using run As New ProgramRun()
            run.WriteData("BondList.csv", "00001111")
            ' With the terminal there, the missing field list stops the start.
            If withTerminal Then run.StartTerminal() Else run.WriteData("DdeFields.csv", "S|00001111")
            run.StartDriven("TerminalApi")
            Assert.True(run.WaitForReport("status " & ProgramRun.Disconnected))
            Assert.Equal({expected}, run.OutputLines())
            Assert.Contains(logged, run.ReadData("Log.Txt"))
        End Using
    End Sub

    <Fact>
    Public Sub StopWritesOutTheLinesNotYetFlushed()
        Using run As New ProgramRun()
            run.WriteData("BondList.csv", "00001111")
            run.WriteData("DdeFields.csv", "S|00001111")
            run.WriteFeed("00001111=v1")
            run.StartTerminal()
            run.StartDriven("TerminalApi")
            ' Stop comes while the snapshot runs, before the two-second flush has happened.
            Assert.True(run.WaitForReport("status " & ProgramRun.RunSnapShot))
            ' After the stop the start button is enabled again.
            Assert.Contains("start=True", run.Command("stop"))
            ' The one held line is written out by the stop.
            Assert.Equal({"1,1,00001111,v1,#"}, run.OutputLines())
        End Using
    End Sub
End Class
