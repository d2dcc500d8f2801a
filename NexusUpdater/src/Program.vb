' Downloads an installer from a URL given on the command line, checks its SHA-256 against an
' expected hash, and launches it silently. Main writes a start line to a log in the temp folder,
' then blocks on MainAsync. MainAsync parses and validates the arguments, downloads, verifies,
' tells a separate UI process over a named pipe to close, and starts the installer. Each failure
' writes an error to stderr and ends the process with its own exit code.
Imports System.IO
Imports System.IO.Pipes
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text

Module Program

    ''' <summary>
    ''' Set only during argument parsing; after that it is only required to be non-blank and
    ''' printed.
    ''' </summary>
    Private nexusExePath As String = Nothing

    Private logPath As String = Path.Combine(Path.GetTempPath(), "NexusUpdater.log")

    Sub Main(args As String())
        Directory.CreateDirectory(Path.GetDirectoryName(logPath))
        File.AppendAllText(logPath, $"{DateTime.Now:HH:mm:ss} - Updater started{Environment.NewLine}")
        ' Blocks the synchronous entry point until the whole async update flow finishes.
        MainAsync(args).GetAwaiter().GetResult()
    End Sub

    Private Function ComputeSha256(filePath As String) As String
        Using stream = File.OpenRead(filePath)
            Using sha = SHA256.Create()
                ' Produces 64 lowercase hex characters with the dashes of BitConverter's output
                ' removed.
                Return BitConverter.ToString(sha.ComputeHash(stream)).Replace("-", "").ToLowerInvariant()
            End Using
        End Using
    End Function

    Private Sub SignalUpdateUIExit()
        Try
            Using client = New NamedPipeClientStream(".", "NexusUpdateUI", PipeDirection.Out)
                ' Throws if no pipe server appears within the timeout; the Catch below swallows
                ' that so the update carries on.
                client.Connect(2000) ' Wait up to 2 seconds
                Dim bytes = Encoding.UTF8.GetBytes("EXIT")
                client.Write(bytes, 0, bytes.Length)
            End Using
        Catch
            ' If pipe fails, UI just won't exit.
        End Try
    End Sub

    Private Async Function MainAsync(args As String()) As Task
        ' Parse args
        Dim installerUrl As String = Nothing
        Dim expectedHash As String = Nothing

        ' Flags match case-insensitively and take the next token as their value. A flag given last
        ' with no value is ignored, and a repeated flag keeps its last value.
        For i As Integer = 0 To args.Length - 1
            Select Case args(i).ToLowerInvariant()
                Case "--installer"
                    If i + 1 < args.Length Then installerUrl = args(i + 1)

                Case "--hash"
                    If i + 1 < args.Length Then expectedHash = args(i + 1)

                Case "--nexus-path"
                    If i + 1 < args.Length Then nexusExePath = args(i + 1)
            End Select
        Next

        ' Validate
        If String.IsNullOrWhiteSpace(installerUrl) OrElse
           String.IsNullOrWhiteSpace(expectedHash) OrElse
           String.IsNullOrWhiteSpace(nexusExePath) Then
            Console.Error.WriteLine("Missing required arguments.")
            Console.Error.WriteLine("--installer <url>")
            Console.Error.WriteLine("--hash <sha256>")
            Console.Error.WriteLine("--nexus-path <path>")
            File.AppendAllText(logPath, "Updater exiting normally" + Environment.NewLine)
            ' Exit codes: 1 for missing arguments, 2 for a hash mismatch, 3 when the installer
            ' cannot start.
            Environment.Exit(1)
        End If

        ' Download installer
        Dim tempDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "PelraFen", "Nexus", "Updates")
        Directory.CreateDirectory(tempDir)
        Dim installerFilename = Path.GetFileName(New Uri(installerUrl).AbsolutePath)
        Dim installerPath = Path.Combine(tempDir, installerFilename)

        Console.WriteLine("Nexus Path: " & nexusExePath)
        Console.WriteLine("Downloading installer...")

        Using httpClient As New HttpClient()
            ' Buffers the whole download in memory; a non-success HTTP status throws here.
            Dim bytes = Await httpClient.GetByteArrayAsync(installerUrl)
            File.WriteAllBytes(installerPath, bytes)
        End Using

        ' Verify hash
        Console.WriteLine("Verifying installer...")
        Dim computedHash = ComputeSha256(installerPath)

        If Not computedHash.Equals(expectedHash, StringComparison.OrdinalIgnoreCase) Then
            Console.Error.WriteLine("Hash verification failed.")
            Console.Error.WriteLine($"Expected: {expectedHash}")
            Console.Error.WriteLine($"Actual:   {computedHash}")
            File.AppendAllText(logPath, "Updater exiting normally" + Environment.NewLine)
            Environment.Exit(2)
        End If

        ' Launch installer
        Console.WriteLine("Launching installer...")
        ' Runs before the installer starts so the UI can close first.
        SignalUpdateUIExit()

        Dim startInfo As New ProcessStartInfo() With {
            .FileName = installerPath,
            .Arguments = "/SILENT /NORESTART",
            .UseShellExecute = True
        }

        Dim installerProcess = Process.Start(startInfo)
        ' The installer is not waited on; the updater ends as soon as it has started.
        If installerProcess Is Nothing Then
            Console.Error.WriteLine("Failed to start installer.")
            File.AppendAllText(logPath, "Updater exiting normally" + Environment.NewLine)
            Environment.Exit(3)
        End If

    End Function

End Module
