// Stand-in for the game's VRage library (object builders, entities and their components, network
// identifiers, replication, utilities) as the Nexus plug-in calls it. No game simulation: entities
// are plain objects held in the stand-in's entity list.
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Xml.Serialization;
using ProtoBuf;
using VRage;
using VRage.Game;
using VRage.Game.Components;
using VRage.Game.Entity;
using VRage.Network;
using VRage.ObjectBuilders;
using VRageMath;

namespace VRage
{
    [ProtoContract]
    public struct MyPositionAndOrientation
    {
        [ProtoMember(1)] public SerializableVector3D Position;
        [ProtoMember(2)] public SerializableVector3 Forward;
        [ProtoMember(3)] public SerializableVector3 Up;

        public MyPositionAndOrientation(MatrixD matrix)
        {
            Position = matrix.Translation;
            Forward = (Vector3)matrix.Forward;
            Up = (Vector3)matrix.Up;
        }

        public MyPositionAndOrientation(Vector3D position, Vector3 forward, Vector3 up) { Position = position; Forward = forward; Up = up; }

        public MatrixD GetMatrix() => MatrixD.CreateWorld(Position, (Vector3)Forward, (Vector3)Up);
    }

    [ProtoContract]
    public struct SerializableVector3
    {
        [ProtoMember(1)] public float X;
        [ProtoMember(2)] public float Y;
        [ProtoMember(3)] public float Z;
        public SerializableVector3(float x, float y, float z) { X = x; Y = y; Z = z; }
        public static implicit operator Vector3(SerializableVector3 v) => new Vector3(v.X, v.Y, v.Z);
        public static implicit operator SerializableVector3(Vector3 v) => new SerializableVector3(v.X, v.Y, v.Z);
    }

    [ProtoContract]
    public struct SerializableVector3D
    {
        [ProtoMember(1)] public double X;
        [ProtoMember(2)] public double Y;
        [ProtoMember(3)] public double Z;
        public SerializableVector3D(double x, double y, double z) { X = x; Y = y; Z = z; }
        public static implicit operator Vector3D(SerializableVector3D v) => new Vector3D(v.X, v.Y, v.Z);
        public static implicit operator SerializableVector3D(Vector3D v) => new SerializableVector3D(v.X, v.Y, v.Z);
    }

    /// <summary>Gzip compression of byte arrays.</summary>
    public static class MyCompression
    {
        public static byte[] Compress(byte[] data)
        {
            using (var output = new MemoryStream())
            {
                using (var gz = new GZipStream(output, CompressionMode.Compress))
                    gz.Write(data, 0, data.Length);
                return output.ToArray();
            }
        }
    }

    /// <summary>Hands out entity ids and remembers the ones in use.</summary>
    public static class MyEntityIdentifier
    {
        private static readonly HashSet<long> Used = new HashSet<long>();
        private static long m_last = 1000;

        public static void MarkIdUsed(long id) { lock (Used) Used.Add(id); }
        /// <summary>
        /// Ids come out in plain counting order from 1001 on, skipping any marked used, and none is
        /// ever freed. The game's allocator instead builds each id with an object-type tag in its
        /// top bits, so ids from this stub carry no type.
        /// </summary>
        public static long AllocateId()
        {
            lock (Used)
            {
                while (Used.Contains(++m_last)) { }
                Used.Add(m_last);
                return m_last;
            }
        }
    }
}

namespace VRage.Collections
{
    public class MyConcurrentDictionary<TKey, TValue> : IEnumerable<KeyValuePair<TKey, TValue>>
    {
        private readonly ConcurrentDictionary<TKey, TValue> m_dictionary = new ConcurrentDictionary<TKey, TValue>();
        public int Count => m_dictionary.Count;
        public TValue this[TKey key] { get => m_dictionary[key]; set => m_dictionary[key] = value; }
        /// <summary>
        /// Add overwrites the value of a key that is already present, unlike the game's concurrent
        /// dictionary, whose Add passes the pair on to Dictionary.Add and throws on a duplicate
        /// key.
        /// </summary>
        public void Add(TKey key, TValue value) => m_dictionary[key] = value;
        public bool Remove(TKey key) => m_dictionary.TryRemove(key, out _);
        public bool TryGetValue(TKey key, out TValue value) => m_dictionary.TryGetValue(key, out value);
        public bool ContainsKey(TKey key) => m_dictionary.ContainsKey(key);
        public IEnumerator<KeyValuePair<TKey, TValue>> GetEnumerator() => m_dictionary.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class MyConcurrentHashSet<T> : IEnumerable<T>
    {
        private readonly ConcurrentDictionary<T, byte> m_set = new ConcurrentDictionary<T, byte>();
        public int Count => m_set.Count;
        public bool Add(T item) => m_set.TryAdd(item, 0);
        public bool Remove(T item) => m_set.TryRemove(item, out _);
        public bool Contains(T item) => m_set.ContainsKey(item);
        public IEnumerator<T> GetEnumerator() => m_set.Keys.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}

namespace VRage.Utils
{
    public struct MyStringId : IEquatable<MyStringId>
    {
        private static readonly ConcurrentDictionary<string, int> Ids = new ConcurrentDictionary<string, int>();
        private static readonly ConcurrentDictionary<int, string> Names = new ConcurrentDictionary<int, string>();
        public readonly int Id;
        private MyStringId(int id) { Id = id; }
        public string String => Names.TryGetValue(Id, out var s) ? s : "";
        public static MyStringId GetOrCompute(string text)
        {
            var id = Ids.GetOrAdd(text ?? "", t => Ids.Count + 1);
            Names[id] = text ?? "";
            return new MyStringId(id);
        }
        public bool Equals(MyStringId other) => Id == other.Id;
        public override string ToString() => String;
    }

    public struct MyStringHash : IEquatable<MyStringHash>
    {
        public readonly int m_hash;
        public readonly string String;
        private MyStringHash(string text) { String = text ?? ""; m_hash = StringComparer.Ordinal.GetHashCode(String); }
        public static readonly MyStringHash NullOrEmpty = new MyStringHash("");
        public static MyStringHash GetOrCompute(string text) => new MyStringHash(text);
        public bool Equals(MyStringHash other) => m_hash == other.m_hash && String == other.String;
        public override bool Equals(object obj) => obj is MyStringHash h && Equals(h);
        public override int GetHashCode() => m_hash;
        public static bool operator ==(MyStringHash a, MyStringHash b) => a.Equals(b);
        public static bool operator !=(MyStringHash a, MyStringHash b) => !a.Equals(b);
        public override string ToString() => String;
    }

    public static class MyUtils
    {
        private static readonly Random m_random = new Random();

        public static int GetRandomInt(int maxValue) { lock (m_random) return m_random.Next(maxValue); }
        public static double GetRandomDouble(double min, double max) { lock (m_random) return min + m_random.NextDouble() * (max - min); }

        /// <summary>A random vector with each component in [-1, 1).</summary>
        public static Vector3D GetRandomVector3D() => new Vector3D(GetRandomDouble(-1, 1), GetRandomDouble(-1, 1), GetRandomDouble(-1, 1));
    }

}

namespace VRage.Library.Utils
{
    public struct MyTimeSpan
    {
        public readonly long Ticks;
        public MyTimeSpan(long ticks) { Ticks = ticks; }
        public double Seconds => Ticks / (double)TimeSpan.TicksPerSecond;
        public static MyTimeSpan FromSeconds(double s) => new MyTimeSpan((long)(s * TimeSpan.TicksPerSecond));
    }
}

namespace VRage.Serialization
{
    /// <summary>A dictionary that protobuf-net and XmlSerializer can both write (XML as a list of key/value items).</summary>
    [ProtoContract]
    public class SerializableDictionary<TKey, TValue>
    {
        public struct Entry
        {
            public TKey Key;
            public TValue Value;
        }

        [ProtoMember(1), System.Xml.Serialization.XmlIgnore] public Dictionary<TKey, TValue> Dictionary = new Dictionary<TKey, TValue>();
        public TValue this[TKey key] { get => Dictionary[key]; set => Dictionary[key] = value; }

        [System.Xml.Serialization.XmlArray("dictionary"), System.Xml.Serialization.XmlArrayItem("item")]
        public Entry[] Items
        {
            get => Dictionary.Select(p => new Entry { Key = p.Key, Value = p.Value }).ToArray();
            set { Dictionary = new Dictionary<TKey, TValue>(); foreach (var i in value ?? new Entry[0]) Dictionary[i.Key] = i.Value; }
        }
    }

    /// <summary>Writes a value to a bit stream; the stand-in stream keeps the written values.</summary>
    public static class MySerializer
    {
        public static void Write<T>(VRage.Library.Collections.BitStream stream, ref T value) => stream.Values.Add(value);
    }
}

namespace VRage.Library.Collections
{
    /// <summary>A readable/writable sequence of values; positions count values read (not bits).</summary>
    public class BitStream
    {
        public readonly List<object> Values = new List<object>();
        public long BitPosition { get; private set; }
        public void WriteInt64(long value) => Values.Add(value);
        public long ReadInt64() => (long)Values[(int)BitPosition++];
        public void SetBitPositionRead(long position) => BitPosition = position;
    }
}

namespace VRage.ObjectBuilders
{
    [ProtoContract, XmlInclude(typeof(MyObjectBuilder_EntityBase)), XmlInclude(typeof(MyObjectBuilder_CubeBlock))]
    [ProtoInclude(100, typeof(MyObjectBuilder_EntityBase))]
    [ProtoInclude(101, typeof(MyObjectBuilder_CubeBlock))]
    [ProtoInclude(102, typeof(MyObjectBuilder_Identity))]
    [ProtoInclude(103, typeof(MyObjectBuilder_Player))]
    [ProtoInclude(104, typeof(MyObjectBuilder_Toolbar))]
    [ProtoInclude(105, typeof(MyObjectBuilder_Checkpoint))]
    [ProtoInclude(106, typeof(MyObjectBuilder_Gps))]
    [ProtoInclude(107, typeof(MyObjectBuilder_Definitions))]
    [ProtoInclude(108, typeof(MyObjectBuilder_SessionComponent))]
    [ProtoInclude(109, typeof(MyObjectBuilder_ComponentBase))]
    [ProtoInclude(110, typeof(MyObjectBuilder_World))]
    public abstract class MyObjectBuilder_Base
    {
        [ProtoMember(1)] public string SubtypeName { get; set; }
        [XmlIgnore] public MyObjectBuilderType TypeId => new MyObjectBuilderType(GetType());
        public MyObjectBuilder_Base Clone() => (MyObjectBuilder_Base)MyObjectBuilderSerializer.Clone(this);
    }

    public struct MyObjectBuilderType
    {
        public readonly Type Type;
        public MyObjectBuilderType(Type type) { Type = type; }
        public override string ToString() => Type?.Name ?? "";
    }

    [ProtoContract]
    public struct SerializableDefinitionId
    {
        [ProtoMember(1)] public string TypeIdString;
        [ProtoMember(2)] public string SubtypeName;
        public SerializableDefinitionId(string typeId, string subtype) { TypeIdString = typeId; SubtypeName = subtype; }
        public override string ToString() => TypeIdString + "/" + SubtypeName;
    }

    public static class MyObjectBuilderSerializer
    {
        public static T CreateNewObject<T>() where T : MyObjectBuilder_Base, new() => new T();

        public static object Clone(MyObjectBuilder_Base builder)
        {
            using (var ms = new MemoryStream())
            {
                Serializer.NonGeneric.Serialize(ms, builder);
                ms.Position = 0;
                return Serializer.NonGeneric.Deserialize(builder.GetType(), ms);
            }
        }
    }
}

namespace VRage.ObjectBuilders.Private
{
    /// <summary>Object builder (de)serialization: protobuf-net for the binary form, XmlSerializer for XML.</summary>
    public static class MyObjectBuilderSerializerKeen
    {
        public static void SerializePB(Stream stream, MyObjectBuilder_Base builder) => Serializer.Serialize(stream, builder);

        public static bool DeserializePB<T>(Stream stream, out T builder) where T : MyObjectBuilder_Base
        {
            builder = (T)Serializer.Deserialize<MyObjectBuilder_Base>(stream);
            return builder != null;
        }

        public static bool SerializeXML(Stream stream, MyObjectBuilder_Base builder)
        {
            new XmlSerializer(builder.GetType()).Serialize(stream, builder);
            return true;
        }

        /// <summary>
        /// The compress argument is ignored here, and the file is always written as plain XML. The
        /// game's serializer gzips the output when compress is true.
        /// </summary>
        public static bool SerializeXML(string path, bool compress, MyObjectBuilder_Base builder)
        {
            using (var file = File.Create(path))
                return SerializeXML(file, builder);
        }

        public static bool DeserializeXML<T>(byte[] data, out T builder, out ulong sizeInBytes) where T : MyObjectBuilder_Base
        {
            sizeInBytes = (ulong)(data?.Length ?? 0);
            builder = null;
            try
            {
                using (var ms = new MemoryStream(data))
                    builder = (T)new XmlSerializer(typeof(T)).Deserialize(ms);
                return builder != null;
            }
            catch (InvalidOperationException) { return false; }
        }

        public static bool DeserializeXML<T>(string path, out T builder) where T : MyObjectBuilder_Base
        {
            builder = null;
            try
            {
                using (var file = File.OpenRead(path))
                    builder = (T)new XmlSerializer(typeof(T)).Deserialize(file);
                return builder != null;
            }
            catch (InvalidOperationException) { return false; }
        }
    }
}

namespace VRage.Game
{
    public enum MyOwnershipShareModeEnum : byte { None, Faction, All }
    public enum MyCubeSize : byte { Large, Small }
    public enum MyToolbarType { Character, SmallCockpit, LargeCockpit, Ship, Seat, ButtonPanel, Spectator, None }
    public enum MyGameModeEnum { Creative, Survival }
    public enum MyOnlineModeEnum { OFFLINE, PUBLIC, FRIENDS, PRIVATE }
    public enum MyFactionTypes { None, PlayerMade, Miner, Trader, Builder, Pirate, Military }

    [ProtoContract]
    public struct WorkshopId
    {
        [ProtoMember(1)] public ulong Id;
        [ProtoMember(2)] public string ServiceName;
        public WorkshopId(ulong id, string serviceName = "Steam") { Id = id; ServiceName = serviceName; }
    }

    public class MyModContext
    {
        public string ModName { get; set; }
        public string ModId { get; set; }
        public string ModPath { get; set; }
    }

    [ProtoContract]
    [ProtoInclude(200, typeof(MyObjectBuilder_CubeGrid))]
    [ProtoInclude(201, typeof(MyObjectBuilder_Character))]
    [XmlInclude(typeof(MyObjectBuilder_CubeGrid)), XmlInclude(typeof(MyObjectBuilder_Character))]
    public class MyObjectBuilder_EntityBase : MyObjectBuilder_Base
    {
        [ProtoMember(1)] public long EntityId;
        [ProtoMember(2)] public string Name;
        [ProtoMember(3)] public MyPositionAndOrientation? PositionAndOrientation;
        [ProtoMember(4)] public MyObjectBuilder_ComponentContainer ComponentContainer = new MyObjectBuilder_ComponentContainer();
    }

    [ProtoContract]
    public class MyObjectBuilder_CubeGrid : MyObjectBuilder_EntityBase
    {
        [ProtoMember(1)] public string DisplayName;
        [ProtoMember(2)] public MyCubeSize GridSizeEnum;
        [ProtoMember(3)] public bool IsStatic;
        [ProtoMember(4)] public List<MyObjectBuilder_CubeBlock> CubeBlocks = new List<MyObjectBuilder_CubeBlock>();
        [ProtoMember(5)] public SerializableVector3 LinearVelocity;
        [ProtoMember(6)] public SerializableVector3 AngularVelocity;
    }

    [ProtoContract]
    public class MyObjectBuilder_Character : MyObjectBuilder_EntityBase
    {
        [ProtoMember(1)] public string CharacterModel;
        [ProtoMember(2)] public long? OwningPlayerIdentityId;
        [ProtoMember(3)] public long RelativeDampeningEntity;
        [ProtoMember(4)] public SerializableVector3 LinearVelocity;
    }

    [ProtoContract]
    public class MyObjectBuilder_Toolbar : MyObjectBuilder_Base
    {
        [ProtoMember(1)] public MyToolbarType ToolbarType;
        [ProtoMember(2)] public List<long> Slots = new List<long>();
    }

    [ProtoContract]
    public class MyObjectBuilder_Identity : MyObjectBuilder_Base
    {
        [ProtoMember(1)] public long IdentityId;
        [ProtoMember(2)] public string DisplayName;
        [ProtoMember(3)] public string CharacterModel;
        [ProtoMember(4)] public long CharacterEntityId;
        [ProtoMember(5)] public List<long> SavedCharacters = new List<long>();
        [ProtoMember(6)] public int TransferedPCUDelta;
        [ProtoMember(7)] public int BlockLimitModifier;
        [ProtoMember(8)] public List<string> RespawnShips;
        [ProtoMember(9)] public SerializableVector3D? LastDeathPosition;
        [ProtoMember(10)] public List<long> ActiveContracts;
        [ProtoMember(11)] public DateTime LastLoginTime;
        [ProtoMember(12)] public DateTime LastLogoutTime;
    }

    [ProtoContract]
    public class MyObjectBuilder_Player : MyObjectBuilder_Base
    {
        [ProtoMember(1)] public string DisplayName;
        [ProtoMember(2)] public long IdentityId;
        [ProtoMember(3)] public bool Connected;
        [ProtoMember(4)] public VRage.Game.ModAPI.MyPromoteLevel PromoteLevel;
        [ProtoMember(5)] public MyObjectBuilder_Toolbar Toolbar;
        [ProtoMember(6)] public List<long> EntityCameraData;
        [ProtoMember(7)] public List<Vector3> BuildColorSlots;
        [ProtoMember(8)] public bool CreativeToolsEnabled;
        [ProtoMember(9)] public int BuildColorSlot;
        [ProtoMember(10)] public bool IsWildlifeAgent;
    }

    [ProtoContract]
    public class MyObjectBuilder_Gps : MyObjectBuilder_Base
    {
        [ProtoContract]
        public struct Entry
        {
            [ProtoMember(1)] public string name;
            [ProtoMember(2)] public string description;
            [ProtoMember(3)] public Vector3D coords;
            [ProtoMember(4)] public bool showOnHud;
            [ProtoMember(5)] public long entityId;
        }

        [ProtoMember(1)] public List<Entry> Entries = new List<Entry>();
    }

    [ProtoContract]
    public class MyObjectBuilder_SessionSettings
    {
        [ProtoMember(1)] public bool ScenarioEditMode;
        [ProtoMember(2)] public MyGameModeEnum GameMode;
        [ProtoMember(3)] public short MaxPlayers = 4;
        [ProtoMember(4)] public VRage.Serialization.SerializableDictionary<string, short> BlockTypeLimits = new VRage.Serialization.SerializableDictionary<string, short>();
    }

    [ProtoContract]
    public class MyObjectBuilder_Checkpoint : MyObjectBuilder_Base
    {
        [ProtoContract]
        public struct ModItem
        {
            [ProtoMember(1)] public string Name;
            [ProtoMember(2)] public ulong PublishedFileId;
            [ProtoMember(3)] public string PublishedServiceName;
            public ModItem(ulong publishedFileId, string publishedServiceName) { Name = publishedFileId + ".sbm"; PublishedFileId = publishedFileId; PublishedServiceName = publishedServiceName; }
        }

        [ProtoContract]
        public class PlayerId
        {
            [ProtoMember(1)] public ulong ClientId;
            [ProtoMember(2)] public int SerialId;
        }

        [ProtoMember(1)] public string SessionName;
        [ProtoMember(2)] public string Description;
        [ProtoMember(3)] public string Password;
        [ProtoMember(4)] public MyObjectBuilder_SessionSettings Settings = new MyObjectBuilder_SessionSettings();
        [ProtoMember(5)] public ulong? WorkshopId;
        [ProtoMember(6)] public ulong? WorkshopId1;
        [ProtoMember(7)] public long ElapsedGameTime;
        [ProtoMember(8)] public DateTime LastSaveTime;
        [ProtoMember(9)] public int AppVersion;
        [ProtoMember(10)] public List<ModItem> Mods = new List<ModItem>();
        [ProtoMember(11)] public List<MyObjectBuilder_Identity> Identities = new List<MyObjectBuilder_Identity>();
        [ProtoMember(12)] public List<MyObjectBuilder_SessionComponent> SessionComponents = new List<MyObjectBuilder_SessionComponent>();
        [ProtoMember(13)] public VRage.Serialization.SerializableDictionary<long, MyObjectBuilder_Gps> Gps = new VRage.Serialization.SerializableDictionary<long, MyObjectBuilder_Gps>();
        [ProtoMember(14)] public MyObjectBuilder_Toolbar CharacterToolbar;
        [ProtoMember(15)] public VRage.Serialization.SerializableDictionary<PlayerId, MyObjectBuilder_Player> AllPlayersData = new VRage.Serialization.SerializableDictionary<PlayerId, MyObjectBuilder_Player>();
        [ProtoMember(16)] public MyObjectBuilder_FactionCollection Factions = new MyObjectBuilder_FactionCollection();
        [ProtoMember(17)] public List<ulong> Clients;
        [ProtoMember(18)] public List<string> ChatHistory;
        [ProtoMember(19)] public List<long> ConnectedPlayers;
        [ProtoMember(20)] public List<long> DisconnectedPlayers;
        [ProtoMember(21)] public List<long> ControlledEntities;
        [ProtoMember(22)] public string ScriptManagerData;
        [ProtoMember(23)] public Vector3I CurrentSector;
        [ProtoMember(24)] public MyPositionAndOrientation SpectatorPosition;
        [ProtoMember(25)] public float SpectatorSpeed;
        [ProtoMember(26)] public bool SpectatorIsLightOn;
        [ProtoMember(27)] public double SpectatorDistance;
        [ProtoMember(28)] public long? CameraEntity;
        [ProtoMember(29)] public SerializableDefinitionId Scenario;
        [ProtoMember(30)] public List<long> RespawnCooldowns;
        [ProtoMember(31)] public int PreviousEnvironmentHostility;
        [ProtoMember(32)] public SerializableDefinitionId? GameDefinition;
        [ProtoMember(33)] public DateTime InGameTime;
        [ProtoMember(34)] public string CustomSkybox;
    }

    [ProtoContract]
    public class MyObjectBuilder_FactionCollection
    {
        [ProtoMember(1)] public List<MyObjectBuilder_Faction> Factions = new List<MyObjectBuilder_Faction>();
    }

    [ProtoContract]
    public class MyObjectBuilder_Faction
    {
        [ProtoMember(1)] public long FactionId;
        [ProtoMember(2)] public string Tag;
        [ProtoMember(3)] public int TransferedPCUDelta;
        [ProtoMember(4)] public int Score;
        [ProtoMember(5)] public MyFactionTypes FactionType = MyFactionTypes.PlayerMade;
        [ProtoMember(6)] public List<long> Stations = new List<long>();
    }

    [ProtoContract]
    public class MyObjectBuilder_World : MyObjectBuilder_Base
    {
        [ProtoMember(1)] public MyObjectBuilder_Checkpoint Checkpoint;
        [ProtoMember(2)] public List<MyObjectBuilder_EntityBase> SectorEntities = new List<MyObjectBuilder_EntityBase>();
        public List<BoundingBoxD> Clusters;
    }

    [ProtoContract]
    public class MyObjectBuilder_PrefabDefinition
    {
        [ProtoMember(1)] public MyObjectBuilder_CubeGrid[] CubeGrids = new MyObjectBuilder_CubeGrid[0];
    }

    [ProtoContract]
    public class MyObjectBuilder_ShipBlueprintDefinition
    {
        [ProtoMember(1)] public MyObjectBuilder_CubeGrid[] CubeGrids = new MyObjectBuilder_CubeGrid[0];
    }

    [ProtoContract]
    public class MyObjectBuilder_Definitions : MyObjectBuilder_Base
    {
        [ProtoMember(1)] public MyObjectBuilder_PrefabDefinition[] Prefabs;
        [ProtoMember(2)] public MyObjectBuilder_ShipBlueprintDefinition[] ShipBlueprints;
    }

    [ProtoContract]
    public class MyObjectBuilder_WeatherLightning
    {
        [ProtoMember(1)] public int MaxLife;
        [ProtoMember(2)] public float BoltLength;
        [ProtoMember(3)] public float BoltRadius;
        [ProtoMember(4)] public int BoltParts;
        [ProtoMember(5)] public float ExplosionRadius;
    }

    [ProtoContract]
    [ProtoInclude(300, typeof(VRage.Game.ObjectBuilders.Components.BankingAndCurrency.MyObjectBuilder_BankingSystem))]
    [XmlInclude(typeof(VRage.Game.ObjectBuilders.Components.BankingAndCurrency.MyObjectBuilder_BankingSystem))]
    public class MyObjectBuilder_SessionComponent : MyObjectBuilder_Base
    {
    }

    [ProtoContract]
    public class MyObjectBuilder_ComponentContainer
    {
        [ProtoContract]
        public class ComponentData
        {
            [ProtoMember(1)] public string TypeId;
            [ProtoMember(2)] public MyObjectBuilder_ComponentBase Component;
        }

        [ProtoMember(1)] public List<ComponentData> Components = new List<ComponentData>();
    }

    [ProtoContract]
    [ProtoInclude(400, typeof(VRage.Game.ObjectBuilders.Components.MyObjectBuilder_HierarchyComponentBase))]
    [XmlInclude(typeof(VRage.Game.ObjectBuilders.Components.MyObjectBuilder_HierarchyComponentBase))]
    public class MyObjectBuilder_ComponentBase : MyObjectBuilder_Base
    {
    }

    /// <summary>Blocks of a grid; the derived block builders stand in for the game's block types.</summary>
    [ProtoContract]
    [ProtoInclude(501, typeof(Sandbox.Common.ObjectBuilders.MyObjectBuilder_LandingGear))]
    [ProtoInclude(502, typeof(Sandbox.Common.ObjectBuilders.MyObjectBuilder_TerminalBlock))]
    [XmlInclude(typeof(Sandbox.Common.ObjectBuilders.MyObjectBuilder_Cockpit)), XmlInclude(typeof(Sandbox.Common.ObjectBuilders.MyObjectBuilder_LandingGear)), XmlInclude(typeof(Sandbox.Common.ObjectBuilders.MyObjectBuilder_TerminalBlock))]
    public class MyObjectBuilder_CubeBlock : MyObjectBuilder_Base
    {
        [ProtoMember(1)] public long EntityId;
        [ProtoMember(2)] public long Owner;
        [ProtoMember(3)] public long BuiltBy;
        [ProtoMember(4)] public MyOwnershipShareModeEnum ShareMode;
        [ProtoMember(5)] public Vector3I Min;
        [ProtoMember(6)] public MyObjectBuilder_ComponentContainer ComponentContainer = new MyObjectBuilder_ComponentContainer();
    }
}

namespace VRage.Game.ObjectBuilders.ComponentSystem { internal static class NamespaceMarker { } }

namespace VRage.Game.ObjectBuilders.Components
{
    [ProtoContract]
    public class MyObjectBuilder_HierarchyComponentBase : MyObjectBuilder_ComponentBase
    {
        [ProtoMember(1)] public List<MyObjectBuilder_EntityBase> Children = new List<MyObjectBuilder_EntityBase>();
    }
}

namespace VRage.Game.ObjectBuilders.Components.BankingAndCurrency
{
    [ProtoContract]
    public class MyObjectBuilder_BankingSystem : MyObjectBuilder_SessionComponent
    {
        [ProtoMember(1)] public List<MyObjectBuilder_AccountInfo> Accounts = new List<MyObjectBuilder_AccountInfo>();
    }

    [ProtoContract]
    public class MyObjectBuilder_AccountInfo
    {
        [ProtoMember(1)] public long OwnerIdentifier;
        [ProtoMember(2)] public long Balance;
    }
}

namespace Sandbox.Common.ObjectBuilders
{
    [ProtoContract]
    [ProtoInclude(600, typeof(MyObjectBuilder_Cockpit))]
    public class MyObjectBuilder_TerminalBlock : MyObjectBuilder_CubeBlock
    {
        [ProtoMember(1)] public string CustomName;
        [ProtoMember(2)] public string CustomData;
    }

    [ProtoContract]
    public class MyObjectBuilder_Cockpit : MyObjectBuilder_TerminalBlock
    {
        [ProtoMember(1)] public MyObjectBuilder_Character Pilot;
        [ProtoMember(2)] public bool IsMainCockpit;
        [ProtoMember(3)] public SerializableBlockOrientation BlockOrientation = new SerializableBlockOrientation(Base6Directions.Direction.Forward, Base6Directions.Direction.Up);
    }

    [ProtoContract]
    public class MyObjectBuilder_LandingGear : MyObjectBuilder_CubeBlock
    {
        [ProtoMember(1)] public bool AutoLock;
        [ProtoMember(2)] public bool IsLocked;
        [ProtoMember(3)] public bool? MasterToSlave;
        [ProtoMember(4)] public SerializableVector3? GearPivotPosition;
        [ProtoMember(5)] public SerializableVector3? OtherPivot;
        [ProtoMember(6)] public long? AttachedEntityId;
        [ProtoMember(7)] public SpaceEngineers.Game.ModAPI.LandingGearMode LockMode;
    }
}

namespace VRage.Game
{
    [ProtoContract]
    public struct SerializableBlockOrientation
    {
        [ProtoMember(1)] public Base6Directions.Direction Forward;
        [ProtoMember(2)] public Base6Directions.Direction Up;
        public SerializableBlockOrientation(Base6Directions.Direction forward, Base6Directions.Direction up) { Forward = forward; Up = up; }
    }
}

namespace SpaceEngineers.Game.ModAPI
{
    public enum LandingGearMode { Unlocked, ReadyToLock, Locked }
}
