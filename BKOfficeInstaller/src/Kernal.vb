' Installs the add-in: every embedded resource listed in Files is written under AppPath, the
' WebView2 runtime is installed if missing, the add-in DLL is registered for COM with regasm, the
' Office add-in and AddinsWL registry keys are written under both machine and user hives, and the
' two bundled fonts are reinstalled for the current user. Install drives this sequence. The
' helpers report problems by appending to the shared Errors list, which Install clears at the
' start and shows at the end. Progress text reaches the UI through ShowDes once a view model has
' been supplied. Setting Jing selects a quiet path that skips the runtime checks and dialogs and
' closes the application.
Imports System.Drawing.Text
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports System.IO
Imports System.Drawing
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Reflection.Emit
Imports System.Runtime.CompilerServices
Partial Class Kernal
    ''' <summary>
    ''' When True, Install skips the WebView2 and regasm checks, the button re-enabling and every
    ''' result dialog, and ends by shutting down the WPF application even if Errors is not empty.
    ''' </summary>
    Public Shared Jing As Boolean = False
    ''' <summary>
    ''' Ends with a backslash, so relative paths from Files and literal file names are appended by
    ''' plain string concatenation without Path.Combine.
    ''' </summary>
    Public Shared AppPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\不坑老师\不坑盒子2024\"
    Public Shared Version As String = "2024.1218"

    ' 引入字体资源
    <DllImport("gdi32.dll", EntryPoint:="AddFontResource", SetLastError:=True)>
    Private Shared Function AddFontResource(ByVal lpFileName As String) As Int32
    End Function
    ''' <summary>
    ''' Called before a font file is deleted, so that the session's font table no longer holds the
    ''' file open.
    ''' </summary>
    <DllImport("gdi32.dll", EntryPoint:="RemoveFontResource")>
    Private Shared Function RemoveFontResource(ByVal lpFileName As String) As Int32
    End Function
    <DllImport("kernel32.dll", EntryPoint:="CopyFile", SetLastError:=True)>
    Private Shared Function CopyFile(ByVal lpExistingFileName As String, ByVal lpNewFileName As String, ByVal bFailIfExists As Boolean) As Boolean
    End Function
    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Private Shared Function SendMessage(ByVal hWnd As Integer, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    End Function
    Private Const WM_FONTCHANGE As Integer = &H1D
    Private Const HWND_BROADCAST As Integer = &HFFFF

    ''' <summary>
    ''' Maps a resource name in My.Resources to the path, relative to AppPath, where ReleaseFile
    ''' writes it. Keys must be unique, because Dictionary.Add throws on a duplicate, and an
    ''' exception in the shared constructor makes every later use of the class fail with
    ''' TypeInitializationException.
    ''' </summary>
    Public Shared Files As New Dictionary(Of String, String)
    ''' <summary>
    ''' File names only; the same names are looked up in AppPath\fonts, the per-user font folder and
    ''' the system Fonts folder. They must match the file names of the two fonts\ entries in Files,
    ''' or AddFonts copies from a path that was never written.
    ''' </summary>
    Private Shared fonts As String() = {"不坑盒子.ttf", "人教拼音体.ttf"}


    '希望对于小白用户安装失败的解决率提升
    '失败原因1：用户没退出Word（已解决）
    '失败的原因2：没有安装Edge的运行时，导致软件无法启动（已解决）
    '失败的原因3：权限不足，无法安装和卸载（未知如何解决）

    Shared Sub New()
        ' Filled in the shared constructor, so the table is complete before Install or any other
        ' shared member can run ReleaseFile.
        Files.Add("logo", "logo.ico")
        Files.Add("_install", "_install.bat")
        Files.Add("_reg_machine", "_reg_machine.bat")
        Files.Add("_uninstall", "_uninstall.bat")
        Files.Add("_delete_edge_runtime", "_delete_edge_runtime.bat")
        Files.Add("AntdUI", "AntdUI.dll")
        Files.Add("JalneVel", "JalneVel.dll")
        Files.Add("BKGreen", "BKGreen.exe")
        Files.Add("BKOffice", "BKOffice.dll")
        Files.Add("BKOffice_dll", "BKOffice.dll.config")
        Files.Add("BKOfficeDNA_AddIn_packed", "BKOfficeDNA-AddIn-packed.xll")
        Files.Add("BKOfficeDNA_AddIn64_packed", "BKOfficeDNA-AddIn64-packed.xll")
        Files.Add("BKOfficeWPF", "BKOfficeWPF.exe")
        Files.Add("BKRemote2", "BKRemote2.exe")
        Files.Add("BKRemote2_exe", "BKRemote2.exe.config")
        Files.Add("BKSpotLight", "BKSpotLight.exe")
        Files.Add("BKWebView", "BKWebView.exe")
        Files.Add("DotNetZip", "DotNetZip.dll")
        Files.Add("Fleck", "Fleck.dll")
        Files.Add("HotkeyListener", "HotkeyListener.dll")
        Files.Add("libwebp_x64", "libwebp_x64.dll")
        Files.Add("libwebp_x86", "libwebp_x86.dll")
        Files.Add("Microsoft_Bcl_AsyncInterfaces", "Microsoft.Bcl.AsyncInterfaces.dll")
        Files.Add("Microsoft_CognitiveServices_Speech_csharp", "Microsoft.CognitiveServices.Speech.csharp.dll")
        ' Entries may name a subfolder such as x64\ or x86\; ReleaseFile creates any missing
        ' directory before writing, so nesting needs no extra setup.
        Files.Add("Microsoft_CognitiveServices_Speech_core", "x64\Microsoft.CognitiveServices.Speech.core.dll")
        Files.Add("Microsoft_CognitiveServices_Speech_extension_audio_sys", "x64\Microsoft.CognitiveServices.Speech.extension.audio.sys.dll")
        Files.Add("Microsoft_CognitiveServices_Speech_core_32", "x86\Microsoft.CognitiveServices.Speech.core.dll")
        Files.Add("Microsoft_CognitiveServices_Speech_extension_audio_sys_32", "x86\Microsoft.CognitiveServices.Speech.extension.audio.sys.dll")
        Files.Add("Microsoft_Extensions_DependencyInjection_Abstractions", "Microsoft.Extensions.DependencyInjection.Abstractions.dll")
        Files.Add("Microsoft_Extensions_DependencyInjection", "Microsoft.Extensions.DependencyInjection.dll")
        Files.Add("Microsoft_Extensions_Logging_Abstractions", "Microsoft.Extensions.Logging.Abstractions.dll")
        Files.Add("Microsoft_Extensions_Logging", "Microsoft.Extensions.Logging.dll")
        Files.Add("Microsoft_Web_WebView2_Core", "Microsoft.Web.WebView2.Core.dll")
        Files.Add("Microsoft_Web_WebView2_WinForms", "Microsoft.Web.WebView2.WinForms.dll")
        Files.Add("Microsoft_Web_WebView2_Wpf", "Microsoft.Web.WebView2.Wpf.dll")
        Files.Add("MicrosoftEdgeWebview2Setup", "MicrosoftEdgeWebview2Setup.exe")
        Files.Add("ndp48_web", "ndp48-web.exe")
        Files.Add("Newtonsoft_Json", "Newtonsoft.Json.dll")
        Files.Add("PdfSharp_Charting", "PdfSharp.Charting.dll")
        Files.Add("PdfSharp", "PdfSharp.dll")
        Files.Add("PdfSharp_Quality", "PdfSharp.Quality.dll")
        Files.Add("PdfSharp_Snippets", "PdfSharp.Snippets.dll")
        Files.Add("PdfSharp_System", "PdfSharp.System.dll")
        Files.Add("PdfSharp_WPFonts", "PdfSharp.WPFonts.dll")
        Files.Add("Prototype", "Prototype.pptx")
        Files.Add("System_Buffers", "System.Buffers.dll")
        Files.Add("System_Diagnostics_DiagnosticSource", "System.Diagnostics.DiagnosticSource.dll")
        Files.Add("System_Drawing_Common", "System.Drawing.Common.dll")
        Files.Add("System_Memory", "System.Memory.dll")
        Files.Add("System_Numerics_Vectors", "System.Numerics.Vectors.dll")
        Files.Add("System_Runtime_CompilerServices_Unsafe", "System.Runtime.CompilerServices.Unsafe.dll")
        Files.Add("System_Threading_Tasks_Extensions", "System.Threading.Tasks.Extensions.dll")
        Files.Add("System_ValueTuple", "System.ValueTuple.dll")
        Files.Add("template", "template.dotx")
        Files.Add("TencentCloudCommon", "TencentCloudCommon.dll")
        Files.Add("TencentCloudOcr", "TencentCloudOcr.dll")
        Files.Add("TencentCloudTmt", "TencentCloudTmt.dll")
        Files.Add("ticiqi", "ticiqi.exe")
        Files.Add("Yoko_Images_Webp", "Yoko.Images.Webp.dll")
        Files.Add("zxing", "zxing.dll")
        Files.Add("不坑盒子说明书", "不坑盒子说明书.exe")

        ' Each architecture's loader DLL gets its own runtimes folder, because the files share one
        ' name and would otherwise overwrite each other.
        Files.Add("WebView2Loader_arm64", "runtimes\win-arm64\native\WebView2Loader.dll")
        Files.Add("WebView2Loader_x64", "runtimes\win-x64\native\WebView2Loader.dll")
        Files.Add("WebView2Loader_x86", "runtimes\win-x86\native\WebView2Loader.dll")
        '语言包
        Files.Add("PdfSharp_Charting_resources", "de\PdfSharp.Charting.resources.dll")
        Files.Add("PdfSharp_resources", "de\PdfSharp.resources.dll")

        Files.Add("不坑老师", "不坑老师.cer")
        ' These two entries put the source files that AddFonts copies into AppPath\fonts\.
        Files.Add("不坑盒子", "fonts\不坑盒子.ttf")
        Files.Add("人教拼音体", "fonts\人教拼音体.ttf")
        Files.Add("JalneVel_resources_zh_CN", "zh_CN\JalneVel.resources.dll")
        Files.Add("JalneVel_resources_en", "en\JalneVel.resources.dll")
    End Sub
    ''' <summary>
    ''' Stays Nothing until Install receives a view model; until then ShowDes does nothing. A later
    ''' Install call without one keeps the earlier model.
    ''' </summary>
    Private Shared DesModel As MainDesModel = Nothing
    Public Shared Sub ShowDes(Str As String)
        ' Sets the label text directly from whatever thread calls ShowDes; nothing here marshals
        ' the call to the UI dispatcher.
        If (DesModel IsNot Nothing) Then DesModel.LabelContent = Str
    End Sub

    ''' <summary>
    ''' Collects messages from ReleaseFile, the registry block and AddFonts; Install clears it at
    ''' the start and lists the entries numbered from 1 if any remain.
    ''' </summary>
    Public Shared Errors As New List(Of String)

    ''' <summary>
    ''' Opens each subkey of the NDP key whose name starts with "v" and, one level below it, reads
    ''' every child's Version value, keeping the largest; it returns "" when none is found. The
    ''' values are compared as text, character by character, so "4.8.09032" wins over "4.0.30319"
    ''' because '8' sorts after '0'. A Version value stored directly on a "v" key itself is not
    ''' read.
    ''' </summary>
    Private Shared Function getNetFrameworkVersion()
        Dim registryKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP")
        Dim value = ""
        For Each subKeyName As String In registryKey.GetSubKeyNames
            If subKeyName.StartsWith("v") Then
                Dim subkey As RegistryKey = registryKey.OpenSubKey(subKeyName)
                If subkey.SubKeyCount > 0 Then
                    Dim subkeys = subkey.GetSubKeyNames
                    For Each k In subkeys
                        Dim ver = subkey.OpenSubKey(k).GetValue("Version", "")
                        If (ver > value) Then
                            value = ver
                        End If
                    Next
                End If
            End If
        Next
        Return value
    End Function

    ''' <summary>
    ''' Returns True when none of the six process names is running, or when the user confirms and
    ''' every matching process has been killed; it returns False only when the user cancels.
    ''' </summary>
    Friend Shared Function checkPro()
        Dim procnames = {"winword", "excel", "POWERPNT", "wps", "et", "wpp"}
        Dim cnt = 0
        For Each pname As String In procnames
            Dim p = Process.GetProcessesByName(pname)
            ' cnt is only a flag: it becomes 1 as soon as any of the names has a running process.
            If p.Length > 0 Then cnt = 1
        Next
        If (cnt > 0) Then
            If MessageBox.Show("Office或WPS还在运行，点【确定】将为你强制彻底退出Office和WPS全部窗口，请确保文件已经保存。", "重要提示", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
                For Each pname As String In procnames
                    For Each p As Process In Process.GetProcessesByName(pname)
                        ' Kill ends the process without asking it to save, which is why the dialog
                        ' above tells the user to save first. The 100 ms pause spaces out the
                        ' kills.
                        p.Kill()
                        Thread.Sleep(100)
                    Next
                Next
                Return True
            Else
                Return False
            End If
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' For each Files entry, loads the resource object, makes sure its folder exists, deletes any
    ''' old copy, then writes the object according to its runtime type: a String is written as GBK
    ''' text, an Icon through Icon.Save, and anything else is cast to Byte() and written raw. A
    ''' failure on one file adds an error naming it and the loop moves on to the next, so one locked
    ''' file does not stop the rest.
    ''' </summary>
    Private Shared Sub ReleaseFile()
        ' Keys are copied to a list first and then walked by index, in the order the dictionary
        ' returns them.
        Dim keys As List(Of String) = Files.Keys.ToList()
        For i As Integer = 0 To keys.Count - 1
            Dim key = keys(i)
            ShowDes("释放：" & Files.Item(key))
            Dim path = AppPath & Files.Item(key)
            ' GetObject returns Nothing for an unknown name. TypeName then gives "Nothing", the
            ' Byte() branch fails on bytes.Length, and the catch below records the file as failed.
            Dim o = My.Resources.ResourceManager.GetObject(key)

            Dim dirPath = System.IO.Path.GetDirectoryName(path)
            If Not Directory.Exists(dirPath) Then Directory.CreateDirectory(dirPath)


            ' 如果目标文件存在，先删除它
            If File.Exists(path) Then
                Try
                    File.Delete(path)
                Catch ex As Exception
                    Errors.Add("覆盖旧文件失败：" & Files.Item(key))
                    Continue For
                End Try
            End If

            Try
                If (TypeName(o) = "String") Then
                    ' Text resources such as the .bat scripts are stored as GBK bytes, not UTF-8,
                    ' so any Chinese characters in them take GBK code points on disk.
                    Dim sw = New StreamWriter(path, False, System.Text.Encoding.GetEncoding("GBK"))
                    sw.Write(o)
                    sw.Close()
                ElseIf (TypeName(o) = "Icon") Then
                    Using fs = New FileStream(path, FileMode.Create)
                        ' o is typed Object, so Save is bound at run time to Icon.Save(Stream);
                        ' this depends on late binding being allowed.
                        o.Save(fs)
                    End Using
                Else
                    Console.WriteLine(path)
                    Dim newfile As Stream = File.Create(path)
                    Dim bytes As Byte() = CType(o, Byte())
                    newfile.Write(bytes, 0, bytes.Length)
                    newfile.Close()
                End If
            Catch ex As Exception
                Errors.Add("覆盖旧文件失败：" & Files.Item(key))
                Continue For
            End Try

            ' Adds a short pause after each file; with about seventy entries this adds roughly
            ' three and a half seconds in total.
            Thread.Sleep(50)

        Next


    End Sub


    ''' <summary>
    ''' The order matters: files are released first, because the WebView2 setup program and
    ''' BKOffice.dll that the later steps use are among them. Old fonts are removed before AddFonts
    ''' so that the new copy does not land on a file that is still loaded. All three parameters are
    ''' optional, so a call with no buttons skips the re-enabling step.
    ''' </summary>
    Friend Shared Sub Install(Optional _DesModel As MainDesModel = Nothing, Optional InstallButton As Object = Nothing, Optional UnInstallButton As Object = Nothing)
        Errors.Clear()
        If (_DesModel IsNot Nothing) Then DesModel = _DesModel
        ShowDes("开始释放文件")
        ReleaseFile()

        If Not Jing Then
            ShowDes("检测 Edge Webview2 框架")

            ' Treats WebView2 as present when a "pv" value exists under the EdgeUpdate client key,
            ' in either the WOW6432Node view or the native view. Registry.GetValue returns Nothing
            ' when the key or the value is absent, so setup runs only when both lookups are
            ' Nothing.
            Dim ver1 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\Microsoft\EdgeUpdate\Clients\{F3017226-FE2A-4295-8BDF-00C3A9A7E4C5}", "pv", Nothing)
            Dim ver2 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\EdgeUpdate\Clients\{F3017226-FE2A-4295-8BDF-00C3A9A7E4C5}", "pv", Nothing)
            If ver1 Is Nothing And ver2 Is Nothing Then
                ShowDes("安装 Edge Webview2 框架")
                Dim process As Process = New Process
                process.StartInfo.FileName = Kernal.AppPath & "MicrosoftEdgeWebview2Setup.exe"
                process.StartInfo.UseShellExecute = False
                ' Waits for the setup program by polling HasExited in a tight loop, so the
                ' registration steps below never start while it is still running.
                process.Start()
                Do
                Loop Until process.HasExited 'True: Process has terminated.
            End If

            ' Only warns; installation continues whether or not either regasm.exe is found.
            If Not (File.Exists("C:\Windows\Microsoft.NET\Framework\v4.0.30319\regasm.exe") Or File.Exists("C:\Windows\Microsoft.NET\Framework64\v4.0.30319\regasm.exe")) Then
                MsgBox("你的系统好像无法注册插件，是不是用的精简版系统呢？很大可能安装不成功。")
            End If
        End If

        ShowDes("注册插件DLL")
        ' Runs both the 32-bit and the 64-bit regasm so that COM registration exists for either
        ' Office bitness; /codebase records the DLL's location under AppPath. Because Shell is
        ' called with Wait False, both calls return at once, and registration may still be running
        ' while the registry keys are written.
        Shell("cmd /c C:\Windows\Microsoft.NET\Framework\v4.0.30319\regasm.exe /codebase """ & Kernal.AppPath & "BKOffice.dll""", AppWinStyle.Hide, False)
        Shell("cmd /c C:\Windows\Microsoft.NET\Framework64\v4.0.30319\regasm.exe /codebase """ & Kernal.AppPath & "BKOffice.dll""", AppWinStyle.Hide, False)

        ' A single Try covers every add-in key. The first failure, for example an access error on
        ' LocalMachine without administrator rights, skips all the writes that follow and adds one
        ' generic error.
        Try
            ShowDes("写入Word插件注册表")
            ' Office finds a COM add-in by the ProgID used as the key name, so BKOffice.Word,
            ' BKOffice.Excel and BKOffice.PPT must match the ProgIDs that the regasm step
            ' registers.
            Dim WordKey = My.Computer.Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Office\Word\Addins\BKOffice.Word")
            WordKey.SetValue("FriendlyName", "不坑盒子")
            WordKey.SetValue("Description", "不坑老师为大家开发制作的Office效率工具")
            ' LoadBehavior 3 tells Office to load the add-in and to load it again at each startup.
            WordKey.SetValue("LoadBehavior", 3)
            WordKey.SetValue("CommandLineSafe", 1)
            Dim WordUserKey = My.Computer.Registry.CurrentUser.CreateSubKey("SOFTWARE\Microsoft\Office\Word\Addins\BKOffice.Word")
            WordUserKey.SetValue("FriendlyName", "不坑盒子")
            WordUserKey.SetValue("Description", "不坑老师为大家开发制作的Office效率工具")
            WordUserKey.SetValue("LoadBehavior", 3)
            WordUserKey.SetValue("CommandLineSafe", 1)
            ' Bits is written only under Word's CurrentUser key; the Excel and PowerPoint keys do
            ' not get it.
            WordUserKey.SetValue("Bits", 64)

            ' Each ProgID is added with an empty string value to the AddinsWL key of the matching
            ' application, under both LocalMachine and CurrentUser.
            My.Computer.Registry.LocalMachine.CreateSubKey("SOFTWARE\Kingsoft\Office\WPS\AddinsWL").SetValue("BKOffice.Word", "")
            My.Computer.Registry.CurrentUser.CreateSubKey("SOFTWARE\Kingsoft\Office\WPS\AddinsWL").SetValue("BKOffice.Word", "")

            ShowDes("写入Excel插件注册表")
            Dim ExcelKey = My.Computer.Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Office\Excel\Addins\BKOffice.Excel")
            ExcelKey.SetValue("FriendlyName", "不坑盒子")
            ExcelKey.SetValue("Description", "不坑老师为大家开发制作的Office效率工具")
            ExcelKey.SetValue("LoadBehavior", 3)
            ExcelKey.SetValue("CommandLineSafe", 1)
            Dim ExcelUserKey = My.Computer.Registry.CurrentUser.CreateSubKey("SOFTWARE\Microsoft\Office\Excel\Addins\BKOffice.Excel")
            ExcelUserKey.SetValue("FriendlyName", "不坑盒子")
            ExcelUserKey.SetValue("Description", "不坑老师为大家开发制作的Office效率工具")
            ExcelUserKey.SetValue("LoadBehavior", 3)
            ExcelUserKey.SetValue("CommandLineSafe", 1)

            My.Computer.Registry.LocalMachine.CreateSubKey("SOFTWARE\Kingsoft\Office\ET\AddinsWL").SetValue("BKOffice.Excel", "")
            My.Computer.Registry.CurrentUser.CreateSubKey("SOFTWARE\Kingsoft\Office\ET\AddinsWL").SetValue("BKOffice.Excel", "")

            ShowDes("写入PPT插件注册表")
            Dim PowerPointKey = My.Computer.Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Office\PowerPoint\Addins\BKOffice.PPT")
            PowerPointKey.SetValue("FriendlyName", "不坑盒子")
            PowerPointKey.SetValue("Description", "不坑老师为大家开发制作的Office效率工具")
            PowerPointKey.SetValue("LoadBehavior", 3)
            PowerPointKey.SetValue("CommandLineSafe", 1)
            Dim PowerPointUserKey = My.Computer.Registry.CurrentUser.CreateSubKey("SOFTWARE\Microsoft\Office\PowerPoint\Addins\BKOffice.PPT")
            PowerPointUserKey.SetValue("FriendlyName", "不坑盒子")
            PowerPointUserKey.SetValue("Description", "不坑老师为大家开发制作的Office效率工具")
            PowerPointUserKey.SetValue("LoadBehavior", 3)
            PowerPointUserKey.SetValue("CommandLineSafe", 1)

            Dim WppKey = My.Computer.Registry.LocalMachine.CreateSubKey("SOFTWARE\Kingsoft\Office\WPP\AddinsWL")
            WppKey.SetValue("BKOffice.PPT", "")
            WppKey = My.Computer.Registry.CurrentUser.CreateSubKey("SOFTWARE\Kingsoft\Office\WPP\AddinsWL")
            WppKey.SetValue("BKOffice.PPT", "")

        Catch ex As Exception
            Errors.Add("写关键注册表失败")
        End Try

        ' These calls sit outside the Try above, so they still run when the add-in registry writes
        ' failed.
        AddUninstallRegistryKey()
        AddToStartMenu()

        ShowDes("卸载字体")
        ' The system-wide copies and registry values are cleared first, then the per-user ones, so
        ' that neither old location keeps a file or value when AddFonts writes the new per-user
        ' copy.
        UninstallFontSystem()
        UninstallFont()

        ShowDes("安装字体")
        AddFonts()

        ShowDes("安装步骤完成！")

        ' Runs through the WPF dispatcher so it also works when Install is called off the UI
        ' thread. The buttons, when given, are late-bound and must expose IsEnabled; an install
        ' given none (the privacy window's) skips them.
        System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                  If Not Jing AndAlso InstallButton IsNot Nothing Then
                                                                      InstallButton.IsEnabled = True
                                                                      UnInstallButton.IsEnabled = True
                                                                  End If
                                                              End Sub)

        ' In quiet mode this whole reporting block is skipped, and the Else branch below shuts the
        ' application down.
        If Not Jing Then
            If Errors.Count > 0 Then
                Dim Str = "安装的过程中出现错误，请检查后重试：" & vbCrLf & vbCrLf
                Dim i = 1
                For Each item In Errors
                    Str &= i & "." & item & vbCrLf
                    i += 1
                Next
                MsgBox(Str & vbCrLf & "(如果文件覆盖失败，请以管理员方式运行安装包)")
                ' With errors, Install stops here: the application stays open and the success
                ' question is never shown.
                Exit Sub
            End If

            Dim Rslt = MessageBox.Show("安装完成! " & vbCr & vbCr & "请打开Office或WPS，看看功能区中是否有显示""不坑盒子""？" & vbCr & "- 如果有，表示安装完成，请点【是】，退出安装；" & vbCr & "- 如果没有，请点【否】，查看解决办法。" & vbCr & vbCr & "⚠" & ChrW(&HFE0F) & " WPS新版默认禁用插件，所以如果你用的是WPS，请一定要认真查看说明书中的解决办法！" _
                           , "不坑盒子", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

            If Rslt = DialogResult.Yes Then
                ' Yes shuts down the WPF application through its dispatcher; No opens the
                ' troubleshooting page with Process.Start, which hands the address to the default
                ' browser.
                System.Windows.Application.Current.Dispatcher.Invoke(Sub() System.Windows.Application.Current.Shutdown())

            ElseIf Rslt = DialogResult.No Then

                Process.Start("https://www.helpbox.example/%E5%85%A5%E9%97%A8/6.%E9%97%AE%E9%A2%98%E8%A7%A3%E5%86%B3.html#%E5%AE%89%E8%A3%85%E4%BA%86%E4%B8%8D%E6%98%BE%E7%A4%BA-%E6%88%96%E6%8F%92%E4%BB%B6%E7%AA%81%E7%84%B6%E6%B6%88%E5%A4%B1")
            End If
        Else
            System.Windows.Application.Current.Dispatcher.Invoke(Sub() System.Windows.Application.Current.Shutdown())
        End If
    End Sub

    ''' <summary>
    ''' Installs each bundled font for the current user only, with no administrator rights needed.
    ''' It copies the file into the per-user font folder, loads it for this session with
    ''' AddFontResource, and writes a CurrentUser Fonts value so the font is loaded again at later
    ''' logons. For 人教拼音体.ttf the value name is "人教拼音体 (TrueType)" and its data is the full
    ''' destination path.
    ''' </summary>
    Private Shared Sub AddFonts()
        Dim fontDirectory = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Microsoft\Windows\Fonts")
        If Not Directory.Exists(fontDirectory) Then Directory.CreateDirectory(fontDirectory)
        Try
            For Each font As String In fonts
                Dim sourcePath = AppPath & "fonts\" & font
                Dim fontDestination = Path.Combine(fontDirectory, font)
                If Not Directory.Exists(fontDirectory) Then Directory.CreateDirectory(fontDirectory)
                '首先删除已安装的
                If File.Exists(fontDestination) Then
                    ' The old copy is unloaded and given 100 ms before the delete, because a font
                    ' that is still loaded keeps its file locked.
                    RemoveFontResource(fontDestination)
                    Threading.Thread.Sleep(100)

                    Try
                        File.Delete(fontDestination)
                    Catch ex As Exception
                        Console.WriteLine("无法删除旧字体文件，可能需要重启应用程序")
                        Errors.Add($"旧{font}删除失败")
                    End Try
                End If
                Try
                    ' Copy overwrites, so it is still tried after a failed delete. If the old file
                    ' is still locked, the copy fails too and both errors are recorded.
                    System.IO.File.Copy(sourcePath, fontDestination, True)
                Catch ex As Exception
                    Console.WriteLine($"复制字体文件失败: {ex.Message}")
                    Errors.Add($"复制{font}失败")
                End Try
                ' 使用AddFontResource安装字体
                Dim result As Integer = AddFontResource(fontDestination)    '.ttf文件完整路径

                ' 打开注册表项
                Using fontsKey As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion\Fonts", True)
                    ' 如果注册表项为空（如Win10/11），则创建注册表字体项
                    If (fontsKey Is Nothing) Then
                        ' Creating the key through SOFTWARE opens any intermediate keys that
                        ' already exist and creates the missing ones.
                        Using software As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE", True)
                            Using microsoft As RegistryKey = software.CreateSubKey("Microsoft\Windows NT\CurrentVersion")
                                ' Inside this Using block, fonts names the registry key and hides
                                ' the shared fonts array. The loop above has already taken its
                                ' collection, so it is unaffected.
                                Using fonts As RegistryKey = microsoft.CreateSubKey("Fonts")
                                    ' 获取字体文件名（不带路径）
                                    Dim fontFileName As String = Path.GetFileNameWithoutExtension(font)
                                    fonts.SetValue(fontFileName & " (TrueType)", fontDestination)
                                End Using
                            End Using
                        End Using
                    Else
                        ' 获取字体文件名（不带路径）
                        Dim fontFileName As String = Path.GetFileNameWithoutExtension(font)
                        fontsKey.SetValue(fontFileName & " (TrueType)", fontDestination)
                    End If
                End Using

                ' 检查字体是否安装成功
                If result = 0 Then
                    ' AddFontResource returns the number of fonts it added, so 0 means failure;
                    ' the error code is available because the declaration sets SetLastError. The
                    ' registry value above has already been written by this point.
                    Errors.Add($"字体安装失败: {Marshal.GetLastWin32Error()}")
                End If

                ' 延时以确保系统稳定性
                Threading.Thread.Sleep(200) ' 200ms delay
            Next

        Catch ex As Exception
            ' An exception outside the inner Try blocks, for example from the registry, ends the
            ' loop, so the remaining fonts are not installed.
            Errors.Add("安装字体失败！")
        End Try
    End Sub

    ''' <summary>
    ''' Removes the fonts from the machine-wide Fonts folder and the LocalMachine Fonts key. The
    ''' value name here keeps the extension, as in "不坑盒子.ttf (TrueType)", unlike the extension-less
    ''' names that UninstallFont and AddFonts use. Any exception stops the loop for the remaining
    ''' fonts and is only written to the console, never to Errors.
    ''' </summary>
    Public Shared Sub UninstallFontSystem()
        Try
            Dim fontsDirectory As String = Environment.GetFolderPath(Environment.SpecialFolder.Fonts)

            For Each font As String In fonts
                Using fontsKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion\Fonts", True)
                    If fontsKey IsNot Nothing Then
                        ' Passing False makes DeleteValue do nothing, instead of throwing, when
                        ' the value is absent.
                        fontsKey.DeleteValue(font & " (TrueType)", False)
                    End If
                End Using

                ' 尝试删除字体文件，但应预期到可能失败
                Dim fontFilePath As String = Path.Combine(fontsDirectory, font)
                ' 删除字体文件之前必须先调用该方法，否则文件仍被占用
                RemoveFontResource(fontFilePath)
                If File.Exists(fontFilePath) Then
                    File.Delete(fontFilePath)
                End If

                Threading.Thread.Sleep(200) ' 200ms delay
            Next
        Catch ex As Exception
            Console.WriteLine($"卸载字体时出错: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Per-user counterpart of UninstallFontSystem: it unloads and deletes each file from the
    ''' per-user font folder, then deletes the CurrentUser value named without the extension,
    ''' matching what AddFonts writes. A failed value delete is ignored, but a failed file delete
    ''' ends the loop through the outer Catch.
    ''' </summary>
    Public Shared Sub UninstallFont()
        Try
            Dim fontsDirectory As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Microsoft\Windows\Fonts")

            For Each font As String In fonts
                ' 删除字体文件
                Dim fontFilePath As String = Path.Combine(fontsDirectory, font)
                ' 先卸载字体，释放文件
                RemoveFontResource(fontFilePath)
                If File.Exists(fontFilePath) Then
                    File.Delete(fontFilePath)
                End If

                ' Derived from the full path; it gives the same bare name that AddFonts derives
                ' from the file name, for example "不坑盒子".
                Dim fontName As String = Path.GetFileNameWithoutExtension(fontFilePath)

                ' 删除注册表中的字体条目
                Using fontsKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion\Fonts", True)
                    If fontsKey IsNot Nothing Then
                        Try
                            fontsKey.DeleteValue(fontName & " (TrueType)", False)
                        Catch ex As Exception
                        End Try
                    End If
                End Using

                Threading.Thread.Sleep(200) ' 200ms delay
            Next
        Catch ex As Exception
            Console.WriteLine($"卸载字体时出错: {ex.Message}")
        End Try
    End Sub


    '释放文件，cover表示覆盖已存在的文件
    Friend Shared Function release(obj As Object, dir As String, file As String, Optional cover As Boolean = True)
        ' Writes one resource object to dir + file, using the same type dispatch as ReleaseFile.
        ' With cover True any existing file is deleted first; with cover False an existing file is
        ' kept and its path returned unchanged. It returns the path after a successful write; on
        ' any exception it shows the exception text in a message box and returns "".
        Try
            If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
            ' Plain concatenation, so dir must end with a separator: "C:\x\" + "a.bat" gives
            ' "C:\x\a.bat", while "C:\x" + "a.bat" gives "C:\xa.bat".
            Dim path = dir + file

            If cover Then
                System.IO.File.Delete(path)
            ElseIf System.IO.File.Exists(path) Then
                Return path
            End If


            If Not System.IO.File.Exists(path) Then

                If (TypeName(obj) = "String") Then
                    Dim sw = New StreamWriter(path, False, System.Text.Encoding.GetEncoding("GBK"))

                    sw.Write(obj)
                    sw.Close()
                    Return path
                ElseIf (TypeName(obj) = "Icon") Then
                    Using fs = New FileStream(path, FileMode.Create)
                        obj.Save(fs)
                    End Using
                    Return path
                Else
                    Dim newfile As Stream = System.IO.File.Create(path)
                    Dim bytes As Byte() = CType(obj, Byte())
                    newfile.Write(bytes, 0, bytes.Length)
                    newfile.Close()
                    Return path
                End If

            End If

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

        ' Reached only after an exception, or when the file still exists after the delete branch.
        Return ""
    End Function

    ''' <summary>
    ''' Works only on an in-memory collection: it imports the certificates from the file, prints
    ''' each subject and validity range to the console, and clears the collection in Finally. No
    ''' X509Store is opened here, and errors are only printed, never added to Errors.
    ''' </summary>
    Private Shared Sub InstallCertificate(certPath As String)

        Dim installedCert As New X509Certificate2Collection()
        Try
            installedCert.Import(certPath)

            If installedCert IsNot Nothing AndAlso installedCert.Count > 0 Then
                Console.WriteLine("成功导入了 {0} 张证书", installedCert.Count)
                For Each cert In installedCert
                    Console.WriteLine($"Subject: {cert.Subject}")
                    Console.WriteLine($"Valid From: {cert.GetEffectiveDateString()} to {cert.GetExpirationDateString()}")
                Next
            Else
                Console.WriteLine("未能导入任何证书")
            End If

        Catch ex As Exception
            Console.WriteLine("发生错误: {0}", ex.Message)
        Finally
            installedCert?.Clear()
        End Try
    End Sub


    Private Sub CheckReg()
    End Sub

End Class
