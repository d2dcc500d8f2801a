Namespace Nexus.CompactView
''' <summary>
''' How the Compact job list groups its projects: by client name or by due date.
''' </summary>
Public Enum GroupByCriteria
    Client = 0
    DueDate = 1
End Enum
End Namespace
