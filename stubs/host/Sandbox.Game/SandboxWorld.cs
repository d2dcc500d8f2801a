// Stand-in for the game's session, player, identity, faction, GPS and toolbar collections
// (Sandbox.Game.World, Sandbox.Game.Multiplayer, Sandbox.Game.Screens.Helpers) as the Nexus plug-in
// calls them. Plain in-memory collections: no game simulation. Methods the plug-in patches or finds
// by name keep the game's parameter lists and are not inlined, so Harmony patches take.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using Sandbox.Game.Entities;
using Sandbox.Game.Entities.Character;
using Sandbox.Game.Multiplayer;
using Sandbox.Game.Screens.Helpers;
using Sandbox.Game.World;
using VRage;
using VRage.Game;
using VRage.Game.Components;
using VRage.Game.Entity;
using VRage.Game.ModAPI;
using VRage.ObjectBuilders;
using VRageMath;

namespace Sandbox.Game.World
{
    /// <summary>The running game session: its collections, settings and components.</summary>
    public class MySession
    {
        /// <summary>
        /// Keeps the session's players, identities, factions, GPS entries and toolbars in plain
        /// dictionaries and sends nothing to clients. OnNewPlayerRequest reuses the identity mapped
        /// to the Steam id and serial, or makes one through MySpaceRespawnComponent.Static, then
        /// CreateNewPlayerInternal records the player-identity map both ways under the
        /// m_allIdentities lock and stores the player. MySession.Static must be set first, since
        /// OnPromoteLevelSet, OnNewPlayerRequest and MyPlayer.PromoteLevel read it.
        /// </summary>
        public static MySession Static { get; set; }

        public MyPlayerCollection Players { get; } = new MyPlayerCollection();
        public MyFactionCollection Factions { get; } = new MyFactionCollection();
        public MyGpsCollection Gpss { get; } = new MyGpsCollection();
        public MyToolbarCollection Toolbars { get; } = new MyToolbarCollection();
        public MyObjectBuilder_SessionSettings Settings { get; set; } = new MyObjectBuilder_SessionSettings();
        public bool Ready { get; set; }
        public bool IsServer { get; set; } = true;
        public bool LoadedAsMission { get; set; }
        public int MaxPlayers => Settings.MaxPlayers;
        public MyOnlineModeEnum OnlineMode { get; set; } = MyOnlineModeEnum.PUBLIC;
        public string Name { get; set; } = "World";
        public Dictionary<ulong, AdminSettingsEnum> RemoteAdminSettings { get; } = new Dictionary<ulong, AdminSettingsEnum>();
        public readonly Dictionary<ulong, MyPromoteLevel> PromotedUsers = new Dictionary<ulong, MyPromoteLevel>();
        private readonly List<object> m_components = new List<object>();

        public MySession()
        {
            m_components.Add(new Sandbox.Game.SessionComponents.MySessionComponentEconomy());
            m_components.Add(new Sandbox.Game.SessionComponents.MySessionComponentResearch());
            m_components.Add(new Sandbox.Game.SessionComponents.MySessionComponentContainerDropSystem());
            m_components.Add(new Sandbox.Game.SessionComponents.MySectorWeatherComponent());
            m_components.Add(new Sandbox.Engine.Physics.MyPhysics());
        }

        public T GetComponent<T>() where T : class => m_components.OfType<T>().FirstOrDefault();

        /// <summary>
        /// Always false here, whatever the remote flag; the game answers from the session settings.
        /// </summary>
        public bool IsSettingsExperimental(bool remote) => false;

        public MyPromoteLevel GetUserPromoteLevel(ulong steamId) => PromotedUsers.TryGetValue(steamId, out var level) ? level : MyPromoteLevel.None;
        public bool IsUserAdmin(ulong steamId) => GetUserPromoteLevel(steamId) >= MyPromoteLevel.Admin;
        public bool IsUserModerator(ulong steamId) => GetUserPromoteLevel(steamId) >= MyPromoteLevel.Moderator;

        public void SetUserPromoteLevel(ulong steamId, MyPromoteLevel level)
        {
            OnPromoteLevelSet(steamId, level);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void OnPromoteLevelSet(ulong steamId, MyPromoteLevel level)
        {
            if (level == MyPromoteLevel.None) Static.PromotedUsers.Remove(steamId);
            else Static.PromotedUsers[steamId] = level;
        }

        /// <summary>The world as object builders: checkpoint from the collections, plus every entity.</summary>
        public MyObjectBuilder_World GetWorld(bool includeEntities = true, bool isClientRequest = false)
        {
            // Only the name, settings and identities go into the checkpoint; unlike the game's
            // save, players, factions, GPS entries and toolbars of this stub are left out.
            var checkpoint = new MyObjectBuilder_Checkpoint { SessionName = Name, Settings = Settings };
            foreach (var identity in Players.GetAllIdentities()) checkpoint.Identities.Add(identity.GetObjectBuilder());
            var world = new MyObjectBuilder_World { Checkpoint = checkpoint };
            if (includeEntities)
                foreach (var entity in MyEntities.GetEntities()) world.SectorEntities.Add(entity.GetObjectBuilder());
            return world;
        }
    }

    /// <summary>A player identity: name, character and saved bodies.</summary>
    public class MyIdentity
    {
        /// <summary>Classes allowed to create identities from object builders.</summary>
        public abstract class Friend
        {
            public virtual MyIdentity CreateNewIdentity(MyObjectBuilder_Identity objectBuilder) => new MyIdentity(objectBuilder);
        }

        public long IdentityId { get; private set; }
        public string DisplayName { get; private set; }
        public string Model { get; private set; }
        public Vector3? ColorMask { get; private set; }
        public MyCharacter Character { get; private set; }
        public List<long> SavedCharacters { get; } = new List<long>();
        public bool IsDead { get; private set; } = true;
        public DateTime LastLoginTime { get; set; }
        public DateTime LastLogoutTime { get; set; }
        public Vector3D? LastDeathPosition { get; set; }

        private MyIdentity(string name, long identityId, string model, Vector3 colorMask)
        {
            DisplayName = name; IdentityId = identityId; Model = model; ColorMask = colorMask;
            MyEntityIdentifier.MarkIdUsed(identityId);
        }

        private MyIdentity(MyObjectBuilder_Identity builder)
        {
            // ColorMask, CharacterEntityId and LastDeathPosition from the builder are not
            // restored, so a save and reload through GetObjectBuilder drops them, which the game's
            // loader does not.
            IdentityId = builder.IdentityId; DisplayName = builder.DisplayName; Model = builder.CharacterModel;
            SavedCharacters.AddRange(builder.SavedCharacters ?? new List<long>());
            LastLoginTime = builder.LastLoginTime; LastLogoutTime = builder.LastLogoutTime;
            MyEntityIdentifier.MarkIdUsed(IdentityId);
        }

        internal static MyIdentity Create(string name, long identityId, string model) => new MyIdentity(name, identityId, model, Vector3.Zero);

        public void SetDisplayName(string name) => DisplayName = name;
        public void SetDead(bool dead) => IsDead = dead;

        public void ChangeCharacter(MyCharacter character)
        {
            Character = character;
            if (character != null && !SavedCharacters.Contains(character.EntityId)) SavedCharacters.Add(character.EntityId);
        }

        public MyObjectBuilder_Identity GetObjectBuilder() => new MyObjectBuilder_Identity
        {
            IdentityId = IdentityId, DisplayName = DisplayName, CharacterModel = Model, CharacterEntityId = Character?.EntityId ?? 0,
            SavedCharacters = SavedCharacters.ToList(), LastLoginTime = LastLoginTime, LastLogoutTime = LastLogoutTime,
            LastDeathPosition = LastDeathPosition.HasValue ? (SerializableVector3D?)LastDeathPosition.Value : null
        };
    }

    /// <summary>A connected (or known) player: a Steam id and serial bound to an identity.</summary>
    public class MyPlayer : IMyPlayer
    {
        public struct PlayerId : IEquatable<PlayerId>
        {
            public ulong SteamId;
            public int SerialId;
            public PlayerId(ulong steamId, int serialId = 0) { SteamId = steamId; SerialId = serialId; }
            public bool IsValid => SteamId != 0;
            public bool Equals(PlayerId other) => SteamId == other.SteamId && SerialId == other.SerialId;
            public override bool Equals(object obj) => obj is PlayerId p && Equals(p);
            public override int GetHashCode() => SteamId.GetHashCode() ^ SerialId;
            public static bool operator ==(PlayerId a, PlayerId b) => a.Equals(b);
            public static bool operator !=(PlayerId a, PlayerId b) => !a.Equals(b);
            public override string ToString() => $"{SteamId}:{SerialId}";
        }

        /// <summary>Public field, as the plug-in reads it by reflection.</summary>
        public string DisplayName;

        public PlayerId Id { get; }
        public MyIdentity Identity { get; internal set; }
        public MyNetworkClient Client { get; }
        public bool IsBot => Id.SerialId != 0;
        public MyCharacter Character => Identity?.Character;
        public MyEntity Controller { get; internal set; }

        public MyPlayer(MyNetworkClient client, PlayerId id, string displayName) { Client = client; Id = id; DisplayName = displayName; }

        public Vector3D GetPosition() => Character?.PositionComp.GetPosition() ?? Vector3D.Zero;

        string IMyPlayer.DisplayName => DisplayName;
        public ulong SteamUserId => Id.SteamId;
        public long IdentityId => Identity?.IdentityId ?? 0;
        IMyCharacter IMyPlayer.Character => Character;
        public MyPromoteLevel PromoteLevel => MySession.Static.GetUserPromoteLevel(Id.SteamId);

        public MyObjectBuilder_Player GetObjectBuilder() => new MyObjectBuilder_Player { DisplayName = DisplayName, IdentityId = Identity?.IdentityId ?? 0, Connected = true };
    }
}

namespace Sandbox.Game.Multiplayer
{
    /// <summary>A player's builder sent to clients when a player is created.</summary>
    public struct PlayerDataMsg
    {
        public ulong ClientSteamId;
        public int PlayerSerialId;
        public bool NewIdentity;
        public MyObjectBuilder_Player PlayerBuilder;
    }

    /// <summary>All players and identities of the session, with the maps between them.</summary>
    public class MyPlayerCollection : MyIdentity.Friend
    {
        public struct NewPlayerRequestParameters
        {
            public ulong ClientSteamId;
            public int PlayerSerialId;
            public string DisplayName;
            public string CharacterModel;
            public bool RealPlayer;
            public bool InitialPlayer;
            public bool IsWildlifeEntity;
        }

        public struct RespawnMsg
        {
            public bool JoinGame;
            public bool NewIdentity;
            public long RespawnEntityId;
            public string RespawnShipId;
            public int PlayerSerialId;
            public string ModelName;
            public Color Color;
        }

        private readonly ConcurrentDictionary<MyPlayer.PlayerId, long> m_playerIdentityIds = new ConcurrentDictionary<MyPlayer.PlayerId, long>();
        private readonly Dictionary<long, MyPlayer.PlayerId> m_identityPlayerIds = new Dictionary<long, MyPlayer.PlayerId>();
        private readonly Dictionary<long, MyIdentity> m_allIdentities = new Dictionary<long, MyIdentity>();
        private readonly ConcurrentDictionary<MyPlayer.PlayerId, MyPlayer> m_players = new ConcurrentDictionary<MyPlayer.PlayerId, MyPlayer>();
        private readonly HashSet<long> m_npcIdentities = new HashSet<long>();

        public event Action<MyPlayer.PlayerId> PlayerRemoved;

        public IEnumerable<MyIdentity> GetAllIdentities() { lock (m_allIdentities) return m_allIdentities.Values.ToList(); }
        public ICollection<MyPlayer> GetOnlinePlayers() => m_players.Values.Where(p => p.Client != null && p.Client.IsConnected).ToList();
        public ICollection<MyPlayer> GetAllPlayers() => m_players.Values.ToList();

        public MyIdentity TryGetIdentity(long identityId) { lock (m_allIdentities) return m_allIdentities.TryGetValue(identityId, out var i) ? i : null; }
        public long TryGetIdentityId(ulong steamId, int serialId = 0) => m_playerIdentityIds.TryGetValue(new MyPlayer.PlayerId(steamId, serialId), out var id) ? id : 0;
        public MyIdentity TryGetPlayerIdentity(MyPlayer.PlayerId playerId) => m_playerIdentityIds.TryGetValue(playerId, out var id) ? TryGetIdentity(id) : null;
        public bool TryGetPlayerId(long identityId, out MyPlayer.PlayerId playerId) { lock (m_allIdentities) return m_identityPlayerIds.TryGetValue(identityId, out playerId); }
        public ulong TryGetSteamId(long identityId) => TryGetPlayerId(identityId, out var id) ? id.SteamId : 0;
        public string TryGetIdentityNameFromSteamId(ulong steamId) => TryGetPlayerIdentity(new MyPlayer.PlayerId(steamId))?.DisplayName;
        public MyPlayer GetPlayerById(MyPlayer.PlayerId id) => m_players.TryGetValue(id, out var p) ? p : null;
        public bool TryGetPlayerById(MyPlayer.PlayerId id, out MyPlayer player) => m_players.TryGetValue(id, out player);
        public bool IsPlayerOnline(long identityId) => TryGetPlayerId(identityId, out var id) && m_players.TryGetValue(id, out var p) && p.Client != null && p.Client.IsConnected;
        public bool IdentityIsNpc(long identityId) { lock (m_npcIdentities) return m_npcIdentities.Contains(identityId); }
        public void MarkIdentityAsNPC(long identityId) { lock (m_npcIdentities) m_npcIdentities.Add(identityId); }

        public MyIdentity CreateNewIdentity(string name, string model = null, Vector3? colorMask = null, bool initialPlayer = false, bool addToNpcs = false)
        {
            // colorMask and initialPlayer are ignored here and the identity always gets a zero
            // color mask; the game applies the given mask.
            var identity = MyIdentity.Create(name, MyEntityIdentifier.AllocateId(), model);
            AfterCreateIdentity(identity, addToNpcs, true);
            return identity;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void AfterCreateIdentity(MyIdentity identity, bool addToNpcs = false, bool sendToClients = true)
        {
            lock (m_allIdentities) m_allIdentities[identity.IdentityId] = identity;
            if (addToNpcs) MarkIdentityAsNPC(identity.IdentityId);
        }

        public MyPlayer CreateNewPlayer(MyIdentity identity, MyPlayer.PlayerId id, string playerName, bool realPlayer, bool initialPlayer, bool newIdentity, bool isWildlife = false, string characterModel = null, string color = null)
        {
            // Only the identity, id and playerName are used; if no client is registered for the
            // Steam id, client stays null and GetOnlinePlayers and IsPlayerOnline then never count
            // this player.
            Sync.Clients.TryGetClient(id.SteamId, out var client);
            return CreateNewPlayerInternal(client, id, new MyObjectBuilder_Player { DisplayName = playerName, IdentityId = identity.IdentityId });
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private MyPlayer CreateNewPlayerInternal(MyNetworkClient steamClient, MyPlayer.PlayerId playerId, MyObjectBuilder_Player playerBuilder)
        {
            var player = new MyPlayer(steamClient, playerId, playerBuilder.DisplayName) { Identity = TryGetIdentity(playerBuilder.IdentityId) };
            lock (m_allIdentities)
            {
                m_playerIdentityIds[playerId] = playerBuilder.IdentityId;
                m_identityPlayerIds[playerBuilder.IdentityId] = playerId;
            }
            AddPlayer(playerId, player);
            return player;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void AddPlayer(MyPlayer.PlayerId playerId, MyPlayer player) => m_players[playerId] = player;

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void LoadPlayerInternal(ref MyPlayer.PlayerId playerId, MyObjectBuilder_Player playerOb, bool obsolete = false)
        {
            lock (m_allIdentities)
            {
                m_playerIdentityIds[playerId] = playerOb.IdentityId;
                m_identityPlayerIds[playerOb.IdentityId] = playerId;
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void RemovePlayer(MyPlayer player, bool removeCharacter = true)
        {
            if (removeCharacter) player.Character?.Close();
            m_players.TryRemove(player.Id, out _);
            PlayerRemoved?.Invoke(player.Id);
        }

        /// <summary>A client asks for a new player; creates identity and player as the server does.</summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void OnNewPlayerRequest(NewPlayerRequestParameters parameters)
        {
            var players = MySession.Static.Players;
            var id = new MyPlayer.PlayerId(parameters.ClientSteamId, parameters.PlayerSerialId);
            var identity = players.TryGetPlayerIdentity(id) ?? SpaceEngineers.Game.World.MySpaceRespawnComponent.Static.CreateNewIdentity(parameters.DisplayName, id, parameters.CharacterModel, parameters.InitialPlayer);
            players.CreateNewPlayer(identity, id, parameters.DisplayName, parameters.RealPlayer, parameters.InitialPlayer, true, parameters.IsWildlifeEntity);
            OnNewPlayerSuccess(parameters.ClientSteamId, parameters.PlayerSerialId);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void OnNewPlayerSuccess(ulong clientSteamId, int playerSerialId) { }

        /// <summary>
        /// Empty in this stub: no character spawns and nothing is answered, while the game's
        /// handler carries out the respawn.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void OnRespawnRequest(RespawnMsg msg) { }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void OnControlChangedSuccess(ulong clientSteamId, int playerSerialId, long entityId, bool success) { }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void OnIdentityFirstSpawn(long identidyId) { }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void OnRespawnRequestFailure(int playerSerialId) { }

        public void SetControlledEntity(MyPlayer.PlayerId id, MyEntity entity)
        {
            if (m_players.TryGetValue(id, out var player)) player.Controller = entity;
        }

        public override MyIdentity CreateNewIdentity(MyObjectBuilder_Identity objectBuilder) => base.CreateNewIdentity(objectBuilder);
    }

    /// <summary>A client connected through the network layer.</summary>
    public class MyNetworkClient
    {
        public ulong SteamUserId { get; }
        public string DisplayName { get; }
        public bool IsConnected { get; internal set; } = true;
        public MyNetworkClient(ulong steamId, string name) { SteamUserId = steamId; DisplayName = name; }
    }

    public class MyClientCollection
    {
        private readonly ConcurrentDictionary<ulong, MyNetworkClient> m_clients = new ConcurrentDictionary<ulong, MyNetworkClient>();
        public bool TryGetClient(ulong steamId, out MyNetworkClient client) => m_clients.TryGetValue(steamId, out client);
        public MyNetworkClient AddClient(ulong steamId, string name) => m_clients.GetOrAdd(steamId, id => new MyNetworkClient(id, name));
        public void RemoveClient(ulong steamId) => m_clients.TryRemove(steamId, out _);
    }

    /// <summary>Network layer of the session: the connected clients and this server's id.</summary>
    public class MySyncLayer
    {
        public MyClientCollection Clients { get; } = new MyClientCollection();

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void OnClientJoined(ulong steamUserId, string userName) => Clients.AddClient(steamUserId, userName);

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void OnClientLeft(ulong steamUserId, VRage.GameServices.MyChatMemberStateChangeEnum leaveReason) => Clients.RemoveClient(steamUserId);
    }

    public static class Sync
    {
        public static MySyncLayer Layer { get; set; } = new MySyncLayer();
        public static MyClientCollection Clients => Layer.Clients;
        public static ulong MyId { get; set; }
        /// <summary>
        /// Fixed to true here; in the game this reflects whether the running instance is the
        /// server.
        /// </summary>
        public static bool IsServer => true;
    }
}

namespace Sandbox.Game.Screens.Helpers
{
    public class MyToolbar
    {
        public MyToolbarType ToolbarType { get; }
        private MyObjectBuilder_Toolbar m_builder;
        /// <summary>
        /// slotCount and pageCount are ignored; GetObjectBuilder only copies the slot list from the
        /// builder given to Init, or yields empty slots before Init.
        /// </summary>
        public MyToolbar(MyToolbarType type, int slotCount = 9, int pageCount = 9) { ToolbarType = type; }
        public void Init(MyObjectBuilder_Toolbar builder, MyEntity owner, bool skipAssert = false) => m_builder = builder;
        public MyObjectBuilder_Toolbar GetObjectBuilder() => new MyObjectBuilder_Toolbar { ToolbarType = ToolbarType, Slots = m_builder?.Slots?.ToList() ?? new List<long>() };
    }

    public class MyToolbarCollection
    {
        private readonly ConcurrentDictionary<MyPlayer.PlayerId, MyToolbar> m_toolbars = new ConcurrentDictionary<MyPlayer.PlayerId, MyToolbar>();
        public MyToolbar TryGetPlayerToolbar(MyPlayer.PlayerId id) => m_toolbars.TryGetValue(id, out var t) ? t : null;
        public bool AddPlayerToolbar(MyPlayer.PlayerId id, MyToolbar toolbar) => m_toolbars.TryAdd(id, toolbar);
        public bool RemovePlayerToolbar(MyPlayer.PlayerId id) => m_toolbars.TryRemove(id, out _);
    }

    public class MyGps
    {
        public string Name { get; set; }
        public string Description { get; set; }
        public Vector3D Coords { get; set; }
        public bool ShowOnHud { get; set; }
        public bool IsLocal { get; set; }
        public long EntityId { get; set; }
        public bool AlwaysVisible { get; set; }
        public Color GPSColor { get; set; } = new Color(117, 201, 241);
        public int Hash { get; private set; }

        /// <summary>The hash identifies the entry by name and coordinates; call after setting them.</summary>
        public void UpdateHash() => Hash = (Name + Coords.ToString()).GetHashCode();
    }

    /// <summary>GPS entries per identity.</summary>
    public class MyGpsCollection
    {
        private readonly Dictionary<long, Dictionary<int, MyGps>> m_playerGpss = new Dictionary<long, Dictionary<int, MyGps>>();

        public void SendAddGpsRequest(long identityId, ref MyGps gps, long entityId = 0, bool playSoundOnCreation = true)
        {
            lock (m_playerGpss)
            {
                // Stored at once under the lock rather than sent as a request, and
                // playSoundOnCreation is ignored; an entry with the same hash replaces the old one
                // for that identity.
                if (!m_playerGpss.TryGetValue(identityId, out var list)) m_playerGpss[identityId] = list = new Dictionary<int, MyGps>();
                if (entityId != 0) gps.EntityId = entityId;
                if (gps.Hash == 0) gps.UpdateHash();
                list[gps.Hash] = gps;
            }
        }

        public MyObjectBuilder_Gps.Entry GetObjectBuilderEntry(MyGps gps) => new MyObjectBuilder_Gps.Entry
        {
            name = gps.Name, description = gps.Description, coords = gps.Coords, showOnHud = gps.ShowOnHud, entityId = gps.EntityId
        };
    }
}
