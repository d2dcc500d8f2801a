' Attribute for properties that carries a label, a sort order, a required flag and an optional
' token name. Only the label must be given; order defaults to 0, required to True and the token to
' Nothing.
Namespace Nexus
<AttributeUsage(AttributeTargets.Property)>
Public Class PromptMetadataAttribute
    Inherits Attribute
    Public ReadOnly Property Label As String
    Public ReadOnly Property Required As Boolean
    Public ReadOnly Property RequiresToken As String
    Public ReadOnly Property Order As Integer

    Public Sub New(label As String,
                   Optional order As Integer = 0,
                   Optional required As Boolean = True,
                   Optional requiresToken As String = Nothing)
        Me.Label = label
        Me.Order = order
        Me.Required = required
        Me.RequiresToken = requiresToken
    End Sub
End Class
End Namespace
