' Describes a named layout as an ordered list of typed sections, each with free-form metadata.
Namespace Nexus
Public Class ProjectLayout
    ''' <summary>
    ''' Section is a Structure, so an item read from Sections is a copy; to change a field, take the
    ''' item, edit it and store it back in the list.
    ''' </summary>
    Public Structure Section
        Public Name As String
        Public Type As SectionType
        Public Metadata As Dictionary(Of String, Object)
    End Structure

    Public Enum SectionType
        Information
        SpellingList
        DocumentLibrary
        AVLibrary
        GenericList
        GenericLibrary
    End Enum

    Public Property LayoutName As String
    Public Property Sections As List(Of Section)
End Class
End Namespace
