// Stand-in for the game's factions and banking (Sandbox.Game.Multiplayer, Sandbox.Game.World,
// Sandbox.Game.GameSystems.BankingAndCurrency) as the Nexus plug-in calls them: in-memory state only. Methods the plug-in patches or finds by name
// keep the game's parameter lists and are not inlined, so Harmony patches take.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using ProtoBuf;
using Sandbox.Game.World;
using VRage;
using VRage.Game;
using VRage.Game.ModAPI;
using VRage.ObjectBuilders;
using VRageMath;

namespace Sandbox.Game.World
{
    [Flags]
    public enum AdminSettingsEnum
    {
        None = 0, Invulnerable = 1, ShowPlayers = 2, UseTerminals = 4, Untargetable = 8, KeepOriginalOwnershipOnPaste = 16,
        IgnoreSafeZones = 32, IgnorePcu = 64, AdminOnly = Invulnerable | ShowPlayers | UseTerminals
    }


    public class MyFaction : IMyFaction
    {
        private readonly Dictionary<long, MyFactionMember> m_members = new Dictionary<long, MyFactionMember>();

        public long FactionId { get; }
        public string Tag { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public string PrivateInfo { get; set; }
        public long FounderId { get; }
        public string FactionType { get; }
        public Vector3 CustomColor { get; set; }
        public Vector3 IconColor { get; set; }
        public string FactionIcon { get; set; }
        public int Score { get; set; }
        public bool AutoAcceptMember { get; set; }
        public bool AutoAcceptPeace { get; set; }
        public IReadOnlyDictionary<long, MyFactionMember> Members => m_members;

        public MyFaction(long id, string tag, string name, string desc, string privateInfo, long creatorId, string factionType,
            Vector3 customColor, Vector3 iconColor, string factionIcon, WorkshopId? iconWorkshopId, int score, float objectivePercentageCompleted)
        {
            FactionId = id; Tag = tag; Name = name; Description = desc; PrivateInfo = privateInfo; FounderId = creatorId;
            FactionType = factionType; CustomColor = customColor; IconColor = iconColor; FactionIcon = factionIcon; Score = score;
            if (creatorId != 0) m_members[creatorId] = new MyFactionMember(creatorId, true, true);
        }

        public bool IsFounder(long playerId) => m_members.TryGetValue(playerId, out var m) && m.IsFounder;
        public bool IsLeader(long playerId) => m_members.TryGetValue(playerId, out var m) && m.IsLeader;
        public bool IsMember(long playerId) => m_members.ContainsKey(playerId);
        internal void AcceptJoin(long playerId) { if (!m_members.ContainsKey(playerId)) m_members[playerId] = new MyFactionMember(playerId, false); }
        internal void KickMember(long playerId) => m_members.Remove(playerId);
    }

    public enum MyFactionStateChange
    {
        RemoveFaction, SendPeaceRequest, CancelPeaceRequest, AcceptPeace, DeclareWar, SendFriendRequest, CancelFriendRequest, AcceptFriendRequest,
        FactionMemberSendJoin, FactionMemberCancelJoin, FactionMemberAcceptJoin, FactionMemberKick, FactionMemberPromote, FactionMemberDemote,
        FactionMemberLeave, FactionMemberNotPossibleJoin
    }
}

namespace Sandbox.Game.Multiplayer
{
    /// <summary>All factions of the session, player membership and reputation.</summary>
    public class MyFactionCollection : IEnumerable<KeyValuePair<long, MyFaction>>
    {
        [ProtoContract]
        public struct AddFactionMsg
        {
            [ProtoMember(1)] public long FounderId;
            [ProtoMember(2)] public long FactionId;
            [ProtoMember(3)] public string FactionTag;
            [ProtoMember(4)] public string FactionName;
            [ProtoMember(5)] public string FactionDescription;
            [ProtoMember(6)] public string FactionPrivateInfo;
            [ProtoMember(7)] public bool CreateFromDefinition;
            [ProtoMember(8)] public string Type;
            [ProtoMember(9)] public SerializableVector3 FactionColor;
            [ProtoMember(10)] public SerializableVector3 FactionIconColor;
            [ProtoMember(11)] public SerializableDefinitionId? FactionIconGroupId;
            [ProtoMember(12)] public int FactionIconId;
            [ProtoMember(13)] public WorkshopId? FactionIconWorkshopId;
            [ProtoMember(14)] public int FactionScore;
        }

        private readonly ConcurrentDictionary<long, MyFaction> m_factions = new ConcurrentDictionary<long, MyFaction>();
        private readonly ConcurrentDictionary<long, long> m_playerFaction = new ConcurrentDictionary<long, long>();
        private readonly ConcurrentDictionary<(long, long), int> m_reputation = new ConcurrentDictionary<(long, long), int>();
        private readonly ConcurrentDictionary<long, HashSet<long>> m_discovered = new ConcurrentDictionary<long, HashSet<long>>();

        public IMyFaction TryGetFactionById(long factionId) => m_factions.TryGetValue(factionId, out var f) ? f : null;
        public MyFaction TryGetFactionByTag(string tag, IMyFaction doNotCheck = null) => m_factions.Values.FirstOrDefault(f => string.Equals(f.Tag, tag, StringComparison.OrdinalIgnoreCase) && f != doNotCheck);
        public MyFaction GetPlayerFaction(long playerId) => m_playerFaction.TryGetValue(playerId, out var id) && m_factions.TryGetValue(id, out var f) ? f : null;
        public IEnumerator<KeyValuePair<long, MyFaction>> GetEnumerator() => m_factions.GetEnumerator();
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Add(MyFaction faction) => m_factions[faction.FactionId] = faction;

        public void AddPlayerToFaction(long playerId, long factionId)
        {
            if (!m_factions.TryGetValue(factionId, out var faction)) return;
            faction.AcceptJoin(playerId);
            m_playerFaction[playerId] = factionId;
        }

        public void KickPlayerFromFaction(long playerId)
        {
            if (m_playerFaction.TryRemove(playerId, out var id) && m_factions.TryGetValue(id, out var faction)) faction.KickMember(playerId);
        }

        /// <summary>Gives a new player the default (NPC) faction relations; the stand-in has none to add.</summary>
        public void CompatDefaultFactions(MyPlayer.PlayerId? playerId = null) { }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void SetReputationBetweenPlayerAndFaction(long identityId, long factionId, int reputation, ReputationChangeReason reason = ReputationChangeReason.Admin, bool shouldPropagate = true, bool changeFinal = true)
            => m_reputation[(identityId, factionId)] = reputation;

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void FactionCreationFinished(long factionId, long founderId, string factionTag, string factionName, string description, string privateInfo, bool createFromDef = false, string type = "None", SerializableDefinitionId? factionIconGroupId = null, int factionIconId = 0, Vector3 factionColor = default, Vector3 factionIconColor = default, int score = 0)
        {
            var factions = MySession.Static.Factions;
            factions.Add(new MyFaction(factionId, factionTag, factionName, description, privateInfo, founderId, type, factionColor, factionIconColor, "", null, score, 0));
            AfterFactionCreated(founderId, factionId);
        }

        /// <summary>Creates a faction as the game's create request does (id allocated here).</summary>
        public void CreateFaction(long founderId, string tag, string name, string desc, string privateInfo, string type = "None")
        {
            FactionCreationFinished(MyEntityIdentifier.AllocateId(), founderId, tag, name, desc, privateInfo, false, type);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void CreateFactionSuccess(AddFactionMsg msg) { }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void AfterFactionCreated(long founderId, long factionId) => MySession.Static.Factions.AddPlayerToFaction(founderId, factionId);

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void SetDefaultFactionStates(long recivedFactionId) { }

        /// <summary>
        /// Only four of the sixteen state changes do anything in this stub: accepting a join,
        /// kicking, leaving and removing a faction. Peace and war, friend requests, promotions and
        /// demotions leave everything as it was, whereas the game also applies those relation and
        /// rank changes.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void FactionStateChangeSuccess(MyFactionStateChange action, long fromFactionId, long toFactionId, long playerId, long senderId)
        {
            var factions = MySession.Static.Factions;
            switch (action)
            {
                case MyFactionStateChange.FactionMemberAcceptJoin: factions.AddPlayerToFaction(playerId, fromFactionId); break;
                case MyFactionStateChange.FactionMemberKick:
                case MyFactionStateChange.FactionMemberLeave: factions.KickPlayerFromFaction(playerId); break;
                case MyFactionStateChange.RemoveFaction: factions.m_factions.TryRemove(fromFactionId, out _); break;
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void AddDiscoveredFaction(MyPlayer.PlayerId playerId, long factionId, bool triggerEvent = true)
        {
            var set = m_discovered.GetOrAdd(factionId, _ => new HashSet<long>());
            lock (set) set.Add((long)playerId.SteamId);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void ChangeAutoAcceptSuccess(long factionId, bool autoAcceptMember, bool autoAcceptPeace)
        {
            if (MySession.Static.Factions.m_factions.TryGetValue(factionId, out var f)) { f.AutoAcceptMember = autoAcceptMember; f.AutoAcceptPeace = autoAcceptPeace; }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void EditFactionSuccess(AddFactionMsg msgEdit, long senderId)
        {
            if (MySession.Static.Factions.m_factions.TryGetValue(msgEdit.FactionId, out var f))
            {
                f.Tag = msgEdit.FactionTag; f.Name = msgEdit.FactionName; f.Description = msgEdit.FactionDescription; f.PrivateInfo = msgEdit.FactionPrivateInfo;
            }
        }

        /// <summary>Whether the founder may use the icon; the stand-in has no restricted icons.</summary>
        public static bool CanPlayerUseFactionIcon(SerializableDefinitionId id, int iconIndex, long identityId, out string icon, out WorkshopId? workshopId)
        {
            icon = $"{id.SubtypeName}:{iconIndex}";
            workshopId = null;
            return true;
        }
    }

    public enum ReputationChangeReason { Admin, Combat, Contract, Trade }
}

namespace Sandbox.Game.GameSystems.BankingAndCurrency
{
    public class MyAccount
    {
        public long OwnerIdentifier { get; }
        public long Balance { get; internal set; }
        public MyAccount(long owner, long balance) { OwnerIdentifier = owner; Balance = balance; }
    }

    public struct MyAccountInfo
    {
        public long OwnerIdentifier;
        public long Balance;
    }

    /// <summary>Accounts by owner identity.</summary>
    public class MyBankingSystem
    {
        public static MyBankingSystem Static { get; set; } = new MyBankingSystem();
        private readonly ConcurrentDictionary<long, MyAccount> m_accounts = new ConcurrentDictionary<long, MyAccount>();

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void CreateAccount(long ownerIdentifier, long startingBalance) => m_accounts.TryAdd(ownerIdentifier, new MyAccount(ownerIdentifier, startingBalance));

        public void CreateAccount(long ownerIdentifier) => CreateAccount(ownerIdentifier, 0);

        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool RemoveAccount(long ownerIdentifier) => m_accounts.TryRemove(ownerIdentifier, out _);

        public bool TryGetAccountInfo(long ownerIdentifier, out MyAccountInfo info)
        {
            info = default;
            if (!m_accounts.TryGetValue(ownerIdentifier, out var acc)) return false;
            info = new MyAccountInfo { OwnerIdentifier = acc.OwnerIdentifier, Balance = acc.Balance };
            return true;
        }

        public static bool ChangeBalance(long identifierId, long amount) => Static.ChangeBalanceInternal(identifierId, amount, out _);

        [MethodImpl(MethodImplOptions.NoInlining)]
        private bool ChangeBalanceInternal(long identifierId, long amount, out MyAccount ToAccount)
        {
            if (!m_accounts.TryGetValue(identifierId, out ToAccount) || ToAccount.Balance + amount < 0) return false;
            ToAccount.Balance += amount;
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private bool Transfer_Internal(long fromIdentifier, long toIdentifier, long amount, bool validate, out MyAccount fromAccount, out MyAccount ToAccount)
        {
            m_accounts.TryGetValue(toIdentifier, out ToAccount);
            if (!m_accounts.TryGetValue(fromIdentifier, out fromAccount) || ToAccount == null || amount < 0 || fromAccount.Balance < amount) return false;
            fromAccount.Balance -= amount;
            ToAccount.Balance += amount;
            return true;
        }

        /// <summary>
        /// This is empty in this stub, so no client learns of a transfer, unlike the game, which
        /// sends the final balances of both accounts to the clients.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void RequestTransfer_BroadcastToClients(long fromIdentifier, long toIdentifier, long amount, long finalFromBalance, long finalToBalance) { }

        /// <summary>
        /// This is empty in this stub, so a balance change reaches no client, unlike the game,
        /// which sends the new balance to the clients.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void ChangeBalanceBroadcastToClients(long identifierId, long amount, long finalBalance) { }
    }
}
