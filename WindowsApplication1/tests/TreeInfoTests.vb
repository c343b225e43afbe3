''' <summary>
''' Tests run mode 0, which writes the server's storage-group tree, and mode 3, which records
''' whether Exchange is present, each with and without a server. Results are read from
''' ExchTreeInfo.ini beside the exe through StandInHost.Ini. List values put "#" after every name,
''' including the last.
''' </summary>
Public Class TreeInfoTests
    Private Shared ReadOnly Databases As String() = {"DB1=Mailbox,First Storage Group,E,F", "DB2=Mailbox,First Storage Group,E,F", "PF1=PublicFolder,Second Storage Group,G,G"}

    <Fact>
    Public Sub Mode0_WritesTheServerItsStorageGroupsAndTheirDatabases()
        Using host As New StandInHost(Databases)
            Assert.Equal(0, host.Run("0"))

            Dim ini = host.AppFile("ExchTreeInfo.ini")
            Assert.Equal("EXCH01", StandInHost.Ini(ini, "IBEXCHINFO", "EXCHServer"))
            Assert.Equal("Microsoft Information Store#", StandInHost.Ini(ini, "IBEXCHINFO", "EXCHAnnotName"))
            ' The groups appear in the order of the specs, and each group also becomes its own
            ' section holding its databases.
            Assert.Equal("First Storage Group#Second Storage Group#", StandInHost.Ini(ini, "IBEXCHINFO", "EXCHInstanceNames"))
            Assert.Equal("DB1#DB2#", StandInHost.Ini(ini, "First Storage Group", "EXCHDatabaseNames"))
            Assert.Equal("PF1#", StandInHost.Ini(ini, "Second Storage Group", "EXCHDatabaseNames"))
            ' The whole file is compared exactly, so it must hold "2" with no line break.
            Assert.Equal("2", File.ReadAllText(host.AppFile("IBWIN/Exchtreestatus.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub Mode0_WithoutAServer_TracesTheFailure()
        ' With no specs there is no server tree to query.
        Using host As New StandInHost()
            Assert.Equal(0, host.Run("0"))

            ' On failure no INI is written, and the reason goes to the trace file in the user
            ' folder.
            Assert.False(File.Exists(host.AppFile("ExchTreeInfo.ini")))
            Assert.Contains("Unable to retrieve the information from Exchange Server.", File.ReadAllText(Path.Combine(host.UserDir, "SerTraceFile.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub Mode3_WithAServer_RecordsExchangeInstalled()
        Using host As New StandInHost(Databases)
            Assert.Equal(0, host.Run("3"))

            Assert.Equal("1", StandInHost.Ini(host.AppFile("ExchTreeInfo.ini"), "IBEXCHINFO", "EXCHANGE"))
        End Using
    End Sub

    <Fact>
    Public Sub Mode3_WithoutAServer_RecordsNoExchangeTheTreeStatusAndTheCommandLine()
        Using host As New StandInHost()
            Assert.Equal(0, host.Run("3"))

            ' Without a server, mode 3 still writes the INI, with EXCHANGE set to "0", and also
            ' writes the tree status file.
            Assert.Equal("0", StandInHost.Ini(host.AppFile("ExchTreeInfo.ini"), "IBEXCHINFO", "EXCHANGE"))
            Assert.Equal("2", File.ReadAllText(host.AppFile("IBWIN/Exchtreestatus.txt")))
            Assert.Contains("Exchange Server command line arg : 3", File.ReadAllText(Path.Combine(host.UserDir, "SerTraceFile.txt")))
        End Using
    End Sub
End Class
