''' <summary>
''' Tests the installer steps in Kernal against a new random AppPath with Jing set, so Uninstall
''' shows no message box. xUnit builds the class anew for each test, so every Fact starts with its
''' own path and an empty Errors. The steps report failures through Kernal.Errors instead of
''' throwing, so the tests assert that this list is empty as well as checking results.
''' </summary>
Public Class InstallerTests
    Private Const UninstallKey = "HKEY_CURRENT_USER\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\BKOffice"

    Public Sub New()
        ' The trailing "\" is added because Kernal joins AppPath and file names by concatenation,
        ' and the folder itself is not created here.
        Kernal.AppPath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & "\"
        Kernal.Jing = True
        Kernal.Errors.Clear()
    End Sub

    <Fact>
    Public Sub EveryFileResolvesToAResourceThatReleaseFileWrites()
        For Each key In Kernal.Files.Keys
            ' A missing resource gives Nothing, whose TypeName is "Nothing", so the assertion
            ' fails for any key without an entry.
            Assert.Contains(TypeName(BKOfficeInstaller.My.Resources.ResourceManager.GetObject(key)), {"String", "Icon", "Byte()"})
        Next
    End Sub

    <Fact>
    Public Sub UninstallEntryHoldsTheInstallLocationThatTheWindowReads()
        Kernal.AddUninstallRegistryKey()
        Assert.Equal(Kernal.AppPath, My.Computer.Registry.GetValue(UninstallKey, "InstallLocation", Nothing))
        Assert.EndsWith(" /u", My.Computer.Registry.GetValue(UninstallKey, "UninstallString", Nothing))
    End Sub

    ''' <summary>
    ''' Takes the place of the Windows Script Host's WScript.Shell, which CreateObject finds by ProgId.
    ''' </summary>
    <ProgId("WScript.Shell")>
    Public Class FakeScriptShell
        ''' <summary>
        ''' Shared, so the test can read the last saved shortcut after AddToStartMenu returns.
        ''' </summary>
        Public Shared Saved As FakeShortcut
        Public Function CreateShortcut(path As String) As Object
            Return New FakeShortcut
        End Function
    End Class

    Public Class FakeShortcut
        Public TargetPath, WorkingDirectory, IconLocation, Description As String
        Public Sub Save()
            FakeScriptShell.Saved = Me
        End Sub
    End Class

    <Fact>
    Public Sub StartMenuShortcutStartsTheManualInTheInstallFolder()
        Kernal.AddToStartMenu()
        Assert.Empty(Kernal.Errors)
        Assert.Equal(Kernal.AppPath & "不坑盒子说明书.exe", FakeScriptShell.Saved.TargetPath)
        Assert.Equal(Kernal.AppPath, FakeScriptShell.Saved.WorkingDirectory)
    End Sub

    <Fact>
    Public Sub UninstallRemovesTheFilesAddinKeysAndUninstallEntry()
        ' cmd and netsh are Windows programs: do-nothing scripts take their place on PATH.
        Dim bin = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(bin)
        For Each name In {"cmd", "netsh.exe"}
            File.WriteAllText(Path.Combine(bin, name), "#!/bin/sh" & vbLf)
            Process.Start("chmod", "+x " & Path.Combine(bin, name)).WaitForExit()
        Next
        ' Prepending with the ":" separator makes these scripts found before any other cmd or
        ' netsh.
        Environment.SetEnvironmentVariable("PATH", bin & ":" & Environment.GetEnvironmentVariable("PATH"))
        For Each item In Kernal.Files.Values
            ' Creating each file's folder also creates AppPath itself, which the constructor
            ' leaves absent.
            Directory.CreateDirectory(Path.GetDirectoryName(Kernal.AppPath & item))
            File.WriteAllText(Kernal.AppPath & item, "")
        Next
        My.Computer.Registry.CurrentUser.CreateSubKey("SOFTWARE\Microsoft\Office\Word\Addins\BKOffice.Word").SetValue("FriendlyName", "不坑盒子")
        My.Computer.Registry.CurrentUser.CreateSubKey("SOFTWARE\Kingsoft\Office\WPS\AddinsWL").SetValue("BKOffice.Word", "")
        Kernal.AddUninstallRegistryKey()
        Dim model As New MainDesModel

        Kernal.Uninstall(model)

        Assert.Empty(Kernal.Errors)
        ' The last message Uninstall shows is expected on the model passed in.
        Assert.Equal("卸载步骤完成！", model.LabelContent)
        Assert.All(Kernal.Files.Values, Sub(item) Assert.False(File.Exists(Kernal.AppPath & item)))
        Assert.Null(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SOFTWARE\Microsoft\Office\Word\Addins\BKOffice.Word", "FriendlyName", Nothing))
        Assert.Null(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SOFTWARE\Kingsoft\Office\WPS\AddinsWL", "BKOffice.Word", Nothing))
        Assert.Null(My.Computer.Registry.GetValue(UninstallKey, "InstallLocation", Nothing))
    End Sub
End Class
