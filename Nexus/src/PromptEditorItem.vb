' Represents one editable prompt field and raises PropertyChanged only when its Value text
' changes, so bound views can refresh; Key, Label, Required and RequiresToken change without
' notification.
Imports System.ComponentModel

Namespace Nexus
Public Class PromptEditorItem
    Implements INotifyPropertyChanged

    Private _value As String

    Public Property Key As String
    Public Property Label As String
    Public Property Required As Boolean
    Public Property RequiresToken As String
    Public Property Value As String
        Get
            Return _value
        End Get
        Set(newValue As String)
            ' Skips unchanged values; VB string equality treats Nothing and empty as equal, so
            ' switching between them raises no event.
            If _value = newValue Then Return

            _value = newValue
            OnPropertyChanged("Value")
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return Label
    End Function
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub OnPropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub
End Class
End Namespace
