' Holds one labeled field's value, its declared value type, a read-only flag, an optional
' validation function and an associated control.
Namespace Nexus
Public Class CustomField
    Public Property Label As String
    Public Enum ValueTypes
        [String]
        [Integer]
        [Single]
        [Boolean]
        [DateTime]
        [Timespan]
    End Enum
    Public Property ValueType As ValueTypes
    Public Property Value As Object
    Public Property [ReadOnly] As Boolean
    Public Property ValidationRule As Func(Of Object, Boolean)
    Public Property Control As Control

End Class
End Namespace
