' Wraps netsh.exe to add an inbound TCP firewall rule, reserve an HTTP URL for the current user,
' and delete a fixed set of named firewall rules, reporting each step through Kernal.ShowDes.
' Every call goes through RunCommand, which runs netsh without a window and returns its standard
' output.
Imports System.Diagnostics

Friend Class Repair
    Public Shared Function addFireWall(ruleName As String, port As String) As String
        Kernal.ShowDes($"添加防火墙规则：{ruleName}")
        Return RunCommand($"advfirewall firewall Add rule name=""{ruleName}"" dir=in protocol=tcp localport={port} action=allow")
    End Function
    Public Shared Function addUrlAcl(url As String) As String
        Kernal.ShowDes($"添加网络规则：{url}")
        Dim computer As String = Environment.MachineName
        Dim name As String = Environment.UserName
        ' The existing reservation is deleted first and its output ignored, so re-adding the same
        ' URL does not fail as a duplicate.
        RunCommand($"http delete urlacl url={url}")
        Return RunCommand($"http add urlacl url={url} user=""{computer}\{name}""")
    End Function
    Public Shared Sub DeleteNetsh()
        Dim netsh_list As List(Of String) = New List(Of String) From {
            "不坑遥控器网页控制面板",
            "不坑遥控器Socket",
            "不坑遥控器",
            "不坑说明书",
            "不坑盒子"
        }
        For Each ruleName As String In netsh_list
            Kernal.ShowDes($"删除防火墙规则：{ruleName}")
            RunCommand($"advfirewall firewall delete rule name=""{ruleName}"" ")
        Next
    End Sub
    Private Shared Function RunCommand(command As String) As String
        Dim psi As ProcessStartInfo = New ProcessStartInfo("netsh.exe") With {
            .Arguments = command,
            .RedirectStandardOutput = True,
            .UseShellExecute = False,
            .CreateNoWindow = True
        }
        Using proc As Process = New Process With {
            .StartInfo = psi
        }
            proc.Start()
            ' Output is read fully before WaitForExit, so a full pipe buffer cannot block netsh
            ' while this method waits for it.
            Dim output As String = proc.StandardOutput.ReadToEnd()
            proc.WaitForExit()
            Return output
        End Using
    End Function
End Class
