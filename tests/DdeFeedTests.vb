''' <summary>
''' Runs the program through Driver (and once directly) against DDE providers served from the feed
''' file, and checks the numbered records it writes to DdeOutPut files in the data folder. Each test
''' fills BondList.csv and DdeFields.csv, writes the feed, starts the program and waits for a status
''' report or output text before comparing lines. Hot updates are checked by pausing, rewriting the
''' feed, and waiting for the record number that follows the snapshot.
''' </summary>
Public Class DdeFeedTests

    <Fact>
    Public Sub MegamaWritesSnapshotThenHotUpdates()
        Using run As New ProgramRun()
            ' The section headers set each record's second field: in the expected lines Bonds give
            ' 1, Convs 2, FxRates 3, DollarFuture 4 and ETF 5, and 00009999, which has no feed
            ' values, gives -1.
            run.WriteData("BondList.csv", "--Bonds--", "00001111", "00002222_X", "00009999", "--Convs--", "C1", "--ETF--", "E1",
                          "--FxRates--", "USD", "--DollarFuture--", "DF1")
            run.WriteData("DdeFields.csv", "Last", "Yield")
            ' Bond values are named key plus field, the other kinds key alone; "1,234.5" comes out
            ' as 1234.5, so the thousands separator is dropped.
            run.WriteFeed("00001111Last=101.5", "00001111Yield=1,234.5", "00002222Last=99", "00002222Yield=3.1", "C1=77",
                          "E1=12", "USD=3.65", "DF1=3.7", "00001111=a", "00002222_X=b")
            run.StartDriven("Megama")
            Assert.True(run.WaitForReport("status " & ProgramRun.Connected))
            ' Each record is number, kind, key, the values in DdeFields order, then "#";
            ' 00002222_X is written as 00002222, and record 8 closes the snapshot.
            Assert.Equal({"1,1,00001111,101.5,1234.5,#", "2,1,00002222,99,3.1,#", "3,-1,00009999,#", "4,2,C1,77,#", "5,5,E1,12,#",
                          "6,3,USD,3.65,#", "7,4,DF1,3.7,#", "8,99,Finish SnapShot,#"}, run.OutputLines())
            ' The pause lets the snapshot end and the hot channel open before the feed changes.
            Threading.Thread.Sleep(2000)
            ' The provider's text is in code page 1255.
            File.WriteAllLines(run.FeedFile, {"00001111Last=102", "00001111Yield=1,234.5", "00001111=c", "00002222_X=b", "C1=מושעה"},
                               Text.Encoding.GetEncoding(1255))
            ' Numbering goes on from the snapshot's 8, so 00001111's new Last of 102 becomes
            ' record 9.
            Assert.True(run.WaitForOutput("9,1,00001111,102,1234.5,#", 10))
            ' Waiting for the program to end makes sure record 10 is in the file before the tenth
            ' line, index 9, is read.
            Assert.True(run.StopWithFile())
            ' The code page 1255 value must come back as the same characters when the output is
            ' read.
            Assert.Equal("10,2,C1,מושעה,#", run.OutputLines()(9))
        End Using
    End Sub

    <Fact>
    Public Sub BizportalReadsFieldThenKeyWithoutUtim()
        Using run As New ProgramRun()
            ' The UTIM prefix is dropped both in the written key and in the feed names, which put
            ' the field before the number (Last1111).
            run.WriteData("BondList.csv", "--Bonds--", "UTIM1111", "--Convs--", "C1")
            run.WriteData("DdeFields.csv", "Last", "Yield")
            run.WriteFeed("Last1111=101.5", "Yield1111=3.2", "C1=77", "UTIM1111=a")
            run.StartDriven("Bizportal")
            Assert.True(run.WaitForReport("status " & ProgramRun.Connected))
            Assert.Equal({"1,1,1111,101.5,3.2,#", "2,2,C1,77,#", "3,99,Finish SnapShot,#"}, run.OutputLines())
            ' The update reads the same items again, which needs each read's advise stopped.
            Threading.Thread.Sleep(2000)
            ' Only Last changes, together with the UTIM entry, and record 4 follows the three
            ' snapshot records.
            run.WriteFeed("Last1111=102", "Yield1111=3.2", "C1=77", "UTIM1111=b")
            Assert.True(run.WaitForOutput("4,1,1111,102,3.2,#", 10))
        End Using
    End Sub

    <Fact>
    Public Sub OnlySnapShotOpensNoHotChannel()
        Using run As New ProgramRun()
            ' A list with no section header is read as bonds (kind 1 in the expected line).
            run.WriteData("BondList.csv", "00001111")
            run.WriteData("DdeFields.csv", "Last")
            run.WriteFeed("00001111Last=101.5", "00001111=a")
            run.StartDriven("Megama", "OnlySnapShot")
            Assert.True(run.WaitForReport("status " & ProgramRun.Connected))
            ' These pauses give a hot channel time to report the change, so the later check shows
            ' that none was opened.
            Threading.Thread.Sleep(2000)
            run.WriteFeed("00001111Last=102", "00001111=b")
            Threading.Thread.Sleep(2000)
            Assert.True(run.StopWithFile())
            Assert.Equal({"1,1,00001111,101.5,#", "2,99,Finish SnapShot,#"}, run.OutputLines())
        End Using
    End Sub

    ''' <summary>
    ''' An unknown provider with a feed, and Megama with no feed file at all, both end with "Cannaot
    ''' Init2" as the only record.
    ''' </summary>
    <Theory>
    <InlineData("NoSuchProvider", True, "Servise Or Topic isNot set")>
    <InlineData("Megama", False, Nothing)>
    Public Sub ConnectionThatCannotOpenEndsInInitError(ByVal provider As String, ByVal withFeed As Boolean, ByVal logged As String)
        Using run As New ProgramRun()
            run.WriteData("BondList.csv", "00001111")
            run.WriteData("DdeFields.csv", "Last")
            If withFeed Then run.WriteFeed("00001111Last=101.5")
            run.StartDriven(provider)
            ' The status passes Init but never reaches Connected before Disconnected.
            Assert.True(run.WaitForReport("status " & ProgramRun.Disconnected))
            Assert.True(run.Reported("status " & ProgramRun.Init))
            Assert.False(run.Reported("status " & ProgramRun.Connected))
            Assert.Equal({"1,-99,Cannaot Init2,#"}, run.OutputLines())
            If logged IsNot Nothing Then Assert.Contains(logged, run.ReadData("Log.Txt"))
        End Using
    End Sub

    <Fact>
    Public Sub OutputRollsOverAfter9999Records()
        Using run As New ProgramRun()
            ' 10000 keys C00000 to C09999, each with the value 6, its own length.
            Dim keys As String() = Enumerable.Range(0, 10000).Select(Function(i) "C" & i.ToString("D5")).ToArray()
            run.WriteData("BondList.csv", {"--Convs--"}.Concat(keys).ToArray())
            run.WriteData("DdeFields.csv", "Last")
            run.WriteFeed(keys.Select(Function(k) k & "=" & k.Length).ToArray())
            run.Start("Megama", "OnlySnapShot")
            ' Start is used without Driver, so there is no status to wait on; DdeOutPut1.txt holds
            ' the text only after the first file is full.
            Assert.True(ProgramRun.WaitUntil(Function() run.ReadData("DdeOutPut1.txt").Contains("Finish SnapShot"), 60))
            Dim first As String() = run.OutputLines(0)
            Assert.Equal(10000, first.Length)
            ' File 0 holds records 1 to 9999 and then an "EndOfFile,#" line, 10000 lines in all;
            ' record 9999 is key C09998.
            Assert.Equal("9999,2,C09998,6,#", first(9998))
            Assert.Equal("EndOfFile,#", first(9999))
            ' The 10000th key starts file 1 with its numbering reset to 1, and Finish SnapShot
            ' follows as 2.
            Assert.Equal({"1,2,C09999,6,#", "2,99,Finish SnapShot,#"}, run.OutputLines(1))
        End Using
    End Sub
End Class
