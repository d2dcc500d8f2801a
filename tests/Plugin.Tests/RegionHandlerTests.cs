/*
 * Checks RegionHandler against the small layout built by TestHost.SetupRegions. It covers tree
 * nesting, lookup of the smallest sector that contains a point, server and parent lookups, and
 * finding the nearest sector on this server. Sector radii are given in km, while positions and X
 * are in metres. A second test expects SetupRegions to throw when the layout has fewer than two
 * sectors, or when this server is not among the registered ones.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Nexus.BoundarySystem;
using VRageMath;
using Xunit;

namespace Plugin.Tests
{
    public class RegionHandlerTests
    {
        [Fact]
        public void SetupRegions_NestsSectorsAndFindsTheSmallestContaining()
        {
            TestHost.SetupRegions();

            var tree = RegionHandler.Sectors;
            Assert.Equal("General", tree.Data.Name);
            // The lobby sector is not a child in the tree; only A hangs under General, and the
            // lobby is kept apart in LobbySector.
            Assert.Equal(new[] { "A" }, tree.Children.Select(c => c.Data.Name));
            Assert.Equal(new[] { "B" }, tree.Children[0].Children.Select(c => c.Data.Name));
            // General is the root at level 0, A is at 1, and B is inside A at 2.
            Assert.Equal(2, tree.FindTreeNode(n => n.Data.Name == "B").Level);
            Assert.Equal("Lobby", RegionHandler.LobbySector.Name);
            // This server is 10 and the lobby runs on server 3, so this is not the lobby.
            Assert.False(RegionHandler.IsLobby);

            // B is centred at 10,000 m with a 5 km radius; the point sits at its centre, and B is
            // smaller than the A that also contains it.
            Assert.Equal("B", RegionHandler.GetSector(new Vector3D(10000, 0, 0)).Name);
            // 50 km is 40 km from B's centre, outside its 5 km, but within A's 100 km.
            Assert.Equal("A", RegionHandler.GetSector(new Vector3D(50000, 0, 0)).Name);
            // Radius is in km and the boundary itself counts as outside.
            Assert.Equal("General", RegionHandler.GetSector(new Vector3D(100000, 0, 0)).Name);
            // The point lies in A, and A runs on server 2, named "Two".
            Assert.Equal("Two", RegionHandler.GetServer(new Vector3D(50000, 0, 0)).Name);

            var b = RegionHandler.GetSector(new Vector3D(10000, 0, 0));
            Assert.Equal("A", RegionHandler.GetParentSector(b).Name);
            // A point 10,000 km out lands on the edge of General's 10,000 km radius; the sector
            // found there has no parent.
            Assert.Null(RegionHandler.GetParentSector(RegionHandler.GetSector(new Vector3D(1e7, 0, 0))));
            Assert.Equal(new[] { "B" }, RegionHandler.GetChildSectors(RegionHandler.GetParentSector(b)).Select(s => s.Name));
            Assert.True(RegionHandler.IsOnThisServer(new Vector3D(10000, 0, 0)));
            Assert.False(RegionHandler.IsOnThisServer(new Vector3D(50000, 0, 0)));
            // 1,000 km out lies outside every normal sector, but B is the only sector on server
            // 10, so it is the nearest.
            Assert.Equal("B", RegionHandler.GetNearestSectorOnThisServer(new Vector3D(1e6, 0, 0)).Name);

            // Radii count in km here too: 60 km out, 5 km B is farther than the edge of 250 km C.
            var servers = new List<Server> { new Server { ServerID = 10 }, new Server { ServerID = 2 }, new Server { ServerID = 3 } };
            // Same IDs as before, but B is now at the origin and a second sector C of this server
            // is centred 300 km out.
            RegionHandler.SetupRegions(new List<Sector> { TestHost.Sector("General", 2, SectorTypes.GeneralSpaceSector, 0, 10000), TestHost.Sector("Lobby", 3, SectorTypes.LobbyServer, 0, 1),
                TestHost.Sector("B", 10, SectorTypes.NormalSector, 0, 5), TestHost.Sector("C", 10, SectorTypes.NormalSector, 300000, 250) }, servers);
            // From 60 km out, B's edge (5 km) is 55 km away and C's edge (300 - 250 = 50 km) is 10
            // km away, so C wins; measured to centres, B (60 km) would have beaten C (240 km).
            Assert.Equal("C", RegionHandler.GetNearestSectorOnThisServer(new Vector3D(60000, 0, 0)).Name);
        }

        [Fact]
        public void SetupRegions_RejectsALayoutWithoutTwoSectorsOrWithoutThisServer()
        {
            // Init only, so the config exists; none of the regions from the earlier test are set
            // up here.
            TestHost.Init();
            var servers = new List<Server> { new Server { ServerID = 2 }, new Server { ServerID = 3 } };
            var one = new List<Sector> { TestHost.Sector("General", 2, SectorTypes.GeneralSpaceSector, 0, 1) };
            // A single sector is rejected outright.
            Assert.Throws<Exception>(() => RegionHandler.SetupRegions(one, servers));

            var two = new List<Sector> { one[0], TestHost.Sector("Lobby", 3, SectorTypes.LobbyServer, 0, 1) };
            // Two sectors pass the count check, but server 10 is in neither the server list nor
            // any sector, so the error names the unregistered server.
            var e = Assert.Throws<Exception>(() => RegionHandler.SetupRegions(two, servers));
            Assert.Contains("isnt registered", e.Message);
        }
    }
}
