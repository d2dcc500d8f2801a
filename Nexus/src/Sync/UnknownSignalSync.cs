/*
 * Watches container drops through a patch on the game's container drop system. ApplySignalPatch
 * attaches DropContainerSpawned as a suffix to SpawnContainerDrop, and that suffix logs each drop
 * the original method reports as successful.
 */
using NLog;
using Nexus.Utilities;
using Sandbox.Game.SessionComponents;
using Sandbox.Game.Entities.Cube;
using Nexus.PubSub;

namespace Nexus.Sync
{
    public class UnknownSignalSync
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();
        private static int ServerID = 0;
        /// <summary>
        /// Static, so the plugin instance passed to the most recently constructed object is shared
        /// across all instances.
        /// </summary>
        private static Main Plugin = null;
        public UnknownSignalSync(Main PluginInstance)
        {
            Plugin = PluginInstance;
        }
        public void InitilizeSignalSync(int ID)
        {
        }

        private void Sub_MessageRecievedEvent(Message e)
        {
            if (e.FromServerID == ServerID)
                return;
        }
        private void ApplySignalPatch()
        {
            Patcher.SuffixPatch<MySessionComponentContainerDropSystem>("SpawnContainerDrop", "DropContainerSpawned");
        }


        /// <summary>
        /// Parameter type for the patch, with fields for the player, timer, competitive flag and
        /// container.
        /// </summary>
        private class MyPlayerContainerData
        {
            public long PlayerId;
            public int Timer;
            public bool Active;
            public bool Competetive;
            public MyTerminalBlock Container;
            public long ContainerId;

            public MyPlayerContainerData(long playerId, int timer, bool active, bool competetive, long cargoId)
            {
                PlayerId = playerId;
                Timer = timer;
                Active = active;
                Competetive = competetive;
                ContainerId = cargoId;
            }
        }
        /// <summary>
        /// Following the Harmony convention, __result receives the patched method's return value. A
        /// drop is logged only when that value is true.
        /// </summary>
        private static void DropContainerSpawned(ref bool __result, MyPlayerContainerData playerData)
        {
            if (__result)
            {
                Log.Warn("Container Spawned! Competitive?:" + playerData.Competetive + " ID:" + playerData.ContainerId + " " + playerData.PlayerId);
            }
        }

    }
}
