''' <summary>
''' Tests run the program's backup mode (an argument starting with "1") and its restore mode
''' ("2restore") against a server tree that StandInHost lays out from the Databases specs, then
''' check copied files, INI values, status files and logs. BackUp writes the backup-set list into
''' the user folder, runs the backup and returns its destination. The restore tests reuse that
''' destination as both the temp path and the INI location that RestStatus writes. Each test builds
''' its own host and disposes it at the end. SystemPathIni is an absolute path outside the host
''' folder, so it outlives a host.
''' </summary>
Public Class BackupRestoreTests
    ''' <summary>
    ''' DB1 and DB2 share First Storage Group, with the EDB on E and the logs on F, while PF1 keeps
    ''' both on G. A test can therefore list DB1 alone and check that its sibling DB2 was left out.
    ''' </summary>
    Private Shared ReadOnly Databases As String() = {"DB1=Mailbox,First Storage Group,E,F", "DB2=Mailbox,First Storage Group,E,F", "PF1=PublicFolder,Second Storage Group,G,G"}
    ''' <summary>
    ''' This absolute path lies outside host.Dir, so Dispose never removes it and it may still hold
    ''' values from an earlier run.
    ''' </summary>
    Private Const SystemPathIni As String = "/IBExch/IBWINTEMP/ExchSystemPath.ini"

    Private Shared Function BackUp(host As StandInHost, ParamArray items As String()) As String
        ' Each item "Group\Database" becomes "Microsoft Exchange Server\EXCH01\Group\Database",
        ' one per line. EXCH01 is the server name that mode 0 reports in TreeInfoTests.
        File.WriteAllLines(Path.Combine(host.UserDir, "TmpExchangeBackupSet.txt"), items.Select(Function(i) "Microsoft Exchange Server\EXCH01\" & i))
        Dim dest = Path.Combine(host.Dir, "dest")
        ' The mode digit and the destination are joined with no separator, as in
        ' "1/tmp/wa1-…/dest", and the run must exit with 0.
        Assert.Equal(0, host.Run("1" & dest))
        Return dest
    End Function

    ''' <summary>Writes the ExRestStatus.ini that the restore branch reads and answers its path.</summary>
    Private Shared Function RestStatus(host As StandInHost, tempPath As String, iniPath As String) As String
        Dim status = Path.Combine(host.UserDir, "ExRestStatus.ini")
        ' The program later adds a Status key to this same EXCHRESTORE section, and the restore
        ' tests read it back from the returned path.
        File.WriteAllText(status, "[EXCHRESTORE]" & vbCrLf & "RestTempPath=" & tempPath & vbCrLf & "BackupINIFilePath=" & iniPath & vbCrLf)
        Return status
    End Function

    Private Shared Function UserFile(host As StandInHost, name As String) As String
        Return File.ReadAllText(Path.Combine(host.UserDir, name))
    End Function

    <Fact>
    Public Sub Mode1_BacksUpTheListedDatabasesOfEachStorageGroup()
        Using host As New StandInHost(Databases)
            ' Deleting the shared file first means the SYSPATH values asserted below can only have
            ' been written by this run.
            If File.Exists(SystemPathIni) Then File.Delete(SystemPathIni)
            ' The directory answers each ldifde query after 2 seconds, longer than the program's first pause.
            Dim server = host.ServerFile("exchange.ini")
            ' Replace puts the key on the line right after the existing [Server] header and leaves
            ' the rest of exchange.ini as it was.
            File.WriteAllText(server, File.ReadAllText(server).Replace("[Server]", "[Server]" & vbLf & "DirectoryDelay=2000"))

            ' DB2 is left out on purpose so that its absence from the destination can be checked
            ' below.
            Dim dest = BackUp(host, "First Storage Group\DB1", "Second Storage Group\PF1")

            ' ExchVersion is read from the IBWIN copy beside the exe, while the per-group log
            ' paths come from the absolute SystemPathIni, so both files must be written.
            Assert.Equal("2007", StandInHost.Ini(host.AppFile("IBWIN/ExchSystemPath.ini"), "SYSPATH", "ExchVersion"))
            ' The value is DB1's log drive plus the database and Logs: drive F from the DB1 spec
            ' gives F:\DB1\Logs.
            Assert.Equal("F:\DB1\Logs", StandInHost.Ini(SystemPathIni, "SYSPATH", "First Storage Group"))
            Assert.Equal("G:\PF1\Logs", StandInHost.Ini(SystemPathIni, "SYSPATH", "Second Storage Group"))
            Assert.Equal(File.ReadAllText(host.ServerFile("E/DB1/DB1.edb")), File.ReadAllText(Path.Combine(dest, "First Storage Group/DB1/DB1.edb")))
            ' A server Logs folder is expected to reappear as "Log Files" under the group and
            ' database folders in the destination.
            Assert.Equal(File.ReadAllText(host.ServerFile("G/PF1/Logs/E02.chk")), File.ReadAllText(Path.Combine(dest, "Second Storage Group/PF1/Log Files/E02.chk")))
            Assert.True(File.Exists(Path.Combine(dest, "First Storage Group/DB1/Log Files/E0000000001.log")))
            Assert.False(Directory.Exists(Path.Combine(dest, "First Storage Group/DB2")))
            Assert.True(File.Exists(Path.Combine(dest, "ExchBackupINI.ini")))
            Dim log = UserFile(host, "IBWServiceLog.txt")
            Assert.Contains("Exchange Server scheduled Backup started.", log)
            Assert.Contains("Successfully completed the backup of storage group: 'First Storage Group', Database : 'DB1'.", log)
            ' This success line is looked for in the backup-set record file, not in the service
            ' log.
            Assert.Contains("Successfully completed the backup of storage group: 'Second Storage Group', Database : 'PF1'.", UserFile(host, "IBExchangeServerBkset.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub Mode1_AStorageGroupWithoutDatabases_IsNeitherLoggedNorCountedAndTheIniIsKept()
        Using host As New StandInHost(Databases)
            ' "Gone Group\" names a group that has no databases in the specs and an empty database
            ' part.
            Dim dest = BackUp(host, "First Storage Group\DB1", "Gone Group\")

            Dim log = UserFile(host, "IBWServiceLog.txt")
            Assert.Contains("Successfully completed the backup of storage group: 'First Storage Group', Database : 'DB1'.", log)
            Assert.DoesNotContain("'Gone Group'", log)
            Assert.True(File.Exists(Path.Combine(dest, "ExchBackupINI.ini")))
        End Using
    End Sub

    <Fact>
    Public Sub Mode1_AnEmptyBackupSet_WritesStatus4AndTheReason()
        Using host As New StandInHost(Databases)
            ' The file holds only a line break, so the backup set has no items.
            File.WriteAllText(Path.Combine(host.UserDir, "TmpExchangeBackupSet.txt"), vbCrLf)
            Assert.Equal(0, host.Run("1" & Path.Combine(host.Dir, "dest")))

            Assert.Equal("4", UserFile(host, "ExchBackupStatus.txt").Trim())
            Assert.Contains("There are no items found in the Backup set", UserFile(host, "IBWServiceLog.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub Mode1_ACancelledSchedule_WritesStatus2AndCopiesNothing()
        Using host As New StandInHost(Databases)
            ' Per the test name this marks the schedule as cancelled, and it is written before the
            ' run starts.
            File.WriteAllText(Path.Combine(host.UserDir, "schedulerStatus.txt"), "5" & vbCrLf)

            Dim dest = BackUp(host, "First Storage Group\DB1")

            Assert.Equal("2", UserFile(host, "ExchBackupStatus.txt").Trim())
            ' No storage-group folder in the destination shows that nothing was copied.
            Assert.False(Directory.Exists(Path.Combine(dest, "First Storage Group")))
        End Using
    End Sub

    <Fact>
    Public Sub Mode2_PutsTheBackedUpFilesBackAndWritesStatus1()
        Using host As New StandInHost(Databases)
            Dim dest = BackUp(host, "First Storage Group\DB1")
            Dim edb = File.ReadAllText(host.ServerFile("E/DB1/DB1.edb"))
            ' Changing the EDB and deleting the checkpoint makes the restore both overwrite one
            ' file and recreate the other.
            File.WriteAllText(host.ServerFile("E/DB1/DB1.edb"), "changed")
            File.Delete(host.ServerFile("F/DB1/Logs/E00.chk"))
            ' The temp path ends in a backslash, and the INI path is the ExchBackupINI.ini that
            ' the backup left at the destination root.
            Dim status = RestStatus(host, dest & "\", dest & "\ExchBackupINI.ini")

            Assert.Equal(0, host.Run("2restore"))

            Assert.Equal("1", StandInHost.Ini(status, "EXCHRESTORE", "Status"))
            Assert.Equal(edb, File.ReadAllText(host.ServerFile("E/DB1/DB1.edb")))
            Assert.True(File.Exists(host.ServerFile("F/DB1/Logs/E00.chk")))
        End Using
    End Sub

    <Fact>
    Public Sub Mode2_AMissingBackupIni_WritesStatus2()
        Using host As New StandInHost(Databases)
            ' BackupINIFilePath names a file that does not exist, yet the run must still exit with
            ' 0; only the Status value shows the failure.
            Dim status = RestStatus(host, host.Dir & "\", host.Dir & "\missing.ini")

            Assert.Equal(0, host.Run("2restore"))

            Assert.Equal("2", StandInHost.Ini(status, "EXCHRESTORE", "Status"))
        End Using
    End Sub
End Class
