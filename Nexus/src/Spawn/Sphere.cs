/*
 * Picks a spawn position for a group of grids at a random spot inside a large sphere, while
 * keeping out of exclusion zones. BeforeSpawn gives every block to the first player and adds a
 * zone of radius 120,000 at the origin. It then draws random points and keeps the first one that
 * lies in no zone. If none is found, it takes one more random point without checking it. The
 * result is written back through the SpawnPos reference.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using VRage.Game;
using VRageMath;
using VRage.Utils;
using System.Xml.XPath;
using NLog;

namespace Spawn
{
    public class Sphere
    {
        public BoundingSphereD MainSphere = new BoundingSphereD(new Vector3D(0, 0, 0), 250_000); //größe Bewusst editieren
        public List<BoundingSphereD> SpawnExclusionZones = new List<BoundingSphereD>();
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();

        //Its called "BeforeSpawn" because in the spawncore its called just before Torch.MultiGrid.SpawnGrids()

        public void BeforeSpawn(ref List<MyObjectBuilder_CubeGrid> Grids, ref List<long> Players, ref Vector3D SpawnPos, ref bool AlignToGravity, string CustomData = null)
        {
            foreach (var Grid in Grids)
            {
                foreach (var Block in Grid.CubeBlocks)
                {
                    // Players[0] is read for every block, so Players needs an entry whenever a
                    // grid has blocks.
                    Block.Owner = Players[0];
                    Block.BuiltBy = Players[0];
                }
            }
            {
            BoundingSphereD DroneStationExcusionZone = new BoundingSphereD(new Vector3D(0, 0, 0), 120_000);
            SpawnExclusionZones.Add(DroneStationExcusionZone);
            }
            var TryCount = 250;
            // Counting from 1 while below TryCount gives 249 attempts, and i is the attempt number
            // that is logged.
            for (int i = 1; i < TryCount; i++)
            {
                Vector3D RandomPoint = GenerateRandomPointInSphere();
                if(IsPointValid(RandomPoint, out SpawnPos)) //Checks if the point is valid and if it is it sets the spawn position
                {
                    Log.Info("Found valid spawnpoint after: "+i+" trys!");
                    return;
                }
            }
            Log.Warn("Couldnt find a safe spawn after " + TryCount + "trys! Spawning it randomly!");
            var ForcefulSpawnPoint = GenerateRandomPointInSphere();
            SpawnPos.X = ForcefulSpawnPoint.X;
            SpawnPos.Y = ForcefulSpawnPoint.Y;
            SpawnPos.Z = ForcefulSpawnPoint.Z;
        }


        private bool IsPointValid(Vector3D GivenPoint, out Vector3D Spawn)
        {
            Spawn = new Vector3D(0, 0, 0);
            foreach (BoundingSphereD SpawnExcusionZone in SpawnExclusionZones)
            {
                // A point inside any zone is rejected, and with no zones every point passes.
                if (SpawnExcusionZone.Contains(GivenPoint) == ContainmentType.Contains)
                {
                    return false;
                }
            }
            Spawn = GivenPoint;
            return true;
        }

        private Vector3D GenerateRandomPointInSphere()
        {
            var SphereCenter = MainSphere.Center;    // Center of the sphere

            Vector3D RandomDirection = Vector3D.Normalize(MyUtils.GetRandomVector3D()); // Generate random direction vector on the unit sphere
            // The length is a random whole number tied to the radius, so points stay inside
            // MainSphere. A uniform length puts more points near the center than an even spread
            // through the volume would.
            RandomDirection *= MyUtils.GetRandomInt((int)MainSphere.Radius);            // Scale to a random length within the radius
            // Subtracting the offset instead of adding it still gives a point at the same distance
            // from the center.
            return SphereCenter - RandomDirection;                                      // Translate to world position
        }
    }
}
