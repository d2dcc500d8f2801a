/*
 * Checks moving grids and characters between servers and the join rules behind that. A grid placed
 * in sector A on server 2 is closed here and published on channel 10140 to server 2. The captured
 * payload is then fed back to this plug-in, which spawns it again. A character heading for a full
 * server is kept. CanJoin is checked against online state built with UpdateServer; a small
 * extension wraps one grid into the list the transfer call takes.
 */
using System;
using System.Linq;
using System.Threading;
using Nexus;
using Nexus.BoundarySystem;
using Nexus.Sync;
using Sandbox;
using Sandbox.Common.ObjectBuilders;
using Sandbox.Game.Entities;
using Sandbox.Game.Entities.Character;
using Sandbox.Game.World;
using VRage;
using VRage.Game;
using VRageMath;
using Xunit;

namespace Plugin.Tests
{
    public class TransportTests
    {
        /// <summary>A grid that leaves this server's sector is closed here, published to the sector's server and spawned there again.</summary>
        [Fact]
        public void GridTransport_ClosesTheGridAndTheTargetServerSpawnsItAgain()
        {
            TestHost.SetupRegions();
            TestHost.Network();
            // A fresh ServerConfigs gives the transport defaults before ServerInitilized hooks the
            // system up.
            Main.Config.ServerConfig = new ServerConfigs();
            new TransportSystem().ServerInitilized();

            // 50 km from the origin lies in A, which runs on server 2, not this one.
            var builder = new MyObjectBuilder_CubeGrid { DisplayName = "Hauler", PositionAndOrientation = new MyPositionAndOrientation(MatrixD.CreateTranslation(new Vector3D(50000, 0, 0))) };
            builder.CubeBlocks.Add(new MyObjectBuilder_Cockpit { CustomName = "Seat" });
            // The gear starts locked onto entity 99 so its state after transfer can be compared.
            builder.CubeBlocks.Add(new MyObjectBuilder_LandingGear { IsLocked = true, AttachedEntityId = 99 });
            var grid = (MyCubeGrid)MyEntities.CreateFromObjectBuilderAndAdd(builder, false);
            grid.Physics.LinearVelocity = new Vector3(1, 2, 3);
            var sector = RegionHandler.GetSector(grid.PositionComp.GetPosition());

            TransportSystem.RequestGridTransfer(grid.CubeGrid(), sector, grid.PositionComp.GetPosition());
            Assert.True(grid.Closed);
            // The topic frame "2-10140" shows the grid was addressed to server 2 on channel 10140.
            var sent = TestHost.Receive("2-10140");
            Assert.NotNull(sent);

            // The controller relays it to the target server; here this test's plug-in plays that server.
            Func<MyCubeGrid> arrived = () => MyEntities.GetEntities().OfType<MyCubeGrid>().FirstOrDefault(g => g.DisplayName == "Hauler");
            // The spawn is not visible until the sandbox's invoke queue is processed, so each
            // retry pumps that queue before looking for the grid.
            Assert.True(TestHost.SendUntil(Main.Config.ServerID, 10140, 2, sent[4].ToByteArray(), () =>
            {
                MySandboxGame.Static.ProcessInvokeQueue();
                return arrived() != null;
            }));
            var copy = arrived();
            Assert.NotSame(grid, copy);
            // Position and linear velocity are carried across unchanged.
            Assert.Equal(new Vector3D(50000, 0, 0), copy.PositionComp.GetPosition());
            Assert.Equal(new Vector3(1, 2, 3), copy.Physics.LinearVelocity);
            var gear = copy.GetBlocks().Select(b => b.GetObjectBuilder()).OfType<MyObjectBuilder_LandingGear>().Single();
            // The arriving gear is unlocked with no attached entity, and auto-lock is on.
            Assert.True(gear.AutoLock && !gear.IsLocked && gear.AttachedEntityId == null);
            Assert.Single(copy.GetFatBlocks().OfType<MyCockpit>());
        }
    }

    /// <summary>
    /// Checks the scanner's handling of a character that crosses into another server's sector when
    /// that server has no room.
    /// </summary>
    public class EntityScannerTests
    {
        /// <summary>A character that walks into the sector of a server that is full is pushed back, not closed and handed over.</summary>
        [Fact]
        public void CharacterScanned_KeepsACharacterTheTargetServerCannotTake()
        {
            TestHost.SetupRegions();
            TestHost.Network();
            var identity = MySession.Static.Players.CreateNewIdentity("Wanderer");
            MySession.Static.Players.CreateNewPlayer(identity, new MyPlayer.PlayerId(76561198000000077), "Wanderer", true, true, true);
            // Server 2 reports a maximum of one player and already has one, so it has no free
            // slot.
            OnlineServerSync.UpdateServer(new OnlineServer { ServerID = 2, MaxPlayers = 1, Players = { new OnlinePlayer(1, "One", 11, 2) } });
            // -60 km is inside A's 100 km radius, so the character is in server 2's sector.
            var character = MyCharacter.CreateCharacter(MatrixD.CreateTranslation(new Vector3D(-60000, 0, 0)), Vector3.Zero, "Wanderer", null, null, null, identityId: identity.IdentityId);

            new EntityScanner().CharacterScanned(character);
            Assert.False(character.Closed);
        }
    }

    /// <summary>
    /// Covers the join checks and the online-player listing kept by OnlineServerSync.
    /// </summary>
    public class OnlineServerSyncTests
    {
        /// <summary>Whether players may be sent to a server: it must have reported within ten seconds, whitelist them and have a free or reserved slot.</summary>
        [Fact]
        public void CanJoin_ChecksOnlineWhitelistAndSlots()
        {
            // Server 31 is full with player 1 on it, and player 3 holds a reserved slot.
            OnlineServerSync.UpdateServer(new OnlineServer { ServerID = 31, MaxPlayers = 1, Players = { new OnlinePlayer(1, "One", 11, 31) }, ReservedSlots = { 3 } });
            OnlineServerSync.UpdateServer(new OnlineServer { ServerID = 32, EnableWhitelist = true, Whitelist = { 1 } });
            OnlineServerSync.UpdateServer(new OnlineServer { ServerID = 33 });
            // Backdating LastSeen by 11 seconds puts server 33 past the ten-second window.
            OnlineServerSync.GetOnlineServer(33).LastSeen = DateTime.UtcNow.AddSeconds(-11);

            // Player 1 is already counted on 31, so a full server still accepts them.
            Assert.True(OnlineServerSync.CanJoin(31, 1UL, out var reason));
            // The reserved slot lets player 3 in even though 31 is full.
            Assert.True(OnlineServerSync.CanJoin(31, 3UL, out reason));
            Assert.False(OnlineServerSync.CanJoin(31, 2UL, out reason));
            Assert.Equal(OnlineServerSync.FailedJoinMessage.ServerIsFull, reason);
            // One ID in the list is not whitelisted, so the whole group is refused.
            Assert.False(OnlineServerSync.CanJoin(32, new System.Collections.Generic.List<ulong> { 1, 2 }, out reason));
            Assert.Equal(OnlineServerSync.FailedJoinMessage.Whitelisted, reason);
            Assert.False(OnlineServerSync.CanJoin(33, 1UL, out reason));
            Assert.Equal(OnlineServerSync.FailedJoinMessage.ServerOffline, reason);
            // Server 34 never reported, so it is not online.
            Assert.False(OnlineServerSync.IsServerOnline(34));
            Assert.Contains(OnlineServerSync.GetAllOnlinePlayers(), p => p.PlayerName == "One");
        }
    }

    /// <summary>
    /// Lets the transfer call take a single grid wrapped in a one-item list.
    /// </summary>
    static class GridList
    {
        public static System.Collections.Generic.List<MyCubeGrid> CubeGrid(this MyCubeGrid grid) => new System.Collections.Generic.List<MyCubeGrid> { grid };
    }
}
