using System.Collections.Generic;
using VRage.Game;
using VRageMath;
using VRage.Utils;

namespace Spawn
{
    public class Character
    {
        static Vector3D SpawnPosition = new Vector3D(240_000, 0, 0); //Normal Spawn
        //Its called "BeforeSpawn" because in the spawncore its called just before Torch.MultiGrid.SpawnGrids()

        public void BeforeSpawn(ref List<MyObjectBuilder_CubeGrid> Grids, ref List<long> Players, ref Vector3D SpawnPos, ref bool AlignToGravity, string CustomData = null)
        {
            Grids.Clear(); //No grids needed for a character spawn
            // 240,000 on X lies inside the 250,000 sphere and outside the 120,000 exclusion zone
            // used for ships.
            SpawnPos = SpawnPosition;
        }
    }
}
