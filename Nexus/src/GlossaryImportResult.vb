' Carries imported glossary entries alongside warning messages gathered during the import.
Namespace Nexus
Public Class GlossaryImportResult
    Public Property Entries As New List(Of GlossaryEntry)
    Public Property Warnings As New List(Of String)
End Class
End Namespace
