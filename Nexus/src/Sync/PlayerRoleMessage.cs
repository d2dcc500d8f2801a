/*
 * Serializable role-sync message that carries one change to one player, identified by SteamID:
 * promote level, ban, kick, mute or admin settings. Each setter stamps MessageType with the
 * matching RoleSync kind, fills only the fields that kind uses, and publishes the message under
 * the PlayerRole topic. A receiver must read MessageType to know which of the other fields are
 * meaningful.
 */
using Nexus.DataStructures;
using Nexus.PubSub;
using Nexus.Utilities;
using Sandbox.Game.World;
using VRage.Game.ModAPI;
using Nexus.SectorTransfer;
using Sandbox.Game.Players;
using System.Runtime.CompilerServices;

namespace Nexus.Sync
{
    [ProtoBuf.ProtoContract]
    public class PlayerRoleMessage : SyncBase
    {
        [ProtoBuf.ProtoMember(1)]
        public ulong SteamID;

        [ProtoBuf.ProtoMember(2)]
        public RoleSync.RolySyncMessage MessageType;

        [ProtoBuf.ProtoMember(3)]
        public bool Banned;

        [ProtoBuf.ProtoMember(4)]
        public bool Muted;

        [ProtoBuf.ProtoMember(5)]
        public MyPromoteLevel PromoteLevel;

        [ProtoBuf.ProtoMember(6)]
        public AdminSettingsEnum NewAdminSettings;

        [ProtoBuf.ProtoMember(8)]
        public bool kicked;

        [ProtoBuf.ProtoMember(9)]
        public bool Add;

        public PlayerRoleMessage()
        {

        }

        /// <summary>
        /// Only MessageType, SteamID and PromoteLevel are set. Fields set by an earlier call on the
        /// same instance stay set and are published again with this one. If the level is omitted,
        /// MyPromoteLevel.None is sent.
        /// </summary>
        public void SetPromoteLevel(ulong Steamid, MyPromoteLevel PromoteLevel = MyPromoteLevel.None)
        {
            MessageType = RoleSync.RolySyncMessage.PromoteLevelChanged;
            SteamID = Steamid;
            this.PromoteLevel = PromoteLevel;
            Publish(SubsriptionType.MessageType.PlayerRole);
        }

        public void BanClient(ulong SteamID, bool Banned)
        {
            MessageType = RoleSync.RolySyncMessage.ClientBanned;
            this.SteamID = SteamID;
            this.Banned = Banned;
            Publish(SubsriptionType.MessageType.PlayerRole);
        }

        /// <summary>
        /// Add is published next to the kick flag under ClientKicked. What it means is left to
        /// whoever handles that message kind.
        /// </summary>
        public void KickClient(ulong SteamID, bool Kicked, bool Add)
        {
            MessageType = RoleSync.RolySyncMessage.ClientKicked;
            this.SteamID = SteamID;
            this.kicked = Kicked;
            this.Add = Add;
            Publish(SubsriptionType.MessageType.PlayerRole);
        }

        /// <summary>
        /// Like the other setters, this leaves every field except MessageType, SteamID and Muted as
        /// it was before the call.
        /// </summary>
        public void PlayerMute(ulong SteamID, bool Muted)
        {
            MessageType = RoleSync.RolySyncMessage.PlayerMuted;
            this.Muted = Muted;
            this.SteamID = SteamID;
            Publish(SubsriptionType.MessageType.PlayerRole);
        }

        public void AdminSettingsChanged(ulong SteamID, AdminSettingsEnum NewAdminSettings)
        {
            MessageType = RoleSync.RolySyncMessage.AdminSettingsChanged;
            this.NewAdminSettings = NewAdminSettings;
            this.SteamID = SteamID;
            Publish(SubsriptionType.MessageType.PlayerRole);
        }
    }
}
