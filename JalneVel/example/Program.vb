''' <summary>
''' Registers and then removes the HotKeys set, each time using IsFree to probe whether Alt+Q can
''' still be added to HotKeys.HotkeyListener.
''' </summary>
Module Program
    Sub Main()
        HotKeys.Reg()
        Console.WriteLine("After HotKeys.Reg: Alt+Q is " & If(IsFree("Alt+Q"), "free", "taken"))
        HotKeys.ReMove()
        Console.WriteLine("After HotKeys.ReMove: Alt+Q is " & If(IsFree("Alt+Q"), "free", "taken"))
    End Sub

    Function IsFree(key As String) As Boolean
        Try
            HotKeys.HotkeyListener.Add(New Hotkey(key))
        Catch ex As InvalidOperationException
            Return False
        End Try
        ' Reached only after a successful Add, so a key held by Reg is never removed here.
        HotKeys.HotkeyListener.Remove(New Hotkey(key))
        Return True
    End Function
End Module
