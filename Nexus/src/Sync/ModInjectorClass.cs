using System.Collections.Generic;
using System.Linq;
using Torch.Mod;
using VRage.Game;

namespace Nexus.Sync
{
    /// <summary>
    /// Builds the mod list of a merged sandbox from this server's own mods.
    /// </summary>
    public static class ModInjectorClass
    {
        /// <summary>
        /// This server's mods, each once (local mods, which have no published id, by name), plus the host's client mod, which carries the join-server
        /// and dialog messages the plug-in sends to players.
        /// </summary>
        public static List<MyObjectBuilder_Checkpoint.ModItem> AddRequiredMods(List<MyObjectBuilder_Checkpoint.ModItem> LocalMods)
        {
            var Mods = (LocalMods ?? new List<MyObjectBuilder_Checkpoint.ModItem>()).GroupBy(x => x.PublishedFileId != 0 ? x.PublishedFileId.ToString() : x.Name).Select(x => x.First()).ToList();

            if (!Mods.Any(x => x.PublishedFileId == TorchModCore.MOD_ID))
                Mods.Add(new MyObjectBuilder_Checkpoint.ModItem(TorchModCore.MOD_ID, Main.UGCServiceType.ToString()));

            return Mods;
        }
    }
}
