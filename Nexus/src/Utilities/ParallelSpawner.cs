using NLog;
using Sandbox.Common.ObjectBuilders;
using Sandbox.Game.Entities;
using Sandbox.ModAPI;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using VRage;
using VRage.Game;
using VRage.Game.Entity;
using VRageMath;

namespace Nexus.Utilities
{
    /// <summary>
    /// Creates a group of grids from their builders with the game's parallel entity creation, then
    /// calls back once with every grid that was created.
    /// </summary>
    public class ParallelSpawner
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();

        private readonly List<MyObjectBuilder_CubeGrid> Grids;
        private readonly Action<HashSet<MyCubeGrid>> Callback;
        private readonly HashSet<MyCubeGrid> SpawnedGrids = new HashSet<MyCubeGrid>();
        private readonly TaskCompletionSource<bool> Completion = new TaskCompletionSource<bool>();
        private int Remaining;

        public ParallelSpawner(List<MyObjectBuilder_CubeGrid> Grids, Action<HashSet<MyCubeGrid>> Callback = null)
        {
            this.Grids = Grids;
            this.Callback = Callback;
        }

        /// <summary>
        /// With KeepOriginalPosition the grids spawn where their builders place them. Otherwise the
        /// group is moved, keeping the grids' offsets, so that its biggest grid sits at the free
        /// spot nearest to Position. The task is true when every grid was created.
        /// </summary>
        public Task<bool> Start(Vector3D Position, bool KeepOriginalPosition = true)
        {
            if (Grids == null || Grids.Count == 0)
                return Task.FromResult(false);

            if (!KeepOriginalPosition)
                MoveGroupTo(Position);

            Remaining = Grids.Count;
            MyAPIGateway.Utilities.InvokeOnGameThread(() =>
            {
                MyEntities.IgnoreMemoryLimits = true;
                foreach (var Grid in Grids)
                {
                    // Ids already used here are replaced; the game then assigns new ones.
                    if (MyEntities.EntityExists(Grid.EntityId))
                        MyEntities.RemapObjectBuilder(Grid);
                    MyEntities.CreateFromObjectBuilderParallel(Grid, true, GridCreated);
                }
            }, "ParallelSpawner");

            return Completion.Task;
        }

        private void GridCreated(MyEntity Entity)
        {
            lock (SpawnedGrids)
            {
                if (Entity is MyCubeGrid Grid)
                    SpawnedGrids.Add(Grid);
                else
                    Log.Error("A grid failed to spawn!");

                if (--Remaining > 0)
                    return;
            }

            try
            {
                if (SpawnedGrids.Count != 0)
                    Callback?.Invoke(SpawnedGrids);
            }
            catch (Exception e)
            {
                Log.Error(e);
            }
            Completion.TrySetResult(SpawnedGrids.Count == Grids.Count);
        }

        private void MoveGroupTo(Vector3D Position)
        {
            var Biggest = Grids.MaxBy(x => x.CubeBlocks.Count);
            Vector3D Origin = Biggest.PositionAndOrientation.HasValue ? (Vector3D)Biggest.PositionAndOrientation.Value.Position : Vector3D.Zero;

            // The radius covers every grid origin seen from the biggest one plus that grid's extent.
            float Radius = 0;
            foreach (var Grid in Grids)
            {
                Vector3D Offset = Grid.PositionAndOrientation.HasValue ? (Vector3D)Grid.PositionAndOrientation.Value.Position - Origin : Vector3D.Zero;
                float Extent = Grid.CubeBlocks.Count == 0 ? 0 : Grid.CubeBlocks.Max(b => Math.Max(Math.Abs(b.Min.X), Math.Max(Math.Abs(b.Min.Y), Math.Abs(b.Min.Z)))) * GridSize(Grid) * 1.74f;
                Radius = Math.Max(Radius, (float)Offset.Length() + Extent);
            }

            Vector3D Target = MyEntities.FindFreePlace(Position, Math.Max(Radius, 10)) ?? Position;
            Vector3D Shift = Target - Origin;

            foreach (var Grid in Grids)
            {
                var Pose = Grid.PositionAndOrientation ?? new MyPositionAndOrientation(MatrixD.Identity);
                Pose.Position = (Vector3D)Pose.Position + Shift;
                Grid.PositionAndOrientation = Pose;
            }
        }

        private static float GridSize(MyObjectBuilder_CubeGrid Grid) => Grid.GridSizeEnum == MyCubeSize.Large ? 2.5f : 0.5f;

        /// <summary>
        /// The rotation that turns the grid so its main cockpit (or else its first cockpit) faces
        /// the grid's forward direction; identity when the grid has no cockpit.
        /// </summary>
        public static MatrixD FindRotationMatrix(MyObjectBuilder_CubeGrid Grid)
        {
            var Cockpits = Grid.CubeBlocks.OfType<MyObjectBuilder_Cockpit>().ToList();
            var Cockpit = Cockpits.FirstOrDefault(x => x.IsMainCockpit) ?? Cockpits.FirstOrDefault();
            if (Cockpit == null)
                return MatrixD.Identity;

            var Orientation = Cockpit.BlockOrientation;
            MatrixD CockpitFrame = MatrixD.CreateWorld(Vector3D.Zero, Base6Directions.GetVector(Orientation.Forward), Base6Directions.GetVector(Orientation.Up));
            return MatrixD.Invert(CockpitFrame);
        }
    }
}
