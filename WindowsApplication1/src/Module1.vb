' Backs up Exchange storage groups and databases to a local folder by calling the native backup
' DLL, and reports progress through trace, transfer-log and status text files.
' GetExchangeVersionInfo writes the detected version into IBWin\ExchSystemPath.ini, and
' AssignExchangeBackupset loads the selected items into exEnumbackupitems. EXchangetoLocaldisk
' then calls FillExchangeTreeview, which detects Exchange, sets the backup privilege, loads the
' DLL and stores the server and annotation names. It groups the items by storage group, calls
' DoExchangeBack once per group, and finally copies the backup ini into the set. The module fields
' sExchangeServerName, sExchangeAnnotationName and sExchangeVersion carry state between these
' calls, and log paths are built from sInstallPath and sUserPath.
Imports System.Runtime.InteropServices

Module Module1
#Region "Exchange backupset APIs"
    ''' <summary>
    ''' When sSessionFileName is non-empty, Opt_WriteInto_TransferLog also appends its entries to
    ''' that file. The exceptions are message types 4 and 5.
    ''' </summary>
    Public sSessionFileName As String, sExchBackupDest As String
    Public OPER_ABORT As Boolean
    Public Declare Function GetSystemDirectory Lib "kernel32" Alias "GetSystemDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Long) As Long
    ''' <summary>
    ''' Every log and status path is built as sInstallPath, a fixed folder name, sUserPath, then the
    ''' file name. CheckAborted resets sInstallPath to the application base directory with a
    ''' trailing backslash. This module only reads sUserPath.
    ''' </summary>
    Public sInstallPath As String, sUserPath As String
    ''' <summary>
    ''' DoExchangeBack passes these four names to the native DoBackup call. WriteTrace declares its
    ''' own local name, SerTraceFile.txt, which hides the trace name here.
    ''' </summary>
    Private Const sTraceFileName As String = "ExchBackupTrace.txt"
    Private Const sLogFileName As String = "ExchAPElmeRaLog.txt"
    Private Const sErrorFileName As String = "ExchAPIErrorLog.txt"
    Private Const sStatusFileName As String = "ExchBackupStatus.txt"
    ''' <summary>
    ''' Holds the last non-zero value from IsExchangeInstalled, or 0 when Exchange was not detected.
    ''' FillExchangeTreeview enumerates only when the value is 1. RetDatabaseList queries only when
    ''' it is non-zero.
    ''' </summary>
    Private sExchangeVersion As Long
    ''' <summary>
    ''' The '#'-terminated database list being built for the current storage group in
    ''' EXchangetoLocaldisk, for example "DB1#DB2#". DoExchangeBack's parameter of the same name
    ''' hides it.
    ''' </summary>
    Private sDatabaseName As String
    Private sBackupDestPath As String
    Private bBkupstatus As Boolean
    ''' <summary>
    ''' Together with GetPrivateProfileString, reads and writes the ini files ExchSystemPath.ini and
    ''' ExchTreeInfo.ini.
    ''' </summary>
    Public Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Long
    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Long, ByVal lpFileName As String) As Long
    ''' <summary>
    ''' IsExchange stores this result as the version code, where 0 means not installed.
    ''' </summary>
    Private Declare Function IsExchangeInstalled Lib "ExchangeAPI64.dll" () As Long
    Private Declare Function FreeExchangeDll Lib "ExchangeAPI64.dll" () As Boolean
    ''' <summary>
    ''' FillExchangeTreeview and RetDatabaseList call this before querying the DLL.
    ''' ExchBkpReleaseDLL undoes it with ReleasePrivilege.
    ''' </summary>
    Private Declare Function SetPrivilegeBkp Lib "ExchangeAPI64.dll" () As Boolean
    Private Declare Function ReleasePrivilege Lib "ExchangeAPI64.dll" Alias "ReleasePrivilege" () As Boolean

    ''' <summary>
    ''' The code reads the LPWStr buffers back after each call, so callers pre-size them with spaces
    ''' (600 or 3000 characters) and cut the result with StripNull. The lists returned are
    ''' '#'-separated.
    ''' </summary>
    Private Declare Function GetServerName Lib "ExchangeAPI64.dll" (<MarshalAs(UnmanagedType.LPWStr)> ByVal wszServername As String) As Long
    Private Declare Function GetBackupRestoreRegistered Lib "ExchangeAPI64.dll" (ByVal wszServername As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal wszRegisterApps As String) As Long
    Private Declare Function GetInstanceNames Lib "ExchangeAPI64.dll" (ByVal wszServername As String, ByVal wszAnnotation As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal wszInstancenames As String) As Long
    Private Declare Function GetDatabaseDisplaynames Lib "ExchangeAPI64.dll" (ByVal wszServername As String, ByVal wszAnnotation As String, ByVal wszInstancenames As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal wszDatabasename As String) As Long

    ''' <summary>
    ''' EXchangetoLocaldisk treats the result as follows: 0 is success, -1 is a failed group, 2 is
    ''' cancelled and -3 is insufficient disk space.
    ''' </summary>
    Private Declare Function DOBACKUP Lib "ExchangeAPI64.dll" Alias "DoBackup" (ByVal sServerName As String, ByVal sAnnotationName As String, ByVal InstName As String, ByVal dbname As String, ByVal BkpPath As String, ByVal cTraceFile As String, ByVal cLogFile As String, ByVal cErrorLogFile As String, ByVal cStatusFile As String, ByVal nExchVersionNum As Long) As Long
    ''' <summary>
    ''' Called after all groups have been backed up. CreateBkpINIFile has to succeed before the
    ''' first group starts.
    ''' </summary>
    Private Declare Function CopyINIFileToBkpSet Lib "ExchangeAPI64.dll" (ByVal BkpPath As String) As Boolean
    Private Declare Function CreateBkpINIFile Lib "ExchangeAPI64.dll" () As Boolean

    Private sExchangeServerName As String, sExchangeAnnotationName As String
    Private Declare Function LoadExchangeDll Lib "ExchangeAPI64.dll" Alias "LoadExchangeDll" () As Boolean
    Private sJobname As String
    Public Declare Function GetExchServerVersion Lib "ExchangeAPI64.dll" () As Long
    Public Declare Function GetExchServPackVersion Lib "ExchangeAPI64.dll" () As Long
    Private Const MAX_COMPUTERNAME As Long = 15
    Private Declare Function GetComputerName Lib "kernel32" Alias "GetComputerNameA" (ByVal lpBuffer As String, ByVal nSize As Long) As Long
    Public Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Long)
    ''' <summary>
    ''' Buffer length used for GetShortPathName in GetExchangeSystemPath.
    ''' </summary>
    Private Const MAX_PATH = 260
    Public Declare Function GetShortPathName Lib "kernel32" Alias "GetShortPathNameA" (ByVal lpszLongPath As String, ByVal lpszShortPath As String, ByVal cchBuffer As Long) As Long
    '*************Declare function used in restore dll*************
    Public Declare Function ExchangeRestore Lib "ExchangeRestore64.dll" Alias "Restore" (ByVal sTempRestorePath As String, ByVal sBackupINIFilePath As String, ByVal nExchVersionNum As Long) As Boolean
    Public Declare Function IsExchangeInstalledRest Lib "ExchangeRestore64.dll" () As Long
    ''' <summary>
    ''' The Alias lets the same native entry point be declared a second time under another name with
    ''' Private access.
    ''' </summary>
    Private Declare Function IsExchangeInstalledRest1 Lib "ExchangeRestore64.dll" Alias "IsExchangeInstalledRest" () As Long
    Public Declare Function FreeExchangeDllRest Lib "ExchangeRestore64.dll" Alias "FreeExchangeDllRest" () As Boolean
    Public Declare Function SetPrivilegeRst Lib "ExchangeRestore64.dll" Alias "SetPrivilegeRst" () As Boolean
    Public Declare Function LoadExchangeDllRest Lib "ExchangeRestore64.dll" Alias "LoadExchangeDllRest" () As Boolean
    Public Declare Function ReleasePrivilegeRst Lib "ExchangeRestore64.dll" () As Boolean
    ''' <summary>
    ''' Item paths split on "\" by EXchangetoLocaldisk, where part 2 is the storage group and part 3
    ''' the database. For example, "A\B\SG1\DB1" gives SG1 and DB1. AssignExchangeBackupset fills
    ''' this collection.
    ''' </summary>
    Public exEnumbackupitems As New Collection
#End Region
    ''' <summary>
    ''' Returns the native detection code and caches it in sExchangeVersion. Any raised error yields
    ''' 0 for both.
    ''' </summary>
    Public Function IsExchange() As Long
        On Error GoTo EXH
        Dim bExchangeInstalled As Long
        bExchangeInstalled = IsExchangeInstalled()
        IsExchange = bExchangeInstalled
        ' Cleared first so that a version found by an earlier call does not survive a call that
        ' now returns 0.
        sExchangeVersion = 0
        If bExchangeInstalled <> 0 Then
            sExchangeVersion = bExchangeInstalled
        End If
        Exit Function
EXH:
        IsExchange = 0
        sExchangeVersion = 0
        WriteTrace(" Error in IsExchange, Reason : " & Err().Number & "  " & Err().Description)
    End Function

    ''' <summary>
    ''' Backs up the listed databases of one storage group into sBkupPath. FillExchangeTreeview must
    ''' already have stored the server and annotation names. The result is -1 when both are empty or
    ''' when an error is raised; otherwise it is the native DoBackup result.
    ''' </summary>
    Public Function DoExchangeBack(ByVal sStorageGp As String, ByVal sDatabaseName As String, ByVal sBkupPath As String, Optional ByVal bRelease As Boolean = False) As Long
        On Error GoTo EXH
        Dim BkupExchange As Long
        Dim sExchVersion As String
        Dim lExchVersion As Long
        Dim iExchangeVersion As Long
        Dim iValue As Long

        BkupExchange = 0
        ' Backup goes ahead if even one of the two names is set.
        If sExchangeServerName = "" And sExchangeAnnotationName = "" Then
            DoExchangeBack = -1
            Exit Function
        End If

        ' GetExchangeVersionInfo writes ExchVersion as "2007" or "0". A missing file or key reads
        ' as empty and is treated as 0.
        sExchVersion = Trf_ReadProfile(System.AppDomain.CurrentDomain.BaseDirectory & "\IBWin\" & "ExchSystemPath.ini", "SYSPATH", "ExchVersion")
        If Trim(sExchVersion) <> "" Then
            ' CLng raises on a non-numeric value, which EXH turns into -1.
            lExchVersion = CLng(sExchVersion)
        Else
            lExchVersion = 0
        End If

        ' Only 2007 is passed through. For example, "2007" sends 2007, while "0" or any other
        ' number sends 0.
        If lExchVersion = 2007 Then
            BkupExchange = DOBACKUP(Trim(sExchangeServerName), Trim(sExchangeAnnotationName), sStorageGp, sDatabaseName, sBkupPath, sTraceFileName, sLogFileName, sErrorFileName, sStatusFileName, lExchVersion)
        Else
            BkupExchange = DOBACKUP(Trim(sExchangeServerName), Trim(sExchangeAnnotationName), sStorageGp, sDatabaseName, sBkupPath, sTraceFileName, sLogFileName, sErrorFileName, sStatusFileName, 0)
        End If
        DoExchangeBack = BkupExchange
        Exit Function
EXH:
        DoExchangeBack = -1
        WriteTrace(" Error in DoExchangeBack , Reason : " & Err().Number & "  " & Err().Description)
    End Function

    ''' <summary>
    ''' Returns True unless the native copy reports False or a call raises.
    ''' </summary>
    Public Function ExchCopyINIToBkpSet(ByVal sBkupPath As String) As Boolean
        On Error GoTo EXH
        Dim bINIfilecopy As Boolean

        ExchCopyINIToBkpSet = True

        bINIfilecopy = CopyINIFileToBkpSet(sBkupPath)
        If bINIfilecopy = False Then
            WriteTrace(" Error in CopyINIFileToBkpSet : False")
            ExchCopyINIToBkpSet = False
        End If
        Exit Function
EXH:
        ExchCopyINIToBkpSet = False
        WriteTrace("Error in ExchCopyINIToBkpSet Reason: " & Err().Number & "  " & Err().Description)
    End Function

    ''' <summary>
    ''' Prepares the backup ini that ExchCopyINIToBkpSet later copies into the set. Returns False if
    ''' the native call reports False or raises.
    ''' </summary>
    Public Function ExchCreateBkpINI() As Boolean
        On Error GoTo EXH
        Dim BkpINIFileCreate As Boolean
        ExchCreateBkpINI = True
        BkpINIFileCreate = CreateBkpINIFile()
        If BkpINIFileCreate = False Then
            ExchCreateBkpINI = False
            WriteTrace("Error in CreateBkpINIFile Reason: " & Err().Number & "  " & Err().Description)
        End If
        Exit Function
EXH:
        ExchCreateBkpINI = False
        WriteTrace("Error in ExchCreateBkpINI Reason: " & Err().Number & "  " & Err().Description)
    End Function

    ''' <summary>
    ''' Frees the DLL and then releases the privilege. Their return values are ignored, so the
    ''' result is False only when one of the calls raises.
    ''' </summary>
    Public Function ExchBkpReleaseDLL() As Boolean
        On Error GoTo ExchBkpReleaseDLLErr
        ExchBkpReleaseDLL = True
        Call FreeExchangeDll()
        Call ReleasePrivilege()
Return1:
        Exit Function
ExchBkpReleaseDLLErr:
        ExchBkpReleaseDLL = False
        WriteTrace("Error in ExchBkpReleaseDLL Reason: " & Err().Number & "  " & Err().Description)
    End Function

    ''' <summary>
    ''' Detects Exchange, sets the backup privilege and loads the DLL. For version 1 it then walks
    ''' server name, registered applications, instance names and database names, storing the server
    ''' and Information Store annotation names in module fields. When the first command-line
    ''' character is "0", it also records these lists in ExchTreeInfo.ini. Returns False on the
    ''' first failed setup or query step.
    ''' </summary>
    Public Function FillExchangeTreeview() As Boolean
        On Error GoTo EXH

        Dim tmpStorageGp() As String
        Dim tmpDatabaseName() As String
        Dim sTemp As String, sTemp1 As String

        Dim iCount1 As Long
        Dim iCount As Long
        Dim iCount2 As Long
        Dim lret As Long
        Dim sBuffer As String
        Dim sBuffer1 As String
        Dim iExchangeVersion As Long
        Dim tmpStorageGp1() As String

        Dim wszServername As String
        Dim wszAnnotationname As String
        Dim wszRegisterApps As String
        Dim wszInstancenames As String
        Dim wszDatabasenames As String
        Dim tmpDatabaseName1() As String
        Dim sTmpPath As String
        ' The section IBEXCHINFO holds the server, annotation and instance keys. Each instance
        ' gets its own section holding its database names.
        sTmpPath = System.AppDomain.CurrentDomain.BaseDirectory & "ExchTreeInfo.ini"
        FillExchangeTreeview = True
        ' Cleared at the start, so any early exit leaves DoExchangeBack's guard returning -1.
        sExchangeServerName = ""
        sExchangeAnnotationName = ""
        If IsExchange() = 0 Then
            WriteTrace("Unable to retrieve the information from Exchange Server." & Chr(13) & Chr(10) & "Please check if exchange server is running.")
            FillExchangeTreeview = False
        Else
            iExchangeVersion = sExchangeVersion
            wszServername = New String(Chr(32), 600)
            wszRegisterApps = New String(Chr(32), 3000)
            wszDatabasenames = New String(Chr(32), 3000)
            ' The privilege is set before LoadExchangeDll. If either fails, the function returns
            ' before any query is made.
            If SetPrivilegeBkp() = False Then
                FillExchangeTreeview = False
                WriteTrace(" Error in SetPrivilegeBkp Reason : " & Err().Number & "  " & Err().Description)
                wszServername = Nothing
                wszRegisterApps = Nothing
                wszDatabasenames = Nothing
                Exit Function
            End If
            If LoadExchangeDll() = False Then
                FillExchangeTreeview = False
                WriteTrace(" Error in LoadExchangeDll Reason : " & Err().Number & "  " & Err().Description)
                wszServername = Nothing
                wszRegisterApps = Nothing
                wszDatabasenames = Nothing
                Exit Function
            End If

            ' Any other non-zero version returns True without enumerating. The names then stay
            ' empty, so DoExchangeBack returns -1.
            If iExchangeVersion = 1 Then
                lret = GetServerName(wszServername)
                If lret = 0 Then
                    wszServername = StripNull(wszServername)
                    Call WritePrivateProfileString("IBEXCHINFO", Trim("EXCHServer"), Trim(wszServername), sTmpPath)
                    sExchangeServerName = Trim(wszServername)
                    lret = GetBackupRestoreRegistered(wszServername, wszRegisterApps)
                    If lret = 0 Then
                        ' An empty command line makes Substring raise, and EXH turns that into a
                        ' False result.
                        If Microsoft.VisualBasic.Command().Trim().Substring(0, 1) = "0" Then
                            Call WritePrivateProfileString("IBEXCHINFO", Trim("EXCHAnnotName"), Trim(wszRegisterApps), sTmpPath)
                        End If
                        sBuffer = StripNull(wszRegisterApps)
                        ' The loop stops at UBound - 1, which drops the piece after the final "#".
                        ' For example, "A#B#" splits into {"A","B",""}, which has UBound 2, so
                        ' only A and B are visited.
                        tmpStorageGp = sBuffer.Split("#"c)
                        For iCount1 = 0 To UBound(tmpStorageGp) - 1
                            ' Only the registered application equal to "Microsoft Information
                            ' Store", ignoring case, becomes the annotation name and is
                            ' enumerated.
                            If UCase(Trim(tmpStorageGp(iCount1))) = UCase("Microsoft Information Store") Then
                                sExchangeAnnotationName = Trim(tmpStorageGp(iCount1))
                                wszInstancenames = New String(Chr(32), 3000)
                                lret = GetInstanceNames(wszServername, tmpStorageGp(iCount1), wszInstancenames)
                                If lret = 0 Then
                                    If Microsoft.VisualBasic.Command().Trim().Substring(0, 1) = "0" Then
                                        Call WritePrivateProfileString("IBEXCHINFO", Trim("EXCHInstanceNames"), Trim(wszInstancenames), sTmpPath)
                                    End If
                                    wszInstancenames = StripNull(wszInstancenames)
                                    tmpStorageGp1 = wszInstancenames.Split("#"c)
                                    For iCount2 = 0 To UBound(tmpStorageGp1) - 1
                                        wszDatabasenames = New String(Chr(32), 3000)
                                        ' Each instance's database names are fetched only to be
                                        ' logged to the ini. A failed lookup for one instance is
                                        ' skipped and the loop continues.
                                        lret = GetDatabaseDisplaynames(wszServername, tmpStorageGp(iCount1), tmpStorageGp1(iCount2), wszDatabasenames)
                                        If lret = 0 Then
                                            If Microsoft.VisualBasic.Command().Trim().Substring(0, 1) = "0" Then
                                                Call WritePrivateProfileString(tmpStorageGp1(iCount2), Trim("EXCHDatabaseNames"), Trim(wszDatabasenames), sTmpPath)
                                            End If
                                            wszDatabasenames = StripNull(wszDatabasenames)
                                            tmpDatabaseName1 = wszDatabasenames.Split("#"c)
                                            iCount = UBound(tmpDatabaseName1)
                                            FillExchangeTreeview = True
                                        End If
                                        wszDatabasenames = Nothing
                                    Next
                                Else
                                    ' A failed instance-name query ends the whole enumeration with
                                    ' False.
                                    FillExchangeTreeview = False
                                    WriteTrace("Error in GetInstanceNames Reason : " & Err().Number & "  " & Err().Description)
                                    wszInstancenames = Nothing
                                    wszServername = Nothing
                                    wszRegisterApps = Nothing
                                    wszDatabasenames = Nothing
                                    Exit Function
                                End If
                                wszInstancenames = Nothing
                            End If
                        Next
                    Else
                        FillExchangeTreeview = False
                        WriteTrace("Error in GetBackupRestoreRegistered Reason : " & Err().Number & "  " & Err().Description)
                        wszServername = Nothing
                        wszRegisterApps = Nothing
                        wszDatabasenames = Nothing
                        Exit Function
                    End If
                Else
                    FillExchangeTreeview = False
                    WriteTrace("Error in GetServerName Reason : " & Err().Number & "  " & Err().Description)
                    wszServername = Nothing
                    wszRegisterApps = Nothing
                    wszDatabasenames = Nothing
                    Exit Function
                End If
            End If
        End If
        wszServername = Nothing
        wszRegisterApps = Nothing
        wszDatabasenames = Nothing

        Exit Function
EXH:
        FillExchangeTreeview = False
        WriteTrace(" Error in FillExchangeTreeview , Reason : " & Err().Number & "  " & Err().Description)
    End Function

    ''' <summary>
    ''' Backs up every storage group named in exEnumbackupitems into sDestPath. The result is 1 when
    ''' the loop completes, 0 on a setup failure or raised error, 2 when cancelled and 4 when the
    ''' disk is full. Status files get "2" or "4" in those cases.
    ''' </summary>
    Public Function EXchangetoLocaldisk(ByVal sDestPath As String) As Long
        On Error GoTo EXH
        Dim iValue As Long
        Dim iCount As Long
        Dim iCount1 As Long, iCount2 As Long, iCount3 As Long
        Dim blen As Integer
        Dim Count As Long
        Dim bBackupdb As Boolean, bBackupstore As Boolean
        Dim sEnumBackupitem As String
        Dim sReadString() As String
        Dim tmpDatabaseName1() As String
        Dim cStorageGp As String

        Dim elmeRaStatus As Long, iSubStage As Long
        Dim cDatabaseList As New Collection
        Dim iRetval As Long
        Dim ClientReturned As Boolean
        Dim cWatson As String
        Dim LargestDT As Date

        Dim jCount As Long
        Dim exchDBPath As String
        Dim msg As String
        Dim sLine As String
        Dim sString() As String
        Dim iExchVersion As Long
        Dim sExchVersion As String
        EXchangetoLocaldisk = 1

        Dim iFailCount As Long
        Dim bCheckDB As Boolean
        Dim bDBFailedInStorageGp As Boolean
        ' Also stores the server and annotation names that DoExchangeBack depends on.
        If FillExchangeTreeview() = False Then         'first fill the tree view
            Call Opt_WriteInto_TransferLog("Failed to continue the Exchange server backup Reason: Failed to retrieve the Exchange FillExchangeTreeview list.", 0)
            EXchangetoLocaldisk = 0
            Exit Function
        End If

        ' The trailing backslash is removed before the folder calls and added back afterwards for
        ' path building.
        If Microsoft.VisualBasic.Right(sDestPath, 1) = "\" Then
            sDestPath = Microsoft.VisualBasic.Left(sDestPath, Len(sDestPath) - 1)
        End If

        If System.IO.Directory.Exists(Trim(sDestPath)) Then
            ' Any existing destination folder is deleted with all its contents before the run.
            System.IO.Directory.Delete(Trim(sDestPath), True)
        End If

        If (System.IO.Directory.Exists(Trim(sDestPath)) = False) Then
            System.IO.Directory.CreateDirectory(Trim(sDestPath))
        End If

        If Microsoft.VisualBasic.Right(sDestPath, 1) <> "\" Then
            sDestPath = sDestPath & "\"
        End If
        sDestPath = Trim(sDestPath)

        bDBFailedInStorageGp = False
        ' The backup ini must exist before any group is backed up, because ExchCopyINIToBkpSet
        ' copies it at the end.
        If ExchCreateBkpINI() = False Then
            EXchangetoLocaldisk = 0
            WriteTrace("Error in calling ExchCreateBkpINI in EXchangetoLocaldisk : False")
            Call Opt_WriteInto_TransferLog("Error in calling ExchCreateBkpINI in EXchangetoLocaldisk : False", 0)
            Exit Function
        End If

        Dim iDBSkipCount As Long
        iDBSkipCount = 0
        ' cDatabaseList holds the storage groups already handled. An item is skipped when any part
        ' of its path equals one of them exactly, with case counting. For example, with items
        ' SG1\DB1 and SG1\DB2, the first processes both databases and the second is skipped.
        For iCount1 = 1 To exEnumbackupitems.Count
            bBackupdb = False
            For iCount2 = 1 To cDatabaseList.Count
                sReadString = Microsoft.VisualBasic.Mid$(exEnumbackupitems(iCount1), 1).Split("\"c)
                ' An item that splits into fewer than four parts raises at index 2 or 3 further
                ' down, which ends the run through EXH with 0.
                If UBound(sReadString) > 0 Then
                    For jCount = 0 To UBound(sReadString)
                        If (Trim(sReadString(jCount)) <> "" And Trim(CStr(cDatabaseList(iCount2))) <> "") Then
                            If sReadString(jCount) = cDatabaseList(iCount2) Then
                                bBackupdb = True
                                Exit For
                            End If
                        End If
                    Next
                End If
                If (bBackupdb = True) Then
                    Exit For
                End If
            Next
            ' Cancellation is checked once per item. It triggers on scheduler status 5 or on
            ' ScheduleCancelled.txt, writes status "2" and returns 2.
            If CheckAborted() = True Or System.IO.File.Exists(sInstallPath & "\ElmeRa Professional" & sUserPath & "\ScheduleCancelled.txt") = True Then
                System.IO.File.Delete(sInstallPath & "ElmeRa Professional" & sUserPath & "\ScheduleCancelled.txt")
                Call WriteExchangeBackupStatus("2")
                EXchangetoLocaldisk = 2
                Exit Function
            End If
            sDatabaseName = ""
            If bBackupdb = False Then
                bBackupstore = False
                bCheckDB = False
                cStorageGp = ""
                ' Scans from the current item to the end of the collection. The first item fixes
                ' cStorageGp, and each later item with the same group, ignoring case, adds its
                ' database.
                For iCount2 = iCount1 To exEnumbackupitems.Count
                    tmpDatabaseName1 = Microsoft.VisualBasic.Mid$(exEnumbackupitems(iCount2), 1).Split("\"c)
                    If (bBackupstore = False) Then
                        cDatabaseList.Add(tmpDatabaseName1(2))                 ' storegp
                        cStorageGp = tmpDatabaseName1(2)
                        bBackupstore = True
                    End If
                    If (UCase(cStorageGp) = UCase(tmpDatabaseName1(2))) Then          'database name
                        sExchVersion = Trf_ReadProfile(System.AppDomain.CurrentDomain.BaseDirectory & "\IBWin\" & "ExchSystemPath.ini", "SYSPATH", "ExchVersion")
                        If (Trim(sExchVersion)) <> "" Then
                            iExchVersion = CLng(sExchVersion)
                        Else
                            iExchVersion = 0
                        End If
                        ' For versions other than 2007, the database status is read from section
                        ' "Status <group>". "1" logs it as dismounted, empty logs it as
                        ' unavailable, and "0" includes it. Both logged cases set bCheckDB, and
                        ' any other value is neither included nor flagged.
                        If iExchVersion <> 2007 Then
                            If Trim(Trf_ReadProfile(System.AppDomain.CurrentDomain.BaseDirectory & "\IBWin\" & "ExchSystemPath.ini", "Status " & cStorageGp, Trim(tmpDatabaseName1(3)))) = "1" Then
                                WriteTrace("Unable to perform the backup for the database '" & cStorageGp & "'->'" & Trim(tmpDatabaseName1(3)) & "' Reason : '" & "Database is Dismounted" & "'")
                                Call Opt_WriteInto_TransferLog("Unable to perform the backup for the database '" & cStorageGp & "'->'" & Trim(tmpDatabaseName1(3)) & "' Reason : '" & "Database is Dismounted" & "'", 0)
                                bCheckDB = True
                            ElseIf Trim(Trf_ReadProfile(System.AppDomain.CurrentDomain.BaseDirectory & "\IBWin\" & "ExchSystemPath.ini", "Status " & cStorageGp, Trim(tmpDatabaseName1(3)))) = "" Then
                                If Trim(tmpDatabaseName1(3)) <> "" Then
                                    WriteTrace("Unable to perform the backup for the database of the storage group '" & cStorageGp & "' Reason : '" & "Database is not available" & "'")
                                    Call Opt_WriteInto_TransferLog("Unable to perform the backup for the database of the storage group '" & cStorageGp & "' Reason : '" & "Database is not available" & "'", 0)
                                    bCheckDB = True
                                End If
                            ElseIf Trim(Trf_ReadProfile(System.AppDomain.CurrentDomain.BaseDirectory & "\IBWin\" & "ExchSystemPath.ini", "Status " & cStorageGp, Trim(tmpDatabaseName1(3)))) = "0" Then
                                ' Builds a '#'-terminated list. For example, "" + "DB1" gives
                                ' "DB1#", and adding DB2 gives "DB1#DB2#".
                                sDatabaseName = Trim(Trim(sDatabaseName) & Trim(tmpDatabaseName1(3))) & "#"
                            End If
                        Else
                            sDatabaseName = Trim(Trim(sDatabaseName) & Trim(tmpDatabaseName1(3))) & "#"
                        End If
                    End If
                Next
                ' An item whose database part is empty leaves just "#", which counts as no
                ' explicit database.
                If Trim(sDatabaseName) = "#" Then
                    sDatabaseName = ""
                End If

                If System.IO.Directory.Exists(sDestPath & cStorageGp & "\") = True Then
                    System.IO.Directory.Delete(sDestPath & cStorageGp, True)
                End If
                ClientReturned = True
                ' Lets pending window messages run between groups.
                System.Windows.Forms.Application.DoEvents()
                ' If no database was collected and none was flagged, RetDatabaseList asks the DLL
                ' for all databases of the group. A flagged group keeps an empty list and is not
                ' backed up.
                If Trim(sDatabaseName) = "" And Not Trim(cStorageGp) = "" Then
                    If bCheckDB <> True Then
                        sDatabaseName = RetDatabaseList(cStorageGp)
                    End If
                    If Trim(sDatabaseName) = "#" Then
                        sDatabaseName = ""
                    End If
                    If Trim(sDatabaseName) <> "" Then
                        ' Left$ by Len - 1 drops the trailing "#" for the log, so "DB1#DB2#"
                        ' becomes "DB1#DB2".
                        Call Opt_WriteInto_TransferLog("Started backup of storage group: '" & cStorageGp & "', Database : '" & Microsoft.VisualBasic.Left$(sDatabaseName, Len(sDatabaseName) - 1) & "'.", 0)
                        iRetval = DoExchangeBack(cStorageGp, sDatabaseName, Trim(sDestPath), False)
                    End If
                Else
                    If Trim(sDatabaseName) = "#" Then
                        sDatabaseName = ""
                    End If
                    If Trim(sDatabaseName) <> "" Then
                        Call Opt_WriteInto_TransferLog("Started backup of storage group: '" & cStorageGp & "', Database : '" & Microsoft.VisualBasic.Left$(sDatabaseName, Len(sDatabaseName) - 1) & "'.", 0)
                        iRetval = DoExchangeBack(cStorageGp, sDatabaseName, Trim(sDestPath), False)
                    End If
                End If
                ' A group whose backup was not started has no result of its own: iRetval still
                ' holds the previous group's, so nothing is logged or counted for it.
                If Trim(sDatabaseName) = "" Then
                ElseIf iRetval = 0 Then
                    If sDatabaseName = "" Then
                        Call Opt_WriteInto_TransferLog("Successfully completed the backup of storage group: '" & cStorageGp & "'.", 0)
                    Else
                        Call Opt_WriteInto_TransferLog("Successfully completed the backup of storage group: '" & cStorageGp & "', Database : '" & Microsoft.VisualBasic.Left$(sDatabaseName, Len(sDatabaseName) - 1) & "'.", 0)
                    End If
                ElseIf iRetval = -1 Then
                    ' Counts failed groups, which the check after the loop uses.
                    iDBSkipCount = iDBSkipCount + 1
                    If (((Trim(Len(sDatabaseName))) > 1)) Then
                        If sDatabaseName = "" Then
                            Call Opt_WriteInto_TransferLog("Failed to complete the backup of storage group: '" & cStorageGp & "'.", 2)
                        Else
                            Call Opt_WriteInto_TransferLog("Failed to complete the backup of storage group: '" & cStorageGp & "', Database : '" & Microsoft.VisualBasic.Left$(sDatabaseName, Len(sDatabaseName) - 1) & "'.", 0)
                        End If
                    End If
                Else
                    ' Both codes stop the loop at once. A result other than 0, -1, 2 or -3 logs
                    ' nothing.
                    If iRetval = 2 Then
                        Call WriteExchangeBackupStatus("2")
                        EXchangetoLocaldisk = 2
                        Exit For
                    ElseIf iRetval = -3 Then
                        Call Opt_WriteInto_TransferLog("Unable to continue the Exchange server backup, Reason : " & "Insufficient disk space in " & Trim(sDestPath), 2)
                        Call WriteExchangeBackupStatus("4")
                        EXchangetoLocaldisk = 4
                        Exit For
                    End If
                End If
            End If
        Next
        exchDBPath = sDestPath
        Call WriteTrace("Path of the Exchange Server : " & exchDBPath)
        Dim bUpdateStatus As Boolean
        bUpdateStatus = False
        ' The counter grows by one per failed group and is compared with the number of items. For
        ' example, three single-database groups that all return -1 make 3 = 3.
        If iDBSkipCount = exEnumbackupitems.Count Then
            WriteTrace("Failed to backup all the content of backupset")
        Else
            ' The backup ini is copied into the set only when the last backup started returned 0.
            ' Neither branch changes the return value, which stays 1.
            If iRetval = 0 Then
                If Not ExchCopyINIToBkpSet(sDestPath) Then
                    WriteTrace("Error in ExchCopyINIToBkpSet : False " & Err().Number & " " & Err().Description)
                    Call Opt_WriteInto_TransferLog("Error in ExchCopyINIToBkpSet : False " & Err().Number & " " & Err().Description, 0)
                    Exit Function
                End If
                Exit Function
            Else
                WriteTrace("Failed to backup all the content of backupset")
                Exit Function
            End If
        End If
        Exit Function
EXH:
        EXchangetoLocaldisk = 0
        WriteTrace("Error in ExchangetoLocaldisk Reason: " & Err().Description & "  " & Err().Number)
    End Function

    ''' <summary>
    ''' Builds the directory IBExch\IBWINTEMP under the system folder and runs ldifde twice. The
    ''' first run reads rootDomainNamingContext, and the second lists entries carrying
    ''' msExchESEParamSystemPath under the configuration partition. It then writes SYSPATH
    ''' &lt;storage group&gt;=&lt;path&gt; into ExchSystemPath.ini in that temporary directory.
    ''' </summary>
    Private Sub GetExchangeSystemPath()
        On Error GoTo EXH
        Dim sMesg As String
        Dim exchrootnode As String
        Dim exchstorageNode As String
        Dim cPaths As New Collection
        Dim icount As Long
        Dim jCount As Long
        Dim kCount As Long
        Dim ilen As Long
        Dim ilength As Long
        Dim ishlen As Long
        Dim lRet As Long
        Dim sShortPath As String
        Dim sBatFilePath As String
        Dim sSysDir As String
        Dim sLine As String
        Dim sExchSysPathFile As String
        Dim sExchSysPathDCFile As String
        Dim sIniFilePath As String
        Dim fh As Integer
        Dim sKey As String
        Dim schkstr As String
        Dim sExchSysPath As String
        Dim spos As Long
        Dim sStorgp As String
        Dim sTmpSysPath As String
        exchrootnode = ""
        Dim FromPath As String
        Dim ToPath As String
        Dim tmpSysDir As String
        Dim sysret As Long

        tmpSysDir = Environment.SystemDirectory
        tmpSysDir = tmpSysDir + "\IBExch"
        If System.IO.Directory.Exists(tmpSysDir) = False Then
            System.IO.Directory.CreateDirectory(tmpSysDir)
        End If
        tmpSysDir = tmpSysDir + "\IBWINTEMP"
        If System.IO.Directory.Exists(tmpSysDir) = False Then
            System.IO.Directory.CreateDirectory(tmpSysDir)
        End If

        ' From here on, errors are skipped, so missing files or a failed command do not stop the
        ' run.
        On Error Resume Next
        If System.IO.File.Exists(tmpSysDir & "\ExchSysPath.txt") Then
            System.IO.File.Delete(tmpSysDir & "\ExchSysPath.txt")
        End If

        If System.IO.File.Exists(tmpSysDir & "\ExchSysPathDC.txt") Then
            System.IO.File.Delete(tmpSysDir & "\ExchSysPathDC.txt")
        End If

        sBatFilePath = tmpSysDir
        sIniFilePath = tmpSysDir
        WriteTrace("Exchange : Entered  GetExchangeSystemPath")

        If System.IO.Directory.Exists(sBatFilePath) Then
            On Error Resume Next
            ' GetShortPathName returns the 8.3 form and its length, so the path holds no spaces on
            ' the ldifde command line. A return of 0 leaves an empty path, and the file names then
            ' become "\ExchSysPathDC.txt" and the like.
            sSysDir = Space(MAX_PATH)
            ilen = Len(sSysDir)
            cPaths.Clear()
            ishlen = GetShortPathName(tmpSysDir, sSysDir, ilen)
            sBatFilePath = Microsoft.VisualBasic.Left$(sSysDir, CInt(ishlen))
            WriteTrace("sBatFilePath = " & sBatFilePath)
            sSysDir = Space(MAX_PATH)
            ilen = Len(sSysDir)
            ishlen = GetShortPathName(tmpSysDir, sSysDir, ilen)
            sIniFilePath = Microsoft.VisualBasic.Left$(sSysDir, CInt(ishlen))
            WriteTrace("sIniFilePath = " & sBatFilePath)
        End If

        If Microsoft.VisualBasic.Right(sBatFilePath, 1) <> "\" Then
            sExchSysPathDCFile = sBatFilePath & "\ExchSysPathDC.txt"
        Else
            sExchSysPathDCFile = sBatFilePath & "ExchSysPathDC.txt"
        End If

        If Microsoft.VisualBasic.Right(sIniFilePath, 1) <> "\" Then
            sIniFilePath = sIniFilePath & "\ExchSystemPath.ini"
        Else
            sIniFilePath = sIniFilePath & "ExchSystemPath.ini"
        End If

        sMesg = "ldifde -f " & sExchSysPathDCFile & " -d " & """" & """" & " -r " & """" & "(objectClass=*)" & """" & " -p Base " & "-l " & """" & "rootDomainNamingContext" & """"

        ' Shell waits for ldifde to exit, and the Sleep adds a second before the output file is
        ' read.
        Call Shell(sMesg, vbHide, True)
        Call Sleep(1000)
        WriteTrace("Exchange : Reading the file ExchSysPathDC in  GetExchangeSystemPath Path = " & sExchSysPathDCFile)
        Dim sExchSysPathDCFileDBContent As String
        sExchSysPathDCFileDBContent = ""
        Dim fsExchSysPathFile As System.IO.StreamReader
        Dim fsExchSysPathDCFile As System.IO.StreamReader
        If System.IO.File.Exists(sExchSysPathDCFile) Then
            fsExchSysPathDCFile = System.IO.File.OpenText(sExchSysPathDCFile)
            Do Until (fsExchSysPathDCFile.EndOfStream = True)
                sExchSysPathDCFileDBContent = Trim(StripNull(fsExchSysPathDCFile.ReadLine()))
                If Trim(sExchSysPathDCFileDBContent) <> "" Then
                    ' Takes the value after the attribute name. For example,
                    ' "rootDomainNamingContext: DC=a,DC=b" gives "DC=a,DC=b".
                    If LCase(Microsoft.VisualBasic.Left(Trim(sExchSysPathDCFileDBContent), Len("rootDomainNamingContext: "))) = LCase("rootDomainNamingContext: ") Then
                        exchrootnode = Trim(Mid(sExchSysPathDCFileDBContent, Len("rootDomainNamingContext: ") + 1))
                    End If
                End If
            Loop
            fsExchSysPathDCFile.Close()
        End If

        If Microsoft.VisualBasic.Right(sBatFilePath, 1) <> "\" Then
            sExchSysPathFile = sBatFilePath & "\ExchSysPath.txt"
        Else
            sExchSysPathFile = sBatFilePath & "ExchSysPath.txt"
        End If

        ' Searches below "cn=configuration,<root>" and returns only the msExchESEParamSystemPath
        ' attribute of each matching entry.
        sMesg = "ldifde -f " & sExchSysPathFile & " -d " & """" & "cn=configuration," & exchrootnode & """" & " -l " & "msexcheseparamsystempath" & " -r " & """" & "(|(msexcheseparamsystempath=*))" & """"

        Call Shell(sMesg, vbHide, True)
        Call Sleep(5000)
        ' cPaths is emptied before the output is read into it.
        Call ClearBacksetData(cPaths)

        sLine = ""
        sTmpSysPath = ""
        WriteTrace("Exchange : Reading the file ExchSysPath.txt in  GetExchangeSystemPath Path = " & sExchSysPathFile)
        If System.IO.File.Exists(sExchSysPathFile) Then
            fsExchSysPathFile = System.IO.File.OpenText(sExchSysPathFile)
            WriteTrace("Exchange : Opened the file ExchSysPath.txt for Reading  GetExchangeSystemPath Path = " & sExchSysPathFile)
            Do Until (fsExchSysPathFile.EndOfStream = True)
                sLine = fsExchSysPathFile.ReadLine()
                ' Blank lines and changetype lines are dropped, so cPaths holds only dn lines and
                ' attribute lines.
                If (Trim(sLine) = "" Or LCase(Microsoft.VisualBasic.Left(Trim(sLine), Len("changetype:"))) = LCase("changetype:")) Then
                Else
                    cPaths.Add(sLine)
                End If
            Loop
            fsExchSysPathFile.Close()
        End If

        WriteTrace("Exchange : The count of Enum cPaths.count in  GetExchangeSystemPath = " & cPaths.Count)
        For icount = 1 To cPaths.Count
            sLine = CStr(cPaths(icount))
            sStorgp = ""
            If ((Trim(sLine) = "" Or LCase(Microsoft.VisualBasic.Left(Trim(sLine), Len("changetype:"))) = LCase("changetype:"))) Then

            Else
                ' A dn line starts a record. The group name is the text from character 8 up to two
                ' before "CN=InformationStore". For example, in "dn:
                ' CN=SG1,CN=InformationStore,..." spos is 12, so Mid(sLine, 8, 3) gives "SG1"
                ' without the comma.
                If LCase(Microsoft.VisualBasic.Left(Trim(sLine), Len("dn: CN="))) = LCase("dn: CN=") Then
                    spos = InStr(sLine, "CN=InformationStore")
                    If (spos - (Len("dn: CN=") + 2)) > 0 Then
                        sStorgp = Mid(sLine, (Len("dn: CN=") + 1), (spos - (Len("dn: CN=") + 2)))
                    End If
                    sExchSysPath = ""
                    sTmpSysPath = ""
                    ' Joins the lines up to the next dn line. LDIF continuation lines begin with
                    ' one space, which is removed so that wrapped values rejoin.
                    For jCount = (icount + 1) To (cPaths.Count)
                        sLine = CStr(cPaths(jCount))
                        If (Trim(sLine) = "" Or LCase(Microsoft.VisualBasic.Left(Trim(sLine), Len("changetype:"))) = LCase("changetype:")) Then

                        Else
                            If LCase(Microsoft.VisualBasic.Left(Trim(sLine), Len("dn: CN="))) = LCase("dn: CN=") Then
                                Exit For
                            Else
                                If Microsoft.VisualBasic.Left(sLine, 1) = " " Then
                                    sLine = Mid(sLine, 2)
                                End If
                                sTmpSysPath = sTmpSysPath & sLine
                            End If
                        End If
                    Next jCount
                    WriteTrace("Exchange : Content of sTmpSysPath " & sTmpSysPath)
                    ' Only records whose joined text begins with the attribute name are written.
                    ' The rest of the text after the name is the path.
                    If LCase(Microsoft.VisualBasic.Left(Trim(sTmpSysPath), Len("msExchESEParamSystemPath:"))) = LCase("msExchESEParamSystemPath:") Then
                        sExchSysPath = ""
                        sExchSysPath = Trim((Mid(Trim(sTmpSysPath), Len("msExchESEParamSystemPath:") + 1)))
                        WriteTrace("Exchange : Content of ExchSystemPath ini file" & sExchSysPath)
                        Call WritePrivateProfileString("SYSPATH", Trim(sStorgp), Trim(sExchSysPath), sIniFilePath)
                    End If
                End If
            End If
        Next
        Exit Sub
' Closes whichever reader is open; On Error Resume Next covers the one that never was.
EXH:
        WriteTrace("Error in GetExchangeSystemPath, Reason: " & Err().Description)
        On Error Resume Next
        fsExchSysPathFile.Close()
        fsExchSysPathDCFile.Close()
    End Sub

    ''' <summary>
    ''' Removes item 1 Count times, with Count fixed when the loop starts. Collection is a reference
    ''' type, so the caller's own collection ends up empty even though it is passed ByVal.
    ''' </summary>
    Public Sub ClearBacksetData(ByVal backv As Collection)
        On Error GoTo EXH
        Dim iCount As Integer
        For iCount = 1 To backv.Count
            Call backv.Remove(1)
        Next
        Exit Sub
EXH:  Call WriteTrace("Error Reason :" & Err().Description & "in procedure ClearBacksetData of Module DBaction")
    End Sub
    ''' <summary>
    ''' Returns True when the first line of schedulerStatus.txt is "5". It then appends the lines
    ''' "3" and "1" to that file. It also resets sInstallPath to the base directory with a trailing
    ''' backslash, which every log path uses. Errors are skipped, so a read failure reports False.
    ''' </summary>
    Public Function CheckAborted() As Boolean
        On Error Resume Next
        Dim iCheckCancel As Boolean
        Dim sProStatus As String
        Dim tmpfileread As System.IO.TextReader
        Dim FileWrite As System.IO.StreamWriter
        Dim sTmpStr As String
        Dim tSchedulerStatus As String
        CheckAborted = False
        iCheckCancel = False
        sInstallPath = ""
        sInstallPath = System.AppDomain.CurrentDomain.BaseDirectory

        If Not sInstallPath.EndsWith("\") Then
            sInstallPath = sInstallPath & "\"
        End If
        iCheckCancel = False
        If System.IO.File.Exists(sInstallPath & "ElmeRa Professional" & sUserPath & "\schedulerStatus.txt") = True Then
            tmpfileread = System.IO.File.OpenText(sInstallPath & "ElmeRa Professional" & sUserPath & "\schedulerStatus.txt")
            tSchedulerStatus = tmpfileread.ReadLine
            If tSchedulerStatus = "5" Then
                iCheckCancel = True
                CheckAborted = True
                Call WriteTrace("User ABORTED")
            End If
            tmpfileread.Close()

            If iCheckCancel = True Then
                FileWrite = System.IO.File.AppendText(sInstallPath & "\ElmeRa Professional" & sUserPath & "\schedulerStatus.txt")
                FileWrite.WriteLine("3")
                FileWrite.WriteLine("1")
                FileWrite.Close()
                CheckAborted = True
                Call WriteTrace("User ABORTED or CANCELED")
            End If
        End If
        Exit Function
        On Error Resume Next
        CheckAborted = False
        Call WriteTrace("CheckForCancel from Exchange Backup exe Reason: " & Err().Description & "  " & Err().Number)
    End Function

    ''' <summary>
    ''' Appends a timestamped line whose prefix depends on bval: 0 for information, 1 for success, 2
    ''' for error, 4 for a leading blank line, 5 for just a newline and 6 for sync. Blank messages
    ''' are ignored. Any other bval leaves sTemp empty, so an empty line is written.
    ''' </summary>
    Public Sub Opt_WriteInto_TransferLog(ByVal LogMsg As String, Optional ByVal bval As Integer = 0) 'bval = 0 ;information
        Dim sTemp As String = ""
        Dim FileWrite As System.IO.TextWriter
        On Error GoTo Errhandler
        If Trim(LogMsg) = "" Then
            Exit Sub
        End If
        Dim WriteDate As String
        ' "hh" is the 12-hour clock and the format has no AM/PM marker.
        WriteDate = Format(Microsoft.VisualBasic.DateAndTime.Now, "MM/dd/yyyy hh:mm:ss") & " : "
        Select Case bval
            Case 0 'information
                sTemp = "Information : " & WriteDate & Trim(LogMsg)
            Case 1 'success
                sTemp = "Success     : " & WriteDate & Trim(LogMsg)
            Case 2 'error
                sTemp = "Error       : " & WriteDate & Trim(LogMsg)
            Case 4 ' no header //\\new line
                ' Unlike the other cases, type 4 keeps the message untrimmed.
                sTemp = vbNewLine & "Information : " & WriteDate & LogMsg
            Case 5 'only newline
                sTemp = vbNewLine
            Case 6
                sTemp = "Sync list   : " & WriteDate & Trim(LogMsg)
        End Select
        Dim sTransFileName As String
        sTransFileName = sInstallPath & "ElmeRa Professional" & sUserPath & "\IBWServiceLog.txt"


        ' Except for 4 and 5, the entry also goes to IBExchangeServerBkset.txt, where errors are
        ' written twice, and to the session file when sSessionFileName is set. Every entry also
        ' ends up in IBWServiceLog.txt.
        If bval <> 4 And bval <> 5 Then
            FileWrite = System.IO.File.AppendText(sInstallPath & "ElmeRa Professional" & sUserPath & "\IBExchangeServerBkset.txt")
            FileWrite.WriteLine(sTemp)
            FileWrite.Close()
            If bval = 2 Then
                FileWrite = System.IO.File.AppendText(sInstallPath & "ElmeRa Professional" & sUserPath & "\IBExchangeServerBkset.txt")
                FileWrite.WriteLine(sTemp)
                FileWrite.Close()
            End If
        End If


        If bval <> 4 And bval <> 5 Then
            If sSessionFileName <> "" Then
                FileWrite = System.IO.File.AppendText(sSessionFileName)
                FileWrite.WriteLine(sTemp)
                FileWrite.Close()
            End If
        End If

        ' The service log gets every entry, including types 4 and 5.
        FileWrite = System.IO.File.AppendText(sTransFileName)
        FileWrite.WriteLine(sTemp)
        FileWrite.Close()
        Exit Sub
' On failure it closes whatever writer is open and records the error in the trace file.
Errhandler:
        On Error Resume Next
        FileWrite.Close()
        Call WriteTrace("Opt_Writeinto_Transferlog " & Err().Number & Err().Description)
    End Sub


    ''' <summary>
    ''' Appends one line to SerTraceFile.txt in the user folder. It has no handler of its own, so a
    ''' failed write raises into the caller.
    ''' </summary>
    Public Sub WriteTrace(ByVal TraceMsg As String)
        Dim sTraceFileName As String
        Dim FileWrite As System.IO.TextWriter
        sTraceFileName = "SerTraceFile.txt"
        FileWrite = System.IO.File.AppendText(sInstallPath & "ElmeRa Professional" & sUserPath & "\" & sTraceFileName)
        FileWrite.WriteLine(TraceMsg)
        FileWrite.Close()
    End Sub

    ''' <summary>
    ''' Cuts the string at the first carriage return and then at the first NUL, both positions being
    ''' taken from the input. For example, "abc" + NUL + padding gives "abc". Native buffers are
    ''' trimmed with it.
    ''' </summary>
    Public Function StripNull(ByVal WhatStr As String) As String
        On Error GoTo Errhandler
        Dim j As Integer
        j = InStr(WhatStr, vbCr)
        If j > 0 Then
            StripNull = Microsoft.VisualBasic.Left$(WhatStr, j - 1)
        Else
            StripNull = WhatStr
        End If
        j = InStr(WhatStr, Chr(0))
        If j > 0 Then
            StripNull = Microsoft.VisualBasic.Left$(StripNull, j - 1)
        Else
            StripNull = StripNull
        End If
        Exit Function
Errhandler:
        Call WriteTrace("Error Reason :" & Err().Description & "in procedure StripNull of Module modGeneral")
    End Function
    ''' <summary>
    ''' Deletes and recreates ExchBackupStatus.txt so that it holds only the latest status line.
    ''' This module writes "2" for cancelled and "4" for insufficient disk space.
    ''' </summary>
    Public Sub WriteExchangeBackupStatus(ByVal sStatusInfo As String)
        On Error GoTo EXH
        Dim FileWrite As System.IO.TextWriter
        If System.IO.File.Exists(sInstallPath & "ElmeRa Professional" & sUserPath & "\" & "ExchBackupStatus.txt") = True Then
            System.IO.File.Delete(sInstallPath & "ElmeRa Professional" & sUserPath & "\" & "ExchBackupStatus.txt")
        End If
        If System.IO.File.Exists(sInstallPath & "ElmeRa Professional" & sUserPath & "\" & "ExchBackupStatus.txt") = False Then
            System.IO.File.CreateText(sInstallPath & "ElmeRa Professional" & sUserPath & "\" & "ExchBackupStatus.txt").Close()
        End If

        FileWrite = System.IO.File.AppendText(sInstallPath & "ElmeRa Professional" & sUserPath & "\" & "ExchBackupStatus.txt")
        FileWrite.WriteLine(Trim(sStatusInfo))
        FileWrite.Close()

Return1:
        Exit Sub
EXH:
        Call WriteTrace("Error in WriteExchangeBackupStatus during Exchange Backup : " & Err().Description)
        On Error Resume Next
        FileWrite.Close()
    End Sub

    ''' <summary>
    ''' Deletes IBWin\ExchSystemPath.ini and rebuilds its ExchVersion key from the esebcli2 DLL
    ''' version. When the command line starts with "1", version 2007 also runs
    ''' GetExchangeSystemPath. Errors are skipped throughout.
    ''' </summary>
    Public Sub GetExchangeVersionInfo()
        On Error Resume Next
        Dim sExchDir As String
        Dim fileversion As Diagnostics.FileVersionInfo
        Dim sFileVersion As String
        Dim sExchVer As String
        Dim sexchMinorVer As String
        Dim sExchSysPath As String
        Dim sEseBckDllPath As String
        Dim ssystm_Directory As String
        Dim tchVersion As String
        Dim szFileName As String
        sExchVer = ""

        sExchSysPath = System.AppDomain.CurrentDomain.BaseDirectory

        If Microsoft.VisualBasic.Right(sExchSysPath, 1) <> "\" Then
            sExchSysPath = sExchSysPath & "\IBWin\ExchSystemPath.ini"
        Else
            sExchSysPath = sExchSysPath & "IBWin\ExchSystemPath.ini"
        End If

        On Error Resume Next
        If System.IO.File.Exists(sExchSysPath) = True Then
            System.IO.File.Delete(sExchSysPath)
        End If

        ssystm_Directory = ""
        sExchDir = ""

        ssystm_Directory = Environment.SystemDirectory
        sExchDir = ssystm_Directory

        If Not (Trim(sExchDir) = "") Then
            If Microsoft.VisualBasic.Right(Trim(sExchDir), 1) <> "\" Then
                sExchDir = sExchDir & "\Drivers\exifs.sys"
            Else
                sExchDir = sExchDir & "Drivers\exifs.sys"
            End If
            If System.IO.File.Exists(sExchDir) Then
                fileversion = Diagnostics.FileVersionInfo.GetVersionInfo(sExchDir)
                sFileVersion = Microsoft.VisualBasic.Left(fileversion.FileVersion, 3)
                sexchMinorVer = Mid(fileversion.FileVersion, 5)
            End If
        End If

        ' An empty or missing path fails File.Exists, so sExchVer stays "" and "0" is written.
        sEseBckDllPath = ReadExchPathFromRegistry("esebcli2")
        If System.IO.File.Exists(sEseBckDllPath) Then
            fileversion = Diagnostics.FileVersionInfo.GetVersionInfo(sEseBckDllPath)
            sExchVer = Microsoft.VisualBasic.Left(fileversion.FileVersion, 2)
        End If
        ' Decided from the first two characters of FileVersion. For example, "08.01.0240.006"
        ' gives "08", which writes 2007, and any other prefix writes 0.
        If Trim(sExchVer) = "08" Then
            Call WritePrivateProfileString("SYSPATH", "ExchVersion", Trim("2007"), sExchSysPath)
            If Microsoft.VisualBasic.Left(Trim(Command()), 1) = "1" Then
                GetExchangeSystemPath()
            End If
        Else
            Call WritePrivateProfileString("SYSPATH", "ExchVersion", Trim("0"), sExchSysPath)
        End If
        Exit Sub
        Call WriteTrace("Error in GetExchangeVersionInfo of ext exe " & Err.Description)
    End Sub


    ''' <summary>
    ''' Returns the esebcli2 value under the BackupRestore DllPaths key. A missing key leaves
    ''' rKeynew Nothing, and the call on it then raises, as does a denied write-access open. The
    ''' handler logs this and the function returns Nothing.
    ''' </summary>
    Public Function ReadExchPathFromRegistry(ByVal rKey As String) As String
        On Error GoTo Errorhandler
        Dim rKeynew As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\BackupRestore\DllPaths", True)
        Dim rValue As String = rKeynew.GetValue("esebcli2")
        rKeynew.Close()
        Return rValue
Errorhandler:
        Call WriteTrace("Error in ReadExchPathFromRegistry Unable to query the registry, reason : " & Err.Description)
    End Function

    ''' <summary>
    ''' Reads one ini value into a 256-character buffer and keeps the number of characters the API
    ''' reports. A missing key returns the empty default, and a raised error returns Nothing.
    ''' </summary>
    Public Function Trf_ReadProfile(ByVal sFilepath As String, ByVal sSection As String, ByVal param As String) As String
        On Error GoTo Errhandler
        Dim llen As Long
        Dim lString As String = New String(Chr(32), 256)
        Dim tmpReadProfile As String = ""
        Dim tmpReadProfile1 As String
        Dim tmpReadProfile2 As String = ""
        tmpReadProfile1 = ""
        Dim sDefault As String = ""

        llen = GetPrivateProfileString(sSection, param, sDefault, lString, 256, sFilepath)
        tmpReadProfile1 = Microsoft.VisualBasic.Left(lString, CInt(llen))
        If Not tmpReadProfile1 = "" Then
            tmpReadProfile2 = tmpReadProfile1
        End If
        lString = Nothing
        Return tmpReadProfile2
Errhandler:
        Call WriteTrace("Error in Trf_ReadProfile " & Err().Number & "  " & Err().Description)
    End Function

    ''' <summary>
    ''' Returns the '#'-separated database names of one storage group, using the stored server and
    ''' annotation names. When the version is 0 or the query fails, it returns the untouched
    ''' 3000-space buffer, which callers' Trim turns into "". A failed SetPrivilegeBkp returns "".
    ''' </summary>
    Public Function RetDatabaseList(ByVal sStorageGroup As String) As String
        Dim iVersion As Long
        Dim wszDatabaseNames As String
        Dim wszDatabaseNames1 As String
        wszDatabaseNames = New String(Chr(32), 3000)
        wszDatabaseNames1 = New String(Chr(32), 3000)
        On Error GoTo Errhandler
        RetDatabaseList = ""
        iVersion = sExchangeVersion
        Dim lret As Long
        If iVersion <> 0 Then
            If SetPrivilegeBkp() = False Then
                Call WriteTrace("Error in SetPrivilegeBkp Reason : " & Err().Number & "  " & Err().Description)
                Exit Function
            End If

            lret = GetDatabaseDisplaynames(sExchangeServerName, sExchangeAnnotationName, sStorageGroup, wszDatabaseNames1)
            If lret = 0 Then
                wszDatabaseNames = StripNull(wszDatabaseNames1)
            End If
        End If
        Return wszDatabaseNames
Errhandler:
        RetDatabaseList = ""
        Call WriteTrace("Error in function RetDatabaseList of external Exchange exe " & Err.Description)
    End Function

    ''' <summary>
    ''' Empties exEnumbackupitems, then adds each non-blank line of TmpExchangeBackupSet.txt after
    ''' StripNull and Trim. Returns False when the file is missing or empty. There is no active
    ''' handler, so read errors raise into the caller.
    ''' </summary>
    Public Function AssignExchangeBackupset() As Boolean
        Dim sReadline As String
        Dim icount As Long
        Dim fhTmpExchangeBackupSet As System.IO.StreamReader
        sReadline = ""
        AssignExchangeBackupset = True
        For icount = 1 To exEnumbackupitems.Count
            Call exEnumbackupitems.Remove(1)
        Next
        If System.IO.File.Exists(sInstallPath & "ElmeRa Professional" & sUserPath & "\TmpExchangeBackupSet.txt") = True Then
            fhTmpExchangeBackupSet = System.IO.File.OpenText(sInstallPath & "ElmeRa Professional" & sUserPath & "\TmpExchangeBackupSet.txt")
            If fhTmpExchangeBackupSet.EndOfStream = False Then
                Do Until (fhTmpExchangeBackupSet.EndOfStream = True)
                    sReadline = Trim(StripNull(fhTmpExchangeBackupSet.ReadLine()))
                    If Trim(sReadline) <> "" Then
                        exEnumbackupitems.Add(sReadline)
                    End If
                Loop
                fhTmpExchangeBackupSet.Close()
            Else
                fhTmpExchangeBackupSet.Close()
                AssignExchangeBackupset = False
            End If
        Else
            AssignExchangeBackupset = False
        End If
        Exit Function
        AssignExchangeBackupset = False
        Call WriteTrace("Error in AssignExchangeBackupset " & Err.Description)
        On Error Resume Next
        fhTmpExchangeBackupSet.Close()
    End Function

    ''' <summary>
    ''' Overwrites IBWIN\Exchtreestatus.txt with svalue and adds no newline. The path is joined
    ''' directly onto sInstallPath, so it relies on the trailing backslash that CheckAborted adds.
    ''' </summary>
    Public Sub Exchtreeinfo(ByVal svalue As String)
        Dim getvalue As String = "Exchtreestatus.txt"
        Dim swrite As System.IO.StreamWriter
        swrite = New System.IO.StreamWriter(sInstallPath + "IBWIN\" + getvalue)
        Call swrite.Write(svalue)
        swrite.Close()
        swrite = Nothing
    End Sub
End Module
