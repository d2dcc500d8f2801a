/*
 * Holds the static sector and server layout for this process and answers position queries against
 * it. SetupRegions must run first. It stores the server list and finds this server, then links
 * each sector to its server. Finally it builds a tree rooted at the single general space sector,
 * and kills the process if that sector is missing or duplicated. GetSector, GetServer and the
 * parent and child lookups read the Regions list and Sectors tree that setup leaves behind. Every
 * distance test multiplies a sector's Radius by 1000 before comparing it with a Vector3D distance.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Text;
using Nexus.Utilities;
using Nlog = NLog.Logger;
using VRage.Library.Collections;
using VRage;
using VRageMath;
using System.Collections;

namespace Nexus.BoundarySystem
{
    public static class RegionHandler
    {
        private static readonly Nlog Log = NLog.LogManager.GetCurrentClassLogger();
        public static bool IsLobby { get; private set; } = false;
        private static List<Sector> RegionsPointLiesInside = new List<Sector>();
        private static Sector GeneralSpaceSector;
        private static int _ServerID;
        /// <summary>
        /// Read from Main.Config on every access. _ServerID instead keeps the value passed to
        /// InitRegionHandler, and IsOnThisServer and GetNearestSectorOnThisServer compare against
        /// that.
        /// </summary>
        private static int ServerID => Main.Config.ServerID;

        public static List<Sector> Regions { get; private set; }
        public static List<Server> Servers { get; private set; }
        public static Server ThisServer { get; private set; }
        public static Sector LobbySector { get; private set; }
        /// <summary>
        /// Tree built by InitRegionHandler, rooted at the general space sector, with each other
        /// sector hung under the smallest enclosing node.
        /// </summary>
        public static TreeNode<Sector> Sectors;
        /// <summary>
        /// Servers are set up before sectors because InitRegionHandler calls GetServer to link each
        /// sector to its server. Fewer than two sectors or servers throws before any state changes.
        /// </summary>
        public static void SetupRegions(List<Sector> Sectors, List<Server> Servers)
        {
            if (Sectors.Count <= 1 || !(Servers.Count > 1))
                throw new Exception("Invalid Sector/Server Configuration! You cannot have just one sector/Server!");
            Log.Warn("Total Servers Recieved: " + Servers.Count);
            InitServerHandler(Servers);
            Log.Warn("Total Sectors Recieved: " + Sectors.Count);
            InitRegionHandler(Sectors, ServerID);
        }
        /// <summary>
        /// The lobby entry is kept aside in LobbySector and never added to Regions. Every other
        /// sector gets its Server and joins Regions, the general space sector included.
        /// </summary>
        private static void InitRegionHandler(List<Sector> ControllerRegions, int ServerID)
        {
            _ServerID = ServerID;
            Regions = new List<Sector>();
            int GeneralCount = 0;
            int LobbyCount = 0;
            foreach (Sector Region in ControllerRegions)
            {
                if(Region.SectorType == SectorTypes.LobbyServer)//Lobby server is not a sector it is its own thin so check is done before we add to region handler
                {
                    LobbyCount++;

                    if (Region.ServerID == _ServerID)
                    {
                        IsLobby = true;

                        Log.Warn("This server is the lobby server!");
                    }
                    LobbySector = Region;
                    LobbySector.Server = GetServer(Region.ServerID);



                    continue;
                }



                if (Region.SectorType == SectorTypes.GeneralSpaceSector)
                {
                    GeneralCount++;
                    GeneralSpaceSector = Region;
                }
                Region.Server = GetServer(Region.ServerID);
                Regions.Add(Region);
            }

            // Exactly one general space sector must exist, because it becomes the tree root and
            // the fallback GetSector returns; otherwise the process is killed.
            if (GeneralSpaceSector == null || GeneralCount > 1)
            {
                Log.Fatal("No General Space Sector OR more than one General space sector!");
                Process.GetCurrentProcess().Kill();
                return;
            }
            else if (LobbySector == null)
            {
                Log.Fatal("No Lobby Sector OR more than one lobby sector!");
                Process.GetCurrentProcess().Kill();
                return;
            }


            TreeNode<Sector> RootNode = new TreeNode<Sector>(GeneralSpaceSector);
            // Largest radius first, so an enclosing sector is already in the tree when the sectors
            // inside it are placed.
            Regions.Sort((S1, S2) => S2.Radius.CompareTo(S1.Radius));

            for (int i = 0; i < Regions.Count(); i++)
            {
                if(Regions[i].SectorType == SectorTypes.GeneralSpaceSector || Regions[i].SectorType == SectorTypes.LobbyServer)//Dosent need to e added
                {
                    continue;
                }
                // Candidates are nodes whose sphere (Radius * 1000) contains this sector's centre;
                // only the centre is tested. Example: a node at the origin with Radius 50 covers
                // centres closer than 50,000, so a Radius 5 sector at (10000,0,0) qualifies.
                IEnumerable<TreeNode<Sector>> ClosestSectors = RootNode.Where(x => Vector3D.Distance(x.Data.GetCenter(), Regions[i].GetCenter()) < x.Data.Radius * 1000);
                if (ClosestSectors == null || ClosestSectors.Count() == 0)
                {
                    RootNode.AddChild(Regions[i]);
                    continue;
                }
                // Sorted by descending radius, so Last() below picks the smallest enclosing node,
                // the most deeply nested one.
                var ClosestTreeNode = ClosestSectors.OrderByDescending(x => x.Data.Radius);
                if (ClosestTreeNode == null || ClosestTreeNode.Count() == 0)
                {
                    RootNode.AddChild(Regions[i]);
                    continue;
                }

                ClosestTreeNode.Last().AddChild(Regions[i]);



            }
            Log.Warn("The following is the treeview of your sector layout: ");
            foreach (var item in RootNode)
            {
                var indent = CreateIndent(item.Level);
                Log.Warn($"{indent}{item.Data.Name ?? "null"}");
            }

            Sectors = RootNode;


        }
        /// <summary>
        /// Throws if the received list has no entry with this config's ServerID, so ThisServer is
        /// set once this returns.
        /// </summary>
        private static void InitServerHandler(List<Server> RecievedServers)
        {
            Servers = RecievedServers;
            Server ThisSelectedServer = Servers.FirstOrDefault(x => x.ServerID == Main.Config.ServerID);
            if (ThisSelectedServer == null)
                throw new Exception("This server isnt registered in the controller!");

            ThisServer = ThisSelectedServer;
        }

        // Auxiliary function to create the indent for depth-based printing
        private static string CreateIndent(int depth)
        {
            var builder = new StringBuilder();
            for (int i = 0; i < depth; i++)
            {
                builder.Append("  "); // Two spaces per depth level
            }
            return builder.ToString();
        }




        /// <summary>
        /// Scans every region except the general space sector and keeps the smallest-radius one
        /// whose sphere contains Position. It falls back to the general sector and returns null
        /// before setup. Example: a point inside both a Radius 50 and a Radius 5 sector yields the
        /// Radius 5 one.
        /// </summary>
        public static Sector GetSector(Vector3D Position)
        {
            Sector ClosestSector = null;
            if (Regions == null) return null;
            foreach (Sector Region in Regions)
            {
                if (Region.SectorType == SectorTypes.GeneralSpaceSector) continue;
                if (Vector3D.Distance(Region.GetCenter(), Position) < Region.Radius * 1000)
                {

                    if (ClosestSector == null)
                    {
                        ClosestSector = Region;

                    }//check if we have already found a sector that is closer to the General space sector
                    else
                    {

                        if (Region.Radius < ClosestSector.Radius)
                        {

                            ClosestSector = Region;
                        }
                    }
                }
            }
            if (ClosestSector == null) ClosestSector = GeneralSpaceSector;
            return ClosestSector;


        }
        public static Server GetServer(int ServerID)
        {
            return Servers.FirstOrDefault(x => x.ServerID == ServerID);
        }

        /// <summary>
        /// After setup GetSector falls back to the general space sector, so points outside every
        /// other sector get that sector's server.
        /// </summary>
        public static Server GetServer(Vector3D Position)
        {
            return GetSector(Position).Server;

        }
        /// <summary>
        /// Lazy iterator over Regions, so it can yield the general space sector but never the lobby
        /// sector.
        /// </summary>
        public static IEnumerable<Sector> GetAllSectors(Server Server)
        {
            foreach (Sector Sector in Regions)
            {
                if (Sector.ServerID != Server.ServerID)
                    continue;
                yield return Sector;
            }
        }




        public static bool IsOnThisServer(Vector3D Position)
        {
            var Sector = GetSector(Position);
            if (Sector == null) return false;
            if (Sector.ServerID == _ServerID)
            {
                return true;
            }
            return false;
        }


        /// <summary>
        /// Locates the tree node by matching centre and radius, not by Sector.Equals, and returns
        /// its parent's data.
        /// </summary>
        public static Sector GetParentSector(Sector CurrentSector)
        {
            if (CurrentSector.SectorType == SectorTypes.GeneralSpaceSector)//generla sector has no parents
                return null;
            else
                return Sectors.FindTreeNode(x => x.Data.GetCenter() == CurrentSector.GetCenter() && x.Data.Radius == CurrentSector.Radius).Parent.Data;



        }


        /// <summary>
        /// Uses the same centre-and-radius match as GetParentSector and copies only the direct
        /// children.
        /// </summary>
        public static List<Sector> GetChildSectors(Sector CurrentSector)
        {
            List<Sector> ReturnSectors = new List<Sector>();
            foreach (var Ch in Sectors.FindTreeNode(x => x.Data.GetCenter() == CurrentSector.GetCenter() && x.Data.Radius == CurrentSector.Radius).Children)
            {
                ReturnSectors.Add(Ch.Data);
            }

            return ReturnSectors;
        }



        /// <summary>
        /// Ranks this server's sectors by distance from centre minus Radius * 1000, cast to float. A
        /// single candidate is returned without ranking.
        /// </summary>
        public static Sector GetNearestSectorOnThisServer(Vector3D Pos)
        {

            List<Sector> PossibleSectors = Regions.Where(x => x.ServerID == _ServerID).ToList();


            if (PossibleSectors.Count() == 1)
                return PossibleSectors.First();
            // A negative score means Pos is inside the sector. For example, 2,000 from a Radius 5
            // centre scores -3,000 and beats 1,000 from a Radius 1 centre, which scores 0.
            return PossibleSectors.MinBy(i => (float)(Vector3D.Distance(Pos, i.GetCenter()) - i.Radius * 1000));

        }
    }
}
