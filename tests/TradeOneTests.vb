Public Class TradeOneTests

    <Fact>
    Public Sub TradeOneWritesSnapshotThenRefreshedValues()
        Using run As New ProgramRun()
            run.WriteData("BondList.csv", "--Bonds--", "00001234", "--Convs--", "00005678", "--FxRates--", "USD_ILS")
            run.WriteData("DdeFields.csv", "LastRate", "Yield")
            run.WriteFeed("00001234|LastDealTime=10:30", "00001234|LastRate=101.5", "00001234|Yield=3.2", "00001234|Timestamp=1",
                          "00005678|LastDealRate=77", "USD|ILS=3.65")
            run.Start("TradeOne")
            Assert.True(run.WaitForOutput("Finish SnapShot"))
            Assert.Equal({"1,1,00001234,101.5,3.2,#", "2,2,00005678,77,#", "3,3,USD_ILS,3.65,#", "4,99,Finish SnapShot,#"}, run.OutputLines())
            Threading.Thread.Sleep(2000)
            run.WriteFeed("00001234|LastDealTime=10:30", "00001234|LastRate=102", "00001234|Yield=3.2", "00001234|Timestamp=2",
                          "00005678|LastDealRate=77", "USD|ILS=3.65")
            Assert.True(run.WaitForOutput("5,1,00001234,102,3.2,#", 10))
        End Using
    End Sub

    <Fact>
    Public Sub TradeOneWithoutFeedEndsInConnectionError()
        Using run As New ProgramRun()
            run.WriteData("BondList.csv", "00001234")
            run.WriteData("DdeFields.csv", "LastRate")
            run.StartDriven("TradeOne")
            Assert.True(run.WaitForReport("status " & ProgramRun.Disconnected))
            Assert.Equal({"1,-99,Cannaot Init,#"}, run.OutputLines())
        End Using
    End Sub
End Class
