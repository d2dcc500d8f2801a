// Stand-in for the game's VRage entity, component, network and replication types as the Nexus
// plug-in calls them. Entities are plain objects; network sends are recorded, not transmitted.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using VRage.Collections;
using VRage.Game;
using VRage.Game.Components;
using VRage.Game.Entity;
using VRage.Game.ModAPI.Ingame;
using VRage.ObjectBuilders;
using VRageMath;

namespace VRage.Game.ModAPI.Ingame
{
    public interface IMyEntity
    {
        long EntityId { get; }
        string DisplayName { get; }
        MatrixD WorldMatrix { get; }
        Vector3D GetPosition();
    }
}

namespace VRage.Game.ModAPI
{
    public enum MyPromoteLevel { None, Scripter, Moderator, SpaceMaster, Admin, Owner }


    public interface IMyCharacter : VRage.Game.ModAPI.Ingame.IMyEntity { }

    public interface IMyPlayer
    {
        string DisplayName { get; }
        ulong SteamUserId { get; }
        long IdentityId { get; }
        IMyCharacter Character { get; }
        MyPromoteLevel PromoteLevel { get; }
        Vector3D GetPosition();
    }

    public interface IMyFaction
    {
        System.Collections.Generic.IReadOnlyDictionary<long, Sandbox.Game.World.MyFactionMember> Members { get; }
        long FactionId { get; }
        string Tag { get; }
        string Name { get; }
        long FounderId { get; }
        bool IsFounder(long playerId);
        bool IsMember(long playerId);
    }
}

namespace VRage.ModAPI { internal static class NamespaceMarker { } }

namespace Sandbox.Game.World
{
    public struct MyFactionMember
    {
        public long PlayerId;
        public bool IsLeader;
        public bool IsFounder;
        public MyFactionMember(long playerId, bool isLeader, bool isFounder = false) { PlayerId = playerId; IsLeader = isLeader; IsFounder = isFounder; }
    }
}

namespace VRage
{
    /// <summary>Localized texts by id; the stand-in's text is the id's name.</summary>
    public static class MyTexts
    {
        public static string GetString(VRage.Utils.MyStringId id) => id.String;
    }
}
namespace VRage.Game.Components.Interfaces { internal static class NamespaceMarker { } }
namespace VRage.ObjectBuilder { internal static class NamespaceMarker { } }
namespace VRage.Group { internal static class NamespaceMarker { } }
namespace VRage.Replication { internal static class NamespaceMarker { } }
namespace VRage.FileSystem { public static class MyFileSystem { public static string UserDataPath { get; set; } = System.IO.Directory.GetCurrentDirectory(); } }
namespace VRage.Library { internal static class NamespaceMarker { } }
namespace VRage.ObjectBuilders.Definitions { internal static class NamespaceMarker { } }
namespace VRage.Game.Definitions { internal static class NamespaceMarker { } }
namespace VRage.Game.GlobalDefinitions { internal static class NamespaceMarker { } }
namespace VRage.Game.ObjectBuilders.Definitions.SessionComponents { internal static class NamespaceMarker { } }
namespace VRage.Game.ObjectBuilders.Components { internal static class NamespaceMarker { } }

namespace VRage.Game.Components
{
    public enum MyPhysicsForceType { APPLY_WORLD_IMPULSE_AND_WORLD_ANGULAR_IMPULSE, ADD_BODY_FORCE_AND_BODY_TORQUE, APPLY_WORLD_FORCE }

    public abstract class MyEntityComponentBase
    {
        public MyEntity Entity { get; internal set; }
    }

    /// <summary>Holds the entity's components by type.</summary>
    public class MyEntityComponentContainer
    {
        private readonly List<MyEntityComponentBase> m_components = new List<MyEntityComponentBase>();
        private readonly MyEntity m_entity;
        public MyEntityComponentContainer(MyEntity entity) { m_entity = entity; }
        public T Get<T>() where T : MyEntityComponentBase => m_components.OfType<T>().FirstOrDefault();
        public void Add(MyEntityComponentBase component) { component.Entity = m_entity; m_components.Add(component); }
        public IEnumerable<MyEntityComponentBase> All => m_components;
    }

    /// <summary>World placement of an entity: world matrix plus a local box.</summary>
    public class MyPositionComponentBase : MyEntityComponentBase
    {
        private MatrixD m_worldMatrix = MatrixD.Identity;
        public BoundingBox LocalAABB { get; set; } = new BoundingBox(new Vector3(-1, -1, -1), new Vector3(1, 1, 1));
        public ref readonly MatrixD WorldMatrixRef => ref m_worldMatrix;
        public MatrixD WorldMatrix => m_worldMatrix;
        public BoundingBoxD WorldAABB
        {
            get
            {
                var box = new BoundingBoxD();
                var corners = new Vector3D[8];
                new MyOrientedBoundingBoxD(LocalAABB, m_worldMatrix).GetCorners(corners, 0);
                foreach (var c in corners) box.Include(c);
                return box;
            }
        }
        public Vector3D GetPosition() => m_worldMatrix.Translation;
        /// <summary>
        /// Only the matrix is stored and every other argument is ignored, so no child entity moves
        /// and no position-changed event is raised. The game's position component updates its
        /// children and notifies its listeners when the world matrix is set.
        /// </summary>
        public void SetWorldMatrix(ref MatrixD worldMatrix, object source = null, bool forceUpdate = false, bool updateChildren = true, bool updateLocal = true, bool skipTeleportCheck = false, bool forceUpdateAllChildren = false, bool ignoreAssert = false, bool forceUpdateAabb = false)
            => m_worldMatrix = worldMatrix;
    }

    /// <summary>Velocities and mass of an entity; forces are accumulated as a velocity change per second.</summary>
    public class MyPhysicsComponentBase : MyEntityComponentBase
    {
        public Vector3 LinearVelocity { get; set; }
        public Vector3 AngularVelocity { get; set; }
        public Vector3 LinearAcceleration { get; set; }
        public float Mass { get; set; } = 1000;
        public Vector3D CenterOfMassWorld => Entity?.PositionComp.GetPosition() ?? Vector3D.Zero;
        /// <summary>
        /// Returns the linear velocity for every point. The game's version adds the spin from the
        /// angular velocity about the centre of mass, so points away from the centre get a
        /// different answer there.
        /// </summary>
        public Vector3 GetVelocityAtPoint(Vector3D worldPos) => LinearVelocity;

        /// <summary>
        /// No physics body is touched here. The type, position, torque and maxSpeed arguments are
        /// ignored, and LinearAcceleration is only set to force divided by mass: a force of 5000 on
        /// the default 1000 kg mass gives 5. The game applies the force or impulse to the entity's
        /// rigid body instead.
        /// </summary>
        public void AddForce(MyPhysicsForceType type, Vector3? force, Vector3D? position, Vector3? torque, float? maxSpeed = null, bool applyImmediately = true, bool activeOnly = false)
        {
            if (force.HasValue && Mass > 0)
                LinearAcceleration = force.Value / Mass;
        }
    }
}

namespace VRage.Game.Entity
{
    public enum MyEntityQueryType : byte { Static = 1, Dynamic = 2, Both = 3 }

    /// <summary>Base of every entity: id, names, placement, physics and components.</summary>
    public class MyEntity : IMyEntity
    {
        public MyEntity()
        {
            Components = new MyEntityComponentContainer(this);
            PositionComp = new MyPositionComponentBase();
            Components.Add(PositionComp);
        }

        public long EntityId { get; set; }
        public string Name { get; set; }
        public string DisplayName { get; set; }
        public MyEntityComponentContainer Components { get; }
        public MyPositionComponentBase PositionComp { get; }
        public MyEntity Parent { get; set; }
        public bool MarkedForClose { get; private set; }
        public bool Closed { get; private set; }
        public bool InScene { get; set; } = true;
        public MatrixD WorldMatrix { get => PositionComp.WorldMatrix; set => PositionComp.SetWorldMatrix(ref value); }
        public Vector3D GetPosition() => PositionComp.GetPosition();

        private MyPhysicsComponentBase m_physics;
        public MyPhysicsComponentBase Physics
        {
            get => m_physics;
            set { m_physics = value; if (value != null) Components.Add(value); }
        }

        public event Action<MyEntity> OnClose;
        public event Action<MyEntity> OnMarkForClose;

        /// <summary>Marks the entity for close and closes it (the stand-in has no frame to wait for).</summary>
        public virtual void Close()
        {
            if (Closed) return;
            MarkedForClose = true;
            OnMarkForClose?.Invoke(this);
            Closed = true;
            InScene = false;
            OnClose?.Invoke(this);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public virtual void Teleport(MatrixD worldMatrix, object source = null, bool ignoreAssert = false)
        {
            PositionComp.SetWorldMatrix(ref worldMatrix, source);
        }

        public virtual MyObjectBuilder_EntityBase GetObjectBuilder(bool copy = false)
        {
            return new MyObjectBuilder_EntityBase { EntityId = EntityId, Name = Name, PositionAndOrientation = new MyPositionAndOrientation(WorldMatrix) };
        }
    }
}

namespace VRage.Groups
{
    /// <summary>Groups of linked nodes (grids joined by connectors, rotors, etc.).</summary>
    public class MyGroups<TNode, TGroupData> where TNode : class where TGroupData : new()
    {
        public class Node
        {
            public TNode NodeData { get; internal set; }
            public Group Group { get; internal set; }
        }

        public class Group
        {
            public readonly HashSet<Node> Nodes = new HashSet<Node>();
            public readonly TGroupData GroupData = new TGroupData();
        }

        private readonly Dictionary<TNode, Node> m_nodes = new Dictionary<TNode, Node>();
        public readonly HashSet<Group> Groups = new HashSet<Group>();

        /// <summary>Adds a node in a group of its own, or into the group of an already linked node.</summary>
        public void AddNode(TNode data, TNode linkedTo = null)
        {
            lock (m_nodes)
            {
                if (m_nodes.ContainsKey(data)) return;
                Group group;
                if (linkedTo != null && m_nodes.TryGetValue(linkedTo, out var other)) group = other.Group;
                else { group = new Group(); Groups.Add(group); }
                var node = new Node { NodeData = data, Group = group };
                group.Nodes.Add(node);
                m_nodes[data] = node;
            }
        }

        public void RemoveNode(TNode data)
        {
            lock (m_nodes)
            {
                if (!m_nodes.TryGetValue(data, out var node)) return;
                m_nodes.Remove(data);
                node.Group.Nodes.Remove(node);
                if (node.Group.Nodes.Count == 0) Groups.Remove(node.Group);
            }
        }

        public Group GetGroup(TNode data)
        {
            lock (m_nodes) return m_nodes.TryGetValue(data, out var node) ? node.Group : null;
        }
    }
}

namespace VRage.GameServices
{
    public enum MyP2PMessageEnum { Unreliable, UnreliableNoDelay, Reliable, ReliableWithBuffering }
    public enum MyChatMemberStateChangeEnum { Entered = 1, Left = 2, Disconnected = 4, Kicked = 8, Banned = 16 }

    public struct ChatMessageCustomData
    {
        public string AuthorName;
        public ulong SenderId;
    }

    public class MyCloudFile
    {
        public string FullPath;
        public string CloudName;
    }
}

namespace VRage.Network
{
    public struct EndpointId : IEquatable<EndpointId>
    {
        public readonly ulong Value;
        public EndpointId(ulong value) { Value = value; }
        public static readonly EndpointId Null = new EndpointId(0);
        public bool IsNull => Value == 0;
        public bool IsValid => Value != 0;
        public bool Equals(EndpointId other) => Value == other.Value;
        public override bool Equals(object obj) => obj is EndpointId e && Equals(e);
        public override int GetHashCode() => Value.GetHashCode();
        public static bool operator ==(EndpointId a, EndpointId b) => a.Value == b.Value;
        public static bool operator !=(EndpointId a, EndpointId b) => a.Value != b.Value;
        public override string ToString() => Value.ToString();
    }

    public struct Endpoint : IEquatable<Endpoint>
    {
        public readonly EndpointId Id;
        public readonly byte Index;
        public Endpoint(EndpointId id, byte index) { Id = id; Index = index; }
        public Endpoint(ulong id, byte index) : this(new EndpointId(id), index) { }
        public bool Equals(Endpoint other) => Id == other.Id && Index == other.Index;
        public override bool Equals(object obj) => obj is Endpoint e && Equals(e);
        public override int GetHashCode() => Id.GetHashCode() ^ Index;
    }

    public struct NetworkId : IEquatable<NetworkId>
    {
        public static readonly NetworkId Invalid = new NetworkId(0);
        /// <summary>Raw id; private as in the game, reached by the plug-in through reflection.</summary>
        private uint Value { get; set; }
        private NetworkId(uint value) { Value = value; }
        public bool IsInvalid => Value == 0;
        public bool Equals(NetworkId other) => Value == other.Value;
        public override bool Equals(object obj) => obj is NetworkId n && Equals(n);
        public override int GetHashCode() => (int)Value;
        public override string ToString() => Value.ToString();
        internal static NetworkId FromRaw(uint value) => new NetworkId(value);
    }

    public interface IMyNetObject { }
    public interface IMyEventOwner { }
    public interface IMyReplicable : IMyNetObject
    {
        string InstanceName { get; }
    }

    /// <summary>A packet received from a client: its sender and payload.</summary>
    public class MyPacket
    {
        public Endpoint Sender;
        public VRage.Library.Collections.BitStream BitStream;
    }

    public class MyReplicableClientData
    {
        public bool IsStreaming;
    }

    public class MyPacketDataBitStreamBase
    {
        public readonly VRage.Library.Collections.BitStream Stream = new VRage.Library.Collections.BitStream();
    }

    public interface IReplicationServerCallback
    {
        void SendPlayerData(Action<MyPacketDataBitStreamBase> serializer);
    }

    /// <summary>The replication state the server keeps for one connected client.</summary>
    public class MyClient
    {
        public readonly Endpoint Endpoint;
        public bool IsReady;
        public readonly Dictionary<IMyReplicable, byte> PermanentReplicables = new Dictionary<IMyReplicable, byte>();
        public readonly HashSet<IMyReplicable> CrucialReplicables = new HashSet<IMyReplicable>();
        public readonly MyConcurrentDictionary<IMyReplicable, MyReplicableClientData> Replicables = new MyConcurrentDictionary<IMyReplicable, MyReplicableClientData>();
        public int PendingReplicables;
        public bool WantsBatchCompleteConfirmation = true;
        public readonly HashSet<IMyReplicable> BlockedReplicables = new HashSet<IMyReplicable>();
        public MyClient(Endpoint endpoint) { Endpoint = endpoint; }
    }

    /// <summary>Who raised the event being handled; set by the replication layer while it dispatches.</summary>
    public struct MyEventContext
    {
        [ThreadStatic] private static MyEventContext m_current;
        public static MyEventContext Current => m_current;
        public EndpointId Sender;
        public bool IsLocallyInvoked;
        public static IDisposable Set(EndpointId sender, bool locallyInvoked)
        {
            var old = m_current;
            m_current = new MyEventContext { Sender = sender, IsLocallyInvoked = locallyInvoked };
            return new Restore(old);
        }
        private sealed class Restore : IDisposable
        {
            private readonly MyEventContext m_old;
            public Restore(MyEventContext old) { m_old = old; }
            public void Dispose() => m_current = m_old;
        }
    }

    public struct ChatMsg
    {
        public string Text;
        public ulong Author;
        public byte Channel;
        public long TargetId;
        public VRage.GameServices.ChatMessageCustomData? CustomData;
    }

    /// <summary>One event raised for sending to clients.</summary>
    public class MyRaisedEvent
    {
        public Delegate Event;
        public object[] Arguments;
        public EndpointId Target;
        public Vector3D? Position;
    }

    /// <summary>Replication layer: registers replicables and records the events raised for clients.</summary>
    public abstract class MyReplicationLayer
    {
        private readonly Dictionary<IMyNetObject, NetworkId> m_ids = new Dictionary<IMyNetObject, NetworkId>();
        private uint m_lastId;
        public readonly List<MyRaisedEvent> RaisedEvents = new List<MyRaisedEvent>();

        public NetworkId Register(IMyNetObject obj)
        {
            lock (m_ids)
            {
                if (!m_ids.TryGetValue(obj, out var id)) m_ids[obj] = id = NetworkId.FromRaw(++m_lastId);
                return id;
            }
        }

        public bool TryGetNetworkIdByObject(IMyNetObject obj, out NetworkId id)
        {
            lock (m_ids) return m_ids.TryGetValue(obj, out id);
        }

        public void RaiseEvent(Delegate e, object[] args, EndpointId target, Vector3D? position)
        {
            lock (RaisedEvents) RaisedEvents.Add(new MyRaisedEvent { Event = e, Arguments = args, Target = target, Position = position });
        }
    }

    /// <summary>Server side replication: per-client state and the replicables each client has.</summary>
    public class MyReplicationServer : MyReplicationLayer
    {
        private readonly Dictionary<Endpoint, MyClient> m_clientStates = new Dictionary<Endpoint, MyClient>();
        private readonly IReplicationServerCallback m_callback;
        private VRage.Library.Utils.MyTimeSpan m_serverTimeStamp;
        public readonly List<MyPacketDataBitStreamBase> SentPlayerData = new List<MyPacketDataBitStreamBase>();

        public MyReplicationServer(IReplicationServerCallback callback = null) { m_callback = callback; }

        public void AddClient(Endpoint endpoint) { lock (m_clientStates) if (!m_clientStates.ContainsKey(endpoint)) m_clientStates[endpoint] = new MyClient(endpoint); }

        public void SendPlayerData(Action<MyPacketDataBitStreamBase> serializer)
        {
            var packet = new MyPacketDataBitStreamBase();
            serializer(packet);
            lock (SentPlayerData) SentPlayerData.Add(packet);
        }

        /// <summary>A client asks for the replicable of an entity (id first in the packet).</summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void ReplicableRequest(MyPacket packet)
        {
            var entityId = packet.BitStream.ReadInt64();
            RequestedReplicables.Add((packet.Sender.Id.Value, entityId));
        }

        public readonly List<(ulong Client, long EntityId)> RequestedReplicables = new List<(ulong, long)>();

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void RemoveForClient(IMyReplicable replicable, MyClient client, bool sendDestroyToClient)
        {
            client.Replicables.Remove(replicable);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void ForceReplicable(IMyReplicable replicable, Endpoint clientEndpoint)
        {
            if (m_clientStates.TryGetValue(clientEndpoint, out var client))
                client.Replicables.Add(replicable, new MyReplicableClientData());
        }
    }
}
