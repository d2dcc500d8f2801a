/*
 * Queues players for a five-tick countdown before spawning them at a pad. ButtonClicked either
 * cancels a player's queued spawn or, for a panel registered in registeredPads whose pad accepts
 * the player, queues a SpawnTimer. The one-second timer's Elapsed handler then notifies each
 * queued player, and spawns and dequeues them when their countdown is done. queuedPlayers is
 * shared between the timer thread and ButtonClicked. The constructor also hooks entity create and
 * delete events.
 */
using Nexus.DataStructures;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Timers;
using Nexus.Utilities;
using Sandbox.Game;
using Sandbox.Game.Entities;
using Sandbox.Game.World;
using SpaceEngineers.Game.Entities.Blocks;
using VRage.Game.Entity;
using VRage.ModAPI;
using VRage.Utils;
using VRageMath;

namespace Nexus.Lobby
{
    public partial class SpawnPads : ComponentBase
    {
        private static readonly NLog.Logger Log = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Once started, raises Elapsed about every 1000 ms on a thread-pool thread.
        /// </summary>
        static System.Timers.Timer mySpawnTimer = new System.Timers.Timer(1000); ///Tick per second.
        private static ConcurrentDictionary<ulong, SpawnTimer> queuedPlayers = new ConcurrentDictionary<ulong, SpawnTimer>(); ///Key = SteamID.
        private static Dictionary<long, SpawnPad> registeredPads = new Dictionary<long, SpawnPad>(); ///Key = MyEntityPadID.
        private static VRage.Utils.MyStringHash spawnpadHash;

        public SpawnPads()
        {
            spawnpadHash = VRage.Utils.MyStringHash.GetOrCompute("SpawnPadSingle");
            mySpawnTimer.Start();
            mySpawnTimer.Elapsed += MySpawnTimer_Elapsed;
            MyEntities.OnEntityCreate += MyEntities_OnEntityAdd;
            MyEntities.OnEntityDelete += MyEntities_OnEntityDelete;
        }

        public override void Close()
        {
            MyEntities.OnEntityCreate -= MyEntities_OnEntityAdd;
            mySpawnTimer.Stop();
            base.Close();
        }

        private void MySpawnTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            if (queuedPlayers.IsEmpty) return; ///No queued players. Stop this method.
            // Each notice lasts 975 ms, just under the tick interval, so each countdown message
            // ends before the next one appears.
            int notifyTime = 975;

            int maxTime = 5; ///00:05 seconds.
            foreach ((ulong playerSteamID, SpawnTimer spawnTimer) in queuedPlayers)
            {
                // A countdown of 0 shows "in 5" and a countdown of 4 shows "in 1". On the sixth
                // tick the countdown is 5 and the player spawns.
                if (spawnTimer.countdown < maxTime)
                {
                    MyVisualScriptLogicProvider.ShowNotification($"Spawning at {spawnTimer.targetPad.name} in {maxTime - spawnTimer.countdown}", notifyTime, "White", spawnTimer.playerID);
                    spawnTimer.countdown++;
                }
                else
                {
                    spawnTimer.targetPad.Spawn(playerSteamID, spawnTimer.playerID);
                    // Removing entries while enumerating a ConcurrentDictionary does not throw.
                    queuedPlayers.TryRemove(playerSteamID, out _);
                }
            }
        }

        public static void ButtonClicked(MyButtonPanel panel, ulong SteamID, long playerID)
        {
            // A second press on any panel while queued cancels the spawn instead of queuing again.
            if (queuedPlayers.ContainsKey(SteamID))
            {
                queuedPlayers.TryRemove(SteamID, out _);
                MyVisualScriptLogicProvider.ShowNotification($"Spawning Canceled!", 2000, "Red", playerID);
            }
            else
            {
                // Panels not in registeredPads, and players that CanSpawn refuses, get no
                // countdown.
                if (registeredPads.TryGetValue(panel.EntityId, out SpawnPad Pad))
                {
                    if (Pad.CanSpawn(SteamID, playerID))
                    {
                        SpawnTimer newTimer = new SpawnTimer
                        {
                            targetPad = Pad,
                            playerSteamID = SteamID,
                            playerID = playerID,
                            countdown = 0
                        };
                        queuedPlayers.TryAdd(SteamID, newTimer);
                    }
                }
            }
        }
    }
}
