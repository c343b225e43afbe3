Public Class InstalledTests
    <Fact>
    Public Sub Mode3_StartsAndRecordsTheTreeStatusAndCommandLine()
        Using host As New StandInHost()
            Assert.Equal(0, host.Run("3"))

            Assert.Equal("2", File.ReadAllText(host.AppFile("IBWIN/Exchtreestatus.txt")))
            Assert.Contains("Exchange Server command line arg : 3", File.ReadAllText(Path.Combine(host.UserDir, "SerTraceFile.txt")))
        End Using
    End Sub
End Class
