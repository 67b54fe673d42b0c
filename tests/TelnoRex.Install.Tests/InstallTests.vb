<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The update installer run through its form against a temp installation registered in place of the
''' CAD stand-in's, with a test package laid where the program reads it.
''' </summary>
Public Class InstallTests
    Implements IDisposable

    ''' <summary>
    ''' Uninstall entry that the form reads for InstallLocation and Language; Register rewrites it,
    ''' and the tests compare paths built from its InstallLocation.
    ''' </summary>
    Const Uninstall = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{DF9C639D-B1BD-48BC-8997-5F9891BE9A76}"
    Const Vault = "SOFTWARE\VEST\HyDraw\R2026\HyDraw-9101:409"
    Const Sid = "S-1-5-21-1-2-3-9101"
    Const Support = "/VEST/HyDraw CAD 2026/R2026/enu/Support/"
    ''' <summary>
    ''' Field initializers run before the body of Sub New, so these snapshots hold the registry as
    ''' it was before the constructor changed it, and Dispose restores them.
    ''' </summary>
    Private ReadOnly savedUninstall As List(Of Object()) = Save(Uninstall), savedVault As List(Of Object()) = Save(Vault)
    ''' <summary>
    ''' A random folder under the temp path gives each test instance its own installation, which
    ''' Dispose deletes whole.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)
    Private ReadOnly install As String = root & "/cad/"
    ''' <summary>
    ''' The package folder sits beside the assembly that holds FHyDrawUpdate, outside root, so
    ''' Dispose deletes it separately.
    ''' </summary>
    Private ReadOnly package As String = Path.GetDirectoryName(GetType(TelnoRex.FHyDrawUpdate).Assembly.Location) & "/UpdatedFiles"
    Private ReadOnly userCui As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & Support & "TestVault.cuix"
    ''' <summary>
    ''' Every form that Run creates is kept here so Dispose can dispose it, including forms that
    ''' Load already closed.
    ''' </summary>
    Private ReadOnly forms As New List(Of Form)

    Sub New()
        ' The en-US folder must exist for the resources file to copy; SecondRun deletes it to make
        ' that copy fail.
        Directory.CreateDirectory(install & "HyDraw Bin/en-US")
        ' Base.dll holds "old" in the installation and "new" in the package, so a test can tell
        ' whether it was overwritten and whether the backup kept the old copy.
        Put(install & "Base.dll", "old")
        Put(package & "/HyDrawCAD/Base.dll", "new")
        Put(package & "/HyDrawBin/VaultCommands.dll", "bin")
        Put(package & "/HyDrawBin/en-US/VaultCommands.resources.dll", "res")
        Put(package & "/CUI/TestVault.cuix", "cui")
        ' Removes any registration left from an earlier run, so AssertRegistered only passes if
        ' this run wrote it; False means no error when it is absent.
        Registry.LocalMachine.DeleteSubKeyTree(Vault & "\Applications\HyDraw Vault", False)
        ' The vault key that a CAD installation leaves.
        Registry.LocalMachine.CreateSubKey(Vault & "\Applications").Close()
        ' Registers install with language 1033, the pair that Next_InstallsUpdate shows Load
        ' accepting.
        Register(install, 1033)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        forms.ForEach(Sub(f) f.Dispose())
        Restore(savedUninstall)
        Restore(savedVault)
        Registry.Users.DeleteSubKeyTree(Sid, False)
        Directory.Delete(root, True)
        ' The package folder is refilled by the next constructor, so deleting it does not affect
        ' later tests.
        Directory.Delete(package, True)
        File.Delete(userCui)
    End Sub

    Shared Sub Register(location As String, language As Integer)
        Using key = Registry.LocalMachine.CreateSubKey(Uninstall)
            ' DeleteValue fails when the value is absent, but the constructor has always set
            ' InstallLocation before a test calls this with Nothing.
            If location Is Nothing Then key.DeleteValue("InstallLocation") Else key.SetValue("InstallLocation", location)
            key.SetValue("Language", language, RegistryValueKind.DWord)
        End Using
    End Sub

    Shared Sub Put(target As String, text As String)
        Directory.CreateDirectory(Path.GetDirectoryName(target))
        File.WriteAllText(target, text)
    End Sub

    ''' <summary>Shows the form as the program does, so Load runs, then clicks Next if Load left it open.</summary>
    Function Run(Optional clickNext As Boolean = True) As Form
        Dim form As New TelnoRex.FHyDrawUpdate
        forms.Add(form)
        form.Show()
        ' Load may close the form; when it does, Visible is False and Next is not clicked.
        If clickNext AndAlso form.Visible Then DirectCast(form.Controls("BtnNxt"), Button).PerformClick()
        Return form
    End Function

    Sub AssertRegistered()
        Using key = Registry.LocalMachine.OpenSubKey(Vault & "\Applications\HyDraw Vault")
            Assert.Equal("HyDraw Vault", key.GetValue("DESCRIPTION"))
            ' LOADCTRLS is read back as an Integer, so DirectCast works only if the installer
            ' stored it as a DWord.
            Assert.Equal(2, DirectCast(key.GetValue("LOADCTRLS"), Integer))
            ' install ends in "/", so the expected LOADER mixes separators in the way the
            ' installer builds it.
            Assert.Equal(install & "HyDraw Bin\VaultCommands.dll", key.GetValue("LOADER"))
            Assert.Equal(1, DirectCast(key.GetValue("MANAGED"), Integer))
        End Using
    End Sub

    <Fact>
    Public Sub Next_InstallsUpdate()
        Dim other = root & "/user"
        Directory.CreateDirectory(other & Support)
        ' A second profile whose AppData is under root; the test expects the installer to copy the
        ' cuix into that profile too.
        Using key = Registry.Users.CreateSubKey(Sid & "\Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders")
            key.SetValue("AppData", other)
        End Using
        Dim form As Form = Nothing
        ' An empty list means the run showed no message box.
        Assert.Empty(Answer(Sub() form = Run()))
        Assert.Equal("new", File.ReadAllText(install & "Base.dll"))
        Assert.Equal("old", File.ReadAllText(install & "VaultBackup/Base.dll"))
        Assert.Equal("bin", File.ReadAllText(install & "HyDraw Bin/VaultCommands.dll"))
        Assert.Equal("res", File.ReadAllText(install & "HyDraw Bin/en-US/VaultCommands.resources.dll"))
        Assert.Equal("cui", File.ReadAllText(other & Support & "TestVault.cuix"))
        ' The current user's copy is expected exactly when that user's Support folder already
        ' exists, because the test does not create it.
        Assert.Equal(Directory.Exists(Path.GetDirectoryName(userCui)), File.Exists(userCui))
        AssertRegistered()
        Assert.True(form.Controls("Label3").Visible)
        Assert.Equal("Finish", form.Controls("BtnFinish").Text)
    End Sub

    ''' <summary>A failed step leaves Next enabled; each retry after the user mends the cause goes on from there.</summary>
    <Fact>
    Public Sub SecondRun_KeepsBackupAndRetriesFailedCopyAndRegistration()
        Answer(Sub() Run())
        Put(package & "/HyDrawCAD/Base.dll", "newer")
        ' The whole vault key goes, so once copying succeeds, registration fails because
        ' Applications is missing.
        Registry.LocalMachine.DeleteSubKeyTree(Vault, False)
        ' Without this folder the resources copy fails after Base.dll has already been replaced,
        ' as the next checks show.
        Directory.Delete(install & "HyDraw Bin/en-US", True)
        Dim form As Form = Nothing
        Assert.Equal({"Unable to copy files. Close HyDraw CAD 2026 and try again."}, Answer(Sub() form = Run()))
        Assert.Equal("newer", File.ReadAllText(install & "Base.dll"))
        ' The backup still holds "old", so a second run does not overwrite an existing backup with
        ' the current file.
        Assert.Equal("old", File.ReadAllText(install & "VaultBackup/Base.dll"))
        Dim nextButton = DirectCast(form.Controls("BtnNxt"), Button)
        Directory.CreateDirectory(install & "HyDraw Bin/en-US")
        ' Next is clicked again on the same form, so the retry starts from the registration step
        ' now that the copy can succeed.
        Assert.Equal({"Unable to modify registry. Please try again."}, Answer(AddressOf nextButton.PerformClick))
        Assert.Equal("res", File.ReadAllText(install & "HyDraw Bin/en-US/VaultCommands.resources.dll"))
        Assert.False(form.Controls("Label3").Visible)
        ' A failed registration must not leave a HyDraw Vault key anywhere under SOFTWARE\VEST.
        Assert.DoesNotContain(Save("SOFTWARE\VEST"), Function(e) e(0).EndsWith("\HyDraw Vault", StringComparison.OrdinalIgnoreCase))
        Registry.LocalMachine.CreateSubKey(Vault & "\Applications").Close()
        Assert.Empty(Answer(AddressOf nextButton.PerformClick))
        AssertRegistered()
        Assert.True(form.Controls("Label3").Visible)
    End Sub

    <Theory>
    <InlineData(False, 1033, "You must have HyDraw CAD 2026 installed")>
    <InlineData(True, 1040, "Unable to detect HyDraw CAD English version.")>
    Public Sub Load_RefusesAndCloses(installed As Boolean, language As Integer, message As String)
        Register(If(installed, install, Nothing), language)
        Dim form As Form = Nothing
        ' Run(False) is used because Load closes the form; Assert.Single requires exactly one
        ' message, and StartsWith allows trailing text.
        Assert.StartsWith(message, Assert.Single(Answer(Sub() form = Run(False))))
        Assert.False(form.Visible)
    End Sub

    <Theory>
    <InlineData("2026 sP1", True)>
    <InlineData("2026", False)>
    <InlineData(Nothing, False)>
    Public Sub CheckSPInstalled_ReadsProductVersion(version As String, expected As Boolean)
        ' OpenExeConfiguration throws unless the library itself exists, as it does in a CAD installation.
        Put(install & "HyDraw Bin/HyDrawCAD DataInterface.dll", "")
        ' With version Nothing no config file is written, and CheckSPInstalled must return False.
        If version IsNot Nothing Then Put(install & "HyDraw Bin/HyDrawCAD DataInterface.dll.config",
            "<configuration><appSettings><add key=""ProductVersion"" value=""" & version & """/></appSettings></configuration>")
        ' "2026 sP1" counts as installed and a plain "2026" does not.
        Assert.Equal(expected, DirectCast(Run(False), TelnoRex.FHyDrawUpdate).CheckSPInstalled())
    End Sub
End Class
