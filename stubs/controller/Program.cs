// Stand-in for the Nexus controller: the console that starts it and types commands to servers.
using System;
using System.IO;
using System.Threading;

namespace Nexus.Controller
{
    public static class Program
    {
        /// <summary>
        /// Args: [config file] (default NexusController.cfg beside the program). Standard input:
        /// "&lt;ServerID&gt; &lt;command&gt;" runs a chat command on that server and prints its reply;
        /// "log &lt;ServerID&gt; &lt;LogName&gt; &lt;date&gt;" asks a server for a log; "quit" stops.
        /// When input ends the controller keeps serving until it is killed.
        /// </summary>
        public static int Main(string[] args)
        {
            var ConfigPath = args.Length > 0 ? args[0] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "NexusController.cfg");
            var Config = ControllerConfig.Load(ConfigPath);
            using (var Controller = new NexusController(Config))
            {
                Controller.Start();
                Console.WriteLine($"Nexus controller stand-in: publishing on port {Config.SubscriberPort}, listening on port {Config.PublisherPort}.");
                Console.WriteLine("Type \"<ServerID> <command>\" (e.g. 10 !nexus ver), \"log <ServerID> <LogName> <date>\" or \"quit\".");
                string Line;
                while ((Line = Console.ReadLine()) != null)
                {
                    var Parts = Line.Trim().Split(new[] { ' ' }, 2);
                    if (Parts[0] == "quit")
                        return 0;
                    if (Parts[0] == "log" && Parts.Length == 2)
                    {
                        var LogArgs = Parts[1].Split(new[] { ' ' }, 3);
                        if (LogArgs.Length == 3 && int.TryParse(LogArgs[0], out int LogServer))
                        {
                            Controller.RequestLog(LogServer, LogArgs[1], LogArgs[2]);
                            continue;
                        }
                    }
                    else if (Parts.Length == 2 && int.TryParse(Parts[0], out int ServerID))
                    {
                        Controller.SendCommand(ServerID, Parts[1]);
                        continue;
                    }
                    if (Line.Trim().Length > 0)
                        Console.WriteLine("Usage: <ServerID> <command> | log <ServerID> <LogName> <date> | quit");
                }
                Thread.Sleep(Timeout.Infinite);
            }
            return 0;
        }
    }
}
