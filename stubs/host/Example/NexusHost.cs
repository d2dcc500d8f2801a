// Host example: plays the Torch dedicated-server host's part for the Nexus plug-in, on the host
// stand-in (stubs/host): server host with managers, plug-in storage, world load, session events,
// the game loop (invoke queue + plug-in Update) and chat commands run through the command manager.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Threading;
using System.Xml.Linq;
using NLog;
using NLog.Config;
using NLog.Targets;
using NLog.Targets.Wrappers;
using Sandbox;
using Sandbox.Engine.Multiplayer;
using Sandbox.Engine.Networking;
using Sandbox.ModAPI;
using Sandbox.Game.Multiplayer;
using Sandbox.Game.World;
using Torch;
using Torch.API.Session;
using Torch.Commands;
using Torch.Managers;
using Torch.Managers.ChatManager;
using Torch.Managers.PatchManager;
using Torch.Server;
using Torch.Session;
using VRage.Game;
using VRage.Game.ModAPI;
using VRage.GameServices;
using VRage.Network;

namespace Nexus.HostExample
{
    public sealed class NexusHost : IDisposable
    {
        public TorchServer Server { get; }
        public Main Plugin { get; } = new Main();
        public PatchManager Patches { get; } = new PatchManager();
        public PluginManager Plugins { get; } = new PluginManager();
        public TorchSessionManager Sessions { get; } = new TorchSessionManager();
        public CommandManager Commands { get; } = new CommandManager();
        public ChatManagerServer Chat { get; } = new ChatManagerServer();
        public TorchSession Session { get; private set; }
        public string StoragePath { get; }
        public string SessionDirectory { get; }
        /// <summary>Steam ids the dedicated server's config names as administrators.</summary>
        public List<ulong> Administrators { get; } = new List<ulong>();
        /// <summary>Runs on the game thread after each Update, e.g. to show what players were sent.</summary>
        public event Action Ticked;

        private readonly Thread GameThread;
        private readonly ManualResetEventSlim Started = new ManualResetEventSlim();
        private Exception StartError;
        private volatile bool Running = true;

        /// <summary>
        /// StoragePath holds NexusSync.cfg; the plug-in's name and version come from the manifest
        /// beside the program when there is one.
        /// </summary>
        public NexusHost(string StoragePath, string SessionDirectory, string ManifestPath = null)
        {
            this.StoragePath = StoragePath;
            this.SessionDirectory = SessionDirectory;
            Server = new TorchServer(new TorchConfig { InstancePath = Path.GetDirectoryName(SessionDirectory) });
            Server.Managers.AddManager(Patches);
            Server.Managers.AddManager(Plugins);
            Server.Managers.AddManager(Sessions);
            Server.Managers.AddManager(Commands);
            Server.Managers.AddManager(Chat);
            Directory.CreateDirectory(Plugins.PluginDir);

            string Name = "Nexus", Version = "0.0.0";
            if (ManifestPath != null && File.Exists(ManifestPath))
            {
                var Manifest = XDocument.Load(ManifestPath).Root;
                Name = Manifest.Element("Name")?.Value ?? Name;
                Version = Manifest.Element("Version")?.Value ?? Version;
            }
            Plugins.AddPlugin(Plugin, Name, Version, StoragePath);
            // As the host's plug-in manager does before Init (the stand-in's AddPlugin leaves Torch unset).
            Plugin.GetType().GetProperty("Torch").SetValue(Plugin, Server);
            GameThread = new Thread(GameLoop) { Name = "Game", IsBackground = true };
        }

        /// <summary>
        /// The host's log targets: "main" (Torch-date.log) and "keen" (Keen-date.log) in LogFolder,
        /// both asynchronous, as the plug-in's log commands expect; optionally also the console.
        /// </summary>
        public static void ConfigureLogging(string LogFolder, bool ToConsole)
        {
            var Config = new LoggingConfiguration();
            const string Layout = "${time} [${level:uppercase=true}] ${logger}: ${message}${onexception:${newline}${exception:format=tostring}}";
            var Main = new AsyncTargetWrapper("main", new FileTarget("mainfile") { FileName = Path.Combine(LogFolder, "Torch-${date:format=yyyy-MM-dd}.log"), Layout = Layout });
            var Keen = new AsyncTargetWrapper("keen", new FileTarget("keenfile") { FileName = Path.Combine(LogFolder, "Keen-${date:format=yyyy-MM-dd}.log"), Layout = Layout });
            Config.AddTarget(Main);
            Config.AddTarget(Keen);
            Config.AddRule(LogLevel.Info, LogLevel.Fatal, Keen, "Keen");
            Config.AddRule(LogLevel.Info, LogLevel.Fatal, Main);
            if (ToConsole)
            {
                var Console = new ConsoleTarget("console") { Layout = "${time} ${logger}: ${message}" };
                Config.AddTarget(Console);
                Config.AddRule(LogLevel.Info, LogLevel.Fatal, Console);
            }
            LogManager.Configuration = Config;
        }

        /// <summary>
        /// Starts the game thread: plug-in Init, world load (which waits for the controller),
        /// session Loaded, then the update loop. Returns once the session is loaded; false if that
        /// took longer than Timeout.
        /// </summary>
        public bool Start(TimeSpan Timeout)
        {
            GameThread.Start();
            if (!Started.Wait(Timeout))
                return false;
            if (StartError != null)
                throw new InvalidOperationException("The host could not start the plug-in.", StartError);
            return true;
        }

        private void GameLoop()
        {
            try
            {
                Server.GameThread = Thread.CurrentThread;
                if (!File.Exists(Path.Combine(SessionDirectory, MyLocalCache.CheckpointFile)))
                    MyLocalCache.SaveCheckpoint(new MyObjectBuilder_Checkpoint { SessionName = "Nexus World" }, SessionDirectory, out _, null);

                Plugin.Init(Server);
                Patches.Commit();
                Commands.RegisterPluginCommands(Plugin);

                Session = new TorchSession(Server, null);
                Sessions.SetState(Session, TorchSessionState.Loading);
                MyMultiplayer.Static = new MyDedicatedServer();
                MyAPIGateway.Multiplayer = new MyMultiplayerApi();
                var Checkpoint = MyLocalCache.LoadCheckpoint(SessionDirectory, out _);
                MySession.Static = new MySession { Name = Checkpoint?.SessionName ?? "Nexus World", Settings = Checkpoint?.Settings ?? new MyObjectBuilder_SessionSettings() };
                // The dedicated server's administrators come with the world, before the session counts as loaded.
                foreach (var Admin in Administrators)
                    MySession.Static.PromotedUsers[Admin] = MyPromoteLevel.Admin;
                Session = new TorchSession(Server, MySession.Static);
                Sessions.SetState(Session, TorchSessionState.Loaded);
            }
            catch (Exception e)
            {
                StartError = e;
                Started.Set();
                return;
            }
            Started.Set();

            while (Running)
            {
                MySandboxGame.Static.ProcessInvokeQueue();
                Plugin.Update();
                Ticked?.Invoke();
                Thread.Sleep(16);
            }
            MySandboxGame.Static.ProcessInvokeQueue();
            Sessions.SetState(Session, TorchSessionState.Unloading);
            Sessions.SetState(Session, TorchSessionState.Unloaded);
        }

        /// <summary>Runs Action on the game thread and waits for it.</summary>
        public T OnGameThread<T>(Func<T> Action)
        {
            T Result = default(T);
            Server.InvokeBlocking(() => Result = Action(), 60000);
            return Result;
        }

        /// <summary>
        /// A client joins: the network layer adds the client and the game handles its request for a
        /// new player. Returns the player's identity id.
        /// </summary>
        public long JoinPlayer(ulong SteamID, string Name)
        {
            return OnGameThread(() =>
            {
                Sandbox.Game.Multiplayer.Sync.Clients.AddClient(SteamID, Name);
                MyMultiplayer.Static.AddMember(SteamID, Name);
                var Request = typeof(MyPlayerCollection).GetMethod("OnNewPlayerRequest", BindingFlags.NonPublic | BindingFlags.Static);
                // The request arrives from the client, so the event's sender is the client.
                using (MyEventContext.Set(new EndpointId(SteamID), false))
                    Request.Invoke(null, new object[] { new MyPlayerCollection.NewPlayerRequestParameters { ClientSteamId = SteamID, DisplayName = Name, RealPlayer = true, InitialPlayer = true } });
                return MySession.Static.Players.TryGetIdentityId(SteamID);
            });
        }

        /// <summary>
        /// Runs a chat command ("!nexus ver") as the player with SteamID, or as the console for 0,
        /// through the command manager; returns the replies.
        /// </summary>
        public List<string> RunChatCommand(string Line, ulong SteamID = 0)
        {
            return OnGameThread(() =>
            {
                var Text = Line.Trim().TrimStart('!');
                var Command = Commands.Commands.GetCommand(Text, out string ArgText);
                if (Command == null)
                    return new List<string> { $"Command not found: {Line}" };
                if (SteamID != 0 && MySession.Static.GetUserPromoteLevel(SteamID) < Command.MinimumPromoteLevel)
                    return new List<string> { $"You need to be a {Command.MinimumPromoteLevel} or higher to use that command." };
                var Args = Regex.Matches(ArgText, "(\"[^\"]+\"|\\S+)").Cast<Match>().Select(x => x.Value.Replace("\"", "")).ToList();
                var Context = new CommandContext(Server, Command.Plugin, SteamID, ArgText, Args);
                if (!Command.TryInvoke(Context))
                    Context.Respond($"Error executing command: {Line}");
                return Context.Responses.ToList();
            });
        }

        /// <summary>The game saves the world: the session's checkpoint is written to the session folder.</summary>
        public bool SaveWorld()
        {
            return OnGameThread(() => MyLocalCache.SaveCheckpoint(MySession.Static.GetWorld(false).Checkpoint, SessionDirectory, out _, new List<MyCloudFile>()));
        }

        /// <summary>Stops the game loop; the session unloads (the plug-in closes its sockets).</summary>
        public void Dispose()
        {
            if (!Running)
                return;
            Running = false;
            if (GameThread.IsAlive)
                GameThread.Join(10000);
        }
    }
}
