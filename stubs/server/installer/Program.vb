' Stand-in for the Nexus installer (NexusSetup.exe) that the updater downloads, checks and starts.
' It installs nothing: it appends one line with its arguments to a record file, whose path comes
' from the NEXUS_INSTALLER_RECORD environment variable or is NexusSetup.record.txt beside itself.
Module Program
    Function Main(args As String()) As Integer
        Dim recordPath As String = Environment.GetEnvironmentVariable("NEXUS_INSTALLER_RECORD")
        If String.IsNullOrWhiteSpace(recordPath) Then
            recordPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "NexusSetup.record.txt")
        End If
        File.AppendAllText(recordPath, $"{DateTime.UtcNow:o} NexusSetup {String.Join(" ", args)}{Environment.NewLine}")
        Return 0
    End Function
End Module
