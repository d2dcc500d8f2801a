/*
 * A protobuf-serialized gate with two endpoints. Each endpoint has a position, a second point that
 * sets its facing, a server number and a particle effect name, and the gate also has a travel mode
 * and a script name. Helper methods turn the stored floats into VRageMath vectors. Only instance
 * properties with ProtoMember tags travel; the static radius and spawn distance are shared
 * constants.
 */
using ProtoBuf;
using System;
using VRageMath;

namespace Nexus.Commands
{
    /// <summary>
    /// Sent back and forth between server and clients
    /// </summary>
    [ProtoContract]
    public class WarpConfig
    {

        /// <summary>
        /// Static, so it is not serialized; every instance and both ends of a transfer read the
        /// same value.
        /// </summary>
        public static int TransferRadius { get; } = 400;

        public static int SpawnDistance { get; } = 3000;

        [ProtoMember(10)]
        public string Name { get; set; }

        [ProtoMember(20)]
        public string Description { get; set; } = string.Empty;

        // Position 1
        [ProtoMember(30)]
        public float X1 { get; set; }
        /// <summary>
        /// Coordinates are stored as float and widened to double on read, so precision lost when
        /// storing is not recovered.
        /// </summary>
        [ProtoMember(31)]
        public float Y1 { get; set; }
        [ProtoMember(32)]
        public float Z1 { get; set; }

        /// <summary>
        /// The D values are a point, not a direction; GetDirectional1 subtracts position 1 from it.
        /// </summary>
        [ProtoMember(33)]
        public float DX1 { get; set; }
        [ProtoMember(34)]
        public float DY1 { get; set; }
        [ProtoMember(35)]
        public float DZ1 { get; set; }

        /// <summary>
        /// Server number for endpoint 1, stored as sent; nothing in this class reads it.
        /// </summary>
        [ProtoMember(36)]
        public int Pos1OnServer { get; set; }
        [ProtoMember(37)]
        public string Pos1ParticleEffect { get; set; } = "p_subspace_start";

        //Position 2
        [ProtoMember(40)]
        public float X2 { get; set; }
        [ProtoMember(41)]
        public float Y2 { get; set; }
        [ProtoMember(42)]
        public float Z2 { get; set; }

        [ProtoMember(43)]
        public float DX2 { get; set; }
        [ProtoMember(44)]
        public float DY2 { get; set; }
        [ProtoMember(45)]
        public float DZ2 { get; set; }

        [ProtoMember(46)]
        public int Pos2OnServer { get; set; }
        [ProtoMember(47)]
        public string Pos2ParticleEffect { get; set; } = "p_subspace_end";




        /// <summary>
        /// Defaults to OneWay when a sender leaves it unset.
        /// </summary>
        [ProtoMember(51)]
        public GateModeEnum GateMode { get; set; } = GateModeEnum.OneWay;

        public Vector3D GetVector3D1()
        {
            return new Vector3D(X1, Y1, Z1);
        }

        public Vector3D GetVector3D2()
        {
            return new Vector3D(X2, Y2, Z2);
        }

        public Vector3D GetDirectional1()
        {
            // Example: position (0,0,0) and point (0,0,10) give the unit direction (0,0,1).
            return Vector3D.Normalize(new Vector3D(DX1,DY1,DZ1) - GetVector3D1());
        }

        public Vector3D GetDirectional2()
        {
            return Vector3D.Normalize(new Vector3D(DX2, DY2, DZ2) - GetVector3D2());
        }

        public bool ClientNeedsParticles()
        {
            // True when either endpoint's position falls within this server's region according to
            // RegionHandler.
            if (BoundarySystem.RegionHandler.IsOnThisServer(GetVector3D1()) || BoundarySystem.RegionHandler.IsOnThisServer(GetVector3D2()))
                return true;

            return false;
        }

        [ProtoMember(60)]
        public string ScriptName { get; set; } = string.Empty;

        public enum GateModeEnum
        {
            /// <summary>
            /// Explicit values fix the serialized numbers, so renaming entries keeps them
            /// compatible, but renumbering does not.
            /// </summary>
            OneWay = 0,
            TwoWay = 1,
        }
    }
}
