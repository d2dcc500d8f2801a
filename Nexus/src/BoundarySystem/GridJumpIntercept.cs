/*
 * Patches jump-drive requests and grid teleports so that characters travel with a jumping grid and
 * pilots are told where a jump leads. Before a teleport, PerformJumpSystem records each free
 * character inside the grid's oriented box together with its offset, keyed by the grid's entity ID
 * in a shared static dictionary. After the teleport, PerformJumpSystemSfx moves each recorded
 * character by that offset from the new grid pose, matches the grid's velocities and removes the
 * entry. OnJumpRequested acts only on synced sectored servers outside the lobby: it checks whether
 * the target sector's server is online, notifies pilots in the physically connected group when the
 * jump leaves the sector, and returns false when the server is offline.
 */
using NLog;
using Nexus.DataStructures;
using Nexus.Sync;
using Nexus.Utilities;
using Sandbox.Common.ObjectBuilders;
using Sandbox.Game;
using Sandbox.Game.Entities;
using Sandbox.Game.Entities.Character;
using Sandbox.Game.Entities.Character.Components;
using Sandbox.Game.GameSystems;
using Sandbox.Game.World;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using VRage.Game;
using VRage.Game.Components.Interfaces;
using VRage.Game.Entity;
using VRage.Game.ModAPI.Ingame;
using VRageMath;

namespace Nexus.BoundarySystem
{
    public class GridJumpIntercept : ComponentBase
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Shared between the prefix and suffix patches; an entry lives from just before a grid's
        /// teleport until just after it.
        /// </summary>
        private static Dictionary<long, List<PlayerJumpStruct>> TeleportedGrids = new Dictionary<long, List<PlayerJumpStruct>>();

        public static Type MyClientType = Type.GetType("VRage.Network.MyClient, VRage");
        public static Type MyCubeGridReplicable = Type.GetType("Sandbox.Game.Replication.MyCubeGridReplicable, Sandbox.Game");

        private static PropertyInfo GridJumpSystemProp = typeof(MyUpdateableGridSystem).GetProperty("Grid");

        /// <summary>
        /// Non-public Grid property, read by reflection in OnJumpRequested; it is only set in
        /// PatchCompenents, which must run first.
        /// </summary>
        private static PropertyInfo systemGrid;

        private struct PlayerJumpStruct
        {
            public long EntityID;
            /// <summary>
            /// Holds the element-wise difference between the character's and the grid's world
            /// matrices.
            /// </summary>
            public MatrixD SpawnPosition;

            public PlayerJumpStruct(long EntityID, MatrixD SpawnPosition)
            {
                this.EntityID = EntityID;
                this.SpawnPosition = SpawnPosition;
            }
        }

        public override void PatchCompenents()
        {
            Patcher.PrePatch<MyGridJumpDriveSystem>("OnRequestJumpFromClient", nameof(GridJumpIntercept.OnJumpRequested)); //Jump request
            Patcher.PrePatch<MyCubeGrid>("Teleport", nameof(GridJumpIntercept.PerformJumpSystem)); //Pre-Teleport method
            Patcher.SuffixPatch<MyCubeGrid>("Teleport", nameof(GridJumpIntercept.PerformJumpSystemSfx)); //Post-Teleport

            systemGrid = typeof(MyUpdateableGridSystem).GetProperty("Grid", BindingFlags.Instance | BindingFlags.NonPublic);
        }

        private static void PerformJumpSystem(MyCubeGrid __instance, MatrixD worldMatrix, object source = null, bool ignoreAssert = false)
        {
            if (!ServerConfig.EnableJumpWithCharacters || RegionHandler.IsLobby)
                return;

            List<PlayerJumpStruct> Jump = new List<PlayerJumpStruct>();
            List<MyEntity> Characters = new List<MyEntity>();
            MyOrientedBoundingBoxD obb = new MyOrientedBoundingBoxD(__instance.PositionComp.LocalAABB, __instance.WorldMatrix);

            // Queries both static and dynamic entities in the grid's oriented box.
            MyGamePruningStructure.GetAllEntitiesInOBB(ref obb, Characters, MyEntityQueryType.Both);

            foreach (MyEntity ent in Characters)
            {
                if (ent is MyCharacter character)
                {
                    if (character != null && character.Parent == null)
                    {
                        // For example, a grid at translation (100,0,0) and a character at
                        // (105,0,0) give an offset of (5,0,0); if the grid lands at (1000,0,0),
                        // the character is placed at (1005,0,0).
                        PlayerJumpStruct NewEnt = new PlayerJumpStruct(ent.EntityId, character.PositionComp.WorldMatrixRef - __instance.PositionComp.WorldMatrixRef);
                        Jump.Add(NewEnt);
                    }
                }
            }

            Characters.Clear();

            // Replaces any earlier entry, so a second teleport before the suffix does not make Add
            // throw.
            if (TeleportedGrids.ContainsKey(__instance.EntityId))
                TeleportedGrids.Remove(__instance.EntityId);

            TeleportedGrids.Add(__instance.EntityId, Jump);
        }

        private static void PerformJumpSystemSfx(MyCubeGrid __instance, MatrixD worldMatrix, object source = null, bool ignoreAssert = false)
        {
            if (!ServerConfig.EnableJumpWithCharacters || RegionHandler.IsLobby || __instance.Physics == null)
                return;

            if (TeleportedGrids.ContainsKey(__instance.EntityId))
            {
                List<PlayerJumpStruct> Jump = TeleportedGrids[__instance.EntityId];
                Vector3 LinearVelocity = __instance.Physics.LinearVelocity;
                Vector3 AngluarVelocity = __instance.Physics.AngularVelocity;

                foreach (PlayerJumpStruct jump in Jump)
                {
                    MyCharacter Char = MyEntities.GetEntityById(jump.EntityID, false) as MyCharacter;
                    // Dampeners and jetpack are switched on before the move, so the character
                    // holds its place beside the grid.
                    Char.Components.Get<MyCharacterJetpackComponent>()?.EnableDampeners(true);
                    Char.Components.Get<MyCharacterJetpackComponent>()?.TurnOnJetpack(true);

                    Char.Teleport(jump.SpawnPosition + __instance.PositionComp.WorldMatrixRef);

                    // The character takes the grid's post-teleport velocities, so it keeps moving
                    // with the grid.
                    Char.Physics.LinearVelocity = LinearVelocity;
                    Char.Physics.AngularVelocity = AngluarVelocity;
                }

                TeleportedGrids.Remove(__instance.EntityId);
            }
        }

        private static bool OnJumpRequested(MyGridJumpDriveSystem __instance, Vector3D jumpTarget, long userId, float jumpDriveDelay, long? driveEntityId = null)
        {
            // The lobby and every server type other than synced sectored let the jump through
            // untouched.
            if (RegionHandler.IsLobby)
                return true;

            if (Config.ServerType != Server.ServerType.SyncedSectored)
                return true;

            var Sector = RegionHandler.GetSector(jumpTarget);
            // The jump system's owning grid is read through the reflected property.
            MyCubeGrid grid = (MyCubeGrid)systemGrid.GetValue(__instance);
            bool Result = true;
            string Message;

            if (OnlineServerSync.IsServerOnline(Sector.ServerID))
            {
                Message = $"You are jumping to {Sector.Name}!";
            }
            else
            {

                Message = $"Jump Aborted! Target Server is offline!";
                Log.Info($"Aborted jump for user: {userId}. Target Server is offline!");
                Result = false;
            }

            // Pilots are notified only when the target sector differs from the grid's current one;
            // Result is returned either way.
            if (Sector != RegionHandler.GetSector(grid.PositionComp.GetPosition()))
            {
                // Walks every grid physically connected to the jumping one, so pilots on attached
                // grids are told as well.
                var allPhysicallyConnected = MyCubeGridGroups.Static.Physical.GetGroup(grid);
                
                foreach (var item in allPhysicallyConnected.Nodes)
                {
                    MyCubeGrid Child = item.NodeData;

                    foreach (var block in Child.GetBlocks())
                    {
                        MyCockpit Cock = block?.FatBlock as MyCockpit;

                        if (Cock?.Pilot == null) continue;

                        var Pilot = Cock.Pilot;
                        var ID = Pilot.GetPlayerIdentityId();

                        // Only nonzero identities of online players are notified.
                        if (ID != 0)
                            if (MySession.Static.Players.IsPlayerOnline(ID))
                                MyVisualScriptLogicProvider.ShowNotification(Message, 10000, "White", ID);
                    }
                }
            }

            return Result;
        }

        /// <summary>
        /// Returns true as soon as any safe zone's entity set contains this entity's ID.
        /// </summary>
        public static bool IsEntityInsideSafeZone(IMyEntity Entity)
        {
            foreach (MySafeZone SafeZone in MySessionComponentSafeZones.SafeZones)
            {
                if (SafeZone.Entities.Contains(Entity.EntityId))
                    return true;
            }

            return false;
        }
    }
}
