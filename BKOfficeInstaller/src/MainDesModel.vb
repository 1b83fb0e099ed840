' Holds one bindable text value for the installer window; assigning LabelContent raises
' PropertyChanged so that bound WPF controls refresh.
Imports System.ComponentModel

Public Class MainDesModel
    Implements INotifyPropertyChanged

    Private _labelContent As String
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property LabelContent As String
        Get
            Return _labelContent
        End Get
        Set(value As String)
            ' Only real changes notify, and VB's string <> treats Nothing and "" as equal, so the
            ' constructor's empty assignment raises no event.
            If _labelContent <> value Then
                _labelContent = value
                OnPropertyChanged(NameOf(LabelContent))
            End If
        End Set
    End Property

    Public Sub New()
        LabelContent = ""
    End Sub

    Protected Overridable Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
