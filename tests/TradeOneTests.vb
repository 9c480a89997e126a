''' <summary>
''' Runs the program with the TradeOne provider against GtoRtdServer, whose values come from the
''' feed file under names made of the topic strings joined with "|". The tests check the snapshot,
''' the records that follow a feed change, a refresh that meets a topic outside the list, and the
''' errors when the start cannot go on.
''' </summary>
Public Class TradeOneTests

    <Fact>
    Public Sub TradeOneWritesSnapshotThenRefreshedValues()
        Using run As New ProgramRun()
            ' USD_ILS is read from the feed entry "USD|ILS", so the key reaches the server as two
            ' topic strings.
            run.WriteData("BondList.csv", "--Bonds--", "00001234", "--Convs--", "00005678", "--FxRates--", "USD_ILS")
            run.WriteData("DdeFields.csv", "LastRate", "Yield")
            ' The Conv is written with its LastDealRate, 77, although DdeFields lists LastRate and
            ' Yield.
            run.WriteFeed("00001234|LastDealTime=10:30", "00001234|LastRate=101.5", "00001234|Yield=3.2", "00001234|Timestamp=1",
                          "00005678|LastDealRate=77", "USD|ILS=3.65")
            run.Start("TradeOne")
            Assert.True(run.WaitForOutput("Finish SnapShot"))
            Assert.Equal({"1,1,00001234,101.5,3.2,#", "2,2,00005678,77,#", "3,3,USD_ILS,3.65,#", "4,99,Finish SnapShot,#"}, run.OutputLines())
            Threading.Thread.Sleep(2000)
            ' Only LastRate and Timestamp change, so only 00001234 gets a new record, number 5.
            run.WriteFeed("00001234|LastDealTime=10:30", "00001234|LastRate=102", "00001234|Yield=3.2", "00001234|Timestamp=2",
                          "00005678|LastDealRate=77", "USD|ILS=3.65")
            Assert.True(run.WaitForOutput("5,1,00001234,102,3.2,#", 10))
        End Using
    End Sub

    <Fact>
    Public Sub RefreshGoesOnPastATopicOutsideTheList()
        Using run As New ProgramRun()
            ' 5555 is subscribed as topic 5555, which reads back as paper 00005555, not in the list.
            run.WriteData("BondList.csv", "5555", "00001234")
            run.WriteData("DdeFields.csv", "LastRate")
            run.WriteFeed("5555|LastDealTime=9:00", "5555|LastRate=50", "5555|Timestamp=1",
                          "00001234|LastDealTime=10:30", "00001234|LastRate=101.5", "00001234|Timestamp=1")
            run.Start("TradeOne")
            Assert.True(run.WaitForOutput("3,99,Finish SnapShot,#"))
            Threading.Thread.Sleep(2000)
            run.WriteFeed("5555|LastDealTime=9:00", "5555|LastRate=51", "5555|Timestamp=2",
                          "00001234|LastDealTime=10:30", "00001234|LastRate=102", "00001234|Timestamp=2")
            ' Record 4 for 00001234 shows that the refresh goes on after meeting topic 5555.
            Assert.True(run.WaitForOutput("4,1,00001234,102,#", 10))
        End Using
    End Sub

    <Theory>
    <InlineData(False, "1,-99,Cannaot Init,#")>
    <InlineData(True, "1,-99,Cannaot StartTradeOneConnection,#")>
    Public Sub TradeOneThatCannotStartEndsInConnectionError(ByVal withFeed As Boolean, ByVal expected As String)
        Using run As New ProgramRun()
            run.WriteData("BondList.csv", "00001234")
            ' With the feed there, the missing field list stops the start.
            If withFeed Then run.WriteFeed("00001234|LastRate=1") Else run.WriteData("DdeFields.csv", "LastRate")
            run.StartDriven("TradeOne")
            Assert.True(run.WaitForReport("status " & ProgramRun.Disconnected))
            Assert.Equal({expected}, run.OutputLines())
        End Using
    End Sub
End Class
