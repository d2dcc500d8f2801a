/*
 * Runs the lobby redirect loop and, on other servers, the receiving side of lobby spawns. On the
 * lobby a 750 ms timer counts how many ticks each online player has been seen and publishes their
 * IDs and names as LobbyData. Replies on that topic, accepted only from server ID 0, are checked
 * per player to send lobby sector info, post a chat notice that the last server can't be joined,
 * or start a countdown and transfer the player there. Other servers act on LobbySpawnPad requests
 * addressed to their own ID. CounterLock guards the shared tick counter, because the timer
 * callback runs on a thread-pool thread.
 */
using NLog;
using Nexus.Sync;
using Nexus.BoundarySystem;
using Nexus.DataStructures;
using Nexus.PubSub;
using Nexus.Utilities;
using Sandbox.Engine.Platform;
using Sandbox.Game;
using Sandbox.Game.Entities;
using Sandbox.Game.World;
using SpaceEngineers.Game.World;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using System.Timers;
using Torch.Mod;
using Torch.Mod.Messages;
using Timer = System.Timers.Timer;

namespace Nexus.Lobby
{
    public class ServerInitilizer : ComponentBase
    {
        static readonly Logger Log = LogManager.GetCurrentClassLogger();

        public SpawnSystem Lobby;

        static MethodInfo SpawnInCockpit;

        /// <summary>
        /// Ticks each online player has been seen, keyed by Steam ID. Starts at 0 and rises by one
        /// per tick. It is set to 10 once a notice or sector info has gone out, and to -40 when a
        /// redirect starts, so no second redirect begins for about 40 ticks (30 s).
        /// </summary>
        static Dictionary<ulong, int> OnlinePlayerTickCounter = new Dictionary<ulong, int>();
        static readonly object CounterLock = new object();
        /// <summary>
        /// One elapse every 750 ms is the unit counted in OnlinePlayerTickCounter.
        /// </summary>
        readonly Timer PlayerLobbyWatcher = new Timer(750);

        readonly SteamIntercept SteamReport;
        /// <summary>
        /// Tick count above which the cannot-join notice is repeated; sending it resets the counter
        /// to 10, so repeats come about every 51 ticks, roughly 38 s.
        /// </summary>
        static int Threshold = 60;

        public static bool IsLobbyServer => RegionHandler.IsLobby;

        public object SteamMatchmaking { get; }

        /// <summary>
        /// Creating SteamIntercept applies its Steam patches at once, on every server, before
        /// ServerInitilized decides whether this one is the lobby.
        /// </summary>
        public ServerInitilizer()
        {
            SteamReport = new SteamIntercept();

            new SpawnPads();
        }

        public override void ServerInitilized()
        {
            Main.wpfControl?.UpdateVisibility(IsLobbyServer);

            if (IsLobbyServer)
            {
                Log.Warn($"Requesting SteamService to change! IsLobby: {Config.IsLobby}");

                // Only the lobby runs the watcher timer, reads LobbyData replies and takes online
                // player counts through SteamIntercept.
                PlayerLobbyWatcher.Elapsed += PlayerLobbyWatcher_Elapsed;
                PlayerLobbyWatcher.Start();

                SubscriptionRecieved.SubscribeToTopic(SubsriptionType.MessageType.LobbyData, Sub_MessageRecievedEvent);

                SteamReport.BeginRecievingPlayers();
            }
            else
            {
                // Non-lobby servers instead handle spawn requests sent from the lobby.
                SubscriptionRecieved.SubscribeToTopic(SubsriptionType.MessageType.LobbySpawnPad, SpawnRequestEvent);
            }
        }

        public override void Close()
        {
            PlayerLobbyWatcher.Stop();
        }

        private void PlayerLobbyWatcher_Elapsed(object sender, ElapsedEventArgs e)
        {
            InitilizePlayerLobbyWatcher();
        }
        private void SpawnRequestEvent(Message e)
        {
            // Each server acts only on requests whose ToServerID is its own Config.ServerID.
            if (e.ToServerID != Config.ServerID)
                return;

            Log.Warn("Spawn Request from lobby!");

            try
            {
                SpawnEventMessage Spawn = Utility.Deserialize<SpawnEventMessage>(e.Data);

                // PrepSpawn runs on the thread pool, so this callback returns at once; the catch
                // below covers only deserializing and starting the task.
                Task.Run(() => Spawn.PrepSpawn()).ContinueWith(task => task.Dispose());
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        public override void PatchCompenents()
        {
            // GameExit is hooked in ahead of the game's Exit; SpawnInCockpit is resolved once here
            // by reflection and kept in the static field.
            Patcher.PrePatch<Sandbox.Engine.Platform.Game>("Exit", "GameExit");
            SpawnInCockpit = Patcher.GetMethod<MySpaceRespawnComponent>("SpawnInCockpit");
        }

        /// <summary>
        /// Runs ahead of the game's Exit on synced, running, non-lobby servers and sends connected
        /// clients the lobby's resolved address in a JoinServerMessage.
        /// </summary>
        static void GameExit()
        {
            if (!IsSynced || IsLobbyServer)
                return;

            if (!Main.ServerRunning)
            {
                return;
            }

            Sector LobbyServer = RegionHandler.LobbySector;
            if (LobbyServer == null)
                return;

            string Address = PlayerTransport.ServerIPResolver(LobbyServer);

            // tell them to join server        
            ModCommunication.SendMessageToClients(new JoinServerMessage(Address));
        }
        /// <summary>
        /// Handles the lobby's reply to the published player list. Players not tracked in
        /// OnlinePlayerTickCounter are skipped, so entries for anyone who left since the last tick
        /// do nothing.
        /// </summary>
        private void Sub_MessageRecievedEvent(Message e)
        {
            if (e.FromServerID != 0)
                return;
            try
            {
                LobbySyncMessage Message = Utility.Deserialize<LobbySyncMessage>(e.Data);


                if (Message.Data == null || Message.Data.Count == 0)
                    return;

                // The whole pass holds CounterLock so the timer can't add or remove entries
                // mid-loop; the redirect task it starts runs outside the lock.
                lock (CounterLock)
                foreach (var Player in Message.Data)
                {
                    if (!OnlinePlayerTickCounter.ContainsKey(Player.SteamID))
                        continue;

                    Sector Lobby = RegionHandler.LobbySector;

                    // The last server is the lobby itself, so sector info is sent once. Setting
                    // the counter to 10 keeps the < 10 test false afterwards, because the counter
                    // only rises from there.
                    if (Player.LastServerID == Lobby.ServerID)
                    {
                        if (OnlinePlayerTickCounter[Player.SteamID] < 10)
                        {
                            int Count = 0;
                            try
                            {
                                // If reading the online player list fails, 0 players are reported.
                                Count = OnlineServerSync.GetAllOnlinePlayers().Count;
                            }
                            catch
                            {
                                Count = 0;
                            }
                            SectorInfoProvider.ProvideSLobbyectorInfo(Player.SteamID, Lobby, Count);
                            OnlinePlayerTickCounter[Player.SteamID] = 10;
                        }
                    }
                    else
                    {
                        // CanJoin reports the reason through Reason; the server name falls back to
                        // "Server" when RegionHandler doesn't know the ID.
                        if (OnlineServerSync.CanJoin(Player.LastServerID, Player.SteamID, out OnlineServerSync.FailedJoinMessage Reason) == false)
                        {
                            Server Server = RegionHandler.GetServer(Player.LastServerID);

                            string ServerName = "Server";
                            if (Server != null)
                                ServerName = Server.Name;

                            if (!OnlinePlayerTickCounter.ContainsKey(Player.SteamID))
                                continue;

                            // The first notice goes out once the counter is between 6 and 9, about
                            // 4.5 s after joining. The counter is then set to 10, so the next
                            // notice waits until it passes Threshold, at 61.
                            if (OnlinePlayerTickCounter[Player.SteamID] > Threshold || (OnlinePlayerTickCounter[Player.SteamID] > 5 && OnlinePlayerTickCounter[Player.SteamID] < 10))
                            {
                                string msg;
                                switch (Reason)
                                {
                                    case OnlineServerSync.FailedJoinMessage.ServerIsFull:
                                        msg = $"{ServerName} is full! Reserve slot is required or wait till slot opens!";
                                        break;
                                    case OnlineServerSync.FailedJoinMessage.Whitelisted:
                                        msg = $"{ServerName} is Whitelisted!";
                                        break;
                                    case OnlineServerSync.FailedJoinMessage.ServerOffline:
                                        msg = $"{ServerName} is Offline/Restarting! Please wait in lobby!";
                                        break;
                                    default:
                                        msg = "Unable to provide reason for failed to join server!";
                                        break;
                                }

                                // The chat line goes only to this player's identity, with "Lobby"
                                // as the author.
                                long ID = MySession.Static.Players.TryGetIdentityId(Player.SteamID);
                                MyVisualScriptLogicProvider.SendChatMessageColored(msg, VRageMath.Color.Yellow, "Lobby", ID, "White");
                                OnlinePlayerTickCounter[Player.SteamID] = 10;
                            }
                        }
                        else
                        {
                            // Player is in Lobby server and can join last server. 


                            if (OnlinePlayerTickCounter.TryGetValue(Player.SteamID, out int C))
                            {
                                // A negative counter means a redirect started within the last 40
                                // ticks, so the player is left alone until the counter climbs back
                                // to 0.
                                if (C < 0)
                                {
                                    continue;
                                }

                                // A counter below 8 (a new arrival, or a cooldown that has just
                                // ended) means a plain 1 s wait instead of the three-second
                                // countdown.
                                bool IgnoreCountDown = false;
                                if (C < 8)
                                    IgnoreCountDown = true;

                                // This is set before the task starts, so replies that arrive while
                                // the countdown runs see a negative value and don't start a second
                                // redirect.
                                OnlinePlayerTickCounter[Player.SteamID] = -40;

                                Task ItemAssign = new Task(() => PlayerDirectTask(Player, IgnoreCountDown));
                                ItemAssign.Start();
                            }

                        }
                    }

                }
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        /// <summary>
        /// Runs on its own task, so the Thread.Sleep calls block a pool thread rather than the
        /// subscription callback.
        /// </summary>
        private void PlayerDirectTask(PlayerData Player, bool IgnoreCountDown)
        {
            try
            {
                Log.Warn($"Starting redirect for player {Player.SteamID}");

                long ID = MySession.Static.Players.TryGetIdentityId(Player.SteamID);
                if (IgnoreCountDown == false)
                {
                    // Counts down 3, 2, 1 with one chat line per second, about 3 s before the
                    // transfer.
                    for (int i = 3; i > 0; i--)
                    {
                        string Count = "Auto-Directing in " + i;
                        MyVisualScriptLogicProvider.SendChatMessageColored(Count, VRageMath.Color.Yellow, "Lobby", ID, "White");
                        System.Threading.Thread.Sleep(1000);
                    }
                }
                else
                {
                    System.Threading.Thread.Sleep(1000);
                }

                PlayerSector PlayerSector = new PlayerSector(Player.PlayerName, Player.SteamID, ID);
                List<PlayerSector> PlayerSectors = new List<PlayerSector>() { PlayerSector };

                // The player is sent alone, as a one-entry list, to the server whose ID matches
                // LastServerID.
                PlayerTransport.SendPlayersTo(PlayerSectors, (ServerNet)RegionHandler.Servers.FirstOrDefault(x => x.ServerID == Player.LastServerID));
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }
        /// <summary>
        /// Timer body: refreshes the tick counters from the session's real players, drops the
        /// counters of players who left and publishes the current list as LobbyData. Each published
        /// PlayerData carries only ID and name; LastServerID stays 0 here.
        /// </summary>
        public void InitilizePlayerLobbyWatcher()
        {
            try
            {
                List<PlayerData> Players = new List<PlayerData>();
                var LocalOnlineCheck = new List<ulong>();
                List<MyPlayer> MyPlayers = MySession.Static.Players.GetAllRealPlayers().ToList();

                lock (CounterLock)
                {
                    // With nobody online every counter is cleared at once; the removal pass below
                    // would reach the same result one entry at a time.
                    if (MyPlayers.Count == 0)
                    {
                        OnlinePlayerTickCounter.Clear();
                    }

                    foreach (MyPlayer SessionPlayer in MyPlayers)
                    {
                        LocalOnlineCheck.Add(SessionPlayer.Id.SteamId);

                        UpdateDictionaries(SessionPlayer.Id.SteamId);


                        PlayerData Player = new PlayerData(SessionPlayer.Id.SteamId, SessionPlayer.DisplayName);

                        Players.Add(Player);
                    }

                    // In the case of a client leaving.
                    var RemovedClients = OnlinePlayerTickCounter.Where(f => !LocalOnlineCheck.Contains(f.Key)).ToArray();
                    // ToArray above snapshots the stale keys, so the dictionary isn't modified
                    // while it is being enumerated.
                    foreach (var Removed in RemovedClients)
                        OnlinePlayerTickCounter.Remove(Removed.Key);
                }


                // Nothing to publish when no players are online.
                if (Players.Count == 0)
                    return;

                LobbySyncMessage Message = new LobbySyncMessage(Players);

                Sockets.Publish(SubsriptionType.MessageType.LobbyData, Message);
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        /// <summary>
        /// New players start at 0 and known ones gain one per tick; callers must hold CounterLock.
        /// </summary>
        private void UpdateDictionaries(ulong key)
        {
            if (OnlinePlayerTickCounter.ContainsKey(key))
            {
                OnlinePlayerTickCounter[key] += 1;
            }
            else
            {
                OnlinePlayerTickCounter.Add(key, 0);
            }
        }
    }
}
