' Plain data holder for shortcut settings, with no behavior or validation of its own.
Imports System.Windows

Public Class ShortcutProperties
    Public Property TargetPath As String
    Public Property WorkingDirectory As String
    Public Property Description As String
    Public Property IconLocation As String
    Public Property StartIn As String
    Public Property ShortcutName As String
End Class
