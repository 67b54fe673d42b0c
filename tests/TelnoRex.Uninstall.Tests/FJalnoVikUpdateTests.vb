''' <summary>
''' Drives the uninstaller's form as the program does, over an installation such as the installer
''' leaves: the registry written here, temp folders as install and support folders. What a test
''' overwrites is restored afterwards.
''' </summary>
Public Class FJalnoVikUpdateTests
    Implements IDisposable

    Private Const UninstallEntry As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{DF9C639D-B1BD-48BC-8997-5F9891BE9A76}"
    ''' <summary>
    ''' The registration that the installer writes; the uninstaller is expected to delete this whole
    ''' key.
    ''' </summary>
    Private Const VaultTab As String = "SOFTWARE\VEST\HyDraw\R2026\HyDraw-9101:409\Applications\HyDraw Vault"
    ''' <summary>
    ''' A second Applications key; the uninstaller clears its values but keeps the key.
    ''' </summary>
    Private Const VaultLoader As String = "SOFTWARE\VEST\HyDraw\R2026\HyDraw-9101:409\Applications\JalnoVikCAD VaultCommands"
    Private Const OtherProfile As String = "S-1-5-21-1004336348-1177238915-682003330-1001"
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' These are read before the constructor writes the keys, so Dispose's Restore puts back the
    ''' machine's own state.
    ''' </summary>
    Private ReadOnly savedKeys As List(Of Object())() = {Save(UninstallEntry), Save(VaultTab), Save(VaultLoader)}
    Private ReadOnly savedConfig As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")

    Public Sub New()
        ' The location ends with a separator, so the folder and file names can be appended
        ' directly, as the installer's InstallLocation allows.
        Dim location = Path.Combine(root, "CAD") & Path.DirectorySeparatorChar
        Directory.CreateDirectory(location & "HyDraw Bin")
        Using k = Registry.LocalMachine.CreateSubKey(UninstallEntry)
            k.SetValue("InstallLocation", location)
            k.SetValue("Language", 1033)
        End Using
        Using k = Registry.LocalMachine.CreateSubKey(VaultTab)
            k.SetValue("DESCRIPTION", "HyDraw Vault")
            k.SetValue("LOADCTRLS", 2)
            k.SetValue("LOADER", location & "HyDraw Bin\VaultCommands.dll")
            k.SetValue("MANAGED", 1)
        End Using
        ' The current user's AppData (Mono reads XDG_CONFIG_HOME) and a second profile's.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(root, "me"))
        ' The second profile's AppData points into root, so both users' cuix files are deleted
        ' along with root.
        Using k = Registry.Users.CreateSubKey(OtherProfile & "\Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders")
            k.SetValue("AppData", Path.Combine(root, "other"))
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Array.ForEach(savedKeys, AddressOf Restore)
        Registry.Users.DeleteSubKeyTree(OtherProfile, False)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", savedConfig)
        Directory.Delete(root, True)
    End Sub

    <Fact>
    Public Sub YesRemovesWhatTheInstallerAdded()
        Using k = Registry.LocalMachine.CreateSubKey(VaultLoader)
            k.SetValue("LOADER", "VaultCommands.dll")
        End Using
        ' One cuix for the current user, under XDG_CONFIG_HOME, and one for the other profile;
        ' both must be deleted.
        Dim cuix = {"me", "other"}.Select(Function(p) Path.Combine(root, p, "VEST", "HyDraw CAD 2026", "R2026", "enu", "Support", "HyDrawCADVault.cuix")).ToList()
        For Each f In cuix
            Directory.CreateDirectory(Path.GetDirectoryName(f))
            File.WriteAllText(f, "<CustomizationSection />")
        Next
        Using form As New FJalnoVikUpdate()
            Assert.Empty(Answer(Sub()
                                    form.Show()
                                    ' Next is the Yes choice that runs the uninstall.
                                    CType(form.Controls("BtnNxt"), Button).PerformClick()
                                End Sub))
            Assert.True(form.Controls("Label3").Visible)
            Assert.Equal("Finish", form.Controls("BtnFinish").Text)
        End Using
        Assert.Null(Registry.LocalMachine.OpenSubKey(VaultTab))
        ' If the key were deleted, OpenSubKey would return Nothing and this call would fail, so
        ' the key must survive with no values.
        Assert.Empty(Registry.LocalMachine.OpenSubKey(VaultLoader).GetValueNames())
        Assert.DoesNotContain(cuix, AddressOf File.Exists)
    End Sub

    <Fact>
    Public Sub NoClosesWithoutUninstalling()
        Using form As New FJalnoVikUpdate()
            Assert.Empty(Answer(Sub()
                                    form.Show()
                                    ' Finish clicked before any uninstall closes the form and
                                    ' leaves the registration in place.
                                    CType(form.Controls("BtnFinish"), Button).PerformClick()
                                End Sub))
            Assert.True(form.IsDisposed)
        End Using
        Assert.NotNull(Registry.LocalMachine.OpenSubKey(VaultTab))
    End Sub

    <Theory>
    <InlineData("InstallLocation", "", "You must have JalnoVik CAD 2026 installed")>
    <InlineData("Language", 1040, "Unable to detect JalnoVik CAD English version.")>
    <InlineData(Nothing, Nothing, "Vault 2026 Interface installed")>
    Public Sub LoadRefusesAndCloses(valueName As String, value As Object, message As String)
        If valueName Is Nothing Then
            ' Without False this throws if the key is absent, but the constructor has just created
            ' it; with no registration, Load refuses.
            Registry.LocalMachine.DeleteSubKeyTree(VaultTab)
        Else
            Using k = Registry.LocalMachine.OpenSubKey(UninstallEntry, True)
                k.SetValue(valueName, value)
            End Using
        End If
        Using form As New FJalnoVikUpdate()
            ' Show runs Load, which must show exactly one message and then dispose the form.
            Assert.Contains(message, Assert.Single(Answer(AddressOf form.Show)))
            Assert.True(form.IsDisposed)
        End Using
    End Sub
End Class
