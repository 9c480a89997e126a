''' <summary>
''' Checks that a start with an unknown provider writes the init error once and logs a single
''' connection attempt, even after several seconds.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub StartsOnceAndTriesOneConnection()
        Using run As New ProgramRun()
            run.Start("NoSuchProvider")
            Assert.True(run.WaitForOutput("Cannaot Init2"))
            ' The pause gives any further connection attempt time to appear in the output or the
            ' log.
            Threading.Thread.Sleep(3000)
            Assert.True(run.StopWithFile())
            Assert.Equal({"1,-99,Cannaot Init2,#"}, run.OutputLines())
            Assert.Single(run.ReadData("Log.Txt").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.Contains("DDE_Connect Err")))
        End Using
    End Sub
End Class
