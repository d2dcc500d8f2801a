/*
 * Integration tests that start one game server through the host example, joined over loopback to a
 * NexusController on two free ports, and check start-up, chat commands, commands sent by the
 * controller, sync messages from another server, patching of a mod's API class and the upload of a
 * world save. RunningServer is an xUnit collection fixture, so it is built once and handed to
 * every test in the "Running server" collection. Everything the controller receives goes into the
 * Received queue, which WaitFor scans for this server's messages. SendUntil repeats a send until a
 * check on game state passes, because the first message can be lost.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Nexus;
using Nexus.BoundarySystem;
using Nexus.Controller;
using Nexus.HostExample;
using Nexus.Sync;
using ProtoBuf;
using Sandbox.Engine.Multiplayer;
using Sandbox.Game.GameSystems.BankingAndCurrency;
using Sandbox.Game.Gui;
using Sandbox.Game.Multiplayer;
using Sandbox.Game.World;
using ServerNetwork.Sync;
using VRage.Game;
using VRage.Game.ModAPI;
using Xunit;

namespace Plugin.Host.Tests
{
    /// <summary>
    /// One server (ID 10, "Alpha") started by the host example against the stand-in controller on
    /// free ports, with one player joined; shared by every test (the plug-in's Init runs once per process).
    /// </summary>
    public sealed class RunningServer : IDisposable
    {
        /// <summary>
        /// Steam ID of the player joined in the constructor; the chat-command and respawn tests use
        /// it again.
        /// </summary>
        public const ulong PlayerSteamID = 76561198000000010;
        /// <summary>
        /// A new folder under the temp directory for each run, holding the server's settings, logs
        /// and save.
        /// </summary>
        public readonly string Dir = Path.Combine(Path.GetTempPath(), "nexus-host-tests-" + Guid.NewGuid().ToString("N"));
        public readonly NexusController Controller;
        public readonly NexusHost Host;
        /// <summary>
        /// A ConcurrentQueue, so that WaitFor can enumerate it while the controller keeps adding to
        /// it.
        /// </summary>
        public readonly ConcurrentQueue<(int Channel, int From, int To, byte[] Data)> Received = new ConcurrentQueue<(int, int, int, byte[])>();
        public readonly long PlayerIdentity;

        /// <summary>
        /// The order matters: the same two ports go into the server's NexusSync.cfg and into the
        /// controller's config (loaded from the test assembly's folder) so both sides meet, and the
        /// controller is started before the host, whose start waits for it. A start that misses the
        /// 20 s limit throws here, so each test fails at once instead of timing out.
        /// </summary>
        public RunningServer()
        {
            Directory.CreateDirectory(Path.Combine(Dir, "Storage"));
            int Sub = FreePort(), Pub = FreePort();
            File.WriteAllText(Path.Combine(Dir, "Storage", "NexusSync.cfg"),
                $"<Settings><ControllerIP>127.0.0.1</ControllerIP><SubscriberPort>{Sub}</SubscriberPort><PublisherPort>{Pub}</PublisherPort><ServerID>10</ServerID></Settings>");
            var Config = ControllerConfig.Load(Path.Combine(Path.GetDirectoryName(typeof(RunningServer).Assembly.Location), "NexusController.cfg"));
            Config.SubscriberPort = Sub;
            Config.PublisherPort = Pub;
            Controller = new NexusController(Config) { Output = _ => { } };
            Controller.Received += (c, f, t, d) => Received.Enqueue((c, f, t, d));
            Controller.Start();

            NexusHost.ConfigureLogging(Path.Combine(Dir, "Logs"), false);
            Host = new NexusHost(Path.Combine(Dir, "Storage"), Path.Combine(Dir, "Saves", "World"));
            if (!Host.Start(TimeSpan.FromSeconds(20)))
                throw new TimeoutException("The server did not load within 20 s.");
            // JoinPlayer returns the player's identity ID, which the respawn check below queries.
            PlayerIdentity = Host.JoinPlayer(PlayerSteamID, "Orion");
        }

        /// <summary>
        /// Binding port 0 lets the operating system pick an unused port, which is read back and
        /// released.
        /// </summary>
        static int FreePort()
        {
            var Listener = new TcpListener(IPAddress.Loopback, 0);
            Listener.Start();
            int Port = ((IPEndPoint)Listener.LocalEndpoint).Port;
            Listener.Stop();
            return Port;
        }

        /// <summary>Sends as the controller (or as another server relayed by it) until Done holds; a NetMQ subscriber may drop the first message.</summary>
        public bool SendUntil<T>(int Channel, T Data, int From, Func<bool> Done, int To = 0)
        {
            // Up to 50 rounds of 100 ms, about 5 s, resending on every 10th round; if Done first
            // holds at about 2.5 s, the message went out three times, in rounds 0, 10 and 20.
            for (int i = 0; i < 50 && !Done(); i++)
            {
                if (i % 10 == 0)
                    Controller.Send(Channel, Data, To, From);
                Thread.Sleep(100);
            }
            return Done();
        }

        /// <summary>The first message from a server on Channel that matches, waiting up to Seconds.</summary>
        public T WaitFor<T>(int Channel, Func<T, bool> Match, int Seconds = 10)
        {
            // Polls every 100 ms and looks only at messages from server 10, deserializing each
            // again on every pass; on timeout it returns default, which is null for the message
            // classes, hence the ?. and NotNull in the tests.
            var End = DateTime.UtcNow.AddSeconds(Seconds);
            while (DateTime.UtcNow < End)
            {
                foreach (var m in Received.Where(x => x.Channel == Channel && x.From == 10))
                {
                    var Message = Serializer.Deserialize<T>(new MemoryStream(m.Data));
                    if (Match(Message))
                        return Message;
                }
                Thread.Sleep(100);
            }
            return default(T);
        }

        public void Dispose()
        {
            Controller.Dispose();
            Host.Dispose();
        }
    }

    /// <summary>
    /// The name must match the Collection attribute on the test class for the fixture to be shared.
    /// </summary>
    [CollectionDefinition("Running server")]
    public class RunningServerCollection : ICollectionFixture<RunningServer> { }

    // Copies of the plug-in's internal wire shapes (same tags), as another server sends them.
    [ProtoContract] class PlayerSyncWire { [ProtoMember(5)] public int Type; [ProtoMember(13)] public NewIdentityWire Identity; }
    [ProtoContract] class NewIdentityWire { [ProtoMember(2)] public bool AddToNPCs; [ProtoMember(44)] public byte[] IdentityBuilder; }
    [ProtoContract] class FactionSyncWire { [ProtoMember(1)] public int Type; [ProtoMember(7)] public MyFactionCollection.AddFactionMsg Faction; }

    /// <summary>A mod's copy of the Nexus mod API: answers for a game without Nexus until the plug-in patches it.</summary>
    public static class NexusAPI
    {
        /// <summary>
        /// NoInlining keeps the JIT from copying the constant result into callers, so once the
        /// method is patched at run time every call sees the new body; the ModApi test checks
        /// before and after.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static bool IsRunningNexus() => false;

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static int GetServerIDFromPosition(VRageMath.Vector3D Position) => -1;
    }

    [Collection("Running server")]
    public class StartAndControllerTests
    {
        private readonly RunningServer Server;
        /// <summary>
        /// xUnit passes in the one shared fixture instance.
        /// </summary>
        public StartAndControllerTests(RunningServer Server) { this.Server = Server; }

        /// <summary>Init, the world load's wait for the controller, Loaded (command queue), then Update runs the components (this server is announced online).</summary>
        [Fact]
        public void Start_TakesTheClusterFromTheControllerAndRunsTheComponents()
        {
            Assert.True(Main.ServerRunning);
            Assert.Equal(Nexus.BoundarySystem.Server.ServerType.SyncedSectored, Main.Config.ServerType);
            // The server's own name and the lobby sector come from the cluster layout the
            // controller supplied.
            Assert.Equal("Alpha", RegionHandler.ThisServer.Name);
            Assert.Equal("Lobby", RegionHandler.LobbySector.Name);
            Assert.Contains(Server.Received, x => x.Channel == NexusController.RequestCommandQueue && x.From == 10);
            // Waits for this server's online report that lists the joined player "Orion".
            var Online = Server.WaitFor<Nexus.Controller.OnlineServer>(NexusController.OnlineServerSync, x => x.Players.Any(p => p.PlayerName == "Orion"));
            Assert.Equal("Alpha", Online?.ServerName);
        }

        /// <summary>Typed chat commands answer from the controller's layout and the online servers it reports (Vega on the lobby server).</summary>
        [Fact]
        public void ChatCommands_AnswerFromTheControllersData()
        {
            Assert.Contains("Earth Orbit - The home planet and its moon", string.Join("\n", Server.Host.RunChatCommand("!nexus getsectors", RunningServer.PlayerSteamID)));
            string Players = "";
            // Vega's entry arrives later from the controller, so the command is rerun up to 50
            // times, sleeping 100 ms after each try.
            for (int i = 0; i < 50 && !Players.Contains("[]:Vega"); i++, Thread.Sleep(100))
                Players = string.Join("\n", Server.Host.RunChatCommand("!nexus players"));
            Assert.Contains("[]:Vega", Players);
            Assert.Contains("[]:Orion", Players);
        }

        /// <summary>A command the controller sends runs on the game thread and its output goes back to the controller; an unknown one says so.</summary>
        [Fact]
        public void ControllerCommand_RunsAndRepliesToTheController()
        {
            // The command is addressed to server 10; the reply comes back on the DiscordMessage
            // channel with the server's name as author.
            Server.Controller.SendCommand(10, "!nexus ver");
            var Reply = Server.WaitFor<Nexus.Controller.DiscordAPIMessage>(NexusController.DiscordMessage, x => x.Message.StartsWith("Nexus "));
            Assert.Equal("Alpha", Reply?.Author);
            Server.Controller.SendCommand(10, "!nexus nosuch");
            Assert.NotNull(Server.WaitFor<Nexus.Controller.DiscordAPIMessage>(NexusController.DiscordMessage, x => x.Message == "Command [nexus nosuch] not found!"));
        }

        /// <summary>Changes another server made reach this server's handlers and the game's state: identity, bank account, role, chat, respawn points and faction.</summary>
        [Fact]
        public void SyncMessages_FromOtherServers_ChangeTheGame()
        {
            var Identity = new MyObjectBuilder_Identity { IdentityId = 144115188075855871, DisplayName = "Drone Pilot" };
            // Sent on channel 10010 as if from server 11; done once the identity exists with that
            // name, and AddToNPCs makes it an NPC.
            Assert.True(Server.SendUntil(10010, new PlayerSyncWire { Type = 1, Identity = new NewIdentityWire { AddToNPCs = true, IdentityBuilder = Nexus.Utilities.Utility.SerializeOB(Identity) } }, 11,
                () => MySession.Static.Players.TryGetIdentity(Identity.IdentityId)?.DisplayName == "Drone Pilot"));
            Assert.True(MySession.Static.Players.IdentityIsNpc(Identity.IdentityId));

            var Spawns = new RequestRespawnMessage { SteamID = RunningServer.PlayerSteamID, RespawnLocations = { new RespawnPointInfo { MedicalRoomName = "Lobby Medbay", MedicalRoomId = 7 } } };
            // Addressed to server 10; the check runs on the game thread because it reads the
            // respawn component, and disposes the returned list afterwards.
            Assert.True(Server.SendUntil(10200, Spawns, 11, () => Server.Host.OnGameThread(() =>
            {
                using (var Points = SpaceEngineers.Game.World.MySpaceRespawnComponent.GetAvailableRespawnPoints(Server.PlayerIdentity, true))
                    return Points.List.Any(x => x.MedicalRoomName == "Lobby Medbay");
            }), To: 10));

            var Account = new EconSyncMessage { MessageType = EconSyncMessage.EconType.CreateAccount, AccountID = Identity.IdentityId, Balance = 1234 };
            // Done once a bank account exists for the new identity with a balance of 1234.
            Assert.True(Server.SendUntil(10050, Account, 11, () => MyBankingSystem.Static.TryGetAccountInfo(Identity.IdentityId, out var Info) && Info.Balance == 1234));

            var Role = new PlayerRoleMessage { SteamID = 76561198000000011, MessageType = RoleSync.RolySyncMessage.PromoteLevelChanged, PromoteLevel = MyPromoteLevel.Moderator };
            Assert.True(Server.SendUntil(10070, Role, 11, () => MySession.Static.GetUserPromoteLevel(76561198000000011) == MyPromoteLevel.Moderator));

            var Chat = new ChatSyncMessage { Author = "Vega", AuthorSteamID = 76561198000000011, MessageChannel = (int)ChatChannel.GlobalScripted, Message = "hello from the lobby" };
            // Done once the chat text was passed on as a scripted message; the shared list is read
            // under a lock on it.
            Assert.True(Server.SendUntil(10030, Chat, 11, () => { lock (MyMultiplayerBase.SentScriptedMessages) return MyMultiplayerBase.SentScriptedMessages.Any(x => x.Text == "hello from the lobby"); }));

            var Faction = new MyFactionCollection.AddFactionMsg { FactionId = 144115188075855872, FounderId = Identity.IdentityId, FactionTag = "VEG", FactionName = "Vega's", Type = "PlayerMade" };
            // Done once the faction can be found by its tag "VEG".
            Assert.True(Server.SendUntil(10020, new FactionSyncWire { Type = 0, Faction = Faction }, 11, () => MySession.Static.Factions.TryGetFactionByTag("VEG") != null));
        }

        /// <summary>A mod's NexusAPI class is patched when the game loads the mod's assembly.</summary>
        [Fact]
        public void ModApi_PatchesTheModsNexusAPI()
        {
            // Before the mod's assembly loads, the unpatched answer is false.
            Assert.False(NexusAPI.IsRunningNexus());
            // Loading this test assembly as a mod's assembly on the game thread is what makes the
            // plug-in patch NexusAPI.
            Server.Host.OnGameThread(() => { MyScriptManager.Static.LoadAssembly(new MyModContext { ModName = "Test mod", ModId = "1" }, typeof(NexusAPI).Assembly); return 0; });
            Assert.True(NexusAPI.IsRunningNexus());
            // After patching, a point at x = 1000 is reported as inside server 10.
            Assert.Equal(10, NexusAPI.GetServerIDFromPosition(new VRageMath.Vector3D(1000, 0, 0)));
        }

        /// <summary>A world save goes to the controller, compressed, which hands it to starting servers.</summary>
        [Fact]
        public void Save_SendsTheCheckpointToTheController()
        {
            // SaveWorld returns true, and the checkpoint then arrives on the CheckpointUpdate
            // channel with SendingData set.
            Assert.True(Server.Host.SaveWorld());
            var Save = Server.WaitFor<Nexus.Controller.ServerStartMessage>(NexusController.CheckpointUpdate, x => x.SendingData);
            // The data is compressed; once decompressed it must contain the world's session name.
            Assert.Contains("<SessionName>Nexus World</SessionName>", System.Text.Encoding.UTF8.GetString(Nexus.Sync.ServerStartMessage.Decompress(Save.Data)));
        }
    }
}
