' Registers each key-combination string in the shared Keys list with one shared HotkeyListener,
' and unregisters them by walking the same list again.
Imports WK.Libraries.HotkeyListenerNS

Public Class HotKeys
    Public Shared HotkeyListener As New HotkeyListener
    Public Shared Keys As New List(Of String) From {"Ctrl+Q", "Alt+F3", "Shift+F3", "Shift+Escape",
                                                    "Shift+PageUp", "Shift+PageDown",
                                                    "Shift+K", "Shift+L", "Shift+J",
                                                    "Shift+up", "Shift+down", "Alt+Q"}

    Public Shared Sub Reg()
        For Each item In Keys
            HotKeys.HotkeyListener.Add(New Hotkey(item))
        Next
    End Sub
    ''' <summary>
    ''' Keys is public and mutable, so any entry changed between Reg and ReMove changes which
    ''' hotkeys get removed.
    ''' </summary>
    Public Shared Sub ReMove()
        For Each item In Keys
            HotKeys.HotkeyListener.Remove(New Hotkey(item))
        Next
    End Sub
End Class
