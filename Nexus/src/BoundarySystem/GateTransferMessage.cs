/*
 * Moves a group of grids, the players aboard them and an optional gate script to a target point,
 * either on this server or on another one. The sending side builds the message with the main
 * constructor, calls CanTransfer to gather player identities and let a script refuse or change the
 * transfer, then calls BeginTransfer. For the same server, BeginTransfer teleports the largest
 * grid; for another server, it turns the grids into object builders, sends the players ahead and
 * publishes this object. On the receiving side only the ProtoMember fields carry over; Spawn
 * realigns the builders around Target, remaps identities and ownership where needed, spawns them
 * in parallel, and AfterGridSpawn restores motion, places characters and runs the script's
 * GateOutput. Fields without ProtoMember, such as AllGrids, BiggestGrid, ScriptName and
 * TargetServer, are only set on the sending side.
 */
using NLog;
using Nexus.API;
using Nexus.Config;
using Nexus.DataStructures;
using Nexus.PubSub;
using Nexus.Scripts;
using Nexus.Sync;
using Nexus.Utilities;
using ParallelTasks;
using ProtoBuf;
using Sandbox.Common.ObjectBuilders;
using Sandbox.Game;
using Sandbox.Game.Entities;
using Sandbox.Game.Entities.Character;
using Sandbox.Game.Entities.Cube;
using Sandbox.Game.World;
using System.Collections.Generic;
using System.Linq;
using VRage;
using VRage.Game;
using VRage.Game.Entity;
using VRage.Game.ModAPI.Ingame;
using VRage.Game.ObjectBuilders.Components;
using VRage.ObjectBuilders;
using VRageMath;

namespace Nexus.BoundarySystem
{
    [ProtoContract]
    public class GateTransferMessage
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();

        private List<MyCubeGrid> AllGrids;
        private MyCubeGrid BiggestGrid;
        private string ScriptName;

        /// <summary>
        /// Set to true in the constructor when the resolved server's ID differs from this server's;
        /// BeginTransfer uses it to choose between a local teleport and a cross-server publish.
        /// </summary>
        private bool TargetDifferentServer = false;
        private Server TargetServer = null;

        List<PlayerItem> NonSyncedPlayers = new List<PlayerItem>();
        public int FromServerID;
        /// <summary>
        /// Identity IDs gathered by CanTransfer; passed by ref to the script's GateInput, so the
        /// script may change the list.
        /// </summary>
        [ProtoMember(5)] private List<long> AllPlayerIDs;
        /// <summary>
        /// Destination position; GateInput receives it by ref in CanTransfer, so a script can
        /// redirect the transfer before BeginTransfer reads it.
        /// </summary>
        [ProtoMember(10)] public Vector3D Target;
        /// <summary>
        /// Filled in BeginTransfer from the GridTransport result and serialized, so the receiver
        /// can clear, re-seat and remap these players.
        /// </summary>
        [ProtoMember(40)] private List<PlayerItem> AllPlayers = new List<PlayerItem>();

        [ProtoMember(11)]
        public Vector3D Forward { get; set; }

        /// <summary>
        /// Stays null unless CanTransfer finds a script under ScriptName; a null value makes
        /// AfterTransfer and RunSentScript do nothing.
        /// </summary>
        [ProtoMember(20)]
        private NexusScript Script;

        [ProtoMember(43)]
        private List<MyObjectBuilder_CubeGrid> CubeGridBuilders = new List<MyObjectBuilder_CubeGrid>();

        /// <summary>
        /// Captured from the largest grid before its builders are taken, and reapplied to the
        /// spawned grids in AfterGridSpawn.
        /// </summary>
        [ProtoMember(44)]
        public Vector3 Velocity { get; private set; }

        [ProtoMember(45)]
        public Vector3 AngularVelocity { get; private set; }

        /// <summary>
        /// Steam ID of the largest grid's first big owner, or 0 when there is none or the lookup
        /// fails; UpdateGridOwnerShip uses it on the receiving side.
        /// </summary>
        [ProtoMember(46)]
        public ulong BigOwner { get; private set; }

        /// <summary>
        /// Records the sender's server type, so the receiver can tell whether either end is
        /// non-synced non-sectored.
        /// </summary>
        [ProtoMember(47)]
        public Server.ServerType OriginalServerType { get; private set; }

        public static Settings Config
        {
            get
            {
                return Main.Config;
            }
        }

        #region Constructors

        /// <summary>
        /// Only resolves the target server and stores the inputs; CanTransfer must run before
        /// BeginTransfer, because it fills AllPlayerIDs and Script.
        /// </summary>
        public GateTransferMessage(MyCubeGrid BiggestGrid, List<MyCubeGrid> Grids, string ScriptName, int TargetServer, Vector3D Target, Vector3D Forward)
        {
            this.AllGrids = Grids;
            this.ScriptName = ScriptName;
            this.Target = Target;
            this.BiggestGrid = BiggestGrid;
            this.OriginalServerType = Config.ServerType;
            this.Forward = Forward;

            this.TargetServer = RegionHandler.GetServer(TargetServer);

            if (this.TargetServer.ServerID != Config.ServerID)
                TargetDifferentServer = true;
        }

        /// <summary>
        /// Leaves every field without ProtoMember at its default.
        /// </summary>
        public GateTransferMessage()
        {

        }

        #endregion Constructors

        /// <summary>
        /// Checks the Target for an Existing Script which can direct us
        /// </summary>
        public bool CanTransfer()
        {
            // Players are gathered first, because both the empty-group check and the notifications
            // below need them.
            AllPlayerIDs = GetAllPlayers();

            // When either end is non-synced non-sectored, a transfer with nobody aboard is
            // refused.
            if ((TargetServer.SelectedServerType == Server.ServerType.NonSyncedNonSectored || Config.ServerType == Server.ServerType.NonSyncedNonSectored) && AllPlayerIDs.Count == 0)
            {
                return false;
            }

            // The online check applies only to cross-server transfers; each gathered player gets
            // the notice.
            if (TargetDifferentServer && !OnlineServerSync.IsServerOnline(TargetServer.ServerID))
            {
                foreach (var ID in AllPlayerIDs)
                    MyVisualScriptLogicProvider.ShowNotification($"Target Server is offline!", 975, "White", ID);

                return false;
            }

            // With no script name, or no script found under it, the transfer goes ahead unchanged.
            if (string.IsNullOrEmpty(ScriptName))
                return true;

            if (!ScriptCompiler.GetScript(ScriptName, out Script))
                return true;

            string Message = "";
            // GateInput gets grids, player IDs, target and message by ref; Result is the script's
            // verdict on whether the transfer may happen.
            if (!Script.InvokeMethod("GateInput", ref AllGrids, ref AllPlayerIDs, ref Target, ref Message, out bool Result))
            {
                // A failed invocation is logged but does not block the transfer.
                Log.Error("Script failed to work!");

                return true;
            }

            // Players are told only when the script refuses and also supplies a message.
            if (!Result && !string.IsNullOrEmpty(Message))
                foreach (var ID in AllPlayerIDs)
                {
                    MyVisualScriptLogicProvider.ShowNotification($"{Message}", 975, "White", ID);
                }

            return Result;
        }

        /// <summary>
        /// Serialize and send off players/blocks/script.
        /// </summary>
        public void BeginTransfer()
        {
            if (!TargetDifferentServer)
            {
                // Keeps the grid's rotation and only replaces its translation with Target;
                // AfterTransfer then runs GateOutput on the live grids.
                MatrixD Matrix = BiggestGrid.WorldMatrix;
                Matrix.Translation = Target;

                BiggestGrid.Teleport(Matrix);

                AfterTransfer();

                return;
            }

            long BackupOwner = 0;
            if (BiggestGrid.BigOwners.Count > 0 && BiggestGrid.BigOwners[0] != 0)
            {
                if (MySession.Static.Players.TryGetPlayerId(BiggestGrid.BigOwners[0], out MyPlayer.PlayerId playerid))
                    BigOwner = playerid.SteamId;

                // CubeGridBuilders is only filled from GetGridBuilderAndClose below, so the
                // backup is taken once the builders exist.
                BackupOwner = BiggestGrid.BigOwners[0];
            }

            // Velocities are read before the grids are handed to GetGridBuilderAndClose.
            Velocity = BiggestGrid.Physics.LinearVelocity;
            AngularVelocity = BiggestGrid.Physics.AngularVelocity;

            GridTransport.GridResult Result = GridTransport.GetGridBuilderAndClose(AllGrids);

            AllPlayers = Result.AllPlayers;
            CubeGridBuilders = Result.CubeGridBuilders;

            if (BackupOwner != 0)
                Nexus.API.PluginDependencyManager.GridBackupInvoke(CubeGridBuilders, BackupOwner);

            List<PlayerSector> TransporList = new List<PlayerSector>();

            // Each player becomes a PlayerSector entry built from name, Steam ID and identity ID.
            foreach (PlayerItem player in AllPlayers)
            {
                PlayerSector sector = new PlayerSector(player.PlayerName, player.SteamID, player.IdentityID);
                TransporList.Add(sector);
            }

            // Players are sent to the target before the grid message is published.
            PlayerTransport.SendPlayersTo(TransporList, (ServerNet)TargetServer);

            Log.Error($"Publishing message to: {TargetServer.ServerID}");
            // Publishes this object under the PlanetSync message type, addressed to the target
            // server's ID.
            Sockets.Publish(SubsriptionType.MessageType.PlanetSync, this, TargetServer.ServerID);
        }

        /// <summary>
        /// Makes NexusServer spawn this gate's entity.
        /// </summary>
        public void Spawn()
        {
            // Forward is the serialized facing; the up vector comes from
            // CalculatePerpendicularVector, so the roll around Forward is whatever that helper
            // returns.
            AlignGrid(Forward, Vector3D.CalculatePerpendicularVector(Forward));
            GridTransport.RelockAllGear(CubeGridBuilders);

            // Identity and ownership remapping happens only when the sender or this server is
            // non-synced non-sectored.
            if (OriginalServerType == Server.ServerType.NonSyncedNonSectored || Config.ServerType == Server.ServerType.NonSyncedNonSectored)
            {
                UpdateIdentities(ref CubeGridBuilders);
                UpdateGridOwnerShip(ref CubeGridBuilders);
            }

            // AfterGridSpawn is handed to the spawner as its completion callback.
            ParallelSpawner Spawner = new ParallelSpawner(CubeGridBuilders, AfterGridSpawn);

            // Characters are cleared first, then the spawner starts at Target; the last
            // continuation disposes the finished task.
            Utility.InvokeAsync(() => GridTransport.ClearAllCharactersBeforeSpawn(AllPlayers), nameof(Spawn))
                .ContinueWith(task => { return Spawner.Start(Target, false); })
                .ContinueWith(task => task.Dispose());
        }

        /// <summary>
        /// The Forward parameter shadows the property; Spawn passes the property in.
        /// </summary>
        public void AlignGrid(Vector3 Forward, Vector3 Up)
        {
            MatrixD targetMatrix = MatrixD.CreateWorld(Target, Forward, Up);
            int maxBlockCount = 0;
            MatrixD referenceMatrix = MatrixD.Identity;
            MatrixD rotationMatrix = MatrixD.Identity;

            // The loop runs in order, so the first grid with the highest block count is the
            // reference.
            foreach (var grid in CubeGridBuilders)
            {
                // Grids with zero blocks never become the reference; if every grid is empty, the
                // reference and rotation stay identity.
                if (grid.CubeBlocks.Count > maxBlockCount)
                {
                    maxBlockCount = grid.CubeBlocks.Count;
                    referenceMatrix = grid.PositionAndOrientation.Value.GetMatrix();
                    rotationMatrix = ParallelSpawner.FindRotationMatrix(grid);
                }
            }

            MyEntities.IgnoreMemoryLimits = true;
            // Checked before the loop below, which gives every grid a pose.
            bool scaleVelocity = CubeGridBuilders.Any(g => g.PositionAndOrientation.HasValue);

            Parallel.ForEach(CubeGridBuilders, (grid) =>
            {
                if (grid.PositionAndOrientation.HasValue)
                {
                    var gridMatrix = grid.PositionAndOrientation.Value.GetMatrix();
                    // Expresses each grid relative to the reference, rotates it, then places it at
                    // the target; the reference grid itself ends up at rotationMatrix *
                    // targetMatrix.
                    MatrixD transform = gridMatrix * MatrixD.Invert(referenceMatrix) * rotationMatrix;

                    grid.PositionAndOrientation = new MyPositionAndOrientation(transform * targetMatrix);
                }
                else
                {
                    // A grid with no stored pose is placed exactly at the target matrix.
                    grid.PositionAndOrientation = new MyPositionAndOrientation(targetMatrix);
                }
            });

            if (scaleVelocity)
                Velocity *= Forward;
        }

        private void UpdateGridOwnerShip(ref List<MyObjectBuilder_CubeGrid> Grids)
        {
            // BigOwner is 0 when no owner was resolved on the sender, so the lookup then usually
            // finds no identity and nothing changes.
            var identity = MySession.Static.Players.TryGetPlayerIdentity(new MyPlayer.PlayerId(BigOwner));

            if (identity == null)
                return;

            foreach (var cubegrid in Grids)
            {
                foreach (var CubeBlock in cubegrid.CubeBlocks)
                {
                    // Every block on every grid gets the same identity as builder and owner.
                    CubeBlock.BuiltBy = identity.IdentityId;
                    CubeBlock.Owner = identity.IdentityId;
                }
            }
        }

        /// <summary>
        /// Called when grids have been spawned.
        /// </summary>
        private void AfterGridSpawn(HashSet<MyCubeGrid> SpawnedGrids)
        {
            Log.Error("Gate After Spawn");
            // Velocity goes back on first, then characters are placed, and the script runs last.
            GridTransport.ReApplyVeloctiy(SpawnedGrids, Velocity, AngularVelocity);
            GridTransport.SpawnCharactersInGrid(SpawnedGrids, AllPlayers);

            RunSentScript(SpawnedGrids);
        }

        private void RunSentScript(HashSet<MyCubeGrid> Grids)
        {
            if (Script == null)
                return;

            // Adds the source server's ID to the file name before compiling, so a script sent from
            // another server is compiled under its own name.
            Script.FileName += $"_{FromServerID}";
            ScriptCompiler.GetCompiled(ref Script);
            Script.InvokeMethod("GateOutput", ref Grids, ref AllPlayers, out bool Result);
        }

        private void UpdateIdentities(ref List<MyObjectBuilder_CubeGrid> Grids)
        {
            if (AllPlayers.Count == 0)
                return;

            // Each player's toolbar is updated before the cockpits are remapped.
            foreach (var player in AllPlayers)
            {
                var OldIdentityID = player.GetIdentityID();
                player.UpdatePlayerToolBar();
            }

            foreach (var Grid in Grids)
            {
                foreach (var Block in Grid.CubeBlocks)
                {
                    // A pilot's stored identity is matched against PlayerItem.OldIdentityID;
                    // pilots with no identity or no matching player are removed from the seat.
                    if (Block is MyObjectBuilder_Cockpit Cockpit)
                    {
                        if (Cockpit?.Pilot == null)
                            continue;

                        if (!Cockpit.Pilot.OwningPlayerIdentityId.HasValue)
                        {
                            Cockpit.Pilot = null;
                            continue;
                        }

                        long OldOwner = Cockpit.Pilot.OwningPlayerIdentityId.Value;

                        var NewPlayerItem = AllPlayers.FirstOrDefault(x => x.OldIdentityID == OldOwner);

                        if (NewPlayerItem == null)
                        {
                            Cockpit.Pilot = null;
                            continue;
                        }

                        Cockpit.Pilot.OwningPlayerIdentityId = NewPlayerItem.IdentityID;

                        // The seated character copy held in a hierarchy component also gets the
                        // new identity, so it matches the pilot.
                        foreach (var x in Cockpit.ComponentContainer.Components)
                        {
                            if (x.Component is MyObjectBuilder_HierarchyComponentBase hierarchy)
                            {
                                var seatedCharacter = (MyObjectBuilder_Character)hierarchy.Children.FirstOrDefault(child => child is MyObjectBuilder_Character);

                                if (seatedCharacter != null)
                                {
                                    seatedCharacter.OwningPlayerIdentityId = NewPlayerItem.IdentityID;
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Returns the cockpits that have a pilot
        /// </summary>
        /// <returns>List of cockpits</returns>
        private List<MyObjectBuilder_Cockpit> GetActiveCockpits()
        {
            List<MyObjectBuilder_Cockpit> Cockpits = new List<MyObjectBuilder_Cockpit>();

            foreach (var CubeGrid in CubeGridBuilders)
            {
                foreach (var Block in CubeGrid.CubeBlocks)
                {
                    if (Block is MyObjectBuilder_Cockpit)
                    {
                        MyObjectBuilder_Cockpit Cockpit = Block as MyObjectBuilder_Cockpit;

                        if (Cockpit.Pilot != null)
                            Cockpits.Add(Cockpit);
                    }
                }
            }

            return Cockpits;
        }

        /// <summary>
        /// This will collect occupied cockpits, and characters within the area of the grids.
        /// </summary>
        private List<long> GetAllPlayers()
        {
            // Holds identity IDs of pilots first, then of free-standing characters; pilots are not
            // counted twice, because seated characters are skipped below.
            List<long> Cockpits = new List<long>();

            //First get piloted cockpits.
            foreach (var grid in AllGrids)
            {
                foreach (var block in grid.GetBlocks())
                {
                    MyCockpit cockpit = block?.FatBlock as MyCockpit;

                    if (cockpit?.Pilot != null)
                    {
                        var pilot = cockpit.Pilot;
                        var id = pilot.GetPlayerIdentityId();

                        if (id != 0)
                            Cockpits.Add(id);
                    }
                }
            }

            //Next Get People in the grid(s)?
            List<MyEntity> Entities = new List<MyEntity>();
            // One oriented box in the largest grid's frame covers all the grids, so the search is
            // a single pruning query.
            MyOrientedBoundingBoxD obb = GetBoundingBox(AllGrids, BiggestGrid);
            MyGamePruningStructure.GetAllEntitiesInOBB(ref obb, Entities);

            foreach (MyEntity ent in Entities)
            {
                if (ent is MyCharacter character)
                {
                    // Only characters not attached to a parent and not sitting are added.
                    if (character != null && character.Parent == null && !character.IsSitting)
                    {
                        Cockpits.Add(character.GetPlayerIdentityId());
                    }
                }
            }

            return Cockpits;
        }

        public void AfterTransfer()
        {
            // Script is only set once CanTransfer has found it, so without that call this returns
            // at once.
            if (string.IsNullOrEmpty(ScriptName) || Script == null)
                return;

            Script.InvokeMethod("GateOutput", ref AllGrids, ref AllPlayers, out bool Result);
        }

        private static MyOrientedBoundingBoxD GetBoundingBox(List<MyCubeGrid> Grids, MyCubeGrid BiggestGrid)
        {
            BoundingBoxD boundingBox = new BoundingBoxD();
            // The box starts as the largest grid's local AABB, in that grid's own frame.
            boundingBox.Include(BiggestGrid.PositionComp.LocalAABB);

            var BiggestGridMatrix = BiggestGrid.WorldMatrix;
            var BiggestGridMatrixInv = MatrixD.Invert(BiggestGridMatrix);

            var boundingBoxOther = new Vector3D[8];

            foreach (var grid in Grids)
            {
                if (grid == BiggestGrid)
                    continue;

                BoundingBoxD gridBox = grid.PositionComp.LocalAABB;
                MyOrientedBoundingBoxD obb = new MyOrientedBoundingBoxD(gridBox, grid.WorldMatrix);
                // Each other grid's box is moved into the largest grid's local frame, and its
                // eight corners widen the box.
                obb.Transform(BiggestGridMatrixInv);
                obb.GetCorners(boundingBoxOther, 0);

                foreach (var item in boundingBoxOther)
                {
                    boundingBox.Include(item);
                }
            }

            // The result is axis-aligned in the largest grid's frame, so it can be larger than the
            // grids themselves.
            return new MyOrientedBoundingBoxD(boundingBox, BiggestGridMatrix);
        }
    }
}
