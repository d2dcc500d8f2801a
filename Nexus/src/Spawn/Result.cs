/*
 * Holds a spawn placement: a world position in double precision, with forward and up directions
 * set together by the constructor.
 */
using VRage.Game;
using VRageMath;

namespace Spawn
{
    public struct Result
    {

        public Vector3D SpawnPos;
        public Vector3 Forward; //Spawn rotation
        public Vector3 Up; //Spawn Up orientation
        public Result(Vector3D SpawnPos, Vector3 Forward, Vector3 Up)
        {
            this.SpawnPos = SpawnPos;
            this.Forward = Forward;
            this.Up = Up;
        }
    }
}
