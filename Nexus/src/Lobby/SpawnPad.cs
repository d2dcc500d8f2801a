using Nexus.BoundarySystem;
using Nexus.DataStructures;
using Nexus.Scripts;
using Nexus.Sync;
using Sandbox.Game;
using Sandbox.Game.Entities.Character;
using Sandbox.Game.World;
using SpaceEngineers.Game.Entities.Blocks;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using VRage.Game;
using VRage.Game.Entity;

namespace Nexus.Lobby
{
    public partial class SpawnPads
    {
        /// <summary>
        /// Button panels of the SpawnPadSingle type become spawn pads when they enter the world.
        /// </summary>
        private static void MyEntities_OnEntityAdd(MyEntity Entity)
        {
            if (Entity is MyButtonPanel Panel && Panel.BlockDefinition?.Id.SubtypeId == spawnpadHash)
                lock (registeredPads)
                    registeredPads[Panel.EntityId] = new SpawnPad(Panel);
        }

        private static void MyEntities_OnEntityDelete(MyEntity Entity)
        {
            if (Entity is MyButtonPanel)
                lock (registeredPads)
                    registeredPads.Remove(Entity.EntityId);
        }

        /// <summary>
        /// A player waiting for a pad's countdown.
        /// </summary>
        public class SpawnTimer
        {
            public SpawnPad targetPad;
            public ulong playerSteamID;
            public long playerID;
            public int countdown;
        }

        /// <summary>
        /// A spawn pad reads its settings from the panel's custom data, one "Key:Value" per line:
        /// Name (shown to players), Server (target server ID), Script (a script in the spawn pad
        /// script folder with a BeforeSpawn method) and optionally Ship (an .sbc file in the spawn
        /// pad folder).
        /// </summary>
        public class SpawnPad
        {
            private readonly MyButtonPanel Panel;

            public SpawnPad(MyButtonPanel Panel)
            {
                this.Panel = Panel;
            }

            public string name => Get("Name") ?? "Spawn Pad";

            private string Get(string Key)
            {
                foreach (var Line in (Panel.CustomData ?? "").Split('\n'))
                {
                    int Split = Line.IndexOf(':');
                    if (Split > 0 && Line.Substring(0, Split).Trim().Equals(Key, StringComparison.OrdinalIgnoreCase))
                        return Line.Substring(Split + 1).Trim();
                }
                return null;
            }

            private Server GetTarget() => int.TryParse(Get("Server"), out int ID) ? RegionHandler.GetServer(ID) : null;

            /// <summary>
            /// Needs a known target server that the player can join and a script name; the player is
            /// told why otherwise.
            /// </summary>
            public bool CanSpawn(ulong SteamID, long PlayerID)
            {
                var Target = GetTarget();
                string Problem = null;
                if (Target == null || string.IsNullOrEmpty(Get("Script")))
                    Problem = "This spawn pad is not set up!";
                else if (!OnlineServerSync.CanJoin(Target.ServerID, SteamID, out var Reason))
                    Problem = Reason == OnlineServerSync.FailedJoinMessage.ServerIsFull ? $"{Target.Name} is full!" : Reason == OnlineServerSync.FailedJoinMessage.Whitelisted ? $"{Target.Name} is whitelisted!" : $"{Target.Name} is offline!";

                if (Problem == null)
                    return true;
                MyVisualScriptLogicProvider.ShowNotification(Problem, 2000, "Red", PlayerID);
                return false;
            }

            /// <summary>
            /// Sends the player's character with the pad's script and ship to the target server.
            /// </summary>
            public void Spawn(ulong SteamID, long PlayerID)
            {
                var Target = GetTarget();
                var Identity = MySession.Static.Players.TryGetIdentity(PlayerID);
                if (Target == null || Identity == null || !ScriptCompiler.GetScript(Get("Script"), out NexusScript Script))
                {
                    MyVisualScriptLogicProvider.ShowNotification("Spawning failed!", 2000, "Red", PlayerID);
                    return;
                }

                SpawnShip Ship = null;
                string ShipFile = Get("Ship");
                if (!string.IsNullOrEmpty(ShipFile))
                    Ship = SpawnShip.Load(Path.Combine(Main.Config.SpawnPadDir, ShipFile));

                var Builder = Identity.Character?.GetObjectBuilder() as MyObjectBuilder_Character;
                if (Builder != null)
                    Builder.EntityId = 0;
                var Player = new PlayerItem(Identity.DisplayName, SteamID, PlayerID, Builder, Identity.Character?.PositionComp.GetPosition() ?? default);

                SpawnSystem.SendSpawnRequest(Target, Script, Ship, new List<PlayerItem>() { Player });
            }
        }
    }
}
