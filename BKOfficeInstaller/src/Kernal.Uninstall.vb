Partial Class Kernal
    ''' <summary>
    ''' The Start-menu shortcut that AddToStartMenu writes and Uninstall removes.
    ''' </summary>
    Private Shared Function StartMenuShortcut() As String
        ' Environment.SpecialFolder.Programs is the current user's Start-menu Programs folder, and
        ' the shortcut that is written and the one that is deleted both come from here.
        Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Programs), "不坑盒子.lnk")
    End Function

    ''' <summary>
    ''' Writes the uninstall entry; MainWindow's Window_Loaded reads InstallLocation back from it.
    ''' </summary>
    Friend Shared Sub AddUninstallRegistryKey()
        ShowDes("写入卸载信息")
        Try
            ' CreateSubKey opens the key when it already exists, so installing again overwrites
            ' these values in place, and a failure in any call below is reported as this one
            ' error.
            Dim UninstallKey = My.Computer.Registry.CurrentUser.CreateSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\BKOffice")
            UninstallKey.SetValue("DisplayName", "不坑盒子")
            UninstallKey.SetValue("DisplayVersion", Version)
            ' AppPath is joined by plain concatenation here and below, so it has to end with a
            ' path separator.
            UninstallKey.SetValue("DisplayIcon", AppPath & Files.Item("logo"))
            UninstallKey.SetValue("InstallLocation", AppPath)
            UninstallKey.SetValue("UninstallString", """" & System.Reflection.Assembly.GetExecutingAssembly().Location & """ /u")
        Catch ex As Exception
            Errors.Add("写入卸载信息失败")
        End Try
    End Sub

    ''' <summary>
    ''' Puts a shortcut to the released manual program into the user's Start-menu programs folder.
    ''' </summary>
    Friend Shared Sub AddToStartMenu()
        ShowDes("添加开始菜单快捷方式")
        Try
            ' First throws when no value of Files ends with "说明书.exe", and the Catch reports that
            ' as a shortcut failure.
            Dim props As New ShortcutProperties With {
                .TargetPath = AppPath & Files.Values.First(Function(f) f.EndsWith("说明书.exe")),
                .WorkingDirectory = AppPath,
                .IconLocation = AppPath & Files.Item("logo"),
                .Description = "不坑老师为大家开发制作的Office效率工具"
            }
            Dim shortcut = CreateObject("WScript.Shell").CreateShortcut(StartMenuShortcut())
            shortcut.TargetPath = props.TargetPath
            shortcut.WorkingDirectory = props.WorkingDirectory
            shortcut.IconLocation = props.IconLocation
            shortcut.Description = props.Description
            shortcut.Save()
        Catch ex As Exception
            Errors.Add("添加开始菜单快捷方式失败")
        End Try
    End Sub

    ''' <summary>
    ''' Undoes what Install did. With Jing nothing is shown; the buttons are not touched.
    ''' </summary>
    Friend Shared Sub Uninstall(Optional _DesModel As MainDesModel = Nothing, Optional InstallButton As Object = Nothing, Optional UnInstallButton As Object = Nothing)
        ' Errors is cleared first so the report at the end lists only this run's failures.
        Errors.Clear()
        If (_DesModel IsNot Nothing) Then DesModel = _DesModel

        ShowDes("反注册插件DLL")
        ' Unlike Install, Shell waits here: regasm still reads BKOffice.dll, which is deleted below.
        Shell("cmd /c C:\Windows\Microsoft.NET\Framework\v4.0.30319\regasm.exe /unregister """ & Kernal.AppPath & "BKOffice.dll""", AppWinStyle.Hide, True)
        Shell("cmd /c C:\Windows\Microsoft.NET\Framework64\v4.0.30319\regasm.exe /unregister """ & Kernal.AppPath & "BKOffice.dll""", AppWinStyle.Hide, True)

        ShowDes("删除插件注册表")
        Try
            ' Each add-in is removed under both LocalMachine and CurrentUser, but the whole loop
            ' shares one Try, so the first exception (for example, denied write access to
            ' LocalMachine) skips every remaining pair and records one error.
            For Each root In {My.Computer.Registry.LocalMachine, My.Computer.Registry.CurrentUser}
                For Each addin In {("Word", "WPS", "BKOffice.Word"), ("Excel", "ET", "BKOffice.Excel"), ("PowerPoint", "WPP", "BKOffice.PPT")}
                    ' The False arguments make an absent key tree or value no error, and ?. skips
                    ' the value when AddinsWL itself does not exist.
                    root.DeleteSubKeyTree("SOFTWARE\Microsoft\Office\" & addin.Item1 & "\Addins\" & addin.Item3, False)
                    root.OpenSubKey("SOFTWARE\Kingsoft\Office\" & addin.Item2 & "\AddinsWL", True)?.DeleteValue(addin.Item3, False)
                Next
            Next
        Catch ex As Exception
            Errors.Add("删除插件注册表失败")
        End Try

        ShowDes("卸载字体")
        UninstallFontSystem()
        UninstallFont()

        Repair.DeleteNetsh()

        ' Each file has its own Try, so one failure does not stop the rest, and File.Delete does
        ' not throw for a file already gone whose folder exists.
        For Each item In Files.Values
            ShowDes("删除：" & item)
            Try
                System.IO.File.Delete(AppPath & item)
            Catch ex As Exception
                Errors.Add("删除文件失败：" & item)
            End Try
        Next

        ShowDes("删除快捷方式和卸载信息")
        Try
            ' Both deletions share one Try, so if the shortcut cannot be deleted the uninstall
            ' entry is left in place.
            System.IO.File.Delete(StartMenuShortcut())
            My.Computer.Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\BKOffice", False)
        Catch ex As Exception
            Errors.Add("删除快捷方式和卸载信息失败")
        End Try

        ShowDes("卸载步骤完成！")
        If Not Jing Then
            If Errors.Count > 0 Then
                ' Errors are numbered from one, one per line: with errors "a" and "b" the list
                ' reads "1.a", newline, "2.b", newline.
                MsgBox("卸载的过程中出现错误，请检查后重试：" & vbCrLf & vbCrLf & String.Join("", Errors.Select(Function(item, i) (i + 1) & "." & item & vbCrLf)) & vbCrLf & "(如果文件删除失败，请以管理员方式运行安装包)")
            Else
                MsgBox("卸载完成！")
            End If
        End If
    End Sub
End Class
