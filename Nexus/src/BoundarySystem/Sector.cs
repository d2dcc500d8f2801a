/*
 * Protobuf contract for one sector: a sphere centred at X, Y, Z with a Radius, assigned to the
 * server that ServerID names.
 */
using System;
using System.Net.Sockets;
using System.Xml.Serialization;
using NLog;
using ProtoBuf;
using VRageMath;
using static Nexus.BoundarySystem.Server;

namespace Nexus.BoundarySystem
{
    [ProtoContract()]
    public class Sector : ServerNet
    {
        [ProtoMember(1)]
        public string Name { get; set; }
        [ProtoMember(2)]
        public int ServerID { get; set; }
        [ProtoMember(3)]
        public string IPAddress { get; set; }
        [ProtoMember(4)]
        public int Port { get; set; }
        [ProtoMember(5)]
        public SectorTypes SectorType { get; set; }
        /// <summary>
        /// Reads through the linked Server, which is not serialized and stays null after
        /// deserialization until RegionHandler assigns it.
        /// </summary>
        public ServerType SelectedServerType { get => Server.SelectedServerType; }

     
        [ProtoMember(6)]
        public double Radius { get; set; } = 0;
        [ProtoMember(7)]
        public string CustomDescription { get; set; } = "";





        [ProtoMember(8)]
        public double X { get; set; } = 0;
        [ProtoMember(9)]
        public double Y { get; set; } = 0;
        [ProtoMember(10)]
        public double Z { get; set; } = 0;
        public Server Server { get; set; }
      
        public Sector()
        {

        }
        /// <summary>
        /// Matches on ServerID and Name only, ignoring position and radius.
        /// </summary>
        public bool Equals(Sector Region)=> Region.ServerID == ServerID && Region.Name.Equals(Name);
        /// <summary>
        /// Returns the distance to the centre, not to the sphere's surface.
        /// </summary>
        public double GetDistanceToBoundary(Vector3D Position)
        {
            return Vector3D.Distance(GetCenter(), Position);
        }

        public Vector3D GetCenter()
        {
           return new Vector3D(X, Y, (Z));
        }

    }


}
