using Nexus.BoundarySystem;
using Nexus.Config;
using Sandbox.Game;
using Sandbox.Game.World;
using ServerNetwork.Sync;
using System.Linq;

namespace Nexus.Sync
{
    /// <summary>
    /// Tells players where they are: on joining a sectored server they are told their sector, and
    /// in the lobby they are told how many players the network has. Only runs when the controller
    /// enables the sector info provider.
    /// </summary>
    public class SectorInfoProvider
    {
        private static Settings Config => Main.Config;
        private static bool Enabled => Config.ServerConfig?.EnableSectorInfoProvider ?? false;

        public SectorInfoProvider()
        {
            if (!Enabled || RegionHandler.IsLobby)
                return;
            PlayerSync.PlayerJoined += (Sender, Player) => ProvideSectorInfo(Player);
        }

        private static void ProvideSectorInfo(MyPlayer Player)
        {
            if (Player == null || Player.IsBot || Player.Identity == null)
                return;
            var Sector = RegionHandler.GetSector(Player.GetPosition());
            if (Sector == null)
                return;

            string Message = $"You are in sector {Sector.Name} on {Sector.Server?.Name ?? "this server"}.";
            if (!string.IsNullOrEmpty(Sector.CustomDescription))
                Message += " " + Sector.CustomDescription;
            MyVisualScriptLogicProvider.SendChatMessageColored(Message, VRageMath.Color.Yellow, "Nexus", Player.Identity.IdentityId, "White");
        }

        /// <summary>
        /// Welcomes a player in the lobby with the count of players online in the network.
        /// </summary>
        public static void ProvideSLobbyectorInfo(ulong SteamID, Sector Lobby, int OnlinePlayers)
        {
            if (!Enabled)
                return;
            long IdentityID = MySession.Static.Players.TryGetIdentityId(SteamID);
            if (IdentityID == 0)
                return;

            int Servers = OnlineServerSync.OnlineServers.Count(x => x.ServerID != Lobby.ServerID);
            string Message = $"Welcome to {Lobby.Name}! {OnlinePlayers} players are online on {Servers} servers.";
            MyVisualScriptLogicProvider.SendChatMessageColored(Message, VRageMath.Color.Yellow, "Lobby", IdentityID, "White");
        }
    }
}
