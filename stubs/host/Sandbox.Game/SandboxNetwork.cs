// Stand-in for the game's multiplayer layer, mod API gateway, game loop, local save cache and
// assorted session components (Sandbox.Engine.*, Sandbox.ModAPI, Sandbox.Game, Sandbox.Game.Gui,
// Sandbox.Game.Replication, SpaceEngineers.Game.World, ...) as the Nexus plug-in calls them.
// Messages to clients are recorded, not sent; the game thread is a queue that the host drains.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using ProtoBuf;
using Sandbox.Engine.Multiplayer;
using Sandbox.Game.Entities;
using Sandbox.Game.Entities.Character;
using Sandbox.Game.Gui;
using Sandbox.Game.Multiplayer;
using Sandbox.Game.World;
using VRage;
using VRage.Collections;
using VRage.Game;
using VRage.Game.Components;
using VRage.Game.Entity;
using VRage.Game.ModAPI;
using VRage.GameServices;
using VRage.Network;
using VRage.ObjectBuilders;
using VRage.Utils;
using VRageMath;

namespace Sandbox
{
    /// <summary>The game loop: actions queued for the game thread run when the host calls ProcessInvokeQueue.</summary>
    public class MySandboxGame
    {
        public static MySandboxGame Static { get; set; } = new MySandboxGame();
        public static bool IsPaused { get; set; }
        public static bool IsDedicated { get; set; } = true;
        public static Sandbox.Engine.Utils.MyConfigDedicated ConfigDedicated { get; set; } = new Sandbox.Engine.Utils.MyConfigDedicated();

        private readonly ConcurrentQueue<(Action Action, string Caller)> m_invokeQueue = new ConcurrentQueue<(Action, string)>();

        public void Invoke(Action action, string invokerName) => m_invokeQueue.Enqueue((action, invokerName));

        /// <summary>Runs every queued action (and those they queue) on the calling thread; returns how many ran.</summary>
        public int ProcessInvokeQueue()
        {
            int count = 0;
            while (m_invokeQueue.TryDequeue(out var item))
            {
                item.Action();
                count++;
            }
            return count;
        }
    }
}

namespace Sandbox.Engine.Utils
{
    public class MyConfigDedicated
    {
        public string ServerDescription { get; set; } = "";
        public List<ulong> Reserved { get; set; } = new List<ulong>();
        public string ServerName { get; set; } = "Nexus";
    }
}

namespace Sandbox.Engine.Platform
{
    public class Game
    {
        /// <summary>
        /// Does nothing in this stub, whereas the engine's Exit shuts the game down.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Exit(bool saveSession = false) { }
    }
}

namespace Sandbox.Engine.Physics
{
    public class MyPhysics
    {
        public readonly List<MyEntity> ReplicationStarted = new List<MyEntity>();
        public void InformReplicationStarted(MyEntity entity) => ReplicationStarted.Add(entity);
    }
}

namespace Sandbox.Engine.Networking
{
    /// <summary>Reads and writes a world's checkpoint file (Sandbox.sbc, XML) in a session folder.</summary>
    public class MyLocalCache
    {
        public const string CheckpointFile = "Sandbox.sbc";

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static MyObjectBuilder_Checkpoint LoadCheckpoint(string sessionDirectory, out ulong sizeInBytes, MyGameModeEnum? forceGameMode = null, MyOnlineModeEnum? forceOnlineMode = null)
        {
            var path = Path.Combine(sessionDirectory, CheckpointFile);
            sizeInBytes = 0;
            if (!File.Exists(path)) return null;
            VRage.ObjectBuilders.Private.MyObjectBuilderSerializerKeen.DeserializeXML(File.ReadAllBytes(path), out MyObjectBuilder_Checkpoint checkpoint, out sizeInBytes);
            if (checkpoint != null && forceGameMode.HasValue) checkpoint.Settings.GameMode = forceGameMode.Value;
            return checkpoint;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static bool SaveCheckpoint(MyObjectBuilder_Checkpoint checkpoint, string sessionPath, out ulong sizeInBytes, List<MyCloudFile> fileList)
        {
            Directory.CreateDirectory(sessionPath);
            var path = Path.Combine(sessionPath, CheckpointFile);
            using (var file = File.Create(path))
                VRage.ObjectBuilders.Private.MyObjectBuilderSerializerKeen.SerializeXML(file, checkpoint);
            sizeInBytes = (ulong)new FileInfo(path).Length;
            fileList?.Add(new MyCloudFile { FullPath = path, CloudName = CheckpointFile });
            return true;
        }

        public static void GetCharacterInfoFromInventoryConfig(ref string model, ref Color color)
        {
            model = model ?? "Default_Astronaut";
        }
    }

    /// <summary>Platform game service: the dedicated server's browser entry.</summary>
    public static class MyGameService
    {
        public static MyGameServer GameServer { get; set; } = new MyGameServer();
    }

    public class MyGameServer
    {
        /// <summary>
        /// A fixed server id in this stub, whereas the platform's game server reports the id the
        /// platform assigned to it.
        /// </summary>
        public ulong ServerId { get; set; } = 90000000000000001;
        public int BotPlayerCount { get; private set; }
        public readonly ConcurrentDictionary<string, string> KeyValues = new ConcurrentDictionary<string, string>();
        public void SetBotPlayerCount(int count) => BotPlayerCount = count;
        public void SetKeyValue(string key, string value) => KeyValues[key] = value;
    }

    /// <summary>Packets queued for sending to clients.</summary>
    public static class MyNetworkWriter
    {
        public struct MyPacketDescriptor
        {
            public List<EndpointId> Recipients;
            public byte[] Data;
        }

        private static readonly ConcurrentQueue<MyPacketDescriptor> m_packetsToSend = new ConcurrentQueue<MyPacketDescriptor>();
        public static List<MyPacketDescriptor> m_packetsTmp = new List<MyPacketDescriptor>();

        public static void SendPacket(MyPacketDescriptor packet) => m_packetsToSend.Enqueue(packet);
    }

    public class MyCachedServerItem
    {
        [ProtoContract]
        public class MyServerData
        {
            [ProtoMember(1)] public MyObjectBuilder_SessionSettings Settings;
            [ProtoMember(2)] public bool ExperimentalMode;
            [ProtoMember(3)] public List<WorkshopId> Mods = new List<WorkshopId>();
            [ProtoMember(4)] public string Description;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void SendSettingsToSteam() { }
    }
}

namespace Sandbox.Engine.Multiplayer
{
    public struct ScriptedChatMsg
    {
        public string Text;
        public string Author;
        public long Target;
        public string Font;
        public Color Color;
    }

    /// <summary>The session's multiplayer object: members, chat, bans and the replication layer.</summary>
    public abstract class MyMultiplayerBase
    {
        private readonly MyConcurrentHashSet<ulong> m_bannedClients = new MyConcurrentHashSet<ulong>();
        private readonly Dictionary<ulong, string> m_memberNames = new Dictionary<ulong, string>();
        public readonly List<(string Text, ChatChannel Channel, long TargetId, ChatMessageCustomData? CustomData)> SentChatMessages = new List<(string, ChatChannel, long, ChatMessageCustomData?)>();
        public static readonly List<ScriptedChatMsg> SentScriptedMessages = new List<ScriptedChatMsg>();

        public MyReplicationLayer ReplicationLayer { get; protected set; }
        public string HostName { get; set; } = "Nexus";
        public event Action<ulong, string> ClientJoined;

        public string GetMemberName(ulong steamId) { lock (m_memberNames) return m_memberNames.TryGetValue(steamId, out var n) ? n : steamId.ToString(); }

        public void AddMember(ulong steamId, string name)
        {
            lock (m_memberNames) m_memberNames[steamId] = name;
            ClientJoined?.Invoke(steamId, name);
        }

        public virtual void BanClient(ulong userId, bool banned)
        {
            if (banned) m_bannedClients.Add(userId); else m_bannedClients.Remove(userId);
        }

        public virtual void KickClient(ulong userId, bool kicked = true, bool add = true) => Sync.Clients.RemoveClient(userId);

        public void SendChatMessage(string text, ChatChannel channel = ChatChannel.Global, long targetId = 0, ChatMessageCustomData? customData = null)
        {
            lock (SentChatMessages) SentChatMessages.Add((text, channel, targetId, customData));
        }

        public static void SendScriptedChatMessage(ref ScriptedChatMsg msg)
        {
            lock (SentScriptedMessages) SentScriptedMessages.Add(msg);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void OnChatMessageReceived_BroadcastExcept(ChatMsg msg) { }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void OnChatMessageReceived_SingleTarget(ChatMsg msg) { }
    }

    public abstract class MyMultiplayerServerBase : MyMultiplayerBase
    {
        public readonly List<object> CreatedReplicables = new List<object>();

        protected MyMultiplayerServerBase(MyReplicationServer replicationServer) { ReplicationLayer = replicationServer; }

        public void RaiseReplicableCreated(object obj) { lock (CreatedReplicables) CreatedReplicables.Add(obj); }

        public void ValidationFailed(ulong clientId, bool kick = true, string additionalInfo = null, bool stackTrace = true)
        {
            if (kick) Sync.Clients.RemoveClient(clientId);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public override void KickClient(ulong userId, bool kicked = true, bool add = true) => base.KickClient(userId, kicked, add);
    }

    public abstract class MyDedicatedServerBase : MyMultiplayerServerBase
    {
        private int m_modCount;

        protected MyDedicatedServerBase(MyReplicationServer replicationServer) : base(replicationServer) { }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public override void BanClient(ulong userId, bool banned) => base.BanClient(userId, banned);

        [MethodImpl(MethodImplOptions.NoInlining)]
        protected void UpdateSteamServerData() { }
    }

    public class MyDedicatedServer : MyDedicatedServerBase
    {
        public MyDedicatedServer() : base(new MyReplicationServer()) { }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void SendGameTagsToSteam() { }
    }

    public static class MyMultiplayer
    {
        public static MyMultiplayerBase Static { get; set; }
        public static MyMultiplayerBase Instance => Static;
        public static MyReplicationLayer ReplicationLayer => Static?.ReplicationLayer;

        public static void RaiseStaticEvent(Func<IMyEventOwner, Action> action, EndpointId targetEndpoint = default, Vector3D? position = null)
            => Raise(action(null), new object[0], targetEndpoint, position);
        public static void RaiseStaticEvent<T1>(Func<IMyEventOwner, Action<T1>> action, T1 arg1, EndpointId targetEndpoint = default, Vector3D? position = null)
            => Raise(action(null), new object[] { arg1 }, targetEndpoint, position);
        public static void RaiseStaticEvent<T1, T2>(Func<IMyEventOwner, Action<T1, T2>> action, T1 arg1, T2 arg2, EndpointId targetEndpoint = default, Vector3D? position = null)
            => Raise(action(null), new object[] { arg1, arg2 }, targetEndpoint, position);
        public static void RaiseStaticEvent<T1, T2, T3>(Func<IMyEventOwner, Action<T1, T2, T3>> action, T1 arg1, T2 arg2, T3 arg3, EndpointId targetEndpoint = default, Vector3D? position = null)
            => Raise(action(null), new object[] { arg1, arg2, arg3 }, targetEndpoint, position);
        public static void RaiseStaticEvent<T1, T2, T3, T4>(Func<IMyEventOwner, Action<T1, T2, T3, T4>> action, T1 arg1, T2 arg2, T3 arg3, T4 arg4, EndpointId targetEndpoint = default, Vector3D? position = null)
            => Raise(action(null), new object[] { arg1, arg2, arg3, arg4 }, targetEndpoint, position);
        public static void RaiseStaticEvent<T1, T2, T3, T4, T5>(Func<IMyEventOwner, Action<T1, T2, T3, T4, T5>> action, T1 arg1, T2 arg2, T3 arg3, T4 arg4, T5 arg5, EndpointId targetEndpoint = default, Vector3D? position = null)
            => Raise(action(null), new object[] { arg1, arg2, arg3, arg4, arg5 }, targetEndpoint, position);

        private static void Raise(Delegate e, object[] args, EndpointId target, Vector3D? position)
        {
            if (ReplicationLayer == null) throw new InvalidOperationException("No multiplayer session");
            ReplicationLayer.RaiseEvent(e, args, target, position);
        }
    }
}

namespace Sandbox.Game.Gui
{
    public enum ChatChannel : byte { Global, Faction, Private, GlobalScripted, ChatBot, GlobalScriptedBlacklisted }
}

namespace Sandbox.Game.Replication
{
    /// <summary>Network-side wrapper of an entity.</summary>
    public class MyExternalReplicable : IMyReplicable
    {
        private static readonly ConcurrentDictionary<object, MyExternalReplicable> m_byObject = new ConcurrentDictionary<object, MyExternalReplicable>();
        public object Instance { get; }
        public string InstanceName => (Instance as MyEntity)?.DisplayName ?? Instance?.ToString();
        protected MyExternalReplicable(object instance) { Instance = instance; }
        public static MyExternalReplicable FindByObject(object obj) => obj != null && m_byObject.TryGetValue(obj, out var r) ? r : null;
        public static MyExternalReplicable Create(object obj) => m_byObject.GetOrAdd(obj, o => o is MyCubeGrid ? new MyCubeGridReplicable(o) : new MyExternalReplicable(o));
    }

    public class MyCubeGridReplicable : MyExternalReplicable
    {
        public MyCubeGridReplicable(object grid) : base(grid) { }
    }
}

namespace Sandbox.ModAPI
{
    public interface IMyMultiplayer
    {
        void SendMessageTo(ushort id, byte[] message, ulong recipient, bool reliable = true);
        void SendMessageToOthers(ushort id, byte[] message, bool reliable = true);
        void SendMessageToServer(ushort id, byte[] message, bool reliable = true);
        void RegisterSecureMessageHandler(ushort id, Action<ushort, byte[], ulong, bool> messageHandler);
    }

    public interface IMyUtilities
    {
        void InvokeOnGameThread(Action action, string invokerName = "ModAPI", int executionTick = -1, int streamId = 0);
        byte[] SerializeToBinary<T>(T obj);
    }

    /// <summary>Mod messages: the ones sent are recorded; messages to the server go to the registered handlers.</summary>
    public class MyMultiplayerApi : IMyMultiplayer
    {
        public readonly List<(ushort Id, byte[] Message, ulong Recipient)> Sent = new List<(ushort, byte[], ulong)>();
        private readonly ConcurrentDictionary<ushort, Action<ushort, byte[], ulong, bool>> m_handlers = new ConcurrentDictionary<ushort, Action<ushort, byte[], ulong, bool>>();

        public void SendMessageTo(ushort id, byte[] message, ulong recipient, bool reliable = true) { lock (Sent) Sent.Add((id, message, recipient)); }
        public void SendMessageToOthers(ushort id, byte[] message, bool reliable = true) { lock (Sent) Sent.Add((id, message, 0)); }
        public void SendMessageToServer(ushort id, byte[] message, bool reliable = true)
        {
            if (m_handlers.TryGetValue(id, out var handler)) handler(id, message, Sync.MyId, true);
        }
        public void RegisterSecureMessageHandler(ushort id, Action<ushort, byte[], ulong, bool> messageHandler) => m_handlers[id] = messageHandler;
    }

    public class MyUtilitiesApi : IMyUtilities
    {
        public void InvokeOnGameThread(Action action, string invokerName = "ModAPI", int executionTick = -1, int streamId = 0) => MySandboxGame.Static.Invoke(action, invokerName);

        public byte[] SerializeToBinary<T>(T obj)
        {
            using (var ms = new MemoryStream())
            {
                Serializer.Serialize(ms, obj);
                return ms.ToArray();
            }
        }
    }

    public static class MyAPIGateway
    {
        public static IMyMultiplayer Multiplayer { get; set; }
        public static IMyUtilities Utilities { get; set; } = new MyUtilitiesApi();
    }
}

namespace Sandbox.Game
{
    /// <summary>Notifications, chat and overlays shown to players; recorded for the host to read.</summary>
    public static class MyVisualScriptLogicProvider
    {
        public static readonly List<(string Message, int DisappearTimeMs, string Font, long PlayerId)> Notifications = new List<(string, int, string, long)>();
        public static readonly List<(string Message, Color Color, string Author, long PlayerId, string Font)> ChatMessages = new List<(string, Color, string, long, string)>();
        public static readonly List<(string Url, long PlayerId)> Overlays = new List<(string, long)>();

        public static void ShowNotification(string message, int disappearTimeMs = 2000, string font = "White", long playerId = 0)
        {
            lock (Notifications) Notifications.Add((message, disappearTimeMs, font, playerId));
        }

        public static void SendChatMessageColored(string message, Color color, string author = "", long playerId = 0, string font = "White")
        {
            lock (ChatMessages) ChatMessages.Add((message, color, author, playerId, font));
        }

        public static void OpenSteamOverlay(string url, long playerId = 0) { lock (Overlays) Overlays.Add((url, playerId)); }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void CloseRespawnScreen() { }
    }
}

namespace Sandbox.Game.World
{
    public class MySector
    {
        public class MySunProperties { public Vector3 SunDirectionNormalized = new Vector3(0.339f, 0.709f, -0.618f); }
        public static MySunProperties SunProperties { get; set; } = new MySunProperties();
    }

    /// <summary>Loads mod script assemblies.</summary>
    public class MyScriptManager
    {
        public static MyScriptManager Static { get; set; } = new MyScriptManager();

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void AddAssembly(MyModContext context, MyStringId myStringId, System.Reflection.Assembly assembly) { }

        public void LoadAssembly(MyModContext context, System.Reflection.Assembly assembly) => AddAssembly(context, MyStringId.GetOrCompute(assembly.FullName), assembly);
    }
}

namespace Sandbox.Game.World.Generator
{
    public class MyObjectSeedParams { }

    public class MyObjectSeed
    {
        public object UserData { get; set; }
        public MyObjectSeedParams Params { get; } = new MyObjectSeedParams();
    }

    public class MyProceduralWorldGenerator { }

    public class MyEntityTracker { }

    /// <summary>Places the procedural stations of one cell.</summary>
    public class MyStationCellGenerator
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void GenerateObjects(List<MyObjectSeed> list, HashSet<MyObjectSeedParams> existingObjectsSeeds) { }
    }
}

namespace Sandbox.Game.SessionComponents
{
    public class MySessionComponentEconomy
    {
        private readonly HashSet<long> m_stationGrids = new HashSet<long>();
        public bool IsGridStation(long gridId) => m_stationGrids.Contains(gridId);
    }

    public class MySessionComponentResearch
    {
        private readonly ConcurrentDictionary<long, HashSet<string>> m_unlocked = new ConcurrentDictionary<long, HashSet<string>>();
        public IReadOnlyCollection<string> GetUnlocked(long identityId) => m_unlocked.TryGetValue(identityId, out var s) ? s : new HashSet<string>();

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void UnlockResearchSuccess(long identityId, SerializableDefinitionId id, long unlockerId)
            => Static.m_unlocked.GetOrAdd(identityId, _ => new HashSet<string>()).Add(id.ToString());

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void ShareResearch(long toIdentity, long fromIdentityId)
        {
            foreach (var id in Static.GetUnlocked(fromIdentityId).ToList()) Static.m_unlocked.GetOrAdd(toIdentity, _ => new HashSet<string>()).Add(id);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void ResetResearchSync(long identityId) => Static.m_unlocked.TryRemove(identityId, out _);

        private static MySessionComponentResearch Static => MySession.Static.GetComponent<MySessionComponentResearch>();
    }

    public class MySessionComponentContainerDropSystem
    {
        private class MyPlayerContainerData
        {
            public long PlayerId;
            public bool Active;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private bool SpawnContainerDrop(MyPlayerContainerData playerData) => playerData != null;
    }

    public class MySectorWeatherComponent
    {
        public readonly List<Vector3D> Lightnings = new List<Vector3D>();
        public void CreateLightning(Vector3D position, MyObjectBuilder_WeatherLightning lightning, bool doDamage = true) => Lightnings.Add(position);
    }
}

namespace Sandbox.Game.EntityComponents { internal static class NamespaceMarker { } }
namespace Sandbox.Game.Players { internal static class NamespaceMarker { } }
namespace Sandbox.Game.Replication.History { internal static class NamespaceMarker { } }
namespace Sandbox.Game.GUI { internal static class NamespaceMarker { } }

namespace Sandbox.Game.Localization
{
    public static class MySpaceTexts
    {
        public static readonly MyStringId TerminalTab_GPS_FromChatDescPrefix = MyStringId.GetOrCompute("TerminalTab_GPS_FromChatDescPrefix");
    }
}

namespace Sandbox.Graphics.GUI
{
    public static class MyGuiSandbox
    {
        public static readonly List<string> WhitelistedUrls = new List<string>();
        public static bool IsUrlWhitelisted(string url) => WhitelistedUrls.Any(w => url.StartsWith(w, StringComparison.OrdinalIgnoreCase));
    }
}
