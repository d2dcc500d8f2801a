/*
 * Carries a lobby spawn request between servers and carries it out on the receiving server. Only
 * the script, the optional ship, the player list and the spawn position are serialized. PrepSpawn
 * clears each player's saved characters, collects their identity IDs and unpacks the ship's grid
 * builders. It then lets the script's BeforeSpawn change grids, IDs, position, gravity alignment
 * and custom data before anything is created. With no grids left, characters spawn directly;
 * otherwise pilots go into cockpit builders of the largest grid, and then the grids are spawned in
 * parallel.
 */
using NLog;
using Nexus.DataStructures;
using Nexus.Scripts;
using ProtoBuf;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using VRage.Game;
using VRageMath;
using Nexus.Utilities;
using Sandbox.Common.ObjectBuilders;
using Sandbox.Game.Entities;
using Sandbox.Game.Multiplayer;
using Sandbox.Game.World;
using Sandbox.ModAPI;
using VRage;
using VRage.Serialization;
using VRage.Game.ModAPI;

namespace Nexus.Lobby
{
    [ProtoContract]
    public class SpawnEventMessage : SyncBase
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();

        [ProtoMember(1)]
        public NexusScript Script;
        [ProtoMember(3)]
        public SpawnShip Ship; // optional, can be null
        [ProtoMember(4)]
        public List<PlayerItem> Players = new List<PlayerItem>();
        [ProtoMember(6)]
        public Vector3D SpawnPosition = new Vector3D();

        /// <summary>
        /// Not serialized: AcumulatePlayers fills it from Players on the receiving side, so each
        /// PrepSpawn call appends the IDs again.
        /// </summary>
        public List<long> PlayerIds = new List<long>();

        /// <summary>
        /// Also not serialized; it is built from Ship.ShipData, and the script may replace or empty
        /// it.
        /// </summary>
        public List<MyObjectBuilder_CubeGrid> TotalGrids = new List<MyObjectBuilder_CubeGrid>();

        public Vector3 Up = new Vector3();
        public Vector3 Forward = new Vector3();
        /// <summary>
        /// AlignToGravity is not part of the message, so BeforeSpawn always receives it as false by
        /// ref.
        /// </summary>
        public bool AlignToGravity = false;

        public SpawnEventMessage(NexusScript Script, SpawnShip Ship, List<PlayerItem> Players)
        {
            this.Script = Script;
            this.Ship = Ship;
            this.Players = Players;
        }

        /// <summary>
        /// Parameterless constructor used when the message is deserialized.
        /// </summary>
        public SpawnEventMessage() { }

        /// <summary>
        /// The order matters: identity IDs and grid builders must exist before Spawn hands them to
        /// the script.
        /// </summary>
        public async Task PrepSpawn()
        {
            await PrepPlayers();
            AcumulatePlayers();
            LoadObjectBuilders();
            await Spawn();
        }

        /// <summary>
        /// Clearing goes through Utility.InvokeAsync and is awaited, so it finishes before the
        /// later steps begin.
        /// </summary>
        private Task PrepPlayers()
        {
            return Utility.InvokeAsync(() =>
            {
                foreach (var player in Players)
                {
                    var ID = player.GetIdentityID();
                    CharacterUtilities.ClearSavedCharacters(ID);
                }
            }, "PrepPlayers");
        }

        private void AcumulatePlayers()
        {
            foreach (var player in Players)
                PlayerIds.Add(player.IdentityID);
        }

        /// <summary>
        /// Prefab definitions take priority, and blueprints are read only when there are no
        /// prefabs. A null Ship or ShipData leaves TotalGrids empty, which leads to a spawn without
        /// a ship unless the script adds grids.
        /// </summary>
        private void LoadObjectBuilders()
        {
            if (Ship != null && Ship.ShipData != null)
            {
                var grids = EntityBase.DeserializeOB<MyObjectBuilder_Definitions>(Ship.ShipData);
                if (grids.Prefabs != null && grids.Prefabs.Count() != 0)
                {
                    foreach (var grid in grids.Prefabs)
                    {
                        TotalGrids.AddRange(grid.CubeGrids.ToList());
                    }
                }
                else if (grids.ShipBlueprints != null && grids.ShipBlueprints.Count() != 0)
                {
                    foreach (var grid in grids.ShipBlueprints)
                    {
                        TotalGrids.AddRange(grid.CubeGrids.ToList());
                    }
                }
                else
                {
                    Log.Fatal("You have an invalid grid file!");
                }
            }
        }

        private async Task Spawn()
        {
            try
            {
                Log.Info("Invoking Spawn! ScriptName: " + Script.FileName);
                ScriptCompiler.GetCompiled(ref Script);
                string CustomData = Script.CustomData;
                // BeforeSpawn gets the grids, IDs, position, alignment flag and custom data by
                // ref, so whatever it leaves in them is what gets spawned. A false result from
                // InvokeMethod stops the spawn.
                if (!Script.InvokeMethod<bool, List<MyObjectBuilder_CubeGrid>, List<long>, Vector3D, bool, string>("BeforeSpawn", ref TotalGrids, ref PlayerIds, ref SpawnPosition, ref AlignToGravity, ref CustomData, out var Return))
                {
                    Log.Error("Cannont compile code! Check logs for more information!");
                    return;
                }

                // The grid list as the script left it decides the path: null or empty spawns bare
                // characters.
                if (TotalGrids == null || TotalGrids.Count == 0)
                {
                    SpawnCharactersAtPoint(SpawnPosition);
                }
                else
                {
                    // Pilots are written into the cockpit builders before the grids are created
                    // from them.
                    SpawnCharactersInGrid(TotalGrids);
                    // SpawnAction is handed to the spawner for the created grids; a false result
                    // from Start is only logged.
                    ParallelSpawner Spawner = new ParallelSpawner(TotalGrids, SpawnAction);
                    bool result = await Spawner.Start(SpawnPosition, false);

                    if (!result)
                    {
                        Log.Info("Spawning failed!");
                    }
                }

                CustomData = null;
            }
            catch (Exception ex)
            {
                Log.Error(ex, "Script: ");
            }
        }

        private void SpawnAction(HashSet<MyCubeGrid> Grids)
        {
            Nexus.BoundarySystem.GridTransport.SpawnCharactersInGrid(Grids, null);
        }

        /// <summary>
        /// Seats players in the cockpits of the grid with the most blocks; other grids get none.
        /// That grid needs at least as many cockpits as there are players, or nobody is seated.
        /// Example: 3 players and 4 cockpits including a main one: player 0 takes the main cockpit,
        /// StartPoint becomes 1, and players 1 and 2 take entries 0 and 1 of the remaining three.
        /// </summary>
        private void SpawnCharactersInGrid(List<MyObjectBuilder_CubeGrid> SpawnedGrids)
        {
            if (Players == null || Players.Count == 0)
                return;

            try
            {
                int StartPoint = 0;
                List<MyObjectBuilder_Cockpit> Cockpits = new List<MyObjectBuilder_Cockpit>();

                var LargestGrid = SpawnedGrids.MaxBy(x => x.CubeBlocks.Count);

                List<MyObjectBuilder_Cockpit> PotentialCockpits = LargestGrid.CubeBlocks.Where(x => x is MyObjectBuilder_Cockpit).ToList().ConvertAll(x => (MyObjectBuilder_Cockpit)x);
                MyObjectBuilder_Cockpit PrimaryCockpit = PotentialCockpits.FirstOrDefault(x => x.IsMainCockpit);

                if (PotentialCockpits.Count == 0 || PotentialCockpits.Count < Players.Count)
                {
                    Log.Error("SpawnGrid doesnt have enough cockpits for players!");
                    return;
                }
                if (PrimaryCockpit != null)
                {
                    // Share mode All shares the seated cockpit with everyone.
                    PrimaryCockpit.ShareMode = VRage.Game.MyOwnershipShareModeEnum.All;
                    PrimaryCockpit.Pilot = Players[0].CharacterBuilder;
                    PotentialCockpits.Remove(PrimaryCockpit);
                    StartPoint++;
                }

                for (int i = StartPoint; i < Players.Count; i++)
                {
                    PotentialCockpits[i - StartPoint].ShareMode = VRage.Game.MyOwnershipShareModeEnum.All;
                    PotentialCockpits[i - StartPoint].Pilot = Players[i].CharacterBuilder;
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        /// <summary>
        /// Runs on the game thread. Players without a character builder are skipped, and the rest
        /// spawn from their builders under the identity looked up by IdentityID.
        /// </summary>
        private void SpawnCharactersAtPoint(Vector3D SpawnPoint)
        {
            MyAPIGateway.Utilities.InvokeOnGameThread(() =>
            {
                foreach (var PlayerItem in Players)
                {
                    if (PlayerItem.CharacterBuilder == null)
                        continue;

                    MyIdentity MyIdentity = MySession.Static.Players.TryGetIdentity(PlayerItem.IdentityID);
                    CharacterUtilities.SpawnCharacter(PlayerItem.CharacterBuilder, MyIdentity, new MyPlayer.PlayerId(PlayerItem.SteamID));
                }
            }, "ModAPI");
        }
    }
}
