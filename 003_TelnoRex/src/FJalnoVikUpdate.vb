' Removes an add-in's vault entries from an installed CAD application through a wizard-style form.
' On load the form finds the install path, sets the registry and support-folder addresses, and
' checks that the vault subkey exists; it closes itself if any check fails. Clicking Next runs
' UnInstallUpdate, which deletes per-user cuix files and then works on a machine-wide key opened
' by OpenRegKey. It grants Users full control on that key, deletes the vault subkey and the
' loader's value, and then takes the grant off again. Load must run first, because it fills
' Vaultadrs and SupportAdrs, and both are empty until then.
Imports Microsoft.Win32
Imports System.IO
Imports System.Configuration
Imports System.Security.AccessControl
Imports System.Security.Principal
Public Class FJalnoVikUpdate
    ''' <summary>
    ''' Holds the install root from InstallationPath until Load appends the bin folder to it.
    ''' </summary>
    Private strInsPath As String
    Private installRoot As String
    ''' <summary>
    ''' Set True only when UnInstallUpdate reaches the end of its registry steps. BtnNxt_Click reads
    ''' it to decide which labels to show.
    ''' </summary>
    Public Uninstallsuccess As Boolean = False
    ''' <summary>
    ''' Working state for OpenRegKey's recursion: the trailing path segments that have been cut off
    ''' while looking for a key that opens.
    ''' </summary>
    Private rmvdPart As String = String.Empty
    ''' <summary>
    ''' These addresses are filled by CheckJalnovikLanguage. Inside OpenRegKey, a parameter with the
    ''' same name hides the keyAdrs field.
    ''' </summary>
    Dim Vaultadrs As String = String.Empty
    Dim keyAdrs As String = String.Empty
    Dim SupportAdrs As String = String.Empty
    Private Language As String = String.Empty

    Private Sub BtnFinish_Click(sender As System.Object, e As System.EventArgs) Handles BtnFinish.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Next is disabled while the uninstall runs. On failure it is enabled again so the user can
    ''' retry; on success it stays disabled and only Finish remains.
    ''' </summary>
    Private Sub BtnNxt_Click(sender As System.Object, e As System.EventArgs) Handles BtnNxt.Click
        BtnNxt.Enabled = False
        UnInstallUpdate()
        If Uninstallsuccess = True Then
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

        ' Each DoEvents call handles the window messages already queued, so the label and button
        ' changes are painted before the handler returns.
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
    End Sub

    Private Sub UnInstallUpdate()
        Try

            ' strInsPath is the bin folder here. If it is missing, the method returns and
            ' Uninstallsuccess keeps its current value.
            If Directory.Exists(strInsPath) = False Then
                MsgBox("Please install JalnoVik CAD 2026 and try again.", MsgBoxStyle.OkOnly, "Uninstall JalnoVik CAD Vault")
                Return
            End If
            'Delete cuix files
            DeleteCUIX()
            'Delete the Vault tab
            'Declare registry keys strings
            Dim JalnoVikVault As String = "HyDraw Vault"
            Dim VaultloaderADRS As String = "JalnoVikCAD VaultCommands"
            ' DeleteCUIX has already run by this point, and a file failure there does not stop the
            ' registry steps. OpenRegKey may return Nothing. GetSubKeyNames then throws into the
            ' inner Catch, and the Finally still runs.
            Dim VaultKey As RegistryKey = OpenRegKey(Vaultadrs)
            'Try and get vault key
            Try
                'use LINQ to check if "vault tab" exists
                Dim subkeys() As String = VaultKey.GetSubKeyNames

                ' Registry key names are case-insensitive, so the match ignores case.
                Dim vaultExists As Boolean = subkeys.Contains(JalnoVikVault, StringComparer.OrdinalIgnoreCase)

                ' Users are granted full control first, until the registry steps end. A failed grant
                ' is ignored because the delete may still succeed with the current rights; if it does
                ' not, DeleteSubKey throws to the outer catch.
                If vaultExists Then
                    'ADD users full control.

                    Dim identity As New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing)
                    ' InheritanceFlags.None means the rule applies to this key alone, not to its
                    ' subkeys.
                    Dim accessRule As RegistryAccessRule = New RegistryAccessRule(identity, RegistryRights.FullControl, InheritanceFlags.None, PropagationFlags.None, AccessControlType.Allow)

                    Try
                        Dim security As RegistrySecurity = VaultKey.GetAccessControl(AccessControlSections.All)
                        security.AddAccessRule(accessRule)
                        VaultKey.SetAccessControl(security)
                    Catch ex As Exception
                        'Don't need to do anything 
                    End Try

                    ' DeleteSubKey throws if the vault subkey still has subkeys of its own. That
                    ' exception reaches the inner Catch, and the loader step below is then
                    ' skipped.
                    VaultKey.DeleteSubKey(JalnoVikVault)

                End If

                ' The subkey names are read again after the delete, so the list reflects the key
                ' as it is now.
                Dim loaderExists As Boolean = VaultKey.GetSubKeyNames.Contains(VaultloaderADRS, StringComparer.OrdinalIgnoreCase)
                If loaderExists Then
                    'ADD users full control.

                    Dim identity As New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing)
                    Dim accessRule As RegistryAccessRule = New RegistryAccessRule(identity, RegistryRights.FullControl, InheritanceFlags.None, PropagationFlags.None, AccessControlType.Allow)

                    Try
                        Dim security As RegistrySecurity = VaultKey.GetAccessControl(AccessControlSections.All)
                        security.AddAccessRule(accessRule)
                        VaultKey.SetAccessControl(security)
                    Catch ex As Exception
                        'Don't need to do anything 
                    End Try


                    ' The loader key is opened writable because DeleteValue needs write access.
                    Dim loaderKey = VaultKey.OpenSubKey(VaultloaderADRS, True)
                    ' If LOADER is absent, DeleteValue throws and the exception is swallowed, so a
                    ' missing value counts as done.
                    Try
                        'disable services
                        loaderKey.DeleteValue("LOADER")

                    Catch ex As Exception
                        'This is fine. 
                    End Try

                End If

            Catch ex As Exception
                ' Return skips setting Uninstallsuccess, but the Finally below still runs first.
                MsgBox("Unable to modify registry. Please try again.", MsgBoxStyle.OkOnly, "Uninstall JalnoVik CAD Vault")
                Return
            Finally
                ' The users' full control is taken off the machine-wide key again.
                RemoveUsersRule(VaultKey)
            End Try
            ' Also reached when neither the vault subkey nor the loader key existed.
            Uninstallsuccess = True

        Catch ex As Exception
            ' Catches failures outside the registry Try, such as reading HKEY_USERS in DeleteCUIX.
            MessageBox.Show("Please Close JalnoVikCad." & ex.StackTrace)
            Uninstallsuccess = False
        End Try

    End Sub
    ''' <summary>
    ''' Builds one support folder per user: each hive listed under HKEY_USERS contributes its
    ''' AppData folder plus SupportAdrs. The current user's AppData is added as well, and the cuix
    ''' file is deleted from every folder where it exists.
    ''' </summary>
    Private Sub DeleteCUIX()
        Dim userSID = Registry.Users.GetSubKeyNames()

        Dim paths As New List(Of String)
        For Each User In userSID
            Dim shellFoldersKey As String = "HKEY_USERS\$SID$\Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders"
            ' TryCast yields Nothing when the value is absent or is not a string, for example
            ' under a hive's _Classes subkey. Such entries are skipped.
            Dim appData = TryCast(Registry.GetValue(shellFoldersKey.Replace("$SID$", User), "AppData", Nothing), String)
            If Not String.IsNullOrWhiteSpace(appData) Then
                paths.Add(appData & SupportAdrs)
            End If

        Next

        Dim CurrentUserpath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & SupportAdrs

        ' This prevents a duplicate when the current user's folder was already found. The
        ' comparison is exact and case-sensitive.
        If Not paths.Contains(CurrentUserpath) Then
            paths.Add(CurrentUserpath)
        End If

        ' A single Try wraps the whole loop. The first failed delete stops the remaining folders,
        ' shows the message, and returns normally.
        Try
            For Each folderPath In paths
                Dim cuifile = Path.Combine(folderPath, "HyDrawCADVault.cuix")
                If File.Exists(cuifile) Then
                    File.Delete(cuifile)
                End If

            Next
        Catch ex As Exception
            MsgBox("Unable to Delete files. Close JalnoVik CAD 2026 and try again.", MsgBoxStyle.OkOnly, "Uninstall JalnoVik CAD Vault")
        End Try

    End Sub

    ''' <summary>
    ''' Removes the users' full-control rule that UnInstallUpdate adds to key. A failure is ignored,
    ''' as the grant's is.
    ''' </summary>
    Private Sub RemoveUsersRule(ByVal key As RegistryKey)
        Dim identity As New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing)
        ' The rule is built with the same arguments as the grant, so RemoveAccessRuleSpecific
        ' matches it exactly. A rule that differs in any field is left in place.
        Dim accessRule As RegistryAccessRule = New RegistryAccessRule(identity, RegistryRights.FullControl, InheritanceFlags.None, PropagationFlags.None, AccessControlType.Allow)
        Try
            Dim security As RegistrySecurity = key.GetAccessControl(AccessControlSections.All)
            security.RemoveAccessRuleSpecific(accessRule)
            key.SetAccessControl(security)
        Catch ex As Exception
            'Don't need to do anything 
        End Try
    End Sub

    ''' <summary>
    ''' The Try block is empty, so a call returns without any effect.
    ''' </summary>
    Public Shared Sub writeLog(ByVal ErrorMessage As String)
        Try
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Returns a writable key for a path under HKLM, or Nothing. When the full path fails to open,
    ''' the last segment is moved into rmvdPart and the shorter path is tried against the same
    ''' parent. Once a key opens, the recorded remainder is opened beneath it. Example: for A\B\C
    ''' where C is missing, the call records C and opens A\B. It then calls OpenRegKey("C", A\B),
    ''' which has no backslash and no matching subkey, so the result is Nothing.
    ''' </summary>
    Private Function OpenRegKey(ByVal keyAdrs As String, Optional ByVal parentKey As RegistryKey = Nothing) As RegistryKey
        writeLog("Before OpenRegKey function")
        Try
            If IsNothing(parentKey) Then
                rmvdPart = String.Empty
                ' The view follows the OS bitness, so a 32-bit process on 64-bit Windows reads the
                ' 64-bit keys instead of the redirected ones.
                Dim viewType = If(Environment.Is64BitOperatingSystem, RegistryView.Registry64, RegistryView.Registry32)
                parentKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, viewType)
            End If
            keyAdrs = If(keyAdrs.StartsWith("\"), keyAdrs.Remove(0, 1), keyAdrs)
            ' Removes the parent's name, such as the hive name, wherever it appears in the
            ' address.
            keyAdrs = keyAdrs.Replace(parentKey.ToString(), String.Empty)
            ' ReadWriteSubTree is needed because UnInstallUpdate changes the ACL and deletes
            ' subkeys through this key.
            Dim regBaseKey = parentKey.OpenSubKey(keyAdrs, RegistryKeyPermissionCheck.ReadWriteSubTree)

            If IsNothing(regBaseKey) Then

                ' Ends the recursion when a single segment does not exist under the parent. This
                ' Contains uses the default, case-sensitive comparer.
                If Not keyAdrs.Contains("\") AndAlso Not parentKey.GetSubKeyNames.Contains(keyAdrs) Then
                    Return Nothing
                End If

                Dim subKey = keyAdrs.Split("\").Last
                keyAdrs = keyAdrs.Replace("\" & subKey, String.Empty)
                ' rmvdPart is a field, cleared when a path is first asked for, and persists across
                ' the recursive calls, so a segment already recorded is not prepended again.
                If Not rmvdPart.Contains(subKey) Then
                    rmvdPart = "\" & subKey & rmvdPart
                End If

                Return OpenRegKey(keyAdrs, parentKey)
            Else
                If Not String.IsNullOrWhiteSpace(rmvdPart) Then
                    rmvdPart = rmvdPart.Replace("\" & keyAdrs, String.Empty)
                    rmvdPart = If(rmvdPart.StartsWith("\"), rmvdPart.Remove(0, 1), rmvdPart)
                    If Not rmvdPart.Equals(String.Empty) Then
                        ' The remainder is handed on and cleared, so it is applied only once.
                        Dim remainder As String = rmvdPart
                        rmvdPart = String.Empty
                        Return OpenRegKey(remainder, regBaseKey)
                    End If
                Else
                    Return regBaseKey
                End If
            End If
        Catch ex As Exception
            ' Any failure, such as being denied access, becomes Nothing. Callers then throw into
            ' their own Catch when they use the key.
            Return Nothing
        End Try
    End Function

    Private Sub FJalnoVikUpdate_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        strInsPath = InstallationPath
        ' An empty install path closes the form before any other check runs.
        If strInsPath = "" Then
            MsgBox("You must have JalnoVik CAD 2026 installed " & vbCrLf &
                   "on your system to uninstall JalnoVik CAD Vault.", MsgBoxStyle.Information + MsgBoxStyle.ApplicationModal, "Uninstall JalnoVik CAD Vault")
            Close()
            Exit Sub
        End If

        installRoot = strInsPath
        ' installRoot keeps the install root, while strInsPath now points at the bin folder used by
        ' UnInstallUpdate and CheckSPInstalled.
        strInsPath = strInsPath & "HyDraw Bin\"


        ' This must run before checkVault, because checkVault opens the key at Vaultadrs, which is
        ' set here.
        If Not CheckJalnovikLanguage() Then
            Me.Close()
            Exit Sub
        End If
        If checkVault() = False Then
            MsgBox("You must have JalnoVik CAD 2026 Vault 2026 Interface installed " & vbCrLf &
                      "on your system to uninstall JalnoVik CAD Vault.", MsgBoxStyle.Information + MsgBoxStyle.ApplicationModal, "Uninstall JalnoVik CAD Vault")
            Close()
            Exit Sub
        End If

        Label3.Visible = False
        Label1.Visible = True
        Label2.Visible = True


    End Sub

    ''' <summary>
    ''' A key that cannot be opened makes GetSubKeyNames throw, and the method returns False.
    ''' </summary>
    Private Function checkVault() As Boolean
        Try
            'Declare registry keys strings
            Dim JalnoVikVault As String = "HyDraw Vault"
            Dim VaultKey As RegistryKey = OpenRegKey(Vaultadrs)
            'Try and get vault key
            'use LINQ to check if "vault tab" exists
            Dim subkeys() As String = VaultKey.GetSubKeyNames

            Dim vaultExists As Boolean = subkeys.Contains(JalnoVikVault, StringComparer.OrdinalIgnoreCase)

            Return vaultExists
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the English check is made. The address fields are set only when it succeeds, and they
    ''' stay empty otherwise.
    ''' </summary>
    Private Function CheckJalnovikLanguage() As Boolean
        writeLog("Before CheckJalnovikLanguage function")
        Try
            If Not CheckJalnoVikEN() Then
                MsgBox("Unable to detect JalnoVik CAD English version.", MsgBoxStyle.ApplicationModal, "Uninstall JalnoVik CAD Vault")
                Return False

            End If

            Vaultadrs = vaultAdrs_EN
            keyAdrs = keyAdrs_EN
            SupportAdrs = SupportAdrs_EN
            Language = "en-US"

            Return True
        Catch ex As Exception
            writeLog(ex.StackTrace)
            Return False
        End Try
    End Function



    ''' <summary>
    ''' OpenExeConfiguration is given the dll path and reads the file at that path plus ".config".
    ''' The result is True only if the file exists and its ProductVersion setting contains SP1 in
    ''' any case. A missing setting throws, is caught, and returns False.
    ''' </summary>
    Public Function CheckSPInstalled() As Boolean
        writeLog("Before CheckSPInstalled function")
        Dim ProductVersion As String = ""
        Dim configFileName As String = strInsPath & "\JalnoVikCAD DataInterface.dll"
        Dim configFileNameWithoutExtension As String = configFileName
        Try
            'load config file
            Dim config As System.Configuration.Configuration = System.Configuration.ConfigurationManager.OpenExeConfiguration(configFileNameWithoutExtension)
            'construct application config file name via appending config to the dll
            configFileName = configFileNameWithoutExtension & ".config"
            'check for existence of config file
            If System.IO.File.Exists(configFileName) = False Then
                'no app config exists
                Return False
            End If

            'try and get product version key from app config file
            ProductVersion = config.AppSettings.Settings("ProductVersion").Value
            If ProductVersion.ToUpperInvariant.Contains("SP1") Then
                Return True
            End If
        Catch ex As System.Exception
            writeLog(ex.StackTrace)
        End Try
        writeLog("After CheckSPInstalled function")
        Return False
    End Function


    Private Function CheckJalnoVikEN() As Boolean
        Try
            ' Registry.GetValue returns the "" default when the value is missing and Nothing when
            ' the key is missing. In the second case Contains throws, and the method returns
            ' False.
            Dim value As String = My.Computer.Registry.GetValue(EnglishInstallationpath, "Language", "")
            If value.Contains("1033") Then
                Return True

            End If
        Catch ex As Exception
            Return False
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Follows the same pattern as CheckJalnoVikEN, reading its own path and looking for 1040 in
    ''' the Language value.
    ''' </summary>
    Private Function CheckJalnoVikIT() As Boolean
        Try
            Dim value As String = My.Computer.Registry.GetValue(ItalianInstallationpath, "Language", "")

            If value.Contains("1040") Then
                Return True

            End If
        Catch ex As Exception
            Return False
        End Try
        Return False
    End Function

End Class
