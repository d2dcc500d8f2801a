/*
 * Keeps player roles, bans, kicks, mutes and admin settings consistent across servers joined by
 * the pub/sub layer. Hooks patched onto the game's session, server and admin-menu methods check
 * the sender after a local change and, if allowed, send a PlayerRoleMessage. Incoming messages
 * from other servers pass through Sub_MessageRecievedEvent to ApplyMessage, which replays them on
 * the game thread. Both directions share the static AllowRequest flag: it starts false,
 * ServerInitilized sets it true, and ApplyMessage clears it while replaying so the hooks do not
 * echo the change back. PatchCompenents must run before any message is applied, because it fills
 * the reflected handles that ApplyMessage uses.
 */
using Nexus.ChatCommands;
using Nexus.DataStructures;
using Nexus.PubSub;
using Nexus.Utilities;
using NLog;
using Sandbox.Engine.Multiplayer;
using Sandbox.Game.Entities;
using Sandbox.Game.Gui;
using Sandbox.Game.World;
using Sandbox.ModAPI;
using System;
using System.Reflection;
using VRage.Collections;
using VRage.Game;
using VRage.Game.ModAPI;
using VRage.Network;
using VRageMath;

namespace Nexus.Sync
{

    /// <summary>
    /// Mirrors promotions, bans, kicks, mutes and admin settings between servers by patching the
    /// game methods and rebroadcasting what they do.
    /// </summary>
    public class RoleSync : ComponentBase
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Stays false until ServerInitilized, so the hooks send nothing before the server is
        /// ready; ApplyMessage also clears it during a remote replay.
        /// </summary>
        private static bool AllowRequest = false;
        private static MethodInfo PromoteLevelSet;
        private static MethodInfo SetPlayerMuted;
        private static MethodInfo AdminSettingsChangedClient;
        private static FieldInfo BannedClients;
        /// <summary>
        /// Channel that DiscordRoleLinked listens on, separate from the PlayerRole topic.
        /// </summary>
        private const int ChannelID = 20100;
        /// <summary>
        /// Each member picks one case of the switch in ApplyMessage, and the message's MessageType
        /// carries that choice between servers.
        /// </summary>
        public enum RolySyncMessage
        {
            PromoteLevelChanged,
            ClientBanned,
            ClientKicked,
            PlayerMuted,
            AdminSettingsChanged
        }
        public override void PatchCompenents()
        {
            // The patched method is kept so it can be raised as a network event when applying
            // remote promotions.
            PromoteLevelSet = Patcher.SuffixPatch<MySession>("OnPromoteLevelSet", new Type[] { typeof(ulong), typeof(MyPromoteLevel) }, "PromotedUser");
            
            // Suffix patch, so the broadcast only happens after the local ban or unban has run.
            Patcher.SuffixPatch<MyDedicatedServerBase>("BanClient", new Type[] { typeof(ulong), typeof(bool) }, "ClientBanned");
            Patcher.SuffixPatch<MyMultiplayerServerBase>("KickClient", new Type[] { typeof(ulong), typeof(bool), typeof(bool) }, "ClientKicked");
            // Prefix patch, so the sender check in AdminSettingsChanged runs before the game's own
            // handler.
            Patcher.PrePatch<MyGuiScreenAdminMenu>("AdminSettingsChanged", new Type[] { typeof(AdminSettingsEnum) }, "AdminSettingsChanged");

            // Kept so the client-side event can be raised when a remote admin-settings change is
            // applied.
            AdminSettingsChangedClient = Patcher.GetMethod<MyGuiScreenAdminMenu>("AdminSettingsChangedClient");
            // Private ban set read by reflection, so remote bans are only applied when the state
            // differs.
            BannedClients = typeof(MyMultiplayerBase).GetField("m_bannedClients", BindingFlags.NonPublic | BindingFlags.Instance);
            base.PatchCompenents();
        }
        public override void ServerInitilized()
        {
            // Set before the subscriptions, so from this point the hooks can broadcast local
            // changes.
            AllowRequest = true;
            SubscriptionRecieved.SubscribeToTopic(SubsriptionType.MessageType.PlayerRole, (e) => Sub_MessageRecievedEvent(e));
            SubscriptionRecieved.SubscribeToChannel(ChannelID, (e) => DiscordRoleLinked(e));
            base.ServerInitilized();
        }
        /// <summary>
        /// Applies a remote role change on the game thread. AllowRequest is cleared while applying
        /// so the patched hooks do not rebroadcast it.
        /// </summary>
        public static void ApplyMessage(byte[] Message)
        {
            // Deserialization runs on the calling thread. A malformed payload throws here, before
            // anything is queued, and the caller's catch logs it.
            var m = Message.Deserialize<PlayerRoleMessage>();

            // Game state is only touched inside this queued action. Because the action runs later,
            // an exception thrown inside it is not caught by the caller's try block.
            MyAPIGateway.Utilities.InvokeOnGameThread(() =>
            {
                AllowRequest = false;
                try
                {
                    switch (m.MessageType)
                    {
                        case RolySyncMessage.PromoteLevelChanged:
                            MySession.Static.SetUserPromoteLevel(m.SteamID, m.PromoteLevel);
                            // Raises the same event a local promotion would, through the patched
                            // method stored in PatchCompenents.
                            Events.RaiseStaticEvent<ulong, MyPromoteLevel>(PromoteLevelSet, m.SteamID, m.PromoteLevel);
                            break;
                        case RolySyncMessage.ClientBanned:
                            var BannedList = (MyConcurrentHashSet<ulong>)BannedClients.GetValue(MyMultiplayer.Static);
                            // BanClient is only called when the ban state would change, which avoids
                            // repeat bans and extra broadcasts.
                            if ((m.Banned == true && BannedList.Contains(m.SteamID) == false) || ( m.Banned == false && BannedList.Contains(m.SteamID) == true)) 
                            {
                                MyMultiplayer.Static.BanClient(m.SteamID, m.Banned);
                            }
                            break;
                        case RolySyncMessage.ClientKicked:
                            // Kicks are replayed every time, with the kicked and Add flags passed
                            // on as received.
                            MyMultiplayer.Static.KickClient(m.SteamID, m.kicked, m.Add);
                            break;
                        case RolySyncMessage.PlayerMuted:
                            SetPlayerMuted.Invoke(null, new object[] { m.SteamID, m.Muted });
                            break;
                        case RolySyncMessage.AdminSettingsChanged:
                            // The settings dictionary is written first, then the client event is
                            // raised with the new value and the player's ID.
                            MySession.Static.RemoteAdminSettings[m.SteamID] = m.NewAdminSettings;
                            Events.RaiseStaticEvent<AdminSettingsEnum, ulong>(AdminSettingsChangedClient, m.NewAdminSettings, m.SteamID);
                            break;
                    }
                }
                finally
                {
                    // Runs even if a case throws, so local changes keep being broadcast.
                    AllowRequest = true;
                }

            }, "ModAPI");
        }

        /// <summary>
        /// Grants Scripter to a player whose Discord link message asks for it, unless the message
        /// came from this server.
        /// </summary>
        private static void DiscordRoleLinked(Nexus.PubSub.Message Message)
        {
            try
            {
                // Drops messages this server published itself, which would otherwise promote the
                // player a second time.
                if (Message.FromServerID == ServerID)
                    return;

                var Request = Message.Data.Deserialize<DiscordLink.DiscordLinkMessage>();
                // Only a link that asks for Scripter changes anything here; other link messages
                // are ignored.
                if (Request.GrantScripter)
                {
                    MySession.Static.SetUserPromoteLevel(Request.steamID, MyPromoteLevel.Scripter);
                    // Same two steps as the PromoteLevelChanged case in ApplyMessage, but called
                    // directly rather than through InvokeOnGameThread.
                    Events.RaiseStaticEvent<ulong, MyPromoteLevel>(PromoteLevelSet, Request.steamID, MyPromoteLevel.Scripter);
                }
            }
            catch (Exception ex)
            {
                // Any failure, including a payload that does not deserialize, is logged and
                // dropped.
                Log.Warn(ex, "Unable to give scripter role!! ");
            }
        }

        private static void Sub_MessageRecievedEvent(PubSub.Message Message)
        {
            try
            {
                // Own messages are dropped because this server already holds the change.
                if (Message.FromServerID == ServerID)
                    return;

                ApplyMessage(Message.Data);
            }
            catch (Exception ex)
            {
                Log.Warn(ex, "Unable to promote user! ");
            }
        }

        /// <summary>
        /// Prefix patch on the admin menu: a sender who fails the admin or moderator check gets a
        /// validation failure, otherwise the change is broadcast.
        /// </summary>
        private static void AdminSettingsChanged(AdminSettingsEnum settings)
      {
            // Skips the check and the broadcast while a remote change is being replayed or the
            // component is not synced.
            if (AllowRequest == false || IsSynced == false)
                return;

            var SenderID = MyEventContext.Current.Sender.Value;

            // The checks are skipped in offline mode, so every change broadcasts there. Online, a
            // moderator who is not an admin fails validation when the AdminOnly bit is set, but
            // passes and broadcasts when it is clear.
            if (MySession.Static.OnlineMode != MyOnlineModeEnum.OFFLINE && (((settings & AdminSettingsEnum.AdminOnly) > 0 && !MySession.Static.IsUserAdmin(SenderID)) || !MySession.Static.IsUserModerator(SenderID)))
        {
                (MyMultiplayer.Static as MyMultiplayerServerBase).ValidationFailed(MyEventContext.Current.Sender.Value, true);
            }
            else
            {
                // The broadcast carries the sender's ID, so receivers store the settings under
                // that ID in RemoteAdminSettings.
                new PlayerRoleMessage().AdminSettingsChanged(SenderID, settings);
            }

        }
        /// <summary>
        /// Postfix hooks below share one rule: skip while applying remote changes or when not
        /// synced, and broadcast only when the sender is both admin and moderator.
        /// </summary>
        private static void PromotedUser(ulong steamId, MyPromoteLevel level)
        {
            // Returning here is what stops ApplyMessage's replay from being broadcast again.
            if (AllowRequest == false || IsSynced == false)
                return;

            var SenderID = MyEventContext.Current.Sender.Value;

            // Both roles are required. For example, a moderator who is not an admin fails, is
            // reported through ValidationFailed, and no message is sent.
            if (MySession.Static.IsUserAdmin(SenderID) == false || MySession.Static.IsUserModerator(SenderID) == false)
            {
                var Sender = MyEventContext.Current.Sender.Value;
                (MyMultiplayer.Static as MyMultiplayerServerBase).ValidationFailed(Sender);
            }
            else
            {
                // steamId is the promoted player, not the sender.
                new PlayerRoleMessage().SetPromoteLevel(steamId, level);
            }

        }
        /// <summary>
        /// Hooked onto BanClient, which ApplyMessage also calls. AllowRequest is false at that
        /// point, so the replay is not rebroadcast.
        /// </summary>
        private static void ClientBanned(ulong userId, bool banned)
        {
            if (AllowRequest == false || IsSynced == false)
                return;

            var SenderID = MyEventContext.Current.Sender.Value;

            if (MySession.Static.IsUserAdmin(SenderID) == false || MySession.Static.IsUserModerator(SenderID) == false)
            {
                var Sender = MyEventContext.Current.Sender.Value;
                (MyMultiplayer.Static as MyMultiplayerServerBase).ValidationFailed(Sender);
            }
            else
            {
                new PlayerRoleMessage().BanClient(userId, banned);
            }
        }

        /// <summary>
        /// The parameters mirror KickClient's three arguments so the suffix receives them, and they
        /// are forwarded unchanged.
        /// </summary>
        private static void ClientKicked(ulong userId, bool kicked = true, bool add = true)
        {
            if (AllowRequest == false || IsSynced == false)
                return;

            var SenderID = MyEventContext.Current.Sender.Value;

            if (MySession.Static.IsUserAdmin(SenderID) == false || MySession.Static.IsUserModerator(SenderID) == false)
            {
                var Sender = MyEventContext.Current.Sender.Value;
                (MyMultiplayer.Static as MyMultiplayerServerBase).ValidationFailed(Sender);
            }
            else
            {
                new PlayerRoleMessage().KickClient(userId, kicked, add);
            }
        }

        /// <summary>
        /// Same checks as the other hooks. A sender who passes them broadcasts the mute state for
        /// playerId.
        /// </summary>
        private static void PlayerMuted(ulong playerId, bool muted)
        {
            if (AllowRequest == false || IsSynced == false)
                return;

            var SenderID = MyEventContext.Current.Sender.Value;

            if (MySession.Static.IsUserAdmin(SenderID) == false || MySession.Static.IsUserModerator(SenderID) == false)
            {
                var Sender = MyEventContext.Current.Sender.Value;
                (MyMultiplayer.Static as MyMultiplayerServerBase).ValidationFailed(Sender);
            }
            else
            {
                new PlayerRoleMessage().PlayerMute(playerId, muted);
            }
        }
    }
}
