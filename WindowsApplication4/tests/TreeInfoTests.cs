/*
 * Runs the program in mode 0 and checks the ExchTreeInfo.ini it writes into its own folder. The
 * file should hold the server name, an EXCHANGE flag and the database list, or only a failure flag
 * when there is no server.
 */
using System.IO;
using Xunit;

namespace WindowsApplication4.Tests
{
    public class TreeInfoTests
    {
        [Fact]
        public void Mode0_ListsTheServerAndItsMailboxAndPublicFolderDatabases()
        {
            using (var host = new StandInHost("DB1=Mailbox,SG1,E,F", "RDB=Mailbox,SG1,E,F", "OTHER=Mailbox,SG1,E,F", "PF1=PublicFolder,SG2,G,G"))
            {
                // RDB becomes a recovery database and OTHER moves to another server; neither may
                // be listed.
                host.SetServer("RDB", "Recovery", "True");
                host.SetServer("OTHER", "Server", "EXCH02");

                Assert.Equal(0, host.Run("0"));

                string ini = host.AppFile("ExchTreeInfo.ini");
                Assert.Equal("EXCH01", StandInHost.Ini(ini, "IBEXCHINFO", "EXCHServer"));
                Assert.Equal("1", StandInHost.Ini(ini, "IBEXCHINFO", "EXCHANGE"));
                // The expected list puts PF1 before DB1, each ended by a backspace.
                Assert.Equal("PF1\bDB1\b", StandInHost.Ini(ini, "IBEXCHINFO", "EXCHDatabaseNames"));
            }
        }

        [Fact]
        public void Mode0_WithoutAServer_RecordsTheFailureAlone()
        {
            using (var host = new StandInHost())
            {
                Assert.Equal(0, host.Run("0"));

                Assert.Equal(new[] { "[IBEXCHINFO]", "ExExecution=Failure" }, File.ReadAllLines(host.AppFile("ExchTreeInfo.ini")));
            }
        }
    }
}
