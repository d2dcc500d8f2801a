/*
 * Runs the spawn and gate script paths. ScriptCompiler compiles a C# file dropped into the
 * SpawnPads Scripts folder and calls BeforeSpawn on it by reflection with ref arguments. The
 * built-in GateFilterRando and Spawn.Sphere scripts are called directly and their random results
 * are checked against distance ranges. WarpConfig is checked for its direction vectors and for
 * keeping its fields through serialization.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Nexus;
using Nexus.Commands;
using Nexus.Scripts;
using Nexus.Scripts.NexusGateScripts;
using Nexus.Utilities;
using Sandbox.Game.Entities;
using Torch.Managers;
using Torch.Server;
using VRage.Game;
using VRageMath;
using Xunit;

namespace Plugin.Tests
{
    public class ScriptTests
    {
        /// <summary>A spawn script from the scripts folder is compiled with Roslyn and its BeforeSpawn run on the spawn's lists.</summary>
        [Fact]
        public void ScriptCompiler_CompilesAScriptFileAndRunsBeforeSpawn()
        {
            var config = TestHost.Init();
            config.SpawnPadDir = Path.Combine(TestHost.Dir, "SpawnPads");
            // A TorchServer with a PluginManager pointed at an empty temporary folder is assigned
            // to Main.ServerInstance before the compiler is initialized.
            var server = new TorchServer();
            var plugins = new PluginManager { PluginDir = Path.Combine(TestHost.Dir, "Plugins") };
            Directory.CreateDirectory(plugins.PluginDir);
            server.Managers.AddManager(plugins);
            Main.ServerInstance = server;
            ScriptCompiler.InitilizeScriptCompiler();
            // The Scripts folder under SpawnPadDir is not created by this test, so this write
            // relies on the compiler's initialization having made it.
            File.WriteAllText(Path.Combine(config.SpawnPadDir, "Scripts", "Drop.cs"), @"
using System.Collections.Generic; using VRage.Game; using VRageMath;
public class Drop { public void BeforeSpawn(ref List<MyObjectBuilder_CubeGrid> Grids, ref List<long> Players, ref Vector3D SpawnPos, ref bool Align, string CustomData)
{ Grids.Clear(); SpawnPos = new Vector3D(1, 2, Players.Count); Align = true; } }");

            // No file named Missing exists, so the lookup fails.
            Assert.False(ScriptCompiler.GetScript("Missing", out _));
            // The file name without .cs, which matches the class name, selects the script.
            Assert.True(ScriptCompiler.GetScript("Drop", out var script));
            var grids = new List<MyObjectBuilder_CubeGrid> { new MyObjectBuilder_CubeGrid() };
            var players = new List<long> { 5, 6 };
            var position = Vector3D.Zero;
            bool align = false;
            string data = null;
            // The first type argument is the return type and the rest match BeforeSpawn's
            // parameters in order. Each is passed by ref so the script's changes reach these
            // locals.
            Assert.True(script.InvokeMethod<bool, List<MyObjectBuilder_CubeGrid>, List<long>, Vector3D, bool, string>("BeforeSpawn", ref grids, ref players, ref position, ref align, ref data, out _));
            Assert.Empty(grids);
            // The script puts Players.Count in Z, and two players gives 2.
            Assert.Equal(new Vector3D(1, 2, 2), position);
            Assert.True(align);
            // An unknown method name reports false rather than throwing.
            Assert.False(script.InvokeMethod<bool, List<long>>("NoSuchMethod", ref players, out _));
        }

        [Fact]
        public void GateFilterRando_MovesTheTarget50To80KmAway()
        {
            var target = new Vector3D(1000, 2000, 3000);
            string response = "";
            // Empty grid and player lists are enough; the filter only moves target and accepts.
            Assert.True(new GateFilterRando().GateInput(new List<MyCubeGrid>(), new List<long>(), ref target, ref response));
            double moved = Vector3D.Distance(target, new Vector3D(1000, 2000, 3000));
            // The lower bound is reduced by 1e-6 to absorb rounding when the offset is exactly 50
            // km.
            Assert.InRange(moved, 50000 - 1e-6, 80000);
        }

        [Fact]
        public void Sphere_GivesTheGridsToThePlayerAndSpawnsOutsideTheExclusionZone()
        {
            var grid = new MyObjectBuilder_CubeGrid();
            grid.CubeBlocks.Add(new MyObjectBuilder_CubeBlock { Owner = 1 });
            var grids = new List<MyObjectBuilder_CubeGrid> { grid };
            var players = new List<long> { 42 };
            var position = Vector3D.Zero;
            bool align = false;
            // The starting owner 1 is replaced by the single player given.
            new Spawn.Sphere().BeforeSpawn(ref grids, ref players, ref position, ref align);
            Assert.Equal(42, grid.CubeBlocks[0].Owner);
            Assert.Equal(42, grid.CubeBlocks[0].BuiltBy);
            // The spawn point is random, so only its distance from the origin is checked, between
            // 120 and 250 km.
            Assert.InRange(position.Length(), 120000, 250000);
        }

        [Fact]
        public void WarpConfig_PointsFromTheGateToItsFacingPointAndSurvivesTheWire()
        {
            // Direction 1 runs from (X1,Y1,Z1) = (10,0,0) to (DX1,DY1,DZ1) = (10,5,0), giving
            // (0,5,0) and, normalized, (0,1,0).
            var warp = new WarpConfig { X1 = 10, DX1 = 10, DY1 = 5, X2 = 1, Y2 = 1, Z2 = 1, DX2 = 4, DY2 = 5, DZ2 = 1, GateMode = WarpConfig.GateModeEnum.TwoWay, ScriptName = "Rando" };
            Assert.Equal(new Vector3D(0, 1, 0), warp.GetDirectional1());
            // (4,5,1) - (1,1,1) = (3,4,0), with length 5, so the unit vector is (0.6,0.8,0).
            Assert.Equal(new Vector3D(0.6, 0.8, 0), warp.GetDirectional2());

            // A default WarpConfig rides along to show that its defaults survive the wire too.
            var copy = Utility.Deserialize<List<WarpConfig>>(Utility.Serialize(new List<WarpConfig> { warp, new WarpConfig() })).ToList();
            Assert.Equal(WarpConfig.GateModeEnum.TwoWay, copy[0].GateMode);
            // GetVector3D2 is built from X2, Y2 and Z2.
            Assert.Equal(new Vector3D(1, 1, 1), copy[0].GetVector3D2());
            Assert.Equal(WarpConfig.GateModeEnum.OneWay, copy[1].GateMode);
            Assert.Equal("p_subspace_start", copy[1].Pos1ParticleEffect);
        }
    }
}
