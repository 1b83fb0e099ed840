' A dialog window whose install button runs Kernal.Install synchronously, with no model or
' buttons, when Kernal.checkPro() returns True.
Imports System.Windows

Public Class PVCY
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Button_install(sender As Object, e As RoutedEventArgs)
        If Kernal.checkPro() Then
            Kernal.Install(Nothing, Nothing, Nothing)
        End If
    End Sub
    Private Sub Button_Close(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub
End Class
