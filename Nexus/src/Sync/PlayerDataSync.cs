using Nexus.DataStructures;
using Nexus.PubSub;
using Nexus.Utilities;
using NLog;
using Sandbox.Game.World;
using System;
using System.Collections.Generic;
using System.Linq;
using VRageMath;

namespace Nexus.Sync
{
    /// <summary>
    /// Shares players' toolbars between servers on the PlayerData topic: a player's toolbar is sent
    /// when they log off, and every online player's when the server saves. Receiving servers take
    /// it over for players who are not on them. Only runs when the controller enables toolbar sync.
    /// </summary>
    public class PlayerDataSync : ComponentBase
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();
        private static bool Enabled => IsSynced && (ServerConfig?.EnableToolBarSync ?? false) && !Lobby.ServerInitilizer.IsLobbyServer;

        public override void ServerInitilized()
        {
            SubscribeToTopic(SubsriptionType.MessageType.PlayerData, PlayerDataRecieved);
        }

        public static void RunPlayerDataSaved(MyPlayer Player)
        {
            if (!Enabled || Player == null || Player.IsBot)
                return;
            Publish(new List<MyPlayer>() { Player });
        }

        public static void SavePlayerDataOnServerSave()
        {
            if (!Enabled)
                return;
            Publish(MySession.Static.Players.GetAllRealPlayers().ToList());
        }

        private static void Publish(List<MyPlayer> Players)
        {
            var Items = Players.Where(x => x.Identity != null).Select(x => new PlayerItem(x.DisplayName, x.Id.SteamId, x.Identity.IdentityId, null, Vector3D.Zero)).Where(x => x.CharacterToolBar != null).ToList();
            if (Items.Count == 0)
                return;
            Sockets.Publish(SubsriptionType.MessageType.PlayerData, Items);
        }

        private void PlayerDataRecieved(Message e)
        {
            if (e.FromServerID == ServerID || !Enabled || !Main.ServerRunning)
                return;

            var Items = Utility.Deserialize<List<PlayerItem>>(e.Data);
            Utility.InvokeAsync(() =>
            {
                foreach (var Item in Items)
                {
                    // A player on this server keeps the toolbar they have here.
                    if (Item.CharacterToolBar == null || MySession.Static.Players.IsPlayerOnline(MySession.Static.Players.TryGetIdentityId(Item.SteamID)))
                        continue;
                    Item.UpdatePlayerToolBar();
                }
            }, "PlayerDataSync").ContinueWith(t => Log.Error(t.Exception), System.Threading.Tasks.TaskContinuationOptions.OnlyOnFaulted);
        }
    }
}
