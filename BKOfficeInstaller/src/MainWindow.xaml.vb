' Drives the installer's main window: it binds a MainDesModel as DataContext, reads the registry
' to choose between install and update and to restore an earlier install folder, and hands
' installs and uninstalls to Kernal on a background task. The command-line switches /s and /u set
' Kernal.Jing, run Kernal.Install or Kernal.Uninstall, and end the process before the window is
' shown. The chosen folder is held in Kernal.AppPath, which both Window_Loaded and the folder
' picker overwrite.
Imports System.Windows
Imports System.Windows.Input

Public Class MainWindow
    Private ReadOnly _DesModel As MainDesModel

    Public Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
        _DesModel = New MainDesModel()
        DataContext = _DesModel
        ' Command() is the raw argument text, so only an exact "/s" or "/u" matches, and End stops
        ' the process at once.
        If Command() = "/s" Then
            Kernal.Jing = True
            Kernal.Install(Nothing, Nothing, Nothing)
            End
        End If
        If Command() = "/u" Then
            Kernal.Jing = True
            Kernal.Uninstall(Nothing, Nothing, Nothing)
            End
        End If
    End Sub

    Private Sub Exits(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub Button_Uninstall(sender As Object, e As RoutedEventArgs)
        If Kernal.checkPro() Then
            Task.Run(Sub() Kernal.Uninstall(Nothing, Nothing, Nothing))
        End If
    End Sub

    Private Sub Button_Install(sender As Object, e As RoutedEventArgs)
        If Kernal.checkPro() Then
            ' Both buttons are disabled before the background install, and Kernal.Install receives
            ' them along with the model; the uninstall path passes Nothing instead.
            InstallButton.IsEnabled = False
            UnInstallButton.IsEnabled = False
            Task.Run(Sub() Kernal.Install(_DesModel, InstallButton, UnInstallButton))
        End If
    End Sub
    Private Sub Button_ChangePath(sender As Object, e As RoutedEventArgs)
        Dim selectPath As System.Windows.Forms.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog()
        If selectPath.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Dim tmp As String = selectPath.SelectedPath
            ' A folder containing a space is refused before Kernal.AppPath is touched, so the
            ' previous path stays.
            If tmp.IndexOf(" ") >= 0 Then
                MsgBox("安装路径中不能包含空格，请重新选择！")
                Return
            End If
            Kernal.AppPath = tmp & "\BKOffice\"
            ' For a drive root, "C:\" gives "C:\\BKOffice\", which becomes "C:\BKOffice\"; the leading
            ' "\\" of a network share is kept.
            Kernal.AppPath = Kernal.AppPath.Substring(0, 2) & Kernal.AppPath.Substring(2).Replace("\\", "\")
            PathTextBox.Content = Kernal.AppPath
        End If
    End Sub
    Private Sub Window_MouseMove(sender As Object, e As MouseEventArgs)
        If e.LeftButton = MouseButtonState.Pressed Then
            DragMove()
        End If
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        Version.Content = Kernal.Version
        ' GetValue returns Nothing when the key or value is absent; an existing Word add-in entry
        ' relabels the install button as an update.
        If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Office\Word\Addins\BKOffice.Word", "FriendlyName", Nothing) IsNot Nothing Then
            InstallButton.Content = "更新"
        End If
        Dim installLocation As Object = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\BKOffice", "InstallLocation", Nothing)
        If installLocation IsNot Nothing Then
            Kernal.AppPath = CStr(installLocation)
        End If
        PathTextBox.Content = Kernal.AppPath
    End Sub

    Private Sub Label_MouseDown(sender As Object, e As MouseButtonEventArgs)
        Dim privacyWindow As PVCY = New PVCY()
        privacyWindow.ShowDialog()
    End Sub
End Class
