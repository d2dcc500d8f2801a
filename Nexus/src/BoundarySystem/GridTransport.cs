/*
 * Sends a group of grids and their occupants to another server and rebuilds them there. On the
 * sending side, the main constructor runs PrepareGrids. PrepareGrids picks the main grid, records
 * its velocities, snapshots every grid, pilot and loose character aboard, and closes the grids. It
 * then runs a backup and, when AutoSend is set, sends the player locations followed by the
 * serialized transport. On the receiving side, Spawn relocks landing gear and runs a backup. It
 * clears saved characters on the game thread, then starts a ParallelSpawner, whose callback
 * respawns walking characters, reseats pilots and restores the recorded velocities.
 */
using Nexus.API;
using Nexus.Config;
using Nexus.DataStructures;
using Nexus.PubSub;
using Nexus.Utilities;
using NLog;
using ProtoBuf;
using Sandbox.Common.ObjectBuilders;
using Sandbox.Engine.Multiplayer;
using Sandbox.Engine.Physics;
using Sandbox.Game.Entities;
using Sandbox.Game.Entities.Character;
using Sandbox.Game.Entities.Character.Components;
using Sandbox.Game.World;
using Sandbox.Game.Entities.Cube;
using Sandbox.Engine.Networking;
using Sandbox.ModAPI;
using SpaceEngineers.Game.ModAPI;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using VRage;
using VRage.Game;
using VRage.Game.Entity;
using VRage.Network;
using VRage.ObjectBuilder;
using VRage.ObjectBuilders;
using VRage.Replication;
using VRageMath;
using Nexus.Transport;

namespace Nexus.BoundarySystem
{
    /// <summary>
    /// Only ProtoMember fields cross servers; TargetSector and PlayerLocations are used only on the
    /// sending side and are empty or null after deserialization.
    /// </summary>
    [ProtoContract()]
    public class GridTransport
    {
        static Logger Log = LogManager.GetCurrentClassLogger();
        private static Settings Config => Main.Config;

        /// <summary>
        /// Result of GetGridBuilderAndClose: one builder per grid, plus the pilots and loose
        /// characters taken from them.
        /// </summary>
        public class GridResult
        {
            public List<MyObjectBuilder_CubeGrid> CubeGridBuilders = new List<MyObjectBuilder_CubeGrid>();
            public List<PlayerItem> AllPlayers = new List<PlayerItem>();
        }

        readonly Sector TargetSector;
        [ProtoMember(1)]
        List<MyObjectBuilder_CubeGrid> GridObjects = new List<MyObjectBuilder_CubeGrid>();
        readonly List<PlayerSector> PlayerLocations = new List<PlayerSector>();
        [ProtoMember(8)]
        List<PlayerItem> AllPlayers = new List<PlayerItem>();



        [ProtoMember(10)]
        private Vector3D SpawnPosition;

        /// <summary>
        /// BigOwner stays 0 when no grid has an owner, and 0 skips both backup calls.
        /// </summary>
        [ProtoMember(11)]
        private long BigOwner;

        [ProtoMember(12)]
        private bool IsNPCGrid;
        [ProtoMember(13)]
        Vector3 Velocity;
        [ProtoMember(14)]
        Vector3 AnglularVelocity;
        /// <summary>
        /// Creates a message that transfers a list of grids to a specificed sector
        /// </summary>
        /// <param name="gridGroups"></param>
        /// <param name="sector"></param>
        /// <param name="AutoSend"></param>
        public GridTransport(List<MyCubeGrid> gridGroups, Sector sector, Vector3D Position, bool NPCGrid, bool AutoSend = true)
        {
            SpawnPosition = Position;
            TargetSector = sector;
            IsNPCGrid = NPCGrid;
            PrepareGrids(gridGroups, AutoSend);
        }







        /// <summary>
        /// Only Used by the serialzier, dont use this!
        /// </summary>
        public GridTransport()
        {

        }


        /// <summary>
        /// Executed from the Subscriber once a grid message is recieved
        /// </summary>
        public void Spawn()
        {
            // Inbound NPC grids are dropped here, before any gear, backup or spawn work.
            if (!Config.ServerConfig.AllowInboundNPCTransfers && IsNPCGrid) return;

            // Gear is reset in the builders before they reach the spawner.
            RelockAllGear(GridObjects);

            // send grid backup to grids from their remote planet
            if (BigOwner != 0)
            {
                PluginDependencyManager.GridBackupInvoke(GridObjects, BigOwner);
            }
            ParallelSpawner Spawner = new ParallelSpawner(GridObjects, AfterGridSpawn);

            // The chain makes saved-character clearing finish on the game thread before the
            // spawner starts at SpawnPosition; the spawner then calls AfterGridSpawn with the
            // spawned grids.
            Task.Run(() => Utility.InvokeAsync(() => ClearAllCharactersBeforeSpawn(AllPlayers), "Spawn")).ContinueWith(task => Spawner.Start(SpawnPosition) ).ContinueWith(task => task.Dispose());
        }

        public static bool ClearAllCharactersBeforeSpawn(List<PlayerItem> AllPlayers)
        {

            foreach (PlayerItem Item in AllPlayers)
            {
                // If the identity is missing, the ?. yields null, null is not equal to 0, and
                // ClearSavedCharacters is still called with the ID.
                if (MySession.Static.Players.TryGetIdentity(Item.IdentityID)?.SavedCharacters.Count != 0)
                    CharacterUtilities.ClearSavedCharacters(Item.IdentityID);
            }
            // Always returns true.
            return true;
        }

        private void AfterGridSpawn(HashSet<MyCubeGrid> SpawnedGrids)
        {
            // Characters are placed before velocities are applied, so those spawned near the grid
            // read the grid's restored velocity.
            SpawnCharactersInGrid(SpawnedGrids, AllPlayers);
            ReApplyVeloctiy(SpawnedGrids, Velocity, AnglularVelocity);
        }

        private void ForceReplicate(HashSet<MyCubeGrid> SpawnedGrids)
        {
            MyMultiplayerServerBase MMSB = (MyMultiplayer.Instance as MyMultiplayerServerBase);
            MyReplicationServer Server = ((MyMultiplayer.ReplicationLayer as MyReplicationServer));
            foreach (MyCubeGrid Item in SpawnedGrids)
            {
                Log.Info("Informing replication for grid: " + Item.Name);
                MMSB.RaiseReplicableCreated(Item);
            }
        }

        private void CreateReplicableForObject(MyEntity Ent)
        {
            MyPhysics Physics = MySession.Static.GetComponent<MyPhysics>();
            Physics.InformReplicationStarted(Ent);
        }

        /// <summary>
        /// Reapply velocities and angular velocities to the grids after spawning.
        /// </summary>
        /// <param name="SpawnedGrids"></param>
        public static void ReApplyVeloctiy(HashSet<MyCubeGrid> SpawnedGrids, Vector3 Velocity, Vector3 AnglularVelocity)
        {
            // Every grid gets the main grid's velocities, and grids without physics are skipped.
            foreach (MyCubeGrid Grid in SpawnedGrids)
            {
                if (Grid.Physics == null) continue;

                Grid.Physics.LinearVelocity = Velocity;
                Grid.Physics.AngularVelocity = AnglularVelocity;
            }
        }

        /// <summary>
        /// Spawn all characters around grid, and puts the pilot into their seat
        /// </summary>
        /// <param name="SpawnedGrids"></param>
        public static void SpawnCharactersInGrid(HashSet<MyCubeGrid> SpawnedGrids, List<PlayerItem> AllPlayers = null)
        {

            // Seated players are skipped because they come back inside their cockpit's builder.
            // Walking players are spawned beside the first grid the HashSet enumerates.
            if (AllPlayers is object)
            {
                foreach (PlayerItem Player in AllPlayers)
                {
                    if (Player.IsInSeat) continue; // ignore players that were in a seat when transferring grid

                    Log.Info("Spawning player " + Player.PlayerName + " back around the ship!");
                    CharacterTransport.SpawnCharacter(Player, SpawnedGrids.First());
                }
            }

            foreach (MyCubeGrid Entity in SpawnedGrids)
            {
                foreach (MyCubeBlock Block in Entity.GetFatBlocks())
                {
                    // Only cockpits with a pilot are handled.
                    if (Block is not MyCockpit Cockpit || Cockpit.Pilot is null)
                    {
                        continue;
                    }
                    long ID = Cockpit.Pilot.GetPlayerIdentityId();
                    Log.Info($"Pilot Identity: {ID}");
                    MyIdentity PilotIdentity = Cockpit?.Pilot?.GetIdentity();

                    if (PilotIdentity is null)
                    {
                        Log.Fatal("Failed to find identity! Am I out of sync?");
                        continue;
                    }

                    // Only pilots whose identity maps to a player ID are given control of their
                    // character; the others stay seated as they spawned.
                    if (MySession.Static.Players.TryGetPlayerId(PilotIdentity.IdentityId, out MyPlayer.PlayerId PilotID))
                    {
                        Log.Warn("Spawning " + PilotIdentity.DisplayName + " into their cockpit!");

                        CharacterUtilities.SpawnIntoCharacter(PilotID, Cockpit.Pilot);
                    }
                }
            }
        }


        /// <summary>
        /// Gear is left unlocked with AutoLock on, and every reference to the previously attached
        /// entity is cleared, so the gear can relock on contact after spawning.
        /// </summary>
        public static void RelockAllGear(List<MyObjectBuilder_CubeGrid> GridObjects)
        {
            // prevent ship being thrown away from landing gear
            foreach (MyObjectBuilder_CubeGrid Grid in GridObjects)
            {
                foreach (MyObjectBuilder_LandingGear GB in Grid.CubeBlocks.OfType<MyObjectBuilder_LandingGear>())
                {
                    GB.AutoLock = true;
                    GB.IsLocked = false;
                    GB.MasterToSlave = null;
                    GB.GearPivotPosition = null;
                    GB.OtherPivot = null;
                    GB.AttachedEntityId = null;
                    GB.LockMode = LandingGearMode.Unlocked;
                }
            }
        }

        private void PrepareGrids(List<MyCubeGrid> Grids, bool AutoSend = true)
        {
            try
            {
                string BiggestName = "";
                // An empty list throws here; the catch below logs it, and nothing is closed or
                // sent.
                int MaxBlockCount = Grids[0].BlocksCount;
                MyCubeGrid MainGrid = Grids[0];

                // identify the largest grid
                foreach (MyCubeGrid Grid in Grids)
                {
                    // Only owned grids can become the main grid, and >= lets a later equal-sized
                    // grid win. Example: [A 50 blocks unowned, B 50 owned, C 40 owned] gives main
                    // grid B with B's owner. If the only owned grids are smaller than Grids[0],
                    // MainGrid stays Grids[0] while BigOwner and BiggestName stay unset.
                    if (Grid.BigOwners.Count > 0)
                    {
                        if (Grid.BlocksCount >= MaxBlockCount)
                        {
                            MainGrid = Grid;
                            MaxBlockCount = Grid.BlocksCount;
                            BigOwner = Grid.BigOwners[0];
                            BiggestName = Grid.DisplayName;
                        }
                    }
                }

                // Velocities are read before GetGridBuilderAndClose closes the grids.
                Velocity = MainGrid.Physics.LinearVelocity;
                AnglularVelocity = MainGrid.Physics.AngularVelocity;

                var GridResult = GetGridBuilderAndClose(Grids);
                GridObjects = GridResult.CubeGridBuilders;
                AllPlayers = GridResult.AllPlayers;

                // backup grid immediately on server so they won't have a moment of vanilla status when returning.
                if (BigOwner != 0)
                {
                    PluginDependencyManager.GridBackupInvoke(GridObjects, BigOwner);
                }

                // With AutoSend false, the caller must call PrepMessageForTransport itself.
                if (AutoSend) PrepMessageForTransport();

                StringBuilder StringBuilder = new StringBuilder();

                StringBuilder.AppendLine(BiggestName + " is not in the correct sector! Beginning Transport to: " + TargetSector.Name);

                foreach (PlayerItem Item in AllPlayers)
                {
                    StringBuilder.AppendLine($"[{Item.PlayerName}:{Item.SteamID} - In Seat: {Item.IsInSeat} - Online: {MySession.Static.Players.IsPlayerOnline(Item.IdentityID)}] ");
                }
                Log.Info(StringBuilder.ToString());
            }
            catch (Exception e)
            {
                Log.Error(e);
            }
        }

        public static GridResult GetGridBuilderAndClose(List<MyCubeGrid> Grids)
        {
            GridResult result = new GridResult();

            // get gridbuilders and closeASAP
            foreach (MyCubeGrid Grid in Grids)
            {
                foreach (MySlimBlock Item in Grid.GetBlocks())
                {
                    // Pilots are removed from their identity's saved characters and stored with a
                    // zero position, since they travel inside their cockpit's builder.
                    if ((Item?.FatBlock as MyCockpit)?.Pilot is object)
                    {
                        var c = (Item.FatBlock as MyCockpit).Pilot;
                        var Identiy = c.GetIdentity();
                        Identiy.SavedCharacters.Remove(c.EntityId);

                        PlayerItem PlayerItem = new PlayerItem(c.DisplayName,  c.ControlSteamId, c.GetPlayerIdentityId(), c.GetObjectBuilder() as MyObjectBuilder_Character, Vector3D.Zero);
                        // The duplicate check relies on PlayerItem's equality.
                        if (!result.AllPlayers.Contains(PlayerItem)) result.AllPlayers.Add(PlayerItem);
                    }
                }
                if (Grid.GetObjectBuilder() is not MyObjectBuilder_CubeGrid ObjectBuilder)
                    throw new ArgumentException($"{Grid} has a ObjectBuilder thats not for a CubeGrid");

                // Builder velocities are zeroed; the real motion is restored after spawn from the
                // Velocity and AnglularVelocity fields.
                ObjectBuilder.AngularVelocity = Vector3.Zero;
                ObjectBuilder.LinearVelocity = Vector3.Zero;

                result.CubeGridBuilders.Add(ObjectBuilder);

            }
            // Loose characters are gathered, and closed, before the grids are closed.
            result.AllPlayers.AddRange(GetCharactersAroundShip(Grids));
            GridUtilities.CloseAllGrids(Grids, "Grid has been sent to different server!");
            return result;
        }

        private static List<PlayerItem> GetCharactersAroundShip(List<MyCubeGrid> Grids)
        {
            // The local boxes of all grids are merged and then placed with the first grid's world
            // matrix, giving one oriented box around the group.
            BoundingBox Box = Grids.First().PositionComp.LocalAABB;
            List<PlayerItem> AllPlayers = new List<PlayerItem>();

            // Find bounding box of all grids
            if (Grids.Count > 1)
            {
                for (int i = 1; i < Grids.Count; i++)
                {
                    BoundingBox GridBox = Grids[i].PositionComp.LocalAABB;
                    Box.Include(GridBox);
                }
            }

            // Find all entities within the bounds of the entire ship
            List<MyEntity> Enties = new List<MyEntity>();
            MyOrientedBoundingBoxD boundingBoxD = new MyOrientedBoundingBoxD(Box, Grids.First().WorldMatrix);
            MyGamePruningStructure.GetAllEntitiesInOBB(ref boundingBoxD, Enties, MyEntityQueryType.Both);

            foreach (MyEntity Entity in Enties)
            {
                if (Entity is MyCharacter Character)
                {
                    // we only want to close players that aren't in cockpits now, because we handled them already
                    if (Character is not null && Character != null && Character.Parent is null && !Character.IsSitting)
                    {
                        MyObjectBuilder_Character GridBuilder;
                        try
                        {
                            GridBuilder = Character.GetObjectBuilder() as MyObjectBuilder_Character;
                        }
                        catch
                        {
                            // If the builder cannot be taken, the character is skipped and left in
                            // the world.
                            continue;
                        }

                        var ident = Character.GetIdentity();
                        if (ident == null)
                        {
                            // A character without an identity is closed and not transported.
                            Character.Close();
                            continue;
                        }

                        Log.Info(Character.DisplayName + " is not in a seat, but is beaing transported with grid");
                        PlayerItem PlayerItem = new PlayerItem(Character.DisplayName, Character.ControlSteamId, Character.GetPlayerIdentityId(), GridBuilder, Character.PositionComp.GetPosition());
                        PlayerItem.SetInSeat(false); // we know they aren't sitting because of the above

                        if (!AllPlayers.Contains(PlayerItem))
                        {
                            AllPlayers.Add(PlayerItem);
                            // The character is marked dead and closed only when it was added, so a
                            // duplicate stays in the world.
                            Character.GetIdentity().SetDead(true);
                            Character.Close();
                        }
                    }
                }
            }
            return AllPlayers;
        }


        /// <summary>
        /// PlayerLocations is appended to, so each call adds one entry per player.
        /// </summary>
        public void PrepMessageForTransport()
        {
            foreach (PlayerItem Player in AllPlayers)
            {
                PlayerSector PlayerLocation = new PlayerSector(Player.PlayerName, Player.SteamID, Player.IdentityID);
                PlayerLocations.Add(PlayerLocation);
            }

            // Send the list of players to be sent with the grid
            PlayerTransport.SendPlayersTo(PlayerLocations, (ServerNet)TargetSector);
            // Send the grid itself to be spawned.
            PublishMessage();
        }
        /// <summary>
        /// Sends the message
        /// </summary>
        private void PublishMessage()
        {
            TransportMessage message = new TransportMessage(TargetSector.ServerID, TransportSystem.TransportType.Grid);
            message.SerializeMessage<GridTransport>(this);
            Sockets.Publish<TransportMessage>(SubsriptionType.MessageType.TransportSync, message, TargetSector.ServerID);
        }

        
    }
}
