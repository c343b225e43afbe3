''' <summary>
''' A hidden form whose Load handler reads the first character of the command-line argument, runs
''' one Exchange operation and then ends the process with End, so the window is never shown. Mode 0
''' builds tree information and writes it to an ini file, mode 3 stores the result of IsExchange in
''' ExchTreeInfo.ini, mode 1 runs a scheduled backup after a version check, and mode 2 runs a
''' restore and records the outcome in ExRestStatus.ini. The steps share module-level state such as
''' sInstallPath, sUserPath and OPER_ABORT, and pass settings through ini files.
''' </summary>
Public Class Form1

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Any raised error skips to the next statement, so a failed assignment such as CLng on
        ' non-numeric text leaves the variable at its earlier value instead of stopping the run.
        On Error Resume Next
        OPER_ABORT = False
        sInstallPath = ""
        sInstallPath = System.AppDomain.CurrentDomain.BaseDirectory
        ' The trailing backslash is needed because later paths are built by appending file names
        ' directly, as in sInstallPath & "UserName.ini".
        If Not sInstallPath.EndsWith("\") Then sInstallPath = sInstallPath & "\"
        WriteTrace("Exchange Server command line arg : " & Command())
        Dim exchtype As Long
        Dim exchversion As Long
        Dim exchspver As String
        Dim exchRST As Boolean
        Dim sTempRestorePath As String
        Dim sBackupIniPath As String
        Dim sExchVer As String
        ' A blank argument skips every branch and reaches the final End.
        If Not Trim(Command()) = "" Then
            ' Only the first character selects the mode, and 0 and 3 are tested before the length
            ' check, so a lone "0" or "3" still runs.
            If Microsoft.VisualBasic.Command().Trim.Substring(0, 1) = "0" Then
                FillExchangeTreeview()
                Sleep(1000)
                Exchtreeinfo("2")
                WriteTrace("Exchange Server information has been written to ini file.")
                End
            ElseIf Microsoft.VisualBasic.Command().Trim.Substring(0, 1) = "3" Then
                exchtype = IsExchange()
                WritePrivateProfileString("IBEXCHINFO", Trim("EXCHANGE"), CStr(exchtype), System.AppDomain.CurrentDomain.BaseDirectory & "ExchTreeInfo.ini")
                Sleep(1000)
                Exchtreeinfo("2")
                End
            ElseIf Not Len(Trim(Command())) > 1 Then
                End
            ElseIf Microsoft.VisualBasic.Command().Trim.Substring(0, 1) = "1" Then
                ' Scheduled backups read the user folder from the "Scheduled" key, while restores
                ' read it from "Interactive".
                sUserPath = Trim(Trf_ReadProfile(sInstallPath & "UserName.ini", "IBackup", "Scheduled"))

                If AssignExchangeBackupset() Then
                    WriteTrace("Exchange Server scheduled Backup started.")
                    Opt_WriteInto_TransferLog("Exchange Server scheduled Backup started.", 0)
                    GetExchangeVersionInfo()
                    ' The version is read from ExchSystemPath.ini after GetExchangeVersionInfo has
                    ' run, and a blank value becomes 0, which matches none of the branches below.
                    exchspver = Trf_ReadProfile(System.AppDomain.CurrentDomain.BaseDirectory & "\IBWin\ExchSystemPath.ini", "SYSPATH", "ExchVersion")
                    If Not Trim(exchspver) = "" Then
                        exchversion = CLng(exchspver)
                    Else
                        exchversion = 0
                    End If
                    If exchversion = 2000 Then
                        Opt_WriteInto_TransferLog("Current available Exchange Server version is 2000.", 0)
                        exchspver = Trf_ReadProfile(System.AppDomain.CurrentDomain.BaseDirectory & "\IBWin\ExchSystemPath.ini", "SYSPATH", "ExchSPNo")
                        If Not Trim(exchspver) = "" Then
                            sExchVer = CStr(CLng(exchspver))
                            ' Only version 2000 gets a service-pack check: a stored ExchSPNo below
                            ' 6249 writes backup status 4 and sets OPER_ABORT.
                            If CDbl(sExchVer) < 6249 Then
                                WriteTrace("Unable to continue the Exchange Server Backup operation. Please make sure you have MS Exchange Server Servicepack 3 and above is installed in your system.")
                                WriteExchangeBackupStatus("4")
                                OPER_ABORT = True
                            End If
                        End If
                    ElseIf exchversion = 2003 Then
                        Opt_WriteInto_TransferLog("Current available Exchange Server version is 2003.", 0)
                    ElseIf exchversion = 2007 Then
                        Opt_WriteInto_TransferLog("Current available Exchange Server version is 2007.", 0)
                    End If
                    ' OPER_ABORT can only be set by the 2000 check above, so every other version
                    ' goes straight on to the item count.
                    If Not OPER_ABORT Then
                        If exEnumbackupitems.Count > 0 Then
                            ' Mid from position 2 passes everything after the mode character, so
                            ' "1abc" hands "abc" to the backup. The DLL is released only on this
                            ' path.
                            EXchangetoLocaldisk(Microsoft.VisualBasic.Mid(Trim(Microsoft.VisualBasic.Command()), 2))
                            ExchBkpReleaseDLL()
                        Else
                            Opt_WriteInto_TransferLog("Unable to perform the Backup operation, Reason : There are no items found in the Backup set : 'IBExchangeServerBkset'. Please check the contents of the Backup set.", 0)
                            ' An empty backup set records the same status 4 as a failed version
                            ' check.
                            WriteExchangeBackupStatus("4")
                        End If
                    End If
                End If
            ElseIf Microsoft.VisualBasic.Command().Trim.Substring(0, 1) = "2" Then
                sUserPath = Trim(Trf_ReadProfile(sInstallPath & "UserName.ini", "IBackup", "Interactive"))
                If IsExchangeInstalledRest() = 1 Then
                    GetExchangeVersionInfo()
                    ' The privilege and the restore DLL are set up before any restore call and are
                    ' released at the end in reverse order.
                    exchRST = SetPrivilegeRst()
                    exchRST = LoadExchangeDllRest()
                    sTempRestorePath = Trim(Trf_ReadProfile(sInstallPath & "ElmeRa Professional" & sUserPath & "\ExRestStatus.ini", "EXCHRESTORE", "RestTempPath"))
                    sBackupIniPath = Trim(Trf_ReadProfile(sInstallPath & "ElmeRa Professional" & sUserPath & "\ExRestStatus.ini", "EXCHRESTORE", "BackupINIFilePath"))
                    ' The restore runs only when both the temporary path and the backup ini path
                    ' in ExRestStatus.ini are non-blank.
                    If Not Trim(sTempRestorePath) = "" And Not Trim(sBackupIniPath) = "" Then
                        ' A restore call that raises leaves the flag False, so Status records a failure.
                        exchRST = False
                        exchspver = Trf_ReadProfile(System.AppDomain.CurrentDomain.BaseDirectory & "\IBWin\ExchSystemPath.ini", "SYSPATH", "ExchVersion")
                        If Not Trim(exchspver) = "" Then
                            exchversion = CLng(exchspver)
                        Else
                            exchversion = 0
                        End If
                        ' Version 2007 passes its real number, and every other value, including 0
                        ' when the version could not be read, passes 0.
                        If exchversion = 2007 Then
                            exchRST = ExchangeRestore(sTempRestorePath, sBackupIniPath, exchversion)
                            If exchRST Then
                                ' Status 1 marks a successful restore, and status 2 marks a failed
                                ' one.
                                WritePrivateProfileString("EXCHRESTORE", "Status", "1", sInstallPath & "ElmeRa Professional" & sUserPath & "\ExRestStatus.ini")
                            Else
                                WritePrivateProfileString("EXCHRESTORE", "Status", "2", sInstallPath & "ElmeRa Professional" & sUserPath & "\ExRestStatus.ini")
                            End If
                        Else
                            exchRST = ExchangeRestore(sTempRestorePath, sBackupIniPath, 0)
                            If exchRST Then
                                WritePrivateProfileString("EXCHRESTORE", "Status", "1", sInstallPath & "ElmeRa Professional" & sUserPath & "\ExRestStatus.ini")
                            Else
                                WritePrivateProfileString("EXCHRESTORE", "Status", "2", sInstallPath & "ElmeRa Professional" & sUserPath & "\ExRestStatus.ini")
                            End If
                        End If
                    End If
                    ' Cleanup runs whenever the install check passed, even if blank paths skipped
                    ' the restore.
                    FreeExchangeDllRest()
                    ReleasePrivilegeRst()
                End If
            End If
        End If
        End
    End Sub
End Class
