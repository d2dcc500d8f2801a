/*
 * Protobuf types used to exchange respawn points and their grids between servers.
 * RequestRespawnMessage.GetRespanws asks the game for an identity's available respawn points and
 * drops any already listed in RecievedSpawns. It then serializes every grid that holds one of the
 * remaining medical rooms. RespawnPointInfo is a serializable copy of the game's point data,
 * tagged with the source server ID. GridBuilder carries serialized grids together with their
 * entity IDs, and RespawnCollection groups points and grids.
 */
using Nexus.DataStructures;
using Nexus.PubSub;
using Nexus.Utilities;
using NLog;
using ProtoBuf;
using Sandbox.Engine.Multiplayer;
using Sandbox.Game.Entities;
using Sandbox.Game.World;
using SpaceEngineers.Game.World;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using VRage.Collections;

namespace Nexus.Sync
{
    /// <summary>
    /// A request or reply about respawn points for one identity. GetRespanws fills RespawnLocations
    /// and GridBuilder, and RecievedSpawns lists points the caller already has.
    /// </summary>
    [ProtoBuf.ProtoContract]
    public class RequestRespawnMessage
    {
        [ProtoMember(1)]
        public long IdentityID;
        [ProtoMember(2)]
        public ulong SteamID;
        [ProtoMember(3)]
        public bool includePublicSpawns;
        [ProtoMember(4)]
        public bool Requesting;
        [ProtoMember(5)]
        public bool Spawning = false;
        [ProtoMember(6)]
        public long SpawnPoint;
        [ProtoMember(7)]
        public List<RespawnPointInfo> RespawnLocations = new List<RespawnPointInfo>();
        [ProtoMember(8)]
        public List<GridBuilder> GridBuilder = new List<GridBuilder>();
        [ProtoMember(9)]
        public List<RespawnPointInfo> RecievedSpawns = new List<RespawnPointInfo>();
        public void GetRespanws(RequestRespawnMessage Message)
        {
            // The flag is raised only for the duration of the lookup and cleared straight after.
            RespawnLocationsSync.IgnoreGetRespawn = true;
            Task<List<RespawnPointInfo>> OrigList = Utility.InvokeAsync(GetSpawnsForPlayer, Message, "GetRespanws");
            
            // Wait returns after at most 3000 ms, but reading Result below still blocks until the
            // task finishes.
            OrigList.Wait(3000);
            RespawnLocationsSync.IgnoreGetRespawn = false;

            var MedicalRoomIrs = new List<long>();
            var RespawnGrids = new List<GridBuilder>();

            // Collapses the points to their distinct grid IDs. For example, two rooms on grid 5
            // and one on grid 7 give [5, 7], so one GridBuilder is created per grid.
            foreach (var item in OrigList.Result)
            {
                if (MedicalRoomIrs.Contains(item.MedicalRoomGridId))
                    continue;

                MedicalRoomIrs.Add(item.MedicalRoomGridId);
            }

            foreach (var gridId in MedicalRoomIrs)
            {
                var grids = GridUtilities.FindGrids(gridId);

                GridBuilder GB = new GridBuilder();

                foreach (var grid in grids)
                {
                    // A non-CubeGrid builder throws and aborts the whole method, leaving
                    // RespawnLocations and GridBuilder unchanged.
                    if (!(grid.GetObjectBuilder() is VRage.Game.MyObjectBuilder_CubeGrid ob))
                        throw new ArgumentException(grid + " has a ObjectBuilder thats not for a CubeGrid");

                    // New becomes true only once a grid is added, so a builder from an empty
                    // search stays false.
                    GB.New = true;
                    GB.AddGrid(ob);
                }

                RespawnGrids.Add(GB);
            }

            RespawnLocations = OrigList.Result;
            GridBuilder = RespawnGrids;
        }



        private static List<RespawnPointInfo> GetSpawnsForPlayer(RequestRespawnMessage Message)
        {
            // The points are converted into fresh structs before Dispose releases the list
            // returned by the game.
            var OrigList = MySpaceRespawnComponent.GetAvailableRespawnPoints(Message.IdentityID, true);
            var Spawns = GetSerializableSpawnPoints(OrigList.List, Message.RecievedSpawns);
            OrigList.Dispose();

            return Spawns;
        }
        private static List<RespawnPointInfo> GetSerializableSpawnPoints(List<MySpaceRespawnComponent.MyRespawnPointInfo> SpawnPoints, List<RespawnPointInfo> ExsistingSpawns)
        {
            List<RespawnPointInfo> ReturnPoints = new List<RespawnPointInfo>();
            var Added = 0;
            var Ignored = 0;

            foreach (var Info in SpawnPoints)
            {
                // Points already sent are matched by medical room ID and grid ID alone and are
                // left out.
                if (ExsistingSpawns.Any(x => x.Equals(Info)) == false)
                {
                    Added++;



                    var MedicalRoomName = Info.MedicalRoomName;
                    // With abbreviations enabled and the abbreviation "S1", a room named "Med"
                    // becomes "[S1] Med". An empty abbreviation leaves the name as it is.
                    if (ComponentBase.ServerConfig.EnableSectorAbbreviations && ComponentBase.ServerConfig.ServerAbbreviation != "")
                    {
                        MedicalRoomName = MedicalRoomName.Insert(0, $"[{ComponentBase.ServerConfig.ServerAbbreviation}] ");
                    }

                    RespawnPointInfo NewInfo = new RespawnPointInfo(Info, MedicalRoomName, false, Main.Config.ServerID);


                    ReturnPoints.Add(NewInfo);
                    continue;
                }
                Ignored++;
            }

            return ReturnPoints;
        }
    }

    /// <summary>
    /// A protobuf struct copy of a game respawn point, with FromServerID recording which server
    /// produced it.
    /// </summary>
    [ProtoBuf.ProtoContract]
    public struct RespawnPointInfo
    {
        [ProtoMember(1)]
        public long MedicalRoomId;
        [ProtoMember(2)]
        public long MedicalRoomGridId;
        [ProtoMember(3)]
        public string MedicalRoomName;
        [ProtoMember(4)]
        public float OxygenLevel;
        [ProtoMember(5)]
        public long OwnerId;
        [ProtoMember(6)]
        public VRageMath.Vector3D PrefferedCameraPosition;
        [ProtoMember(7)]
        public VRageMath.Vector3D MedicalRoomPosition;
        [ProtoMember(8)]
        public VRageMath.Vector3D MedicalRoomUp;
        [ProtoMember(9)]
        public VRageMath.Vector3 MedicalRoomVelocity;
        [ProtoMember(10)]
        public int FromServerID;

        public RespawnPointInfo(MySpaceRespawnComponent.MyRespawnPointInfo NonSerializableList, string MedicalRoomName, bool SkipVectors, int ServerID)
        {
            MedicalRoomId = NonSerializableList.MedicalRoomId;
            MedicalRoomGridId = NonSerializableList.MedicalRoomGridId;
            this.MedicalRoomName = MedicalRoomName;
            OxygenLevel = NonSerializableList.OxygenLevel;
            OwnerId = NonSerializableList.OwnerId;
            PrefferedCameraPosition = NonSerializableList.PrefferedCameraPosition;
            MedicalRoomPosition = NonSerializableList.MedicalRoomPosition;
            MedicalRoomUp = NonSerializableList.MedicalRoomUp;
            MedicalRoomVelocity = NonSerializableList.MedicalRoomVelocity;
            FromServerID = ServerID;
        }

        /// <summary>
        /// Both overloads compare only the medical room ID and grid ID, so the name, position and
        /// server are ignored.
        /// </summary>
        public bool Equals(RespawnPointInfo Point)
        {
            return Point.MedicalRoomId == MedicalRoomId && Point.MedicalRoomGridId == MedicalRoomGridId;
        }
        public bool Equals(MySpaceRespawnComponent.MyRespawnPointInfo Point)
        {
            return Point.MedicalRoomId == MedicalRoomId && Point.MedicalRoomGridId == MedicalRoomGridId;
        }
    }

    [ProtoBuf.ProtoContract]
    public class GridBuilder
    {
        [ProtoIgnore]
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();
        [ProtoMember(1)]
        public List<byte[]> Grids = new List<byte[]>();
        [ProtoMember(2)]
        public bool New = false;

        [ProtoMember(3)]
        public List<long> ContainedEntitys { get; private set; } = new List<long>();

        /// <summary>
        /// IDs and serialized bytes are appended together, keeping ContainedEntitys[i] aligned with
        /// Grids[i].
        /// </summary>
        public void AddGrid(VRage.Game.MyObjectBuilder_CubeGrid Grid)
        {
            ContainedEntitys.Add(Grid.EntityId);
            Grids.Add(EntityBase.SerializeOB(Grid));
        }
    }
    /// <summary>
    /// A plain container, not a protobuf contract, that groups spawn points with the grids that can
    /// be spawned.
    /// </summary>
    public class RespawnCollection
    {
        public List<RespawnPointInfo> SpawnPoints = new List<RespawnPointInfo>();
        public bool HasNewGrids { get; set; } = false;
        public List<GridBuilder> SpawnableGrids = new List<GridBuilder>();
    }
}
