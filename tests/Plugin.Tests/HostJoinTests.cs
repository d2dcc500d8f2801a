using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Nexus.Config;
using Nexus.Utilities;
using Sandbox.Engine.Multiplayer;
using Sandbox.Game.World;
using Torch.Managers.PatchManager;
using VRage.Game.ModAPI;
using VRage.Network;
using Xunit;

namespace Plugin.Tests
{
    public class HostJoinTests
    {
        [Fact]
        public void SharedPersistent_CreatesSavesOnChangeAndFallsBackOnABrokenFile()
        {
            var path = Path.Combine(TestHost.Dir, "persist", "NexusSync.cfg");
            var created = SharedPersistent<Settings>.Load(path, true);
            Assert.True(File.Exists(path));
            Assert.Equal(10, created.Data.ServerID);

            created.Data.ServerID = 7;
            created.Data.ServerConfig = new Nexus.Sync.ServerConfigs();
            var loaded = SharedPersistent<Settings>.Load(path);
            Assert.Equal(7, loaded.Data.ServerID);
            Assert.Null(loaded.Data.ServerConfig);

            File.WriteAllText(path, "<Settings><ServerID>");
            Assert.Equal(10, SharedPersistent<Settings>.Load(path).Data.ServerID);
            Assert.Equal(10, SharedPersistent<Settings>.Load(Path.Combine(TestHost.Dir, "persist", "none.cfg"), false).Data.ServerID);
            Assert.False(File.Exists(Path.Combine(TestHost.Dir, "persist", "none.cfg")));
        }

        static readonly List<string> Calls = new List<string>();

        static void Promoted(ulong steamId, MyPromoteLevel level) => Calls.Add($"{steamId}:{level}");

        static bool SkipSet(ulong steamId) => steamId != 13;

        /// <summary>Patches are registered on the host's context by name and take once the host commits it.</summary>
        [Fact]
        public void Patcher_RegistersPrefixesAndSuffixesTheHostApplies()
        {
            TestHost.Init();
            var manager = new PatchManager();
            Patcher.InitilizePatcherContext(manager.AcquireContext());
            int total = Patcher.totalPatches, ok = Patcher.successfulPatches;

            var target = Patcher.SuffixPatch<MySession>("OnPromoteLevelSet", new[] { typeof(ulong), typeof(MyPromoteLevel) }, nameof(Promoted));
            Assert.Equal("OnPromoteLevelSet", target.Name);
            Assert.NotNull(Patcher.PrePatch<MySession>("SetUserPromoteLevel", nameof(SkipSet)));
            Assert.Null(Patcher.PrePatch<MySession>("NoSuchMethod", nameof(SkipSet)));
            Assert.Null(Patcher.GetMethod<MySession>("OnPromoteLevelSet", new[] { typeof(string) }));
            Assert.Equal((total + 3, ok + 2), (Patcher.totalPatches, Patcher.successfulPatches));
            Assert.Equal(2, manager.Commit());

            MySession.Static.SetUserPromoteLevel(12, MyPromoteLevel.Admin);
            MySession.Static.SetUserPromoteLevel(13, MyPromoteLevel.Admin);
            Assert.Equal(new[] { "12:Admin" }, Calls);
            Assert.True(MySession.Static.IsUserAdmin(12));
            Assert.False(MySession.Static.IsUserAdmin(13));
        }

        static void ClientEvent(long a, string b) { }

        [Fact]
        public void Events_RaiseTheFoundMethodToItsTarget()
        {
            TestHost.Init();
            var method = typeof(HostJoinTests).GetMethod(nameof(ClientEvent), System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static);
            Events.RaiseStaticEvent(method, 5L, "x", Target: new EndpointId(77));
            var raised = MyMultiplayer.ReplicationLayer.RaisedEvents.Last();
            Assert.Equal(method, raised.Event.Method);
            Assert.Equal(new object[] { 5L, "x" }, raised.Arguments);
            Assert.Equal(77UL, raised.Target.Value);
        }
    }
}
