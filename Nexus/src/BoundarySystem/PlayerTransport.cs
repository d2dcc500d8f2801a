#region Using Directives

using Nexus.DataStructures;
using Nexus.PubSub;
using Nexus.Sync;
using Nexus.Utilities;
using NLog;

using ProtoBuf;

using Sandbox.Game.World;

using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Net;
using System.Text;

using Torch.Mod;
using Torch.Mod.Messages;

using static Nexus.DataStructures.ComponentBase;
using static Nexus.DataStructures.SubsriptionType;

#endregion Using Directives

namespace Nexus.BoundarySystem
{
    /// <summary>
    /// Moves players between servers, either by SeamlessClient transfer or a Torch mod join
    /// message, and publishes the moves so other servers see them.
    /// </summary>
    public class PlayerTransport : ComponentBase
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();

        public override void ServerInitilized()
        {
            SubscribeToTopic(MessageType.SendPlayers, Sub_MessageRecievedEvent);
            base.ServerInitilized();
        }

        private void Sub_MessageRecievedEvent(Message e)
        {
            // Only return-to-last-sector messages handled here: these are sent with ToServer 0, so
            // other SendPlayers traffic falls through.
            if (e.FromServerID != 0 || e.ToServerID != ServerID) return;
            try
            {
                var Message = Utility.Deserialize<PlayerSectorUpdateMessage>(e.Data);
                if (Message.ReturnToLastSector)
                {
                    foreach (var w in Message.AllPlayers)
                    {
                        // If the destination is unknown, the method returns and any remaining
                        // players in the message are not redirected.
                        Server FromServer = RegionHandler.Servers.FirstOrDefault(x => x.ServerID == Message.ToServer);
                        if (FromServer == null) return;
                        DirectClientTo(w.SteamID, FromServer);
                        // Saved characters are cleared so the player does not respawn from a stale
                        // copy kept on this server.
                        CharacterUtilities.ClearSavedCharacters(w.IdentityID);
                    }
                }
            }
            catch (Exception Ex)
            {
                Log.Error(Ex);
            }
        }


        /// <summary>
        /// Sends a player to the target server.
        /// </summary>
        /// <param name="SteamID"></param>
        /// <param name="TargetServer"></param>
        public static void SendPlayerTo(ulong SteamID, ServerNet TargetServer)
		{
			MyIdentity Identity = MySession.Static.Players.TryGetPlayerIdentity(new MyPlayer.PlayerId(SteamID));
			if (Identity == null)
			{
				Log.Fatal($"Cannot find Identity! Skipping Transport!");
				return;
			}
			PlayerSector Information = new PlayerSector(Identity.DisplayName, SteamID, Identity.IdentityId);

			UpdatePlayerSector(Information, TargetServer);
		}

		/// <summary>
        /// Call this function when you want the player to NOT rejoin the sector they exist in and to
        /// send them elsewhere.
        /// </summary>
        /// <param name="SectorUpdate"></param>
        /// <param name="TargetServer"></param>
        public static void UpdatePlayerSector(PlayerSector SectorUpdate, ServerNet TargetServer)
        {
            //Create a list to the send to the other function.
            List<PlayerSector> List = new List<PlayerSector>() { SectorUpdate };

            SendPlayersTo(List, TargetServer);
        }

		//Send all the players you set in PlayerData to the TargetServer.
		//This function will alert other online servers that this data is being sent
		//so all online servers can then be aware of it
		public static void SendPlayersTo(List<PlayerSector> PlayerData, ServerNet TargetServer)
        {
            // Published before redirecting, so other servers learn of the move before the clients
            // reconnect.
            PlayerSectorUpdateMessage PlayerSectorUpdateMessage = new PlayerSectorUpdateMessage(TargetServer.ServerID, PlayerData, ServerID);
            Sockets.Publish(MessageType.SendPlayers, PlayerSectorUpdateMessage);

            //Redirect them all
            DirectClientsTo(PlayerData, TargetServer);
        }

        public static void SendPlayersTo(List<ulong> PlayerData, ServerNet TargetServer)
        {
            List<PlayerSector> UpdateData = new List<PlayerSector>();
            
            // Ids without a known identity are logged and skipped. The rest are still sent.
            for (int i = 0; i < PlayerData.Count; i++) 
            {
                MyIdentity Identity = MySession.Static.Players.TryGetPlayerIdentity(new MyPlayer.PlayerId(PlayerData[i]));
                if (Identity == null)
                {
                    Log.Fatal($"Cannot find Identity for "+ PlayerData[i].ToString() + "! Skipping Transport!");
                    continue;
                }
                PlayerSector Information = new PlayerSector(Identity.DisplayName, PlayerData[i], Identity.IdentityId);
                UpdateData.Add(Information);
            }

            SendPlayersTo(UpdateData, TargetServer);
        }


        //Send client force direct client to this server. This is the player click to move function.
        public static void DirectClientTo(ulong Client, ServerNet TargetServer, Boolean Countdown = false)
        {
            string IPAddress = ServerIPResolver(TargetServer);
            DirectClientTo(Client, IPAddress);
        }
        private static void DirectClientTo(ulong Client, String IPAddress)
        {
            ModCommunication.SendMessageTo(new JoinServerMessage(IPAddress), Client);
        }


        public static void DirectClientsTo(List<PlayerSector> PlayerData, ServerNet TargetServer)
        {
            List<String> Players = new List<String>();
            // With no online record for the target server, everyone is sent to the lobby instead,
            // and no transfer chat message is sent.
            OnlineServer Online = OnlineServerSync.OnlineServers.FirstOrDefault(x => x.ServerID == TargetServer.ServerID);
            if(Online == null)
            {
                Log.Warn("Target server for players is offline! Directing to lobby!");
                for (int i = 0; i < PlayerData.Count; i++) DirectClientTo(PlayerData[i].SteamID, RegionHandler.LobbySector);
                return;
            }

			// Iterate through the online players list to see if the players are actually on this server
			//Let everyone know about the transfer
			for (int i = 0; i < PlayerData.Count; i++)
			{
				//Checks if identity exists and is not npc
				if (!MySession.Static.Players.IsPlayerOnline(PlayerData[i].IdentityID) || MySession.Static.Players.IdentityIsNpc(PlayerData[i].IdentityID) || string.IsNullOrEmpty(PlayerData[i].PlayerName)) continue;
				//Check if its a seamless transfer or torch mod based transfer
				if (TargetServer.SelectedServerType == Server.ServerType.SyncedSectored && Config.ServerType == Server.ServerType.SyncedSectored && SeamlessClients.SeamlessController.IsPlayerRunningSeamlessClient(PlayerData[i].SteamID) && !RegionHandler.IsLobby && TargetServer.ServerID != RegionHandler.LobbySector.ServerID)
				{
					Log.Warn($"{PlayerData[i].PlayerName} Is running seamless client! Directing via seamless!");
					SeamlessClient.Messages.TransferData transferData = new SeamlessClient.Messages.TransferData(Online.LobbyID, ServerIPResolver(TargetServer));
					transferData.WorldRequest = new SeamlessClient.Messages.WorldRequest(PlayerData[i].SteamID, PlayerData[i].IdentityID, PlayerData[i].PlayerName);
					Sockets.Publish(MessageType.SeamlessWorldRequest, transferData,TargetServer.ServerID);
				}
				else
				{
					Log.Warn($"{PlayerData[i].PlayerName} Is not seamless client! Directing via torchmod!");
					// Only names sent through the Torch mod path are collected, so the chat
					// broadcast counts only those players.
					Players.Add(PlayerData[i].PlayerName);
					DirectClientTo(PlayerData[i].SteamID, TargetServer);
				}
            }

            BroadcastTransferUpdate(Players, TargetServer, RegionHandler.ThisServer);
        }

        /// <summary>
        /// Resolves the full IP address and port of a server.
        /// </summary>
        /// <param name="TargetServer">The target server.</param>
        /// <returns>The resolved IP address and port of the server in the format "IP:Port".</returns>
        public static string ServerIPResolver(ServerNet TargetServer)
        {
            IPAddress ipAddress;
            // Literal IPs are used as given. Host names take the first DNS result, and a failed
            // lookup throws to the caller.
            if (IPAddress.TryParse(TargetServer.IPAddress, out ipAddress))
            {
                return $"{ipAddress.ToString()}:{TargetServer.Port.ToString()}";
            }
            else
            {
                IPHostEntry hostEntry = Dns.GetHostEntry(TargetServer.IPAddress);
                return $"{hostEntry.AddressList[0].ToString()}:{TargetServer.Port.ToString()}";
            }
        }

        /// <summary>
        /// Resolves the full IP address and port of a server.
        /// </summary>
        /// <param name="TargetSector">The target server.</param>
        /// <returns>The resolved IP address and port of the server in the format "IP:Port".</returns>
        public static string ServerIPResolver(Sector TargetSector)
        {
            IPAddress ipAddress;
            if (IPAddress.TryParse(TargetSector.IPAddress, out ipAddress))
            {
                return $"{ipAddress.ToString()}:{TargetSector.Port.ToString()}";
            }
            else
            {
                IPHostEntry hostEntry = Dns.GetHostEntry(TargetSector.IPAddress);
                return $"{hostEntry.AddressList[0].ToString()}:{TargetSector.Port.ToString()}";
            }
        }

        /// <summary>
        /// Return players to their original sector as the last sector clear its currently saved characters.
        /// </summary>
        /// <param name="SteamID"></param>
        public static void ReturnToLastSector(ulong SteamID)
        {
            MyIdentity Identity = MySession.Static.Players.TryGetPlayerIdentity(new MyPlayer.PlayerId(SteamID));
            if (Identity == null)
            {
                Log.Fatal($"Cannot find Identity for {SteamID}! Skipping Transport!");
                return;
            }
            PlayerSector PlayerData = new PlayerSector(Identity.DisplayName, SteamID, Identity.IdentityId);

            List<PlayerSector> Players = new List<PlayerSector>() { PlayerData };
            // ToServer 0 marks this as a return request that receiving servers act on.
            PlayerSectorUpdateMessage Message = new PlayerSectorUpdateMessage(0, Players, ServerID, true);

            Sockets.Publish(MessageType.SendPlayers, Message);
        }

        public static void ReturnToLastSector(List<ulong> SteamIDs)
        {
            foreach(ulong PlayerID in SteamIDs) ReturnToLastSector(PlayerID);
        }
        public static void BroadcastTransferUpdate(List<string> PlayerNames, ServerNet TargetServer, ServerNet FromServer)
        {
            //Ignore IF lobby
            if (RegionHandler.IsLobby && ServerConfig.IgnoreLobbyTransfers || PlayerNames.Count == 0) return;
            if (ServerConfig.EnableTransferMessages)
            {
                if (ServerConfig.ShowPlayerNamesOnTransfer)
                {
                    StringBuilder Text = new StringBuilder();
                    foreach (string PlayerName in PlayerNames)
                    {
                        Text.Append(PlayerName + ", ");
                    }
                    Text.Append("transfered from " + FromServer.Name + " to " + TargetServer.Name);
                    ServerNetwork.Sync.ChatSync.PublishScriptedChatMsg("HUB", Text.ToString(), Color.Gold, "White");
                }
                else
                {
                    ServerNetwork.Sync.ChatSync.PublishScriptedChatMsg("HUB", PlayerNames.Count.ToString() + " players transfered from " + FromServer.Name + " to " + TargetServer.Name, Color.Gold, "White");
                }
            }
        }

        /// <summary>
        /// Send all online players to the specified server ID.
        /// </summary>
        /// <param name="ServerID"></param>
        /// <param name="saveLocation"></param>
        /// <returns></returns>
        public static bool SendAllPlayers(int ServerID, bool saveLocation)
        {
            OnlineServer Online = OnlineServerSync.OnlineServers.FirstOrDefault(x => x.ServerID == ServerID);
            if (Online == null)
                return false;

            Server TargetServer = RegionHandler.GetServer(ServerID);

            List<PlayerSector> Players = new List<PlayerSector>();
            // The address is resolved once for every player instead of once per player.
            string IP = ServerIPResolver(TargetServer);
            foreach (MyPlayer Player in MySession.Static.Players.GetOnlinePlayers())
            {
                //Send clients to this server
                PlayerTransport.DirectClientTo(Player.Id.SteamId, IP);
                PlayerSector data = new PlayerSector(Player.DisplayName, Player.Id.SteamId, Player.Identity.IdentityId);
                Players.Add(data);
                
            }

            //Publish this so when this server shuts down lobby will remember where everythubg went.
            if (saveLocation)
            {
                // The target id is passed as both the destination and the source server.
                PlayerSectorUpdateMessage PlayerSectorUpdateMessage = new PlayerSectorUpdateMessage(ServerID, Players, ServerID);
                Sockets.Publish(MessageType.SendPlayers, PlayerSectorUpdateMessage);
            }
            return true;   
        }
    }

    /// <summary>
    /// Protobuf field numbers set the wire format; changing them breaks compatibility with servers
    /// running other builds.
    /// </summary>
    [ProtoContract]
	public struct PlayerSector
	{
		[ProtoMember(1)]
		public string PlayerName;
		[ProtoMember(2)]
		public ulong SteamID;
		[ProtoMember(3)]
		public long IdentityID;

		public PlayerSector(string name, ulong ID, Int64 Identity)
		{
			PlayerName = name;
			SteamID = ID;
			IdentityID = Identity;
		}
	}

	[ProtoContract]
	public struct PlayerSectorUpdateMessage
	{
		/// <summary>
		/// Tags 1 and 4 are unused. New fields must not reuse numbers that other servers may still
		/// send.
		/// </summary>
		[ProtoMember(2)]
		public int ToServer;
		[ProtoMember(3)]
		public int FromServer;
        [ProtoMember(5)]
        public List<PlayerSector> AllPlayers;
        [ProtoMember(6)]
        public bool ReturnToLastSector;
        public PlayerSectorUpdateMessage(int ToServerID, List<PlayerSector> Players, int FromServer, Boolean Return = false)
		{
			this.FromServer = FromServer;
			ToServer = ToServerID;
			AllPlayers = Players;
            ReturnToLastSector = Return;
        }
	}
}
