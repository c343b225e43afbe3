/*
 * Drives the built program as its users do, through StandInHost: mode 1 backs up databases of a
 * server laid out from Databases, and mode 3 puts such a backup back. Each test gets its own host
 * and folder and adjusts exchange.ini with SetServer before the run. It then checks only the
 * files, INI keys and log lines that the run leaves behind. The first restore test keeps a fixed
 * order: back up, dismount and allow file restore, damage the live files, then run mode 3.
 */
using System.IO;
using System.Text;
using Xunit;

namespace WindowsApplication4.Tests
{
    public class BackupRestoreTests
    {
        /// <summary>
        /// Each entry is "NAME=Type,Storage group,EDB drive,Log drive". DB1 and DB2 share SG1, with
        /// EDB files on E and logs on F. PF1 is a public folder database in SG2 with both kept on
        /// G.
        /// </summary>
        static readonly string[] Databases = { "DB1=Mailbox,SG1,E,F", "DB2=Mailbox,SG1,E,F", "PF1=PublicFolder,SG2,G,G" };

        /// <summary>Runs mode 1 for the listed databases into BACKUPDIR and answers BACKUPDIR.</summary>
        static string BackUp(StandInHost host, string list)
        {
            // Database names are separated, and ended, by a backspace character, the same form
            // that mode 0 writes into EXCHDatabaseNames.
            File.WriteAllText(Path.Combine(host.Dir, "list"), list);
            // The trailing slash lets the assertions build paths by plain concatenation, such as
            // backup + "DB1/DB1.edb".
            string backup = Path.Combine(host.Dir, "backup") + "/";
            // Mode 1 takes the list file, then the backup folder. Exit code 0 proves little, since
            // a failed restore in mode 3 also exits with 0.
            Assert.Equal(0, host.Run("1", Path.Combine(host.Dir, "list"), backup));
            return backup;
        }

        static void AssertSameFile(string expected, string actual)
        {
            Assert.Equal(File.ReadAllText(expected), File.ReadAllText(actual));
        }

        [Fact]
        public void Mode1_BacksUpTheListedMountedDatabasesFromShadowCopies()
        {
            using (var host = new StandInHost(Databases))
            {
                // A dismounted DB2 must be skipped and logged, while DB1 and PF1 still go through.
                host.SetServer("DB2", "Mounted", "False");

                string backup = BackUp(host, "DB1\bDB2\bPF1\b");

                string ini = backup + "ExchBackupINI.ini";
                Assert.Equal("EXCH01", StandInHost.Ini(ini, "Microsoft Exchange Server", "SAName"));
                // The skipped DB2 still has its EDB path recorded, under a key of the form
                // "NAME->Database File Path".
                Assert.Equal(@"E:\DB2\DB2.edb", StandInHost.Ini(ini, "DB2", @"DB2->Database File Path"));
                Assert.Equal("DB1", StandInHost.Ini(ini, "BACKEDUP Databases", "DB1"));
                // Key DB2 holds PF1, so the keys count the databases actually backed up: with DB2
                // skipped, PF1 takes the second slot.
                Assert.Equal("PF1", StandInHost.Ini(ini, "BACKEDUP Databases", "DB2"));
                Assert.True(File.Exists(backup + "ib-data.cab"));
                // The live files serve as the reference because nothing changes them after the
                // shadow copy. Logs from F/DB1/Logs land in "Log Files".
                AssertSameFile(host.ServerFile("E/DB1/DB1.edb"), backup + "DB1/DB1.edb");
                AssertSameFile(host.ServerFile("F/DB1/Logs/E0000000002.log"), backup + "DB1/Log Files/E0000000002.log");
                AssertSameFile(host.ServerFile("F/DB1/Logs/E00.chk"), backup + "DB1/Log Files/E00.chk");
                AssertSameFile(host.ServerFile("G/PF1/Logs/E02.chk"), backup + "PF1/Log Files/E02.chk");
                Assert.False(Directory.Exists(backup + "DB2"));
                // The service log is UTF-16, hence Encoding.Unicode.
                string log = File.ReadAllText(host.AppFile("IBWIN/IBWServiceLog.txt"), Encoding.Unicode);
                Assert.Contains("Started the backup of database :DB1", log);
                Assert.Contains("Completed the backup of database :PF1", log);
                Assert.Contains("Unable to Perform the backup for database :DB2 Reason :: Database dismounted", log);
                // The shadows folder exists, so a shadow copy was made, but it is empty, so the
                // copy was removed again. Both helper scripts must be gone too.
                Assert.Empty(Directory.GetDirectories(host.ServerFile("shadows")));
                Assert.False(File.Exists(host.AppFile("IBWIN/vss_wait.vbs")));
                Assert.False(File.Exists(host.AppFile("IBWIN/VSS_Script.dsh")));
            }
        }

        [Fact]
        public void Mode1_ACancelBeforeTheStart_BacksNothingUp()
        {
            using (var host = new StandInHost(Databases))
            {
                // A status of 2 set before the run must stop it from backing anything up; the wait
                // script in Tools.WScript also ends on a last line of 2.
                File.WriteAllText(host.AppFile("IBWIN/ExchBackupStatus.txt"), "2");

                string backup = BackUp(host, "DB1\b");

                Assert.False(Directory.Exists(backup + "DB1"));
                // No shadows folder at all means diskshadow never reached a create.
                Assert.False(Directory.Exists(host.ServerFile("shadows")));
            }
        }

        [Fact]
        public void Mode3_PutsTheBackupBackAndMountsTheDatabases()
        {
            using (var host = new StandInHost(Databases))
            {
                string backup = BackUp(host, "DB1\bPF1\b");
                foreach (string db in new[] { "DB1", "PF1" })
                {
                    // Restore needs each database dismounted and open to file restore; the last
                    // test shows what happens otherwise.
                    host.SetServer(db, "Mounted", "False");
                    host.SetServer(db, "AllowFileRestore", "True");
                }
                // Changing the EDB, deleting a log and rewriting a checkpoint make each assertion
                // below prove that the restore wrote that file.
                File.WriteAllText(host.ServerFile("E/DB1/DB1.edb"), "changed");
                File.Delete(host.ServerFile("F/DB1/Logs/E0000000001.log"));
                File.WriteAllText(host.ServerFile("G/PF1/Logs/E02.chk"), "FF");

                // Mode 3 takes its arguments the other way round: the backup folder first, then
                // the list.
                Assert.Equal(0, host.Run("3", backup, Path.Combine(host.Dir, "list")));

                AssertSameFile(backup + "DB1/DB1.edb", host.ServerFile("E/DB1/DB1.edb"));
                AssertSameFile(backup + "DB1/Log Files/E0000000001.log", host.ServerFile("F/DB1/Logs/E0000000001.log"));
                AssertSameFile(backup + "PF1/Log Files/E02.chk", host.ServerFile("G/PF1/Logs/E02.chk"));
                Assert.Equal("True", StandInHost.Ini(host.ServerFile("exchange.ini"), "DB1", "Mounted"));
                Assert.Equal("True", StandInHost.Ini(host.ServerFile("exchange.ini"), "PF1", "Mounted"));
                // mount.txt lists the databases that were mounted, one per line, in list order.
                Assert.Equal(new[] { "DB1", "PF1" }, File.ReadAllLines(host.AppFile("IBWIN/mount.txt")));
            }
        }

        [Fact]
        public void Mode3_AMountedDatabaseOrOneWithoutFileRestore_FailsAndTouchesNothing()
        {
            using (var host = new StandInHost(Databases))
            {
                // DB1 stays mounted, and PF1 is dismounted without AllowFileRestore being set to
                // True here, so each fails a different precondition.
                host.SetServer("PF1", "Mounted", "False");
                string edb = File.ReadAllText(host.ServerFile("E/DB1/DB1.edb"));
                File.WriteAllText(Path.Combine(host.Dir, "list"), "DB1\bPF1\b");

                // The host's own folder holds no backup. The run still exits with 0 and reports
                // the failure as 2 in Restorefailure.txt.
                Assert.Equal(0, host.Run("3", host.Dir + "/", Path.Combine(host.Dir, "list")));

                Assert.Equal("2", File.ReadAllText(host.AppFile("IBWIN/Restorefailure.txt")));
                // Neither the live EDB nor PF1's mount state may change when the checks fail.
                Assert.Equal(edb, File.ReadAllText(host.ServerFile("E/DB1/DB1.edb")));
                Assert.Equal("False", StandInHost.Ini(host.ServerFile("exchange.ini"), "PF1", "Mounted"));
            }
        }
    }
}
