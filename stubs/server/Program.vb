' Stand-in for the Nexus web API server (and the AI API): the command line that starts it.
' mono NexusServer.exe [--port 5080] [--data seed.json] [--installer NexusSetup.exe] [--api-path /NexusAPI/v0.1.0]
Imports System.Threading

Module Program
    Function Main(args As String()) As Integer
        Dim port As Integer = 5080
        Dim seedPath As String = Nothing
        Dim installerPath As String = Nothing
        Dim apiPath As String = Nothing
        For i As Integer = 0 To args.Length - 2
            Select Case args(i)
                Case "--port" : port = Integer.Parse(args(i + 1))
                Case "--data" : seedPath = args(i + 1)
                Case "--installer" : installerPath = args(i + 1)
                Case "--api-path" : apiPath = args(i + 1)
            End Select
        Next

        Dim server As New StandInServer(port, seedPath)
        If installerPath IsNot Nothing Then server.InstallerPath = Path.GetFullPath(installerPath)
        If apiPath IsNot Nothing Then server.ApiPath = apiPath
        server.Start()
        Console.WriteLine($"NexusServer listening on {server.BaseUrl} (API {server.ApiPath}, AI {server.BaseUrl}v1/)")
        ' Runs until the process is killed.
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function
End Module
