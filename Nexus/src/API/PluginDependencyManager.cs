using NLog;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Torch.API.Plugins;
using Torch.Managers;
using VRage.Game;

namespace Nexus.API
{
    /// <summary>
    /// Finds optional plug-ins that Nexus hands work to. A grid backup plug-in is one whose class
    /// has a public method BackupGrids(List&lt;MyObjectBuilder_CubeGrid&gt;, long); grids leaving
    /// this server are passed to it.
    /// </summary>
    public static class PluginDependencyManager
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();
        private static object GridBackupPlugin;
        private static MethodInfo GridBackupMethod;

        public static void InitPluginDependencyManager(PluginManager Plugins)
        {
            GridBackupPlugin = null;
            GridBackupMethod = null;
            if (Plugins == null)
                return;

            foreach (ITorchPlugin Plugin in Plugins.Plugins.Values)
            {
                var Method = Plugin.GetType().GetMethod("BackupGrids", BindingFlags.Public | BindingFlags.Instance, null, new Type[] { typeof(List<MyObjectBuilder_CubeGrid>), typeof(long) }, null);
                if (Method == null)
                    continue;

                GridBackupPlugin = Plugin;
                GridBackupMethod = Method;
                Log.Info($"Grid backups go to plugin {Plugin.Name}.");
                return;
            }
        }

        /// <summary>
        /// Does nothing without a backup plug-in; its errors are logged, not thrown.
        /// </summary>
        public static void GridBackupInvoke(List<MyObjectBuilder_CubeGrid> Grids, long OwnerIdentityID)
        {
            if (GridBackupMethod == null)
                return;
            try
            {
                GridBackupMethod.Invoke(GridBackupPlugin, new object[] { Grids, OwnerIdentityID });
            }
            catch (Exception e)
            {
                Log.Error(e, "Grid backup failed!");
            }
        }
    }
}
