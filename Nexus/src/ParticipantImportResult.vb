' Pairs a participant list with warning strings; both lists are Nothing until assigned.
Namespace Nexus
Public Class ParticipantImportResult
	Public Property Participants As List(Of Participant)

	Public Property Warnings As List(Of String)
End Class
End Namespace
