' Adds an extension that compares two Version values one component at a time.
Namespace Nexus
Module VersionExtensions
	<System.Runtime.CompilerServices.Extension>
	Public Function IsNewerThan(extVersion As Version, compareToVersion As Version) As Boolean
		If extVersion.Major > compareToVersion.Major Then
			Return True
		ElseIf extVersion.Major = compareToVersion.Major AndAlso
			   extVersion.Minor > compareToVersion.Minor Then
			Return True
		ElseIf extVersion.Major = compareToVersion.Major AndAlso
			   extVersion.Minor = compareToVersion.Minor AndAlso
			   extVersion.Build > compareToVersion.Build Then
			Return True
		ElseIf extVersion.Major = compareToVersion.Major AndAlso
			   extVersion.Minor = compareToVersion.Minor AndAlso
			   extVersion.Build = compareToVersion.Build AndAlso
			   extVersion.Revision > compareToVersion.Revision Then
			Return True
		End If

		' Equal versions give False, and an unset Build reads as -1, so 1.2.0 beats 1.2.
		Return False
	End Function
End Module
End Namespace
