' Applies a packaged update to an installed CAD application from a WinForms dialog. On load, the
' install root is read through RegFunctions, and CheckHydrawLanguage sets the registry and support
' paths. The update then either runs at once or waits for the Next button. InstallUpdate copies
' the files under the UpdatedFiles folder beside this executable into the install root and its
' HyDraw Bin folder, backing up replaced root files on the first run. It then copies CUI files to
' each user's support folder, imports a .reg file and registers a vault loader key under HKLM.
' Only a run that reaches the end of InstallUpdate sets installsuccess, which the button handler
' reads to switch the dialog to its finished state.
Imports System.Configuration
Imports System.IO
Imports System.Security.AccessControl
Imports Microsoft.Win32

Public Class FHyDrawUpdate
    ''' <summary>
    ''' Bin folder of the installation (InstallationPath plus "HyDraw Bin\"), ending in a backslash
    ''' so file names can be appended to it directly.
    ''' </summary>
    Private strInsPath As String
    ''' <summary>
    ''' Installation root as read from RegFunctions.InstallationPath; target of the main update
    ''' files and parent of the VaultBackup folder.
    ''' </summary>
    Private installRoot As String
    ''' <summary>
    ''' Set True only on the last step of InstallUpdate and set False by its outer catch; the early
    ''' Returns leave it as it was.
    ''' </summary>
    Public installsuccess As Boolean = False
    ''' <summary>
    ''' Holds the missing tail of a registry path between recursive OpenRegKey calls; it is cleared
    ''' when a path is first asked for and once its remainder is handed on.
    ''' </summary>
    Private rmvdPart As String = String.Empty

    ''' <summary>
    ''' Registry path under HKLM holding the Commands key and the HyDraw Vault subkey; filled by
    ''' CheckHydrawLanguage before any install runs.
    ''' </summary>
    Private Vaultadrs As String = String.Empty
    Private keyAdrs As String = String.Empty
    ''' <summary>
    ''' Path appended to each user's AppData folder to reach the support folder that receives the
    ''' CUI files.
    ''' </summary>
    Private SupportAdrs As String = String.Empty
    ''' <summary>
    ''' Culture folder name, en-US for the English install, used for the localized bin subfolder.
    ''' </summary>
    Private Language As String = String.Empty

    Private Sub BtnFinish_Click(sender As Object, e As EventArgs) Handles BtnFinish.Click
        Me.Close()
    End Sub

    Private Sub BtnNxt_Click(sender As Object, e As EventArgs) Handles BtnNxt.Click

        ' Disabled during the run so a second click cannot start another copy; re-enabled only on
        ' failure so the user can retry.
        BtnNxt.Enabled = False
        Call Me.InstallUpdate()
        If installsuccess Then
            Label2.Text = ""
            Label3.Visible = True
            Label1.Visible = False
            Label2.Visible = False
            BtnFinish.Text = "Finish"
        Else
            Label3.Visible = False
            Label1.Visible = True
            Label2.Visible = True
            BtnNxt.Enabled = True
        End If

        ' InstallUpdate runs on the UI thread, so pending messages are pumped here to let the
        ' label and button changes repaint.
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()

    End Sub

    Private Sub InstallUpdate()
        Try
            ' strInsPath is the bin folder, so an install without it stops here before anything is
            ' copied.
            If Not Directory.Exists(strInsPath) Then
                MsgBox("Please install HyDraw CAD 2026 and try again.", MsgBoxStyle.OkOnly, Me.Text)
                Return
            End If

            Dim updatefilepath As String = My.Application.Info.DirectoryPath & "\UpdatedFiles\HyDrawCAD"
            Dim regfilepath As String = My.Application.Info.DirectoryPath & "\UpdatedFiles\RegFile"
            Dim hydrawbin As String = My.Application.Info.DirectoryPath & "\UpdatedFiles\HyDrawBin"
            ' Only top-level files are taken; subfolders of UpdatedFiles\HyDrawCAD are not copied.
            Dim filelistdir As String() = Directory.GetFiles(updatefilepath)

            Dim vaultbackup As String = Path.Combine(installRoot, "VaultBackup")
            ' Backups are taken only when VaultBackup is first created, so the copies kept there
            ' are the files from before the first update, and later runs never overwrite them.
            Dim fillBackup As Boolean = False
            If Not Directory.Exists(vaultbackup) Then
                fillBackup = True
                Directory.CreateDirectory(vaultbackup)
            End If
            Try
                For index As Integer = 0 To filelistdir.Length - 1
                    If fillBackup Then
                        ' Example: for UpdatedFiles\HyDrawCAD\X.dll, installRoot\X.dll is copied
                        ' to installRoot\VaultBackup\X.dll when it exists; files new to the
                        ' install get no backup.
                        Dim installedFile As String = Path.Combine(installRoot, Path.GetFileName(filelistdir(index)))
                        Dim backupFile As String = Path.Combine(vaultbackup, Path.GetFileName(filelistdir(index)))
                        If File.Exists(installedFile) Then
                            File.Copy(installedFile, backupFile, True)
                        End If
                    End If
                    ' Dir returns only the file name, which is appended directly, so installRoot must
                    ' end with a backslash.
                    File.Copy(filelistdir(index), installRoot & Dir(filelistdir(index), FileAttribute.Normal), True)
                Next
            Catch ex As Exception
                ' A locked or read-only target ends the whole update here; files already copied
                ' stay in place and installsuccess is not set.
                MsgBox("Unable to copy files. Close HyDraw CAD 2026 and try again.", MsgBoxStyle.OkOnly, Me.Text)
                Return
            End Try

            'copy files to HyDraw Bin
            writeLog("Before Cui file Copying")

            writeLog("Before copying hydraw files to hydraw bin")

            Try
                filelistdir = Directory.GetFiles(hydrawbin)
                For index As Integer = 0 To filelistdir.Length - 1
                    File.Copy(filelistdir(index), strInsPath & Dir(filelistdir(index), FileAttribute.Normal), True)
                Next

                ' Example: UpdatedFiles\HyDrawBin\en-US for the English install; if that folder is
                ' absent this step is skipped.
                hydrawbin = hydrawbin & "\" & Language
                If Directory.Exists(hydrawbin) Then
                    ' The language folder is kept apart, so strInsPath stays the bin folder for a retry.
                    Dim languageFolder As String = strInsPath & Language & "\"
                    filelistdir = Directory.GetFiles(hydrawbin)
                    For index As Integer = 0 To filelistdir.Length - 1
                        File.Copy(filelistdir(index), languageFolder & Dir(filelistdir(index), FileAttribute.Normal), True)
                    Next
                End If
            Catch ex As Exception
                MsgBox("Unable to copy files. Close HyDraw CAD 2026 and try again.", MsgBoxStyle.OkOnly, Me.Text)
                Return
            End Try
            writeLog("After copying hydraw files to hydraw bin")

            ' CopyXMLFilesAndCUIX reports its own failures and returns, and the update goes on
            ' regardless of its outcome.
            Call CopyXMLFilesAndCUIX()

            ' The whole RegFile folder is tested, but only HyDrawauto.reg inside it is imported.
            If Directory.Exists(regfilepath) Then
                Dim CADRegFileName As String = My.Application.Info.DirectoryPath & "\UpdatedFiles\RegFile\HyDrawauto.reg"
                Dim regadd As New ProcessStartInfo()
                ' runas asks for elevation and -s makes regedit import without prompting. The
                ' process is not waited on, so the registry steps below may run before the import
                ' completes.
                regadd.Verb = "runas"
                regadd.FileName = "regedit.exe"
                regadd.Arguments = String.Format("-s ""{0}""", CADRegFileName)
                Dim rundeploy As New Process()
                rundeploy.StartInfo = regadd
                rundeploy.Start()
            End If
            writeLog("End Regedit run")
            Try
                ' The ValutLogin value under Commands is removed when present; the key is opened
                ' writable, in the registry view matching the OS bitness.
                Dim commandsKeyPath As String = Me.Vaultadrs & "\HyDrawCAD\Commands"
                Dim commandsKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, If(Environment.Is64BitOperatingSystem, RegistryView.Registry64, RegistryView.Registry32)).OpenSubKey(commandsKeyPath, True)

                ' When the key is missing, commandsKey is Nothing and GetValue throws; the catch
                ' logs it and the update continues.
                If commandsKey.GetValue("ValutLogin") IsNot Nothing Then
                    If commandsKey IsNot Nothing Then
                        commandsKey.DeleteValue("ValutLogin")
                        writeLog("Delete hydraw")
                    End If
                End If
                writeLog("Delete")
            Catch exp As Exception
                writeLog("Delete exception" & exp.StackTrace.ToString & exp.Message)
            End Try
            writeLog("Before creating hydraw vault folder in registry")
            Dim key_name As String = "HyDraw Vault"
            ' OpenRegKey returns the key opened writable, which CreateSubKey needs, or Nothing
            ' when the path cannot be opened.
            Dim objKEY As Microsoft.Win32.RegistryKey = Me.OpenRegKey(Me.Vaultadrs)
            writeLog(Me.Vaultadrs)
            Try
                ' An existing HyDraw Vault key is left untouched. If objKEY is Nothing, the
                ' registration fails with a message and the update is not reported as installed.
                If Not objKEY.GetSubKeyNames.Contains(key_name) Then
                    Dim objVaultKey As RegistryKey = objKEY.CreateSubKey(key_name)
                    objVaultKey.SetValue("DESCRIPTION", "HyDraw Vault")
                    ' LOADCTRLS and MANAGED are written as DWORD values 2 and 1, and LOADER points
                    ' at VaultCommands.dll in the bin folder.
                    objVaultKey.SetValue("LOADCTRLS", 2, RegistryValueKind.DWord)
                    ' Rebuilt with the same value as in the Load handler, so strInsPath is
                    ' unchanged for a later retry.
                    strInsPath = RegFunctions.InstallationPath & "HyDraw Bin\"
                    objVaultKey.SetValue("LOADER", strInsPath & "VaultCommands.dll")
                    objVaultKey.SetValue("MANAGED", 1, RegistryValueKind.DWord)
                    writeLog("Else cond. registry key")
                End If

            Catch ex As Exception
                MsgBox("Unable to modify registry. Please try again.", MsgBoxStyle.OkOnly, Me.Text)
                Return
            End Try
            writeLog("After creating hydraw vault folder in registry")
            Me.installsuccess = True
        Catch ex As Exception
            ' Any other exception, including one from Directory.GetFiles when an UpdatedFiles
            ' folder is missing, lands here and marks the update as failed.
            MessageBox.Show("Please Close HyDrawCad." & ex.StackTrace)
            Me.installsuccess = False
        End Try
    End Sub

    Private Sub CopyXMLFilesAndCUIX()

        ' Each profile hive currently loaded under HKEY_USERS is checked, so the CUI files reach
        ' every such profile, not only the current user.
        Dim UsersubkeyNames As String() = Registry.Users.GetSubKeyNames()
        Dim SupportAdrsList As New List(Of String)()

        For Each Sid As String In UsersubkeyNames
            ' Registry.GetValue returns Nothing when the key is missing, as for the _Classes
            ' hives, so those entries are skipped by the check below.
            Dim userSupportFolderAdrs As String = TryCast(Registry.GetValue("HKEY_USERS\$SID$\Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders".Replace("$SID$", Sid), "AppData", Nothing), String)

            If Not String.IsNullOrWhiteSpace(userSupportFolderAdrs) Then
                SupportAdrsList.Add(userSupportFolderAdrs & Me.SupportAdrs)
            End If
        Next

        ' The current user's folder is added only if the HKEY_USERS pass did not already yield the
        ' exact same string.
        Dim SupportFolderAdrs As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & Me.SupportAdrs

        If Not SupportAdrsList.Contains(SupportFolderAdrs) Then
            SupportAdrsList.Add(SupportFolderAdrs)
        End If

        Dim UpdatesCuiFileFolderPath As String = My.Application.Info.DirectoryPath & "\UpdatedFiles\CUI"

        If Directory.Exists(UpdatesCuiFileFolderPath) Then
            Dim filelistdir As String() = Directory.GetFiles(UpdatesCuiFileFolderPath)

            Try
                For Each supportFolder As String In SupportAdrsList
                    ' Profiles without the support folder are skipped rather than having it
                    ' created.
                    If Directory.Exists(supportFolder) Then
                        For index As Integer = 0 To filelistdir.Length - 1
                            ' Per-file failures are ignored, so one locked file in one profile
                            ' does not stop the rest.
                            Try
                                File.Copy(filelistdir(index), supportFolder & "\" & Dir(filelistdir(index), FileAttribute.Normal), True)
                            Catch
                            End Try
                        Next
                    End If
                Next
            Catch ex As Exception
                ' Return leaves only this method; InstallUpdate goes on to the registry steps.
                MsgBox("Unable to copy files. Close HyDraw CAD 2026 and try again.", MsgBoxStyle.OkOnly, Me.Text)
                Return
            End Try
        End If

    End Sub

    Public Shared Sub writeLog(ErrorMessage As String)
    End Sub


    ''' <summary>
    ''' When the full path opens at once, that key is returned. Otherwise the last segment is pushed
    ''' onto rmvdPart and the shorter path is tried. Once a prefix opens, the stored tail is
    ''' reopened beneath it. Example: for A\B where only A exists, "\B" is stored and A opens. The
    ''' tail becomes "B", and OpenRegKey("B", A) finds no B among A's subkeys and returns Nothing.
    ''' </summary>
    Private Function OpenRegKey(ByVal keyAdrs As String, Optional parentKey As Microsoft.Win32.RegistryKey = Nothing) As Microsoft.Win32.RegistryKey
        writeLog("Before OpenRegKey function")
        '-------------------------------------------------------------------------------------
        '-            this function opens a registry keys in a specific path (keyAdrs)
        'INPUT      keyAdrs     :   registry keys' pth
        '           parentKey   :   the key that contains the ( keyAdrs)
        'OUTPUT     objKey      :   this entry opened
        '-------------------------------------------------------------------------------------
        Try
            ' Only the outer call has no parent; it resets rmvdPart and starts from HKLM in the
            ' view matching OS bitness, while recursive calls keep both.
            If IsNothing(parentKey) Then
                rmvdPart = String.Empty
                Dim regView As RegistryView = If(Environment.Is64BitOperatingSystem, RegistryView.Registry64, RegistryView.Registry32)
                parentKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, regView)
            End If
            'if the key adres starts with \ then remove it because the parent key is defined
            keyAdrs = If(keyAdrs.StartsWith("\"), keyAdrs.Remove(0, 1), keyAdrs)
            'if the keyadrs includes the root then remove the root because the parent key defined
            keyAdrs = keyAdrs.Replace(parentKey.ToString, String.Empty)
            ' ReadWriteSubTree opens the key writable, so callers can create subkeys and set
            ' values under it.
            Dim keyEntry As RegistryKey = parentKey.OpenSubKey(keyAdrs, RegistryKeyPermissionCheck.ReadWriteSubTree)

            'if the registry key not exists, add it to the rmvPart varriable and call OpenRegKey recursively on the parent path,
            'if rmvd part contains a key, removed it from the tobeadded value
            If IsNothing(keyEntry) Then
                ' A missing single segment directly under the parent cannot be shortened further,
                ' so the walk stops with Nothing.
                If Not keyAdrs.Contains("\") AndAlso Not parentKey.GetSubKeyNames.Contains(keyAdrs) Then
                    Return Nothing
                End If
                Dim keyToBeAdded As String = keyAdrs.Split(CType("\", Char)).Last()
                keyAdrs = keyAdrs.Replace("\" & keyToBeAdded, String.Empty)
                ' The Contains check keeps a segment from being pushed twice when the same path is
                ' retried.
                If Not rmvdPart.Contains(keyToBeAdded) Then rmvdPart = "\" & keyToBeAdded & rmvdPart
                Return OpenRegKey(keyAdrs, parentKey)

            ElseIf Not String.IsNullOrWhiteSpace(rmvdPart) Then
                ' Removes the segment just opened from the stored tail, then its leading
                ' backslash, leaving the part to open beneath keyEntry.
                rmvdPart = rmvdPart.Replace("\" & keyAdrs, String.Empty)
                rmvdPart = If(rmvdPart.StartsWith("\"), rmvdPart.Remove(0, 1), rmvdPart)

                If Not rmvdPart.Equals(String.Empty) Then
                    Dim remainder As String = rmvdPart
                    ' Cleared before recursing so the nested call starts with an empty tail; the
                    ' nested call does not reset it, since it has a parent key.
                    rmvdPart = String.Empty
                    Return OpenRegKey(remainder, keyEntry)
                End If
            Else
                Return keyEntry

            End If

        Catch ex As Exception
            ' Any registry error, such as missing access rights, gives Nothing to the caller.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' installRoot is the installation root and strInsPath its HyDraw Bin folder; both rely on
    ''' InstallationPath ending with a backslash. A "silent" argument, in any letter case, runs the
    ''' update without waiting for Next and closes the form, reporting failures only through message
    ''' boxes.
    ''' </summary>
    Private Sub FHyDrawUpdate_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        writeLog("Before FHyDrawUpdate_Load function")
        Dim silentUpdate As Boolean = False
        ' InstallationPath is expected to end with a backslash, since "HyDraw Bin\" is appended
        ' directly.
        strInsPath = RegFunctions.InstallationPath
        If strInsPath = "" Then
            MsgBox("You must have HyDraw CAD 2026 installed " & vbCrLf & "on your system to run this update.", MsgBoxStyle.Information, "Update HyDraw CAD 2026")

            Me.Close()
        Else
            installRoot = strInsPath
            strInsPath = strInsPath & "HyDraw Bin\"

            ' Must run before any update, because it fills Vaultadrs, SupportAdrs and Language,
            ' which InstallUpdate uses.
            If Not CheckHydrawLanguage() Then
                Me.Close()
                Return
            End If

            ' Arguments are compared whole, so a form such as /silent does not match.
            For Each arg As String In Environment.GetCommandLineArgs()
                If arg.ToLowerInvariant().Equals("silent") Then
                    silentUpdate = True
                    Exit For
                End If
            Next

            If silentUpdate Then
                InstallUpdate()
                Me.Close()
            Else
                Label3.Visible = False
                Label1.Visible = True
                Label2.Visible = True
            End If

            writeLog("After FHyDrawUpdate_Load function")
        End If
    End Sub

    ''' <summary>
    ''' Only the English installation is detected. On success it takes the English registry and
    ''' support paths from RegFunctions and sets Language to en-US; on failure or error it returns
    ''' False and the form closes.
    ''' </summary>
    Private Function CheckHydrawLanguage() As Boolean
        writeLog("Before CheckHydrawLanguage function")
        Try
            If Not CheckHyDrawEN() Then
                MsgBox("Unable to detect HyDraw CAD English version.", MsgBoxStyle.OkOnly, Me.Text)
                CheckHydrawLanguage = False
                Exit Function
            End If
            Me.Vaultadrs = RegFunctions.vaultAdrs_EN
            Me.keyAdrs = RegFunctions.keyAdrs_EN
            Me.SupportAdrs = RegFunctions.SupportAdrs_EN
            Me.Language = "en-US"
            CheckHydrawLanguage = True

        Catch exp As Exception
            writeLog(exp.StackTrace)
            CheckHydrawLanguage = False
        End Try

    End Function

    ''' <summary>
    ''' Reads ProductVersion from the appSettings of the config file next to the DataInterface dll
    ''' and returns True when it contains SP1 in any letter case; a missing config, a missing
    ''' setting or any error gives False.
    ''' </summary>
    Public Function CheckSPInstalled() As Boolean
        writeLog("Before CheckSPInstalled function")
        Dim productversion As String = ""
        'select and open .config file
        Dim configFile As String = strInsPath & "\HyDrawCAD DataInterface.dll"
        'file check if exists
        Dim dllPath As String = configFile
        Try
            ' OpenExeConfiguration with a path loads that path plus .config; the file's existence
            ' is checked next, before any setting is read.
            Dim exeConfig As System.Configuration.Configuration = ConfigurationManager.OpenExeConfiguration(dllPath)
            'get .config path
            configFile = dllPath & ".config"
            'file check if exists
            If (Not File.Exists(configFile)) Then
                Return False
            End If
            'Editing process.    
            productversion = exeConfig.AppSettings.Settings("ProductVersion").Value
            If productversion.ToUpperInvariant.Contains("SP1") Then
                Return True
            End If
        Catch exp As Exception
            writeLog(exp.StackTrace)
        End Try
        writeLog("After CheckSPInstalled function")
        Return False
    End Function

    ''' <summary>
    ''' True when the Language value at the English installation key contains 1033; a missing key or
    ''' value, or any read error, gives False.
    ''' </summary>
    Private Function CheckHyDrawEN() As Boolean
        Try

            Dim registryAdrs As String = RegFunctions.EnglishInstallationpath
            Dim regLanguageCode As String = CStr(My.Computer.Registry.GetValue(registryAdrs, "Language", ""))
            If regLanguageCode.Contains("1033") Then Return True
        Catch
            Return False
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Same test as CheckHyDrawEN, against the Italian installation key and the code 1040.
    ''' </summary>
    Private Function CheckHyDrawIT() As Boolean
        Try

            Dim registryAdrs As String = RegFunctions.ItalianInstallationpath
            Dim regLanguageCode As String = CStr(My.Computer.Registry.GetValue(registryAdrs, "Language", ""))
            If regLanguageCode.Contains("1040") Then Return True
        Catch
            Return False
        End Try

        Return False
    End Function

End Class
