<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A copy of the program's folder and a stand-in server of its own, laid out by
''' stubs/setup-server; runs the program as its users do.
''' </summary>
Public NotInheritable Class StandInHost
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own folder under the temp path, named with a hyphen-free GUID. The
    ''' app copy, the server root and the registry all live under it, so Dispose removes everything
    ''' a test created there.
    ''' </summary>
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "wa1-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' This is computed once per test process and shared by every host.
    ''' </summary>
    Private Shared ReadOnly Repo As String = FindRepo()

    Public ReadOnly Property App As String
        Get
            Return Path.Combine(Dir, "app")
        End Get
    End Property

    Public ReadOnly Property Root As String
        Get
            Return Path.Combine(Dir, "root")
        End Get
    End Property

    ''' <summary>The user folder of the product beside the exe.</summary>
    Public ReadOnly Property UserDir As String
        Get
            Return Path.Combine(App, "ElmeRa Professional")
        End Get
    End Property

    ''' <summary>databases: "NAME=Type,Storage group,EDB drive,Log drive"; none: no server.</summary>
    Public Sub New(ParamArray databases As String())
        Copy(Path.Combine(Repo, "WindowsApplication1", "bin"), App)
        Directory.CreateDirectory(UserDir)
        ' With no specs, setup-server never runs and Root is never created; the no-server tests in
        ' TreeInfoTests depend on this.
        If databases.Length > 0 Then
            ' setup-server receives Root first and then each spec, runs in Dir and must exit with
            ' 0.
            Assert.Equal(0, Start(Path.Combine(Repo, "stubs", "setup-server"), {Root}.Concat(databases), Dir))
        End If
    End Sub

    Public Function Run(commandLine As String) As Integer
        ' xvfb-run -a gives the program a virtual display. Because it runs in App, any relative
        ' path it writes lands beside the exe.
        Return Start("xvfb-run", {"-a", "mono", "WindowsApplication1.exe", commandLine}, App)
    End Function

    Private Function Start(file As String, args As IEnumerable(Of String), workDir As String) As Integer
        ' Each argument is wrapped in double quotes and joined with spaces, so an argument with
        ' spaces stays whole; quotes inside an argument are not escaped.
        Dim info As New ProcessStartInfo(file, String.Join(" ", args.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False, .WorkingDirectory = workDir}
        ' EXCHANGE_STANDIN points the program at this host's server tree. MONO_IOMAP=all makes
        ' Mono ignore path case and accept backslashes. MONO_REGISTRY_PATH keeps registry writes
        ' under Dir.
        info.EnvironmentVariables("EXCHANGE_STANDIN") = Root
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(Dir, "registry")
        Using process As Process = Process.Start(info)
            ' The wait is at most 600000 ms, which is 10 minutes, after which the test fails.
            Assert.True(process.WaitForExit(600000), file & " did not end")
            Return process.ExitCode
        End Using
    End Function

    Public Function AppFile(name As String) As String
        Return Path.Combine(App, name)
    End Function

    Public Function ServerFile(name As String) As String
        Return Path.Combine(Root, name)
    End Function

    ''' <summary>
    ''' Lines are trimmed first. A line starting with "[" sets the current section, and the first
    ''' "key=" line in that section wins. For example, key "First Storage Group" under [SYSPATH]
    ''' with line "First Storage Group=F:\DB1\Logs" gives "F:\DB1\Logs". Matching is case-sensitive,
    ''' and Nothing is returned when no match is found.
    ''' </summary>
    Public Shared Function Ini(file As String, section As String, key As String) As String
        Dim current As String = Nothing
        For Each line In System.IO.File.ReadAllLines(file).Select(Function(l) l.Trim())
            If line.StartsWith("[") Then
                current = line.Trim("["c, "]"c)
            ElseIf current = section AndAlso line.StartsWith(key & "=") Then
                Return line.Substring(key.Length + 1)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>The build's files, with the empty IBWIN folder, and none that a run left.</summary>
    Private Shared Sub Copy(source As String, target As String)
        Directory.CreateDirectory(Path.Combine(target, "IBWIN"))
        ' Only top-level files with these exact extensions are copied, so any INI or TXT files
        ' that earlier runs left in bin stay behind.
        For Each file In Directory.GetFiles(source).Where(Function(f) {".exe", ".dll", ".so", ".config"}.Contains(Path.GetExtension(f)))
            System.IO.File.Copy(file, Path.Combine(target, Path.GetFileName(file)))
        Next
    End Sub

    Private Shared Function FindRepo() As String
        Dim folder = AppDomain.CurrentDomain.BaseDirectory
        ' Trimming the trailing "/" makes GetDirectoryName move up one level on each pass.
        Do Until System.IO.File.Exists(Path.Combine(folder, "stubs", "setup-server"))
            folder = Path.GetDirectoryName(folder.TrimEnd("/"c))
        Loop
        Return folder
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The delete is recursive and takes the app copy, the server tree and the registry
        ' together.
        If Directory.Exists(Dir) Then Directory.Delete(Dir, True)
    End Sub
End Class
