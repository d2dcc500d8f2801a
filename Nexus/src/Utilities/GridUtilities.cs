using Nexus.DataStructures;
using NLog;
using Sandbox.Game.Entities;
using Sandbox.Game.Entities.Character;
using Sandbox.Game.World;
using System.Collections.Generic;
using System.Linq;
using VRage.Groups;
using VRageMath;

namespace Nexus.Utilities
{
    /// <summary>
    /// Lookups over grids, their physical groups and the players piloting them.
    /// </summary>
    public static class GridUtilities
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// AllGrids holds every grid of the group; BiggestGrid is the one with most blocks (the
        /// first on a tie), null for an empty group.
        /// </summary>
        public static void OraganizeGridCollection(MyGroups<MyCubeGrid, MyGridPhysicalGroupData>.Group Group, out List<MyCubeGrid> AllGrids, out MyCubeGrid BiggestGrid)
        {
            AllGrids = Group.Nodes.Select(x => x.NodeData).Where(x => x != null).ToList();
            BiggestGrid = AllGrids.Count == 0 ? null : AllGrids.MaxBy(x => x.BlocksCount);
        }

        /// <summary>
        /// Closes every grid not already closing; the reason, when given, is logged per grid.
        /// </summary>
        public static void CloseAllGrids(List<MyCubeGrid> Grids, string Reason = null)
        {
            foreach (var Grid in Grids)
            {
                if (Grid == null || Grid.MarkedForClose || Grid.Closed)
                    continue;
                if (Reason != null)
                    Log.Info($"Closing {Grid.DisplayName}: {Reason}");
                Grid.Close();
            }
        }

        /// <summary>
        /// True when the grid's main owner is an NPC identity; unowned grids are not NPC grids.
        /// </summary>
        public static bool IsOwnerNPC(MyCubeGrid Grid)
        {
            return Grid.BigOwners.Count > 0 && MySession.Static.Players.IdentityIsNpc(Grid.BigOwners[0]);
        }

        private static IEnumerable<MyCharacter> GetPilots(List<MyCubeGrid> Grids)
        {
            foreach (var Grid in Grids)
                foreach (var Block in Grid.GetFatBlocks())
                    if (Block is MyCockpit Cockpit && Cockpit.Pilot != null)
                        yield return Cockpit.Pilot;
        }

        /// <summary>
        /// Steam IDs of the players seated in the grids, each once; pilots without a Steam ID (bots,
        /// NPCs) are left out.
        /// </summary>
        public static List<ulong> GetSteamIdsInGrids(List<MyCubeGrid> Grids)
        {
            return GetPilots(Grids).Select(x => MySession.Static.Players.TryGetSteamId(x.GetPlayerIdentityId())).Where(x => x != 0).Distinct().ToList();
        }

        /// <summary>
        /// One item per seated player with a Steam ID, without a character builder.
        /// </summary>
        public static List<PlayerItem> GetPlayersInGrids(List<MyCubeGrid> Grids)
        {
            var Players = new List<PlayerItem>();
            foreach (var Pilot in GetPilots(Grids))
            {
                long IdentityID = Pilot.GetPlayerIdentityId();
                ulong SteamID = MySession.Static.Players.TryGetSteamId(IdentityID);
                if (SteamID != 0 && Players.All(x => x.SteamID != SteamID))
                    Players.Add(new PlayerItem(Pilot.DisplayName, SteamID, IdentityID, null, Pilot.PositionComp.GetPosition()));
            }
            return Players;
        }

        /// <summary>
        /// The grid with this entity id and every grid physically connected to it; empty when no
        /// such grid exists.
        /// </summary>
        public static List<MyCubeGrid> FindGrids(long GridID)
        {
            if (!(MyEntities.GetEntityById(GridID) is MyCubeGrid Grid))
                return new List<MyCubeGrid>();
            return GetConnectedGrids(Grid);
        }

        private static List<MyCubeGrid> GetConnectedGrids(MyCubeGrid Grid)
        {
            var Group = MyCubeGridGroups.Static.Physical.GetGroup(Grid);
            if (Group == null)
                return new List<MyCubeGrid>() { Grid };
            return Group.Nodes.Select(x => x.NodeData).ToList();
        }

        /// <summary>
        /// With a name (display name or entity id), the grids that match it; otherwise the nearest
        /// grid within 1000 m straight ahead of the character's head. IncludeConnected adds every
        /// grid physically connected to each found grid.
        /// </summary>
        public static List<MyCubeGrid> FindGridList(string GridNameOrEntityId, MyCharacter Character, bool IncludeConnected)
        {
            var Found = new List<MyCubeGrid>();
            var AllGrids = MyEntities.GetEntities().OfType<MyCubeGrid>().Where(x => !x.MarkedForClose).ToList();

            if (!string.IsNullOrEmpty(GridNameOrEntityId))
            {
                long.TryParse(GridNameOrEntityId, out long EntityId);
                Found.AddRange(AllGrids.Where(x => x.EntityId == EntityId || x.DisplayName == GridNameOrEntityId));
            }
            else if (Character != null)
            {
                MatrixD Head = Character.GetHeadMatrix(true);
                var Ray = new RayD(Head.Translation, Head.Forward);
                MyCubeGrid Nearest = null;
                double NearestDistance = 1000;
                foreach (var Grid in AllGrids)
                {
                    double? Distance = Grid.PositionComp.WorldAABB.Intersects(Ray);
                    if (Distance.HasValue && Distance.Value <= NearestDistance)
                    {
                        Nearest = Grid;
                        NearestDistance = Distance.Value;
                    }
                }
                if (Nearest != null)
                    Found.Add(Nearest);
            }

            if (!IncludeConnected)
                return Found;
            return Found.SelectMany(x => GetConnectedGrids(x)).Distinct().ToList();
        }
    }
}
