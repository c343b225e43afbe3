using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Diagnostics;
using System.Text.RegularExpressions;
using System.Threading;

using Microsoft.Exchange.Management.PowerShell;
using System.Management.Automation;
using System.IO;
using System.Management.Automation.Runspaces;
using System.Collections.ObjectModel;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Lifetime;
using System.Security.Policy;
using System.Collections;
using System.Management;

namespace WindowsApplication4
{
    public partial class Form1 : Form
    {


        /// <summary>
        /// exchange_database passes 0 as Handle, the EDB path inside the shadow copy device, the
        /// backup folder as a null-terminated char array and true for vssbackup. The bool result is
        /// not branched on by the caller.
        /// </summary>
        [DllImport("ExchangeAPI64.dll")]
        private static extern bool DoEdbBackup(Int64 Handle, [MarshalAs(UnmanagedType.LPWStr)] String Edbpath, char[] backuppath, bool vssbackup);

        /// <summary>
        /// Called once per database with the destination folder, the log folder inside the shadow
        /// device and a checkpoint tag built as "dbname\logprefix\generation". Every char array
        /// gets an explicit "\0" appended because a managed array carries no terminator of its own.
        /// </summary>
        [DllImport("ExchangeAPI64.dll")]
        private static extern bool DoLogBackup(char[] backuppath, char[] logpath, char[] database, bool vssbackup);

        /// <summary>
        /// Called after the log copy with the shadow log folder (ending in a backslash), the
        /// destination folder, a tag of the form "logprefix\dbname" and the number 2010 as version.
        /// It runs only when the .chk file is found on the shadow device.
        /// </summary>
        [DllImport("ExchangeAPI64.dll")]
        private static extern bool DoCheckFileBackup(char[] logpath, char[] bkpath, char[] chkprefix, int version);



        /// <summary>
        /// Do_EdbRestore calls this with 0, the database folder inside the backup, the database
        /// name, the path of ExchBackupINI.ini, 1 as version and true for vssbackup; its result is
        /// discarded.
        /// </summary>
        [DllImport("ExchangeRestore64.dll")]
        private static extern bool RestoreEDBFile(Int64 Handle, char[] cEdbFilePath, char[] database, char[] cBackupINIPath, int g_nVersion, bool vssbackup);


        /// <summary>
        /// Its bool result decides whether ExchangeRestore adds the database to the list that is
        /// mounted afterwards, so a false return here means the database is restored but left
        /// dismounted.
        /// </summary>
        [DllImport("ExchangeRestore64.dll")]
        private static extern bool Exchange2010LogfileRestore(char[] logfile, char[] database, char[] cBkpINIFilePath, bool vssbackup);

       

        /// <summary>
        /// Used by exchange_database to test for the EDB file under each shadow copy device name
        /// and for the checkpoint file under the chosen log device.
        /// </summary>
        [DllImport("ExchangeAPI64.dll")]
        extern private static bool Filexists(String pzPath);

        /// <summary>
        /// Used to find which shadow copy device holds a database's log folder, and to check that
        /// folder again before its logs are copied.
        /// </summary>
        [DllImport("ExchangeAPI64.dll")]
        extern private static bool Directoryexists(String pzpath);

        [DllImport("kernel32.dll", CharSet = CharSet.Auto)]
        public static extern int GetShortPathName([MarshalAs(UnmanagedType.LPTStr)] string path, [MarshalAs(UnmanagedType.LPTStr)] StringBuilder shortPath, int shortPathLength);

        /// <summary>
        /// Win32 INI writer. Callers build the file path as Backup_path + "ExchBackupINI.ini" or
        /// StartupPath + "\ExchTreeInfo.ini", so Backup_path must already end with a backslash for
        /// the file to land inside the backup folder.
        /// </summary>
        [DllImport("kernel32")]
        private static extern long WritePrivateProfileString(string section, string key, string val, string filePath); 
        /// <summary>
        /// Read only by writetrace for level 3, to fetch the session log file name from
        /// IBDetails.ini.
        /// </summary>
        [DllImport("kernel32")]
        private static extern int GetPrivateProfileString(string section, string key, string def, StringBuilder retVal, int size, string filePath);

 
        /// <summary>
        /// Drive letters handed out by GetDiskExposure, one per call, such as "M:";
        /// CreateEndShadowScript turns each entry into a "delete shadows exposed" line.
        /// </summary>
        ArrayList arr_Exposedisk = new ArrayList();
        /// <summary>
        /// Distinct two-character drive prefixes of every EDB file and log folder on this server,
        /// filled by ExchangeDatabaseBackup. Each becomes one "Add volume" line in the diskshadow
        /// script; for an EDB on E: and logs on F: the list is {"E:", "F:"}.
        /// </summary>
        ArrayList volumes = new ArrayList();
        /// <summary>
        /// Maps database name to "edbpath&lt;8&gt;logfolder&lt;8&gt;logprefix", where &lt;8&gt; is
        /// the backspace character. exchange_database splits it back into three parts.
        /// Hashtable.Add throws ArgumentException if the same name is added twice, for example a
        /// mailbox and a public folder database with one name.
        /// </summary>
        Hashtable datainfo = new Hashtable();

        /// <summary>
        /// Names of databases reported as mounted, appended by mount_databases and not cleared
        /// between calls; exchange_database backs up only listed names found here.
        /// </summary>
        ArrayList mountdb=new ArrayList();
        /// <summary>
        /// Set per database while ExchangeDatabaseBackup enumerates, then overwritten from datainfo
        /// for each database in exchange_database, so it holds the prefix of whichever database was
        /// handled last.
        /// </summary>
        string logprefix="";

        public Form1() 
        {
            // A Global\ named mutex spans all sessions on the machine. A second copy that cannot
            // take it at once exits with code 0 and does nothing. The mutex is held until this
            // copy exits.
            string mutexId = "c0a76b5a-12ab-45c5-b9d9-d693faa6e7b9";
            // GetCommandLineArgs puts the program path at index 0, so for modes 1 and 3 the mode
            // is args[1] and the two inputs are args[2] and args[3]. With fewer than four elements
            // those indexes throw IndexOutOfRangeException.
            string[] args = Environment.GetCommandLineArgs();

          
            Mutex mutex = new Mutex(false, "Global\\" + mutexId);
            {

               if (!mutex.WaitOne(0, false))
                {
                    Environment.Exit(0);
                }
            }
            
               // Every argument is compared, including the program path and the input values, so
               // an input that happens to equal "0", "1" or "3" would also start that mode.
               foreach (string arg in args)
            {
                #region( Exchange tree view Initial )

                // Fillexchangetreeview ends the process itself, so nothing later in this loop runs
                // after mode 0.
                if (arg == "0")
                {
                    Fillexchangetreeview();
                }
                #endregion

                #region( Backup Exchange Databases and Logs )

                // Backup mode, for example "1 D:\list.txt D:\Bk\": args[2] is the file of database
                // names separated by character 8, and args[3] is the backup folder, which is
                // deleted and recreated before the copy.
                if ( arg == "1")
                {
                    #region( Set Inputs )
                    string inputfile = "";
                    string Backuppath = "";

                    // An empty argument keeps the default "", which later makes the folder checks
                    // and file reads fail rather than pick a path.
                    if (args[2] != "")
                    {
                        inputfile = args[2];
                    }

                    if (args[3] != "")
                    {
                        Backuppath = args[3];
                    }
                    #endregion

                    ExchangeDatabaseBackup(inputfile,Backuppath);
                }
                #endregion


                #region( Restore Functionality )

                // Restore mode takes its inputs in the reverse order of backup: args[2] is the
                // backup folder (ending in a backslash) and args[3] is the list of database names.
                if ( arg == "3")
                {
                    #region( Set Inputs )
                    string Backuppath = "";
                    string inputfile = "";

                    if (args[2] != "")
                    {
                        Backuppath = args[2];
                    }

                    if (args[3] != "")
                    {
                        inputfile = args[3];
                    }
                    #endregion

                    ExchangeRestore(Backuppath, inputfile);
                    // Removes the generated diskshadow, cmd and VBScript files and the IBVSS
                    // folder once the restore has returned.
                    deletefiles();
                }
                #endregion


            }

            // Keeps the mutex object reachable until this point so the garbage collector cannot
            // finalize it, and with it release the named mutex, while a backup or restore is still
            // running.
            GC.KeepAlive(mutex);
            // The exit code is 0 whatever the outcome; success and failure of modes 1 and 3 are
            // recorded in the trace, INI and marker files instead.
            Environment.Exit(0);

            InitializeComponent();

            
        }


        /// <summary>
        /// Exchange Restore functionality
        /// </summary>
        /// <param name="Backuppath"></param>
        /// <param name="listfile"></param>
        /// <returns></returns>
        bool ExchangeRestore(string Backuppath, string listfile)
         {


             // Clears the level 2 trace so that ExchangeVSS_Trace.txt holds only the diskshadow
             // output and steps of this restore.
             if (File.Exists(Application.StartupPath + @"\IBWIN\ExchangeVSS_Trace.txt"))
             {
                 File.Delete(Application.StartupPath + @"\IBWIN\ExchangeVSS_Trace.txt");
             }

             // Ends with a backslash; every script and status file name below is appended directly
             // to it.
             string IBWINPATH=Application.StartupPath + @"\IBWIN\";
             string alldbs = "";

             // Only databases that are dismounted and have AllowFileRestore set to true can be
             // restored; these two queries build that eligible set.
             string getMaildatabase = "Get-Mailboxdatabase  -status |  Where-Object { $_.mounted -eq $false} | where-Object{ $_.AllowFileRestore -eq $true}";
             string getpublicfolderdatabase = "Get-PublicFolderdatabase -status |  Where-Object { $_.mounted -eq $false} | where-Object{ $_.AllowFileRestore -eq $true}";

            RunspaceConfiguration rspaceconfig = RunspaceConfiguration.Create();
            PSSnapInException warning = null;

            rspaceconfig.AddPSSnapIn("Microsoft.Exchange.Management.PowerShell.E2010", out warning);
            

            Runspace currentRunspace = RunspaceFactory.CreateRunspace(rspaceconfig);
            currentRunspace.Open();

    
            Pipeline pipelineExc = currentRunspace.CreatePipeline(getMaildatabase);
            Pipeline publicFolderpipelineExc = currentRunspace.CreatePipeline(getpublicfolderdatabase);

            // Both pipelines are invoked on the same open runspace, one after the other, before
            // the list file is read.
            Collection<PSObject> execObjs = pipelineExc.Invoke();
            Collection<PSObject> publicFolderObjs = publicFolderpipelineExc.Invoke();

            // A missing list file leaves alldbs empty; splitting "" gives one empty entry, every
            // later loop skips empty names, and the diskshadow restore still runs with nothing
            // restored.
            if (File.Exists(listfile))
            {
                StreamReader sr = new StreamReader(listfile);
                alldbs = sr.ReadToEnd();
                sr.Close();

            }


            // '\b' is character 8, the same separator that Fillexchangetreeview writes and
            // exchange_database splits on; a trailing separator yields an empty last entry, which
            // the loops ignore.
            string[] restoredbs = alldbs.Split('\b');

            ArrayList Servdatabase = new ArrayList();
            ArrayList Restoreerror = new ArrayList();
            ArrayList restoreddb=new ArrayList();
            foreach (PSObject execObj in execObjs)
            {
                string dbname = ((execObj.Properties["Name"]).Value).ToString();
                Servdatabase.Add(dbname);
            }
            foreach (PSObject execObj in publicFolderObjs)
            {
                string dbname = ((execObj.Properties["Name"]).Value).ToString();
                Servdatabase.Add(dbname);
            }

            // Any requested name that is not in the eligible set aborts the whole restore.
            // Example: list "DB1\bDB2\b" with DB2 still mounted puts DB2 in Restoreerror, writes
            // "2" to Restorefailure.txt and returns false before any file is touched.
            for (int i = 0; i < restoredbs.Length; i++)
            {
                if ((restoredbs[i] != "") &&  Servdatabase.Contains(restoredbs[i]) == false)
                {
                    Restoreerror.Add(restoredbs[i]);
                }
            }

            if (Restoreerror.Count > 0)
            {
                // The file is created first if missing; the StreamWriter below then overwrites any
                // earlier content with the single character "2".
                if (!File.Exists(Application.StartupPath + @"\IBWIN\Restorefailure.txt"))
                {
                    using (System.IO.FileStream fs = System.IO.File.Create(Application.StartupPath + @"\IBWIN\Restorefailure.txt"))
                    {
                        fs.Close();
                    }
                }
               StreamWriter vssexchangestatus = new StreamWriter(Application.StartupPath + @"\IBWIN\Restorefailure.txt");
                 vssexchangestatus.Write("2");
                 vssexchangestatus.Close();
                return false;
            }

            //Copy metadata cab file

            if (File.Exists(Backuppath + "ib-data.cab"))
            {
                // The cab is copied into StartupPath\IBWIN, while the restore script loads it
                // through the relative path IBWIN\ib-data.cab, so both agree only when the working
                // directory is StartupPath.
                File.Copy(Backuppath + "ib-data.cab", Application.StartupPath + @"\IBWIN\ib-data.cab", true);
                
            }
            // The returned script sets a volatile context, loads the backup metadata, begins a
            // restore, runs vssdisk.cmd and ends the restore.
            string replicavss = createrestorescript(Backuppath, IBWINPATH);
                #region( Create Diskshadow script for VSS Restore )

                #region( Restore Script )

                // Overwrites any VSS_restore.dsh left by an earlier run; diskshadow is started on
                // this file below.
                StreamWriter vssrestorescript = new StreamWriter(IBWINPATH + "VSS_restore.dsh");
                vssrestorescript.Write(replicavss);
                vssrestorescript.Close();
                #endregion
                

                // Written through a relative path that matches the "exec IBWIN\vssdisk.cmd" line
                // of the script. START /Wait makes the cmd, and so diskshadow, block until
                // vss_wait.vbs ends, which keeps the restore window open while the native restores
                // run.
                StreamWriter vssdiskscript = new StreamWriter("IBWIN\\vssdisk.cmd");
                vssdiskscript.Write("START /Wait wscript " + '"' + IBWINPATH + "vss_wait.vbs" + '"');
                vssdiskscript.Close();
                // Writes vss_wait.vbs into IBWINPATH, the same folder that the cmd line above
                // points wscript to.
                Create_waitscript(IBWINPATH);
               #endregion

            #region( Run the Restore script )

                // -s tells diskshadow to run the script file non-interactively; the path is quoted
                // because StartupPath may contain spaces.
                string shadowpara = "-s " + '"' + IBWINPATH + "VSS_restore.dsh" + '"';
                ProcessStartInfo diskshadow
                                              = new ProcessStartInfo(Environment.SystemDirectory + "\\diskshadow.exe", shadowpara);
                diskshadow.UseShellExecute = false;
                diskshadow.ErrorDialog = false;
                diskshadow.CreateNoWindow = true;
                // Standard output is redirected so the progress messages can be read below; this
                // is the only signal used to learn that the restore window has opened.
                diskshadow.RedirectStandardOutput = true;
                Process process = System.Diagnostics.Process.Start(diskshadow);
                StreamReader procop = process.StandardOutput;
                string cmdline = "";
                string strout = "The restore operation has started. Please issue END RESTORE when it is complete";
                // Status "1" is written before the script reaches its exec line, so the wait
                // script keeps looping until this code later writes "2".
                StreamWriter vssstatus = new StreamWriter(IBWINPATH + "VSS_status.txt");
                vssstatus.Write("1");
                vssstatus.Close();
                string status = "1";
                string whole = "";
                // Reads diskshadow output until it reports that the restore has started or the
                // stream ends; both set status to "5". The native restore calls below must run
                // only after this point. A null line is appended to whole as an empty line.
                do
                {
                    status = "1";
                    cmdline = procop.ReadLine();
                    whole = whole + cmdline + "\r\n";
                    if (cmdline == null)
                    {
                        status = "5";
                    }

                    if (cmdline != null && cmdline.Contains(strout))
                    {
                        status = "5";
                        writetrace(@"Exit from the diskshadow with null", 2);
                    }
                }
                while (status != "5");

                writetrace(whole, 2);
                #endregion

                // Each name is restored from Backuppath\name\ with its logs in Backuppath\name\Log
                // Files\; for Backuppath "D:\Bk\" and DB1 these are "D:\Bk\DB1\" and
                // "D:\Bk\DB1\Log Files\".
                for (int itercount = 0;    itercount < restoredbs.Length;  itercount++)
                {
                    if ((restoredbs[itercount] != ""))
                    {
                        #region(Restore Mailbox Database)

                        string databasename = restoredbs[itercount];
                        string exchdbpath = Backuppath + databasename + "\\";
                        string exchlogpath = Backuppath + databasename + "\\Log Files\\";

                        Application.DoEvents();

                        writetrace("Started the Restore for the database :"+databasename,1);

                        writetrace("Started the Restore for the database in Do_EdbRestore for the database :" + databasename, 2);
                        
                        // The EDB restore result is not returned; only the log restore below
                        // decides whether the database counts as restored.
                        Do_EdbRestore( exchdbpath, databasename, Backuppath+"ExchBackupINI.ini");

                        writetrace("Started the Restore for the database in Do_EdbRestore for the database :" + databasename, 2);

                            bool logsstatus = false;
                        // Only databases whose log restore returns true are collected in
                        // restoreddb, and only those are mounted and checked afterwards.
                        logsstatus = Do_LogRestore(exchlogpath, databasename, Backuppath + "ExchBackupINI.ini");
                        if (logsstatus)
                        {
                            restoreddb.Add(restoredbs[itercount]);
                            Application.DoEvents();
                        }
                        writetrace("Completed the Restore for the database :"+databasename, 1);
                        #endregion
                    }
                }
                Thread.Sleep(100);

                #region(End Restore)

                try 
                {
                    // Writing "2" lets vss_wait.vbs leave its loop on its next poll, at most about
                    // five seconds later, so vssdisk.cmd returns and diskshadow runs "end
                    // restore". Write errors are swallowed here.
                    StreamWriter vssexchangestatus = new StreamWriter(IBWINPATH + "VSS_status.txt");
                    vssexchangestatus.Write("2");
                    vssexchangestatus.Close();
                }
                catch
                {}
                // Drains the rest of diskshadow's output until the stream closes, which happens
                // when diskshadow ends after "end restore"; the whole text gathered is not traced
                // again.
                do
                {
                    status = "1";
                    cmdline = procop.ReadLine();
                    whole = whole + cmdline + "\r\n";
                    if (cmdline == null)
                    {
                        status = "5";
                    }
                }
                while (status != "5");
                procop.Close();
                process.Close();

                if (File.Exists(Backuppath + "ib-data.cab"))
                {
                    // Removes the copy placed under IBWIN (relative to the working directory), and
                    // only when the cab exists in the backup folder.
                    File.Delete("IBWIN\\ib-data.cab" );

                }

                #endregion

               

                // A fresh runspace with the Exchange snap-in is opened for the mount commands.
                RunspaceConfiguration rspaceconfig1 = RunspaceConfiguration.Create();
                PSSnapInException warning1 = null;

                rspaceconfig1.AddPSSnapIn("Microsoft.Exchange.Management.PowerShell.E2010", out warning1);
                

                Runspace currentRunspace1 = RunspaceFactory.CreateRunspace(rspaceconfig1);
                currentRunspace1.Open();

            // Mounts each restored database by name with mount-database. A failed mount is traced
            // at level 3 and its name appended to mountfailure.txt; since Invoke threw, execObj is
            // still null and no cmdlet output is traced.
            for (int itercount = 0; itercount < restoreddb.Count; itercount++)
            {
               Collection<PSObject> execObj = null;

                Command mountcmd = new Command("mount-database");
                mountcmd.Parameters.Add("Identity", restoreddb[itercount]);

                Pipeline pipelineExch = currentRunspace1.CreatePipeline();
                pipelineExch.Commands.Add(mountcmd);
                try
                {
                    execObj = pipelineExch.Invoke();
                }
                catch
                {
                    writetrace(@"Failed in mounting the database", 3);
                    if (execObj != null)
                    {
                        foreach (PSObject objs in execObj)
                        {
                            writetrace(objs.ToString(), 2);
                        }
                    }
                    StreamWriter writer = null;
                    writer = new StreamWriter(Application.StartupPath + @"\IBWIN\mountfailure.txt", true);

                    writer.WriteLine(restoreddb[itercount]);
                    writer.Close();
                }
            }

            // Rechecks which databases are now mounted; each restored one that shows up is
            // appended to mount.txt. Both mount.txt and mountfailure.txt are opened in append
            // mode, so they keep names from earlier runs.
            string getMaildatabase1 = "Get-Mailboxdatabase  -status |  Where-Object { $_.mounted -eq $true}";
            string getpublicfolderdatabase1 = "Get-PublicFolderdatabase -status |  Where-Object { $_.mounted -eq $true}";

            RunspaceConfiguration rspaceconfig11 = RunspaceConfiguration.Create();
            PSSnapInException warning11 = null;

            rspaceconfig11.AddPSSnapIn("Microsoft.Exchange.Management.PowerShell.E2010", out warning11);


            Runspace currentRunspace11 = RunspaceFactory.CreateRunspace(rspaceconfig11);
            currentRunspace11.Open();
            Pipeline pipelineExc11 = currentRunspace11.CreatePipeline(getMaildatabase1);
            Pipeline publicFolderpipelineExc11 = currentRunspace11.CreatePipeline(getpublicfolderdatabase1);
            bool anymounted = false;
            Collection<PSObject> execObjs11 = pipelineExc11.Invoke();
            foreach (PSObject execObj11 in execObjs11)
            {
                string dbname = ((execObj11.Properties["Name"]).Value).ToString();
                if (restoreddb.Contains(dbname))
                {
                    writetrace(@"Successfully mounted the database ::"+dbname, 1);
                    StreamWriter writer = null;
                    writer = new StreamWriter(Application.StartupPath + @"\IBWIN\mount.txt", true);

                    writer.WriteLine(dbname);
                    writer.Close();
                    anymounted = true;
                    
                }
            }

            Collection<PSObject> publicFolderObjs1 = publicFolderpipelineExc11.Invoke();
            foreach (PSObject execObj11 in publicFolderObjs1)
            {
                string dbname = ((execObj11.Properties["Name"]).Value).ToString();
                if (restoreddb.Contains(dbname))
                {
                    writetrace(@"Successfully mounted the database ::" + dbname, 1);
                    StreamWriter writer = null;
                    writer = new StreamWriter(Application.StartupPath + @"\IBWIN\mount.txt", true);

                    writer.WriteLine(dbname);
                    writer.Close();
                    anymounted = true;
                }
            }
            // When no restored database is seen mounted, including when none was restored,
            // Restorefailure.txt is overwritten with "2"; the method still returns true.
            if (!anymounted)
            {

                if (!File.Exists(Application.StartupPath + @"\IBWIN\Restorefailure.txt"))
                {
                    using (System.IO.FileStream fs = System.IO.File.Create(Application.StartupPath + @"\IBWIN\Restorefailure.txt"))
                    {
                        fs.Close();
                    }
                }
                StreamWriter vssexchangestatus = new StreamWriter(Application.StartupPath + @"\IBWIN\Restorefailure.txt");
                vssexchangestatus.Write("2");
                vssexchangestatus.Close();
            }
           
            return true;
        }


        /// <summary>
        /// Builds the diskshadow restore script. "set context volatile" keeps the shadow copies
        /// from outliving diskshadow, and the exec line holds diskshadow between "begin restore"
        /// and "end restore" until the wait script sees "2" in VSS_status.txt.
        /// </summary>
        string createrestorescript(string Backuppath, string Scrippath)
        {
            #region( Create the Backup Batch and dsh(diskshadow script) file )

            string script = "";

            // The relative paths IBWIN\ib-data.cab and IBWIN\vssdisk.cmd resolve against the
            // process working directory, not against Backuppath.
            script = "set context volatile \r\n";
            script += "set verbose on \r\n";
            script += "load metadata IBWIN\\ib-data.cab\r\n";
            // After this command ExchangeRestore waits for the "restore operation has started"
            // line in diskshadow's output before calling the native restore routines.
            script += "begin restore\r\n";
            script += "exec IBWIN\\vssdisk.cmd\r\n";

            // Runs only after vssdisk.cmd returns, that is after ExchangeRestore has written "2"
            // to VSS_status.txt.
            script += "end restore";
            return script;
            #endregion

        }

        /// <summary>
        /// Restore the Exchange databases
        /// </summary>
        /// <param name="backuppath"></param>
        /// <param name="database"></param>
        /// <param name="inifile"></param>
        void Do_EdbRestore(String backuppath, String database, String inifile)
        {
            writetrace(@"Entered the Do_EdbRestore for Database :"+database, 2);
            // Each string gets "\0" appended before ToCharArray so the native side sees a
            // terminated string; the returned bool is not kept.
            RestoreEDBFile(0, (backuppath + "\0").ToCharArray(), (database + "\0").ToCharArray(), (inifile + "\0").ToCharArray(), 1, true);
            // A short pause after each database before the log restore begins.
            Thread.Sleep(100);

            writetrace(@"Exist from the Do_EdbRestore" + database, 2);
        }


        /// <summary>
        /// Restore the logfiles 
        /// </summary>
        /// <param name="logbackuppath"></param>
        ///<param name="database"></param>
        /// <param name="inifile"></param>
        bool Do_LogRestore(String logbackuppath, String database, String inifile)
        {
            bool logsstutus=false;
            writetrace(@"Entered the Exchange2010LogfileRestore for databae :"+database, 2);
            // The native result is passed back unchanged; ExchangeRestore uses it to decide
            // whether to mount the database.
            logsstutus = Exchange2010LogfileRestore((logbackuppath + "\0").ToCharArray(), (database + "\0").ToCharArray(), (inifile + "\0").ToCharArray(), true);
            writetrace(@"Exist from Exchange2010LogfileRestore for database :"+database, 2);
            return logsstutus;

        }
        /// <summary>
        /// Trac the application Trace based on flag
        /// </summary>
        /// <param name="tracecontent"></param>
        /// <param name="value"></param> 1 =service trace 2 = vss dll trace
        void writetrace(string tracecontent,int value)
        {
            // Level 1 writes to IBWServiceLog.txt, level 2 to ExchangeVSS_Trace.txt and level 3 to
            // a session log. Any other value leaves tracefile empty, and File.Create("") then
            // throws ArgumentException.
            string tracefile = "";
            string tpath="";
            string appsessionlog = "";

            // GetPrivateProfileString copies at most 254 characters plus a terminator into this
            // 255-character buffer, so a longer session path is cut short.
            System.Text.StringBuilder sessionpath = new System.Text.StringBuilder(255);

            if (value == 3 )
            {
                GetPrivateProfileString("ElmeRa", "SessionFile", "", sessionpath, 255, Application.StartupPath + @"\IBWIN\IBDetails.ini");
                appsessionlog=sessionpath.ToString();
            }
            

            if (value == 1)
            {
                tpath = Application.StartupPath + @"\IBWIN\IBWServiceLog.txt";
                // Levels 1 and 3 prefix "Information : MM/dd/yyyy HH:mm:ss : "; the date and the
                // time are read separately from Today and Now, so a call exactly at midnight can
                // mix two days.
                tracecontent = "Information : " + System.DateTime.Today.ToString("MM/dd/yyyy") + " " + System.DateTime.Now.ToString("HH:mm:ss") + " : " + tracecontent;
            }
            else if (value == 2)
            {
                tracefile = Application.StartupPath + @"\IBWIN\ExchangeVSS_Trace.txt";
            }
            else if (value ==3)
            {
                tracefile = appsessionlog;
                if (tracefile.Length<=0)
                {
                    // When IBDetails.ini names no session file, a new timestamped file is created
                    // under IBWIN\Session per call. Because the name includes seconds, separate
                    // calls can land in different files.
                    Directory.CreateDirectory(Application.StartupPath + @"\IBWIN\Session\");
                    tracefile = Application.StartupPath + @"\IBWIN\Session\Schedule " + System.DateTime.Today.ToString("MM-dd-yyyy") + " " + System.DateTime.Now.ToString("HH-mm-ss") + ".txt";
                }
                tracecontent = "Information : " + System.DateTime.Today.ToString("MM/dd/yyyy") + " " + System.DateTime.Now.ToString("HH:mm:ss") + " : " + tracecontent;
            }
            if (value == 1 || value == 3)
            {
                if (value == 1)
                {
                    if (!File.Exists(tpath))
                    {
                        using (System.IO.FileStream fs = System.IO.File.Create(tpath))
                        {
                            fs.Close();
                        }
                    }
                    StreamWriter writer = null;
                    // Levels 1 and 3 append as UTF-16 (Encoding.Unicode), while level 2 below uses
                    // the StreamWriter default UTF-8 and adds no timestamp.
                    writer = new StreamWriter(tpath, true, Encoding.Unicode);
                    writer.WriteLine(tracecontent);
                    writer.Close();
                    return;
                }
                else if (value ==3)
                {
                    if (!File.Exists(tracefile))
                    {
                        using (System.IO.FileStream fs = System.IO.File.Create(tracefile))
                        {
                            fs.Close();
                        }
                    }

                    StreamWriter writer1 = null;
                    writer1 = new StreamWriter(tracefile, true, Encoding.Unicode);
                    writer1.WriteLine(tracecontent);
                    writer1.Close();
                    return;
                }
            }
            else
            {
                if (!File.Exists(tracefile))
                {
                    using (System.IO.FileStream fs = System.IO.File.Create(tracefile))
                    {
                        fs.Close();
                    }
                }
                StreamWriter writer = null;
                // Level 2 lines carry no prefix; ExchangeRestore and exchange_database pass the
                // whole diskshadow output here as a single multi-line entry.
                writer = new StreamWriter(tracefile, true);
                writer.WriteLine(tracecontent);
                writer.Close();
                return;
            }
            
        }

        /// <summary>
        /// fill the exchange tree view from the Database
        /// </summary>
        void Fillexchangetreeview()
        {
            string DBFilename = "";
            string Computername = "";

            string iniwritepath;

            #region( PowerShell Commands for Exchange 2010 )

            // Each object this query returns is turned into a server name below; with several
            // results, each one overwrites EXCHServer and the last one wins.
            string getheartbeat = "Get-MailboxServer | Where-Object { $_.RedundantMachines -eq $Localhst }";

            #endregion

            #region( Create the Powershell Runspace COnfig )

            // The INI is written next to the executable, not under IBWIN, and keys written before
            // a failure stay in it.
            iniwritepath = Application.StartupPath + @"\ExchTreeInfo.ini";
            try
            {
               RunspaceConfiguration rspaceconfig = RunspaceConfiguration.Create();
                PSSnapInException warning = null;

                rspaceconfig.AddPSSnapIn("Microsoft.Exchange.Management.PowerShell.E2010", out warning);

                
                Runspace currentRunspace = RunspaceFactory.CreateRunspace(rspaceconfig);
                currentRunspace.Open();


                Pipeline pipeline = currentRunspace.CreatePipeline();

                Command getPubcmd = new Command("Get-PublicFolderdatabase");
                Command getMailcmd = new Command("Get-Mailboxdatabase");
                Command getMailbox = new Command("Get-Mailbox");

                #endregion

                Pipeline pipelineExc1 = currentRunspace.CreatePipeline(getheartbeat);
                Collection<PSObject> execObjs1 = pipelineExc1.Invoke();
                foreach (PSObject execObj1 in execObjs1)
                {
                  
                    Computername = ((execObj1.BaseObject)).ToString();
                    // An empty server name records EXCHANGE=0; if the query returns nothing,
                    // neither EXCHANGE nor EXCHServer is written.
                    if (Computername.Length > 0)
                    {
                        WritePrivateProfileString("IBEXCHINFO", "EXCHServer", Computername, iniwritepath);
                        WritePrivateProfileString("IBEXCHINFO", "EXCHANGE", "1", iniwritepath);
                       
                    }
                    else
                    {
                        WritePrivateProfileString("IBEXCHINFO", "EXCHANGE", "0", iniwritepath);
                    }

                }
                //*************************Mailbox**************************
                Pipeline pipelineMail = currentRunspace.CreatePipeline();

                pipelineMail.Commands.Add(getMailcmd);

                Collection<PSObject> execObjs = pipelineMail.Invoke();

                foreach (PSObject execObj in execObjs)
                {
                    string dbserver = ((execObj.Properties["Server"]).Value).ToString(); ;
                    // Only databases whose Server equals the detected name are listed, and among
                    // mailbox databases only those whose Recovery flag prints as "False".
                    if (dbserver == Computername)
                    {
                        string Recoverstorage = ((execObj.Properties["Recovery"]).Value).ToString();
                        if (Recoverstorage.ToLower() == "false")
                        {
                            // Each name is put in front of the list with character 8 after it, so
                            // names end up in reverse order with a trailing separator.
                            DBFilename = (execObj.BaseObject).ToString() + Convert.ToChar(8) + DBFilename;
                        }


                    }
                }
                //*********************************Public folder*********************
                Pipeline pipelineMail1 = currentRunspace.CreatePipeline();
                pipelineMail1.Commands.Add(getPubcmd);

                execObjs = pipelineMail1.Invoke();

                foreach (PSObject execObj in execObjs)
                {
                    string dbserver = ((execObj.Properties["Server"]).Value).ToString();
                    if (dbserver == Computername)
                    {
                        // Public folder names are prepended after the mailbox ones; with mailbox
                        // DB1, DB2 and public PF1 the value is "PF1<8>DB2<8>DB1<8>", the separator
                        // that backup and restore split on.
                        DBFilename = (execObj.BaseObject).ToString() + Convert.ToChar(8) + DBFilename;
                    }
                }

                //******************************DB_file list**************************
                WritePrivateProfileString("IBEXCHINFO", "EXCHDatabaseNames", DBFilename, iniwritepath);
            }
            catch
            {
                // Any exception in the runspace or cmdlets records ExExecution=Failure; values
                // already written stay in the INI.
                WritePrivateProfileString("IBEXCHINFO", "ExExecution", "Failure", iniwritepath);

            }

            // The process ends here whether the listing succeeded or not, so the caller's loop
            // does not go on.
            Environment.Exit(0);
        }
        
        /// <summary>
        /// Main Backup functionality
        /// </summary>
        /// <param name="file_path"></param>
        /// <param name="Backup_path"></param>
        public void ExchangeDatabaseBackup(string file_path,string Backup_path)
        {
            try
            {
                if (Directory.Exists(Backup_path))
                {
                    // Everything already in Backup_path is removed before a new backup starts, so
                    // a failed run leaves no earlier copy behind.
                    Directory.Delete(Backup_path, true);

                }
                if (File.Exists(Application.StartupPath + @"\IBWIN\ExchangeVSS_Trace.txt"))
                {
                    // Clears the level 2 trace so it holds only this backup.
                    File.Delete(Application.StartupPath + @"\IBWIN\ExchangeVSS_Trace.txt");
                }

            }
            catch (Exception)
            {
                writetrace(@"Unable to delelte the folder backup folder", 1);
                // If folder does not exist, don't sweat it.
            }
            //Create the back-up folder
            try
            {
                if (!Directory.Exists(Backup_path))
                {
                    Directory.CreateDirectory(Backup_path);

                }
            }
            catch (Exception)
            {
                writetrace(@"Unable to create the folder backup folder", 1);
            }
            // Removes scripts and the IBVSS folder left by an earlier run before new ones are
            // generated.
            deletefiles();
            string mailboxservername="";
            string dbserver;
            string logpath;
            string dbname = "";
          


            #region( PowerShell Commands for Exchange 2010 )


            //*************************Mailbox**************************

            #region( Create the Powershell Runspace COnfig )

            RunspaceConfiguration rspaceconfig = RunspaceConfiguration.Create();
            PSSnapInException warning = null;

            // The Exchange snap-in must load for the cmdlets below; the runspace is opened once
            // and reused for all three queries.
            rspaceconfig.AddPSSnapIn("Microsoft.Exchange.Management.PowerShell.E2010", out warning);
           

            Runspace currentRunspace = RunspaceFactory.CreateRunspace(rspaceconfig);
            currentRunspace.Open();


            Pipeline pipeline = currentRunspace.CreatePipeline();

            Command getPubcmd = new Command("Get-PublicFolderdatabase");
            Command getMailcmd = new Command("Get-Mailboxdatabase");


            Pipeline pipelineMail = currentRunspace.CreatePipeline();

            pipelineMail.Commands.Add(getMailcmd);

            Pipeline pipelineMail1 = currentRunspace.CreatePipeline();
            pipelineMail1.Commands.Add(getPubcmd);

            #endregion

            //*******getheartbeat***********Start////////////////////

            string getheartbeat = "Get-MailboxServer | Where-Object { $_.RedundantMachines -eq $Localhst }";

            //*******getheartbeat***********End////////////////////

            Pipeline pipelineExch = currentRunspace.CreatePipeline(getheartbeat);


            // The server name is written as SAName together with VSSBackup=True in
            // ExchBackupINI.ini, and it filters which databases are backed up below.
            Collection<PSObject> execObjs = pipelineExch.Invoke();
            foreach (PSObject execObj in execObjs)
            {
                mailboxservername = ((execObj.BaseObject)).ToString();
                WritePrivateProfileString("Microsoft Exchange Server", "SAName", mailboxservername, Backup_path + "ExchBackupINI.ini");
                WritePrivateProfileString("Microsoft Exchange Server", "VSSBackup", "True", Backup_path + "ExchBackupINI.ini");
            }
            #endregion
             
            #region( Get the Public & Mailbox DBs from Exchange server & Creating ini file for the DBs. )

            // dbno numbers the databases across both loops; NODB in the server section is
            // rewritten each time, so after three databases it reads 3.
            int dbno = 1;
            string guid="";
            Collection<PSObject> execObjs1 = pipelineMail.Invoke();
            foreach (PSObject execObj in execObjs1)
            {

                dbserver = ((execObj.Properties["Server"]).Value).ToString();

                if (dbserver == mailboxservername)
                {
                    logpath = ((execObj.Properties["LogFolderPath"]).Value).ToString();
                    dbname = ((execObj.Properties["Name"]).Value).ToString();
                    guid = ((execObj.Properties["GUID"]).Value).ToString();
                    string dbpath = ((execObj.Properties["EdbFilePath"]).Value).ToString();

                    WritePrivateProfileString(mailboxservername, "NODB", dbno.ToString(), Backup_path + "ExchBackupINI.ini");
                    // Each database gets its own INI section named after it, with keys such as
                    // "DB1->Guid", "DB1->Database File Path" and "DB1->Database LogFolder Path"
                    // (the last ends in a backslash).
                    WritePrivateProfileString(dbname, dbname + "->Guid", guid, Backup_path + "ExchBackupINI.ini");
                    WritePrivateProfileString(dbname, dbname + "->Database File Path", dbpath, Backup_path + "ExchBackupINI.ini");
                    WritePrivateProfileString(dbname, dbname + "->Database LogFolder Path", logpath + "\\", Backup_path + "ExchBackupINI.ini");
                    dbno++;

                    logprefix = ((execObj.Properties["LogFilePrefix"]).Value).ToString();

                

                    // Example: EDB "E:\DB1\DB1.edb", log folder "F:\Logs\DB1" and prefix "PFX" are
                    // stored as "E:\DB1\DB1.edb<8>F:\Logs\DB1<8>PFX" for exchange_database to
                    // split.
                    datainfo.Add(dbname, dbpath + Convert.ToChar(8)  + logpath + Convert.ToChar(8) + logprefix);
                    // FOR MULTIPLE EDB FILE WHERE .EDB, .LOG RESIDE IN DIFFERENT DRIVES 

                    if (!volumes.Contains(dbpath.Substring(0,2)))
                    {
                     // Substring(0, 2) expects a drive-letter path such as "E:\..."; a path
                     // shorter than two characters throws.
                     volumes.Add(dbpath.Substring(0, 2));

                    }
                    if (!volumes.Contains(logpath.Substring(0, 2)))
                    {
                        volumes.Add(logpath.Substring(0, 2));
                    }
                }

            }


            //*********************************Public folder************************
            Collection<PSObject> execObjs2 = pipelineMail1.Invoke();
            foreach (PSObject execObj in execObjs2)
            {
                dbserver = ((execObj.Properties["Server"]).Value).ToString();

                if (dbserver == mailboxservername)
                {
                    logpath = ((execObj.Properties["LogFolderPath"]).Value).ToString();
                    dbname = ((execObj.Properties["Name"]).Value).ToString();
                    guid = ((execObj.Properties["GUID"]).Value).ToString();
                    string dbpath = ((execObj.Properties["EdbFilePath"]).Value).ToString();
                    

                    WritePrivateProfileString(mailboxservername, "NODB", dbno.ToString(), Backup_path + "ExchBackupINI.ini");
                    WritePrivateProfileString(dbname, dbname + "->Guid", guid, Backup_path + "ExchBackupINI.ini");
                    WritePrivateProfileString(dbname, dbname + "->Database File Path", dbpath, Backup_path + "ExchBackupINI.ini");
                    WritePrivateProfileString(dbname, dbname + "->Database LogFolder Path", logpath + "\\", Backup_path + "ExchBackupINI.ini");
                    dbno++;
                    logprefix = ((execObj.Properties["LogFilePrefix"]).Value).ToString();

                    // Public folder databases are recorded exactly like mailbox databases and
                    // share the same dbno counter.
                    datainfo.Add(dbname, dbpath + Convert.ToChar(8)  + logpath + Convert.ToChar(8) + logprefix);

                    if (!volumes.Contains(dbpath.Substring(0, 2)))
                    {
                        volumes.Add(dbpath.Substring(0, 2));

                    }
                    if (!volumes.Contains(logpath.Substring(0, 2)))
                    {
                        volumes.Add(logpath.Substring(0, 2));
                    }
                }

            }

            #endregion

            // A cancel request written before this point stops the backup after the INI data has
            // been written but before diskshadow runs.
            if (!Checkforcancel())
            {

                exchange_database(file_path, Backup_path, Application.StartupPath + @"\IBWIN\");
            }
        }

        /// <summary>
        /// End the shadow copy
        /// </summary>
        /// <param name="diskdrive"></param>
        /// <returns></returns>
        string CreateEndShadowScript(String diskdrive)
        {
            // Example: with arr_Exposedisk {"M:", "N:"} the result is "delete shadows exposed
            // M:\r\n" followed by the same line for N:.
            String Script = "";
            for (int i = 0; i < arr_Exposedisk.Count; i++)
            {
                Script = Script + "delete shadows exposed " + arr_Exposedisk[i] +"\r\n";
            }
            return Script;
        }

        /// <summary>
        /// get the free space to create a shadow copy
        /// </summary>
        /// <returns></returns>
        string GetDiskExposure()
        {
            String driveletter = "";
            ArrayList freedrives = new ArrayList();
            // Codes 67 to 89 are the letters 'C' to 'Y'. Letters already used by a drive are
            // removed, and the first free one is returned. If all are taken, freedrives[0]
            // throws.
            for (int k = 67; k < 90; k++)
            {
                // Codes are stored as decimal strings, such as "70" for F, and compared as strings
                // below.
                freedrives.Add(k.ToString());
            }
            DriveInfo[] allDrives = System.IO.DriveInfo.GetDrives();
            foreach (DriveInfo d in allDrives)
            {
                // DriveInfo.ToString gives the root, such as "C:\"; its first character is the
                // drive letter.
                String tochar = d.ToString();
                char ch = tochar[0];
                int code=Convert.ToInt32(ch);

                // Drive letters are upper case, so the code matches the list; with drives C, D and
                // E in use the first free entry is "70" and the result is "F:".
                bool drivestatus = freedrives.Contains(code.ToString());
                if (drivestatus)
                {
                    freedrives.Remove(code.ToString());
                }
            }

            driveletter = char.ConvertFromUtf32(Convert.ToInt32(freedrives[0]));

            // The letter is remembered so that CreateEndShadowScript can emit a delete line for it
            // later.
            arr_Exposedisk.Add(driveletter + ":");
            return driveletter + ":";
        

        }

        /// <summary>
        /// Create diskshadow script
        /// </summary>
        /// <param name="backuppath"></param>
        /// <param name="VolshadLet"></param>
        /// <param name="scrippath"></param>
        /// <returns></returns>
        string CreateDiskShadowScript(String backuppath, String VolshadLet, string scrippath)
        {

            String dsh = "";

            #region( Create the Diskshadow script )

            dsh = "set verbose on \r\n";
            dsh += "set context volatile \r\n";
            string windowsDrive ="";
            // The IBVSS folder sits at the root of the drive that holds the executable;
            // StartupPath "C:\Program Files\X" gives "C:\IBVSS". deletefiles removes this folder
            // again.
            windowsDrive = Application.StartupPath.Substring(0, 3) + "IBVSS";
            // diskshadow saves the backup metadata cab here; exchange_database copies it to
            // Backup_path as ib-data.cab, and ExchangeRestore loads it from there.
            dsh = dsh + "set metadata " + windowsDrive + "\\ib-data.cab" + "\r\n";

            // Adds one "writer verify" line for the Exchange writer and one "writer exclude" line
            // for every other writer that vssadmin reports.
            dsh = dsh + GetWriters() + "\r\n";

            dsh += "begin backup \r\n";


            //To avoid the one volume(E) can hold only one snap shot issue
            #region( Split the Volumes based on DB Name )

            for (int i = 0; i < volumes.Count; i++)
            {
                // One shadow copy per distinct volume; the alias uses the drive letter, so "E:"
                // gives "Add volume E: alias shadow_E".
                dsh = dsh + "Add volume " + volumes[i] + " alias shadow_" + volumes[i].ToString().Substring(0, 1) + "\r\n";
            }


            #endregion

            // After create, diskshadow prints a "Shadow copy device name" line for each volume;
            // exchange_database reads those names from standard output.
            dsh += "create\r\n";
            Directory.CreateDirectory(windowsDrive);
            StreamWriter vssdiskscript = new StreamWriter(windowsDrive + "\\vssdisk.cmd");
            // START /Wait makes vssdisk.cmd block until vss_wait.vbs ends, so diskshadow stays
            // between "create" and "end backup" while the native copies run.
            vssdiskscript.Write("START /Wait wscript " + '"' + scrippath + "vss_wait.vbs" + '"');
            vssdiskscript.Close();
            Create_waitscript(scrippath);
            // The exec line must come after create so the shadow devices exist, and before "end
            // backup" so they stay available during the copy.
            dsh = dsh + "exec  " + windowsDrive + "\\vssdisk.cmd" + "\r\n";


            dsh += "end backup";

            #endregion

            return dsh;
        }

        /// <summary>
        /// Writes vss_wait.vbs, which sleeps five seconds, rereads every line of VSS_status.txt and
        /// repeats until the last line read is "2". The first check happens only after the first
        /// sleep, so the wait always lasts at least five seconds.
        /// </summary>
        void Create_waitscript(string scrippath)
        {
            #region( concurrent execution of diskshadow script )
            //used vbs script for the wait fuctionality which used to wait first diskshadow script to end.

            string Textwaitscript = "";

            Textwaitscript = "Const HIDDEN_WINDOW = 0\r\n";
            Textwaitscript = Textwaitscript + "Set objFSO = CreateObject(" + '"' + "Scripting.FileSystemObject" + '"' + ")\r\n";
            Textwaitscript = Textwaitscript + "Const ForReading = 1\r\n";
            Textwaitscript = Textwaitscript + "strNextLine = " + '"' + "1" + '"' + "\r\n";
            Textwaitscript = Textwaitscript + "Do While strNextLine <> " + '"' + "2" + '"' + "\r\n";
            Textwaitscript = Textwaitscript + "WScript.Sleep(5000)\r\n";
            // The status file path is baked into the script at creation time, so the writer of "2"
            // must use the same scrippath.
            Textwaitscript = Textwaitscript + "Set objFile = objFSO.OpenTextFile(" + '"' + scrippath + "VSS_status.txt" + '"' + ", ForReading)\r\n";
            Textwaitscript = Textwaitscript + "i = 0\r\n";
            Textwaitscript = Textwaitscript + "Do Until objFile.AtEndOfStream\r\n";
            Textwaitscript = Textwaitscript + "strNextLine = objFile.Readline\r\n";
            Textwaitscript = Textwaitscript + "If strNextLine <> " + '"' + '"' + "Then\r\n";
            Textwaitscript = Textwaitscript + "End If\r\n";
            Textwaitscript = Textwaitscript + "i = i + 1\r\n";
            Textwaitscript = Textwaitscript + "Loop\r\n";
            Textwaitscript = Textwaitscript + "objFile.Close\r\n";
            Textwaitscript = Textwaitscript + "Loop";
   
            // vssdisk.cmd points wscript to scrippath + "vss_wait.vbs", so both must be built from
            // the same folder; callers pass the IBWIN path for both.
            StreamWriter vbsscript = new StreamWriter(scrippath + "vss_wait.vbs");
            vbsscript.Write(Textwaitscript);
            vbsscript.Close();

            #endregion
        }
        /// <summary>
        /// Verify the 3rd party vss writers using "Vssadmin List writers" command
        /// </summary>
        /// <returns></returns>
        string GetWriters()
        {
            string optionsstr = "";
            string idlabel = @"Writer Id:";
            string namelabel = @"Writer name:";

            ProcessStartInfo vssadmindiskshadow = new ProcessStartInfo(Environment.SystemDirectory + "\\vssadmin.exe", "list writers");
            vssadmindiskshadow.UseShellExecute = false;
            vssadmindiskshadow.ErrorDialog = false;
            vssadmindiskshadow.CreateNoWindow = true;
            vssadmindiskshadow.RedirectStandardOutput = true;
            // vssadmin output is read to the end before parsing, so the process has finished
            // writing before the lines are scanned.
            Process process = System.Diagnostics.Process.Start(vssadmindiskshadow);
            StreamReader procop = process.StandardOutput;
            string output = procop.ReadToEnd();
            procop.Close();
            process.Close();
          
            string[] words = Regex.Split(output, "\r\n");


            // Each "Writer name:" line is expected to be followed directly by its "Writer Id:"
            // line. A name line as the last line makes words[i + 1] throw
            // IndexOutOfRangeException.
            for (int i = 0; i < words.Length; i++)
            {
                if (words[i].Contains(namelabel))
                {

                    // The name is taken after the label plus two characters, and the id after
                    // idlabel.Length + 4 characters of the next line, so both offsets depend on
                    // vssadmin's exact spacing and quoting. The result is lines such as "writer
                    // verify {id}".
                    if (words[i].Substring(namelabel.Length + 2).Contains("Microsoft Exchange Writer"))
                        {
                            optionsstr = optionsstr + "writer verify " + words[i + 1].Substring(idlabel.Length + 4) + "\r\n";
                        }
                        else
                        {
                            optionsstr = optionsstr + "writer exclude " + words[i + 1].Substring(idlabel.Length + 4) + "\r\n";
                        }
                   }
                }

            return optionsstr;
        }

        
        private void Form1_Load(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Adds the names of the mounted databases to mountdb
        /// </summary>
        /// <returns></returns>
        /// 

        public bool mount_databases()
        {
            // Only databases reported as mounted are collected; exchange_database skips any listed
            // database whose name is missing here.
            string getMaildatabase = "Get-Mailboxdatabase  -status |  Where-Object { $_.mounted -eq $true}";
            string getpublicfolderdatabase = "Get-PublicFolderdatabase -status |  Where-Object { $_.mounted -eq $true}";
            string cdb = "";
            RunspaceConfiguration rspaceconfig = RunspaceConfiguration.Create();
            PSSnapInException warning = null;
            rspaceconfig.AddPSSnapIn("Microsoft.Exchange.Management.PowerShell.E2010", out warning);

            Runspace currentRunspace = RunspaceFactory.CreateRunspace(rspaceconfig);
            currentRunspace.Open();
            Pipeline pipelineExc = currentRunspace.CreatePipeline(getMaildatabase);
            Pipeline publicFolderpipelineExc = currentRunspace.CreatePipeline(getpublicfolderdatabase);

            Collection<PSObject> execObjs = pipelineExc.Invoke();

            foreach (PSObject execObj in execObjs)
            {
                cdb = ((execObj.Properties["Name"]).Value).ToString();
                // Names are appended, not replaced, so a second call in the same process would
                // list each database twice.
                mountdb.Add(cdb);


            }
            Collection<PSObject> publicFolderObjs = publicFolderpipelineExc.Invoke();
            foreach (PSObject execObj in publicFolderObjs)
            {
                cdb = ((execObj.Properties["Name"]).Value).ToString();
                mountdb.Add(cdb);


            }
            // Always returns true; callers test mountdb.Count instead.
            return true;
        }
        /// <summary>
        /// Runs the VSS backup: checks mounted databases, starts diskshadow with a generated
        /// script, reads the shadow device names, copies each listed database, its logs and
        /// checkpoint file from those devices, then writes "2" to VSS_status.txt so diskshadow can
        /// end. Checkforcancel is polled between steps; each cancel or failure writes "2", closes
        /// the process object, waits, deletes the generated files and returns false.
        /// </summary>
        public bool exchange_database(string file_path, string Backup_path, string scrippath)
        {
            string snapvol = "";
            string dbname = "";
            string edbsourcepath = "";

            int flag = 1;
            string logfolder = "";
            string shadowdevices="";
            string dbinfo = "";
            string tempstr = "";
            

            mount_databases();
            // With nothing mounted the backup stops before any script is written or diskshadow is
            // started.
            if (mountdb.Count == 0)
            {
                writetrace(@"Unable to perform the Backup: Reason:: Databases are dismounted",1);
                writetrace(@"Unable to perform the Backup: Reason:: Databases are dismounted", 3);
                return false;
            }
            // The script also writes vssdisk.cmd and vss_wait.vbs and creates the IBVSS folder as
            // side effects.
            string script = CreateDiskShadowScript(Backup_path,snapvol,scrippath);
            StreamWriter vssdiskscript = new StreamWriter(scrippath +"VSS_Script.dsh");
            vssdiskscript.Write(script);
            vssdiskscript.Close();
            
            string vssdisk = "-s " + '"' + scrippath + "VSS_Script.dsh" + '"';

            ProcessStartInfo diskshadow
                                          = new ProcessStartInfo(Environment.SystemDirectory + "\\diskshadow.exe", vssdisk);
            diskshadow.UseShellExecute = false;
            diskshadow.ErrorDialog = false;
            diskshadow.CreateNoWindow = true;
            diskshadow.RedirectStandardOutput = true;
            Process process = System.Diagnostics.Process.Start(diskshadow);
            StreamReader procop = process.StandardOutput;

            string cmdline = "";
            string value = "";
            string droutput = "- Shadow copy device name:";

            // Status "1" keeps the wait script looping; it must be written before diskshadow
            // reaches its exec line.
            StreamWriter vssexchangestatus = new StreamWriter(scrippath + "VSS_status.txt");
            vssexchangestatus.Write("1");
            vssexchangestatus.Close();
            string whole = "";
            if (Checkforcancel())
            {
                writetrace(@"User canceled the Backup operation", 2);

                // Writing "2" releases the wait script so diskshadow can finish on its own.
                // Process.Close only releases this object's handle to the process, and the two
                // ten-second sleeps give diskshadow time to end before its files are deleted.
                writefile(scrippath + @"VSS_status.txt", "2");

                try
                {
                    Thread.Sleep(10000);
                    process.Close();
                    Thread.Sleep(10000);
                    deletefiles();
                }
                catch (System.Exception)
                {
                    writetrace(@"unable kill the process", 2);
                }
                return false;
            }
            // Collects device names until diskshadow prints "Number of shadow copies listed" or
            // closes its output. Each name is taken from the label's length plus three characters
            // counted from the start of the line, and joined with a leading character 8, giving
            // "<8>DEV1<8>DEV2".
            do
            {
                value = "1";
                cmdline = procop.ReadLine();
                
                whole = whole + cmdline + "\r\n";
                if (cmdline == null)
                {
                    value = "5";
                    writetrace(@"Exited from the Diskshadow with null",1);

                }
                if (cmdline != null && cmdline.Contains(droutput))
                {
                    shadowdevices = shadowdevices + Convert.ToChar(8) + cmdline.Substring(droutput.Length + 3);//disk drive
                }
                if (cmdline != null && cmdline.Contains("Number of shadow copies listed"))
                {
                    value = "5";
                }
            }
            while (value != "5");
            // The whole diskshadow output so far goes into the level 2 trace as one entry.
            writetrace(whole, 2);

            //{******************************SHADOW Copy path ends************************}

            if (Checkforcancel())
            {
                // A cancel while the shadows were being created stops here, after the snapshot but
                // before any copy.
                writetrace(@"User canceled the Backup operation", 2);

                writefile(scrippath + @"VSS_status.txt", "2");

                try
                {
                    Thread.Sleep(10000);
                    process.Close();
                    Thread.Sleep(10000);
                    deletefiles();
                }
                catch (System.Exception)
                {
                    writetrace(@"unable kill the process", 2);
                }
                return false;
            }

            // The list file must exist; a missing file makes StreamReader throw, which is not
            // caught here.
            StreamReader infstore = new StreamReader(file_path);
            tempstr = infstore.ReadToEnd();
            string[] dataitems = tempstr.Split(Convert.ToChar(8));
            infstore.Close();

           
            #region( Log file Backup functionality )
            for (int i = 0; i < dataitems.Length; i++)
            {
                if (dataitems[i] != "")
                {
                    // Listed databases that are not mounted are traced and skipped without
                    // changing the flag counter.
                    if (mountdb.Contains(dataitems[i]))
                    {
                        dbname = dataitems[i];
                        // Every listed mounted name must also be a key in datainfo, that is a
                        // database on this server; otherwise the lookup returns null and ToString
                        // throws.
                        dbinfo = datainfo[dataitems[i]].ToString() ;
                        string[] bits = dbinfo.Split(Convert.ToChar(8));
                        // Strips the drive: "E:\DB1\DB1.edb" becomes "\DB1\DB1.edb", ready to be
                        // appended to a device name.
                        snapvol = bits[0].Substring(2);
                        // Strips the drive and its backslash: "F:\Logs\DB1" becomes "Logs\DB1", so
                        // the log path is built as device + "\" + logfolder.
                        logfolder = bits[1].Substring(3);
                        logprefix=bits[2];

                        #region( Add VSS drive based on log file Path )
                             string logdevice="";
                             string edbdevice = "";

                             string[] temppaths = shadowdevices.Split(Convert.ToChar(8));

                             for (int l = 0; l < temppaths.Length; l++)
                             {
                                 if (temppaths[l] != "")
                                 {

                                     // Each shadow copy device covers a single volume. This loop
                                     // picks the device that holds the log folder (logdevice) and
                                     // the one that holds the EDB file (edbdevice); these differ
                                     // when the database and its logs are on different drives. If
                                     // nothing matches, both stay empty.
                                     if (Directoryexists(temppaths[l] + "\\"+ logfolder) )
                                     {
                                         logdevice= temppaths[l];
                                     }
                                     if (Filexists(temppaths[l] + snapvol))
                                     {
                                         edbdevice = temppaths[l];

                                     }

                                 }
                             }

                        #endregion

                        // Example: device "DEV" and snapvol "\DB1\DB1.edb" give "DEV\DB1\DB1.edb";
                        // if no device matched, the path starts with the bare "\DB1\DB1.edb".
                        edbsourcepath = edbdevice + snapvol;

                        WritePrivateProfileString("SPLITFILEINFO", "SplitFiles", "yes", Backup_path + "ExchBackupINI.ini");
                        // Each backed-up database is recorded as DB1, DB2, … and NODB is rewritten
                        // to the current count, so it ends at the number of databases copied.
                        WritePrivateProfileString("BACKEDUP Databases", "DB" + flag, dbname, Backup_path + "ExchBackupINI.ini");
                        WritePrivateProfileString("BACKEDUP Databases", "NODB", flag.ToString(), Backup_path + "ExchBackupINI.ini");
                        WritePrivateProfileString("SPLITFILEINFO", "SplitFiles", "yes", Backup_path + "ExchBackupINI.ini");
                       
                        char[] foldername = (Backup_path + "\0").ToCharArray();

                        
                        writetrace(@"Started the backup of database :"+dataitems[i],1);
                        writetrace(@"Started the backup of database :" + dataitems[i], 3);

                        writetrace(@"Entered the DoEdbBackup for database from VSS :" + dataitems[i], 2);
                        if (!Checkforcancel())
                        {
                            // The EDB copy reads from the shadow device, not from the live file.
                            DoEdbBackup(0, edbsourcepath, foldername, true);

                            // A cancel after the EDB copy stops before the logs, leaving that
                            // database only partly in the backup.
                            if (Checkforcancel())
                            {
                                writetrace(@"User canceled the Backup operation :", 2);
                                writefile(scrippath + @"VSS_status.txt", "2");
                                try
                                {
                                    Thread.Sleep(10000);
                                    process.Close();
                                    Thread.Sleep(10000);
                                    deletefiles();
                                }
                                catch (System.Exception)
                                {
                                    writetrace(@"unable kill the process", 2);
                                }
                                return false;
                            }


                        }
                        else
                        {
                            writetrace(@"User canceled the Backup operation :", 2);
                            writefile(scrippath + @"VSS_status.txt", "2");
                            try
                            {
                                Thread.Sleep(10000);
                                process.Close();
                                Thread.Sleep(10000);
                                deletefiles();
                            }
                            catch (System.Exception)
                            {
                                writetrace(@"unable kill the process", 2);
                            }
                            return false;
                        }
                        

                       writetrace(@"Exit from the DoEdbBackup for database from the VSS :" + dataitems[i],2);

                        string sourcepath = "";
                        string destpath = "";
                        bool cancelstatus=false;
                            sourcepath = "";
                            // The log source is the device chosen for the log folder, which can
                            // differ from the EDB device when logs sit on another drive.
                            sourcepath = logdevice + "\\" + logfolder;

                          
                            destpath = "";
                            // The destination Backup_path\dbname\ is the same folder that
                            // ExchangeRestore later reads as exchdbpath.
                            destpath = Backup_path + dbname + "\\";

                            cancelstatus = Checkforcancel();

                            if (!cancelstatus)
                            {
                                // A log folder missing on the shadow device aborts the whole
                                // backup like a cancel, not just this database.
                                if ((Directoryexists(sourcepath)))
                                {
                               
                                    char[] source = (sourcepath + "\0").ToCharArray();
                                    
                                    char[] destination = (destpath + "\0").ToCharArray();

                                    // eseutil /mk dumps the checkpoint file from the shadow copy;
                                    // the method returns the "Checkpoint: (" line, or "" if it is
                                    // not found.
                                    string checkpointline = Geteseutillogpath(sourcepath + "\\" + logprefix + ".chk");

                                    // Example: "      Checkpoint: (0x1A3,8,16)" gives start at
                                    // "0x" and end at the first comma, so generation is "0x1A3"
                                    // and then "1A3". If either marker is missing, IndexOf returns
                                    // -1 and Substring throws outside any try.
                                    int start= checkpointline.IndexOf("0x");
                                    int end= checkpointline.IndexOf(",");

                                    string generation= checkpointline.Substring(start,end-start);
                                    generation = generation.Substring(2);
                                    // Example: DB1 with prefix "PFX" and generation "1A3" gives
                                    // "DB1\PFX\1A3".
                                    char[] chkfile = (dbname + "\\" + logprefix + "\\" + generation + "\0").ToCharArray();
                                    writetrace(@"Entered the logbackup for database from VSS :" + dataitems[i], 2);
                                    try
                                    {
                                        // The try only catches exceptions raised on the managed
                                        // side of the call, such as a missing DLL or entry point;
                                        // the returned bool is not inspected.
                                        DoLogBackup(destination, source, chkfile, true);
                                        writetrace(@"Exit from the logbackup of database :" + dataitems[i], 2);
                                        writetrace(@"Completed the backup of database :" + dataitems[i], 1);
                                        writetrace(@"Completed the backup of database :" + dataitems[i], 3);

                                    }
                                    catch(Exception ss)
                                    {
                                        writetrace(@"Failure of the backup of database in LogsBackup :" + dataitems[i] + " :Reason " + ss.ToString(), 1);
                                        writetrace(@"Failure of the backup of database in LogsBackup :" + dataitems[i] + " :Reason " + ss.ToString(), 3);
                                    }


                                }
                                else
                                {
                                    writetrace(@"VSS Path does not exists in DoLogBackup",2);
                                    writefile(scrippath + @"VSS_status.txt", "2");
                                    try
                                    {
                                        Thread.Sleep(10000);
                                        process.Close();
                                        Thread.Sleep(10000);
                                        deletefiles();
                                    }
                                    catch (System.Exception)
                                    {
                                        writetrace(@"unable kill the process", 2);
                                    }

                                    return false;
                                }


                               

                              
                                
                                // Example: prefix "PFX" and DB1 give "PFX\DB1", the order
                                // DoCheckFileBackup receives.
                                string chkprefix = logprefix + "\\" + dbname;
                               
                                    Application.DoEvents();
                                    // The .chk file is copied only when present on the shadow
                                    // device; its absence is traced at level 2 and does not stop
                                    // the backup.
                                    if (Filexists(sourcepath+"\\"+logprefix + ".chk"))
                                    {
                                        writetrace(@"Entered checkfilebackup for the  :" + dataitems[i], 2);

                                        DoCheckFileBackup((sourcepath + "\\" + "\0").ToCharArray(), (destpath + "\0").ToCharArray(), (chkprefix + "\0").ToCharArray(), 2010);
                                       
                                        writetrace(@"Exit from the checkfilebackup for the database  :" + dataitems[i], 2);
                                        
                                    }
                                    else
                                    {
                                        writetrace(@"VSS Path does not exists in checkpoint file backup", 2);
                                    }
                            
                     
                           }
                            else
                            {
                                writetrace(@"User canceled the Backup operation", 2);
                                writefile(scrippath + @"VSS_status.txt", "2");
                                // This cancel path closes the process object and deletes files
                                // without the surrounding try used by the other cancel paths, so
                                // an exception here propagates.
                                process.Close();
                                Thread.Sleep(10000);
                                deletefiles();
                                return false;
                            }
                            // flag advances only after a database has gone through the EDB, log
                            // and checkpoint steps.
                            flag++;
                            cancelstatus = false;
                    }
                    else
                    {
                        // Traced at both level 1 and level 3, so the service log and the session
                        // log show which listed databases were skipped.
                        writetrace(@"Unable to Perform the backup for database :" + dataitems[i] + " Reason :: Database dismounted",1);
                        writetrace(@"Unable to Perform the backup for database :" + dataitems[i] + " Reason :: Database dismounted", 3);
                        
                    }
                }
                #endregion

            }

           

            if (Checkforcancel())
            {
                writetrace(@"User canceled the Backup operation", 2);

                writefile(scrippath + @"VSS_status.txt", "2");

                try
                {
                    Thread.Sleep(10000);
                    process.Close();
                    Thread.Sleep(10000);
                    deletefiles();
                }
                catch (System.Exception)
                {
                    writetrace(@"unable kill the process", 2);
                }
                return false;
            }
            // Moves the metadata cab saved by "set metadata" into the backup folder, where
            // ExchangeRestore expects ib-data.cab.
            if (File.Exists(Application.StartupPath.Substring(0, 3)+ "IBVSS" + @"\ib-data.cab"))
            {
                File.Copy(Application.StartupPath.Substring(0, 3) + "IBVSS" + @"\ib-data.cab", Backup_path +"ib-data.cab",true);
                File.Delete(Application.StartupPath.Substring(0, 3) + "IBVSS" + @"\ib-data.cab");
            }
            try
            {
                // This "2" releases the wait script so diskshadow leaves its exec step and runs
                // "end backup"; if the write throws, it is tried once more.
                writefile(scrippath + "VSS_status.txt", "2");
            }
            catch (System.Exception)
            {
                writetrace(@"unable write the file", 1);
                writefile(scrippath + "VSS_status.txt", "2");
            }


            string content = "";
            value = "1";
            whole="";
            if (Checkforcancel())
            {
                writetrace(@"User canceled the Backup operation", 2);

                writefile(scrippath + @"VSS_status.txt", "2");

                try
                {
                    Thread.Sleep(10000);
                    process.Close();
                    Thread.Sleep(10000);
                    deletefiles();
                }
                catch (System.Exception)
                {
                    writetrace(@"unable kill the process", 2);
                }
                return false;
            }
            
            // Reads until diskshadow closes its output, which happens when it exits after "end
            // backup"; with the volatile context the shadow copies do not outlive diskshadow.
            do
            {   
                content = procop.ReadLine();
                whole = whole + content + "\r\n";
                if (content == null)
                {
                    value = "5";
                }
            }
            while (value != "5");
            
                writetrace(whole, 2);
            Application.DoEvents();
            try
            {
                // The output reader is closed first, then the process object; the second "2" and
                // deletefiles tidy up after diskshadow has had time to exit.
                procop.Close();
                Thread.Sleep(10000);
                process.Close();
                Thread.Sleep(10000);
                writefile(scrippath + "VSS_status.txt", "2");

                deletefiles();
            }
            catch (System.Exception)
            {
                writetrace(@"unable kill the process", 2);
            }
            return true;
        }

        /// <summary>
        /// Creates the file if needed, then replaces its whole content with value; there is no
        /// append, so VSS_status.txt always holds a single status.
        /// </summary>
        public void writefile(string filepath,string value)
        {
            if (!File.Exists(filepath))
            {
                using (System.IO.FileStream fs = System.IO.File.Create(filepath))
                {
                    fs.Close();
                }
            }
            StreamWriter vssexchangestatus1 = new StreamWriter(filepath);
            vssexchangestatus1.Write(value);
            vssexchangestatus1.Close();
                } 




        /// <summary>
        /// Finds eseutil.exe in the folder that the esebcli2 value under the BackupRestore DllPaths
        /// key points to, and returns the first line of eseutil /mk output that contains the
        /// checkpoint label.
        /// </summary>
        public string Geteseutillogpath(string chkpath)
        {
            string esepath;

            // If the key or the esebcli2 value is missing, OpenSubKey or GetValue yields null and
            // the next lines throw NullReferenceException.
            Microsoft.Win32.RegistryKey exch2007Key
        = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SYSTEM\CurrentControlSet\Control\BackupRestore\DllPaths");
            string exppath = (string)(exch2007Key.GetValue("esebcli2"));
            string tempstr = @"esebcli2.dll";
            // Removes the last 12 characters, the length of "esebcli2.dll", without checking the
            // ending; "C:\Exch\Bin\esebcli2.dll" gives "C:\Exch\Bin\".
            string defpath = exppath.Substring(0, exppath.Length - tempstr.Length);
            if (defpath != "")
            {
                esepath = defpath + "eseutil.exe";
            }
            else
            {
                writetrace(@" Eseutil path doesnot exists", 2);
                return "";
            }



            string eseparam = ""; 

            // The .chk path is quoted because it begins with a shadow device name and may contain
            // spaces.
            eseparam = " /mk " + '"' + chkpath + '"';

            ProcessStartInfo eseinfo
                                      = new ProcessStartInfo(esepath, eseparam);
            eseinfo.UseShellExecute = false;
            eseinfo.ErrorDialog = false;
            eseinfo.CreateNoWindow = true;
            eseinfo.RedirectStandardOutput = true;

            string checkpointlabel = "      Checkpoint: (";
            // Returns the checkpoint line unchanged once eseutil has ended; if the line never
            // appears, "" is returned.
            Process process = System.Diagnostics.Process.Start(eseinfo);
            StreamReader procop = process.StandardOutput;

            string cmdline = "";
            string value = "";
            string checkpoint = "";
            do
            {
                value = "1";
                cmdline = procop.ReadLine();
                if (cmdline == null)
                {
                    value = "5";
                }

                // Stops at the first line containing the label, which includes its six leading
                // spaces; later lines are drained below.
                if (cmdline != null && cmdline.Contains(checkpointlabel))
                {
                    checkpoint = cmdline;
                    value = "5";
                }

            }
            while (value != "5");
            // Reads and discards the rest of the output so eseutil cannot block on a full output
            // pipe before WaitForExit returns.
            procop.ReadToEnd();
            procop.Close();
            process.WaitForExit();
            process.Close();

            return checkpoint;
        }
        /// <summary>
        /// Cancellation is signalled only by the first line of IBWIN\ExchBackupStatus.txt being
        /// exactly "2". A missing file means no cancel.
        /// </summary>
        public bool Checkforcancel()
        {
            string cancelstatus="";
            if (File.Exists(Application.StartupPath+"\\IBWIN\\ExchBackupStatus.txt"))
            {

               StreamReader vsscancelstatus = new StreamReader(Application.StartupPath+"\\IBWIN\\ExchBackupStatus.txt");
                
                 // Only the first line counts; an empty file gives null, which is not "2".
                 cancelstatus = vsscancelstatus.ReadLine();
                
                 vsscancelstatus.Close();
            }
            if (cancelstatus == "2")
            {
                return true;
            }
            return false;
            
        }


        //To delete the files
        public void deletefiles()
        {
            // All deletions share one try, so the first failure skips the remaining ones and is
            // traced at level 2. VSS_status.txt is not removed and keeps its last value.
            try
            {
                if (File.Exists(Application.StartupPath + "\\IBWIN\\vss_wait.vbs"))
                {
                    File.Delete(Application.StartupPath + "\\IBWIN\\vss_wait.vbs");
                }
                if (File.Exists(Application.StartupPath + "\\IBWIN\\VSS_restore.dsh"))
                {
                    File.Delete(Application.StartupPath + "\\IBWIN\\VSS_restore.dsh");
                }
                if (File.Exists(Application.StartupPath + "\\IBWIN\\vssdisk.cmd"))
                {
                    File.Delete(Application.StartupPath + "\\IBWIN\\vssdisk.cmd");
                }
                if (File.Exists(Application.StartupPath + "\\IBWIN\\VSS_Script.dsh"))
                {
                    File.Delete(Application.StartupPath + "\\IBWIN\\VSS_Script.dsh");
                }
                // Deletes the IBVSS folder at the root of the executable's drive recursively,
                // including any metadata cab still left there.
                if (Directory.Exists(Application.StartupPath.Substring(0, 3) + "IBVSS"))
                {
                    Directory.Delete(Application.StartupPath.Substring(0, 3) + "IBVSS",true);
                }
            }
            catch(Exception ss)
            {
                writetrace(@"File deleted in the in delete files : "+ss.ToString(), 2);
            }
        }
 
    }
}
