' Stand-in for the HotkeyListener package, which no registry here serves: only what JalneVel's
' HotKeys calls. One table for the whole process stands in for the system's global hotkeys.

''' <summary>
''' A hotkey such as "Ctrl+Q" or "Shift+PageUp": names as in Keys, "Ctrl" for Control, case
''' ignored. Two values made from the same text are equal.
''' </summary>
Public Class Hotkey
    Private ReadOnly value As Keys

    Public Sub New(text As String)
        For Each part In text.Split("+"c)
            If part.Equals("Ctrl", StringComparison.OrdinalIgnoreCase) Then part = "Control"
            value = value Or [Enum].Parse(GetType(Keys), part, True)
        Next
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        Return TypeOf obj Is Hotkey AndAlso DirectCast(obj, Hotkey).value = value
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return value
    End Function
End Class

Public Class HotkeyListener
    Private Shared ReadOnly Registered As New HashSet(Of Hotkey)

    ''' <summary>
    ''' Registers the hotkey; one already registered is refused, as the system refuses it.
    ''' </summary>
    Public Sub Add(hotkey As Hotkey)
        SyncLock Registered
            If Not Registered.Add(hotkey) Then Throw New InvalidOperationException("The hotkey is already registered.")
        End SyncLock
    End Sub

    Public Sub Remove(hotkey As Hotkey)
        SyncLock Registered
            Registered.Remove(hotkey)
        End SyncLock
    End Sub
End Class
