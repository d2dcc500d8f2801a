' Holds one glossary term: its canonical spelling, free-text notes, an active flag, and lists of
' common misspellings and aliases. The class raises PropertyChanged so that bound UI controls
' refresh when a property is set.
Namespace Nexus
Public Class GlossaryEntry
    Implements System.ComponentModel.INotifyPropertyChanged

    Private _canonical As String
    Private _notes As String = ""
    Private _active As Boolean = True
    Private _misspellings As New List(Of String)
    Private _aliases As New List(Of String)
    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Property Canonical As String
        Get
            Return _canonical
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing as equal to "", so changing Nothing to "" raises
            ' no event.
            If value <> _canonical Then
                _canonical = value
                OnPropertyChanged("Canonical")
            End If
        End Set
    End Property

    Public Property Notes As String
        Get
            Return _notes
        End Get
        Set(value As String)
            If value <> _notes Then
                _notes = value
                OnPropertyChanged("Notes")
            End If
        End Set
    End Property

    Public Property Active As Boolean
        Get
            Return _active
        End Get
        Set(value As Boolean)
            If value <> _active Then
                _active = value
                OnPropertyChanged("Active")
                ' ToString depends on Active, so listeners that show the ToString text are told to
                ' refresh it as well.
                OnPropertyChanged("ToString")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Adding or removing items in the returned list raises no event. Only replacing the whole list
    ''' does, and that setter raises the event even when the same list is assigned again.
    ''' </summary>
    Public Property CommonMisspellings As List(Of String)
        Get
            Return _misspellings
        End Get
        Set(value As List(Of String))
            _misspellings = value
            OnPropertyChanged("CommonMisspellings")
        End Set
    End Property

    Public Property Aliases As List(Of String)
        Get
            Return _aliases
        End Get
        Set(value As List(Of String))
            _aliases = value
            OnPropertyChanged("Aliases")
        End Set
    End Property

    Public Overrides Function ToString() As String
        If Not Active Then
            ' An entry with Canonical "Foo" and Active False shows as "Foo (inactive)".
            Return $"{Canonical} (inactive)"
        Else
            Return Canonical
        End If
    End Function

    Protected Sub OnPropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
    End Sub

End Class
End Namespace
