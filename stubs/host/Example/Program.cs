// Host example: starts the Nexus plug-in the way the Torch dedicated-server host does, with one
// player, and runs chat commands typed on standard input.
using System;
using System.IO;
using System.Linq;
using Torch.Mod;
using Torch.Mod.Messages;

namespace Nexus.HostExample
{
    public static class Program
    {
        /// <summary>
        /// Args: [player name] [steam id]. Typed lines: "!command" runs as the player (an admin),
        /// "console !command" as the server console, "save" saves the world, "quit" (or end of
        /// input) unloads and exits.
        /// </summary>
        public static int Main(string[] args)
        {
            var Folder = AppDomain.CurrentDomain.BaseDirectory;
            Environment.CurrentDirectory = Folder;
            NexusHost.ConfigureLogging(Path.Combine(Folder, "Logs"), true);
            string PlayerName = args.Length > 0 ? args[0] : "Orion";
            ulong SteamID = args.Length > 1 ? ulong.Parse(args[1]) : 76561198000000010;

            using (var Host = new NexusHost(Path.Combine(Folder, "Storage"), Path.Combine(Folder, "Instance", "Saves", "World"), Path.Combine(Folder, "manifest.xml")))
            {
                Host.Administrators.Add(SteamID);
                int Shown = 0;
                Host.Ticked += () =>
                {
                    // What the player's client would show or do: messages sent through the client mod.
                    lock (ModCommunication.Sent)
                    {
                        foreach (var Sent in ModCommunication.Sent.Skip(Shown).Select(x => x.Message))
                        {
                            if (Sent is DialogMessage Dialog)
                                Console.WriteLine($"[{PlayerName}'s screen] {Dialog.Title}:{Environment.NewLine}{Dialog.Content}");
                            else if (Sent is JoinServerMessage Join)
                                Console.WriteLine($"[{PlayerName}'s client] joins the server at {Join.Address}");
                        }
                        Shown = ModCommunication.Sent.Count;
                    }
                };
                Console.WriteLine("Starting the server; the world loads once the controller answers...");
                Host.Start(System.Threading.Timeout.InfiniteTimeSpan);
                Host.JoinPlayer(SteamID, PlayerName);
                Console.WriteLine($"Server running. {PlayerName} ({SteamID}) joined. Type \"!nexus ver\", \"console !nexus players\", \"save\" or \"quit\".");

                string Line;
                while ((Line = Console.ReadLine()) != null && Line.Trim() != "quit")
                {
                    Line = Line.Trim();
                    if (Line == "save")
                        Console.WriteLine(Host.SaveWorld() ? "World saved." : "Save failed.");
                    else if (Line.StartsWith("console "))
                        Host.RunChatCommand(Line.Substring(8)).ForEach(x => Console.WriteLine($"[console] {x}"));
                    else if (Line.StartsWith("!"))
                        Host.RunChatCommand(Line, SteamID).ForEach(x => Console.WriteLine($"[to {PlayerName}] {x}"));
                    else if (Line.Length > 0)
                        Console.WriteLine("Type a chat command (\"!nexus ver\"), \"console !nexus ver\", \"save\" or \"quit\".");
                }
            }
            NLog.LogManager.Shutdown();
            return 0;
        }
    }
}
