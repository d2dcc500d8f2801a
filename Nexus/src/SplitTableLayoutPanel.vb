Namespace Nexus
''' <summary>
''' The grid a project tab's layout is built from. Its own type marks it, so the searches through a
''' tab's controls can tell the layout apart from other panels.
''' </summary>
Public Class SplitTableLayoutPanel
    Inherits TableLayoutPanel
End Class
End Namespace
