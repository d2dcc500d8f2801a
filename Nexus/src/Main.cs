/*
 * Plugin entry point for a Torch dedicated server. Init loads the shared settings, hooks session
 * state changes, opens the outbound publisher and inbound subscriber links to the controller,
 * hands the patch context over, starts components, then begins receiving. SessionChanged drives
 * the rest: on Loaded it sets ServerRunning, sets up plugin dependencies and initializes
 * components, the command queue and sector info; on Unloaded it closes the network. Update runs
 * the components' periodic work once every 61 frames. Most state is static, so other classes reach
 * config, sockets and the session through Main.
 */
using NetMQ;
using NLog;
using Nexus.API;
using System;
using NLog.Config;
using System.IO;
using System.Linq;
using System.Reflection;
using Torch.Server;
using Torch.API;
using Nexus.UI;
using System.Windows.Controls;
using Torch.Managers.PatchManager;
using Torch.Managers;
using Torch.API.Managers;
using Torch.API.Session;
using Torch.Session;
using Nexus.Sync;
using Nexus.Utilities;
using Nexus.DataStructures;
using NetMQ.Sockets;
using Sandbox.ModAPI;
using Nexus.Config;
using System.Diagnostics;
using Torch.Utils;
using Torch.API.Plugins;
using VRage.Collections;
using Nexus.PubSub;
using System.Windows.Threading;
using Nexus.Scripts;
using System.Text.RegularExpressions;
using Sandbox.Game.Multiplayer;
using System.Collections.Concurrent;

namespace Nexus
{
    public class Main : TorchPluginBase, IWpfPlugin
    {
        /// <summary>
        /// Loaded once in Init; until then Config evaluates to null, so reading Main.Config members
        /// before Init throws.
        /// </summary>
        public static SharedPersistent<Settings> _config;
        public static Settings Config => _config?.Data;
        private static readonly Logger Log = LogManager.GetLogger("Nexus");
        public static UserControlInterface wpfControl;
        public static Version PluginVersion { get; private set; }

        //Command Sync Stuff
        public static TorchServer ServerInstance;
        /// <summary>
        /// Assigned by the UserControlInterface constructor, so it stays null until the WPF control
        /// is first created through GetControl.
        /// </summary>
        public static Dispatcher UIThread;
        public static bool ServerRunning { get; set; } = false;

        /// <summary>
        /// Creates the control lazily on the first request and returns that same instance on every
        /// later call.
        /// </summary>
        public UserControl GetControl() => wpfControl ?? (wpfControl = new UserControlInterface());

        /// <summary>
        /// Counts Update calls between runs of the components' periodic work.
        /// </summary>
        private int Frame = 0;
        public static Version MinControllerVer = new Version("2.5.05");

        //Patch Manager
        private PatchContext _context { get; set; }
        //API
        public PluginAPISync ModAPI { get; set; }
        public static string PluginStorageDir { get; private set; }
        public static SubscriptionRecieved Subscriber { get; private set; }
        public static Sockets Socket { get; private set; }
        private PatchManager _pm;

        //Torch Session
        public static ITorchSession CurrentSession { get; set; }
        public static ITorchBase TorchInstance;
        public static UGCServiceType UGCServiceType { get; private set; }

        public override void Init(ITorchBase torch)
        {
            TorchInstance = Torch;
            // Removes every letter, space and hyphen before parsing, e.g. "2.1.3-dev" becomes
            // "2.1.3"; Version.Parse throws if what is left is not a valid version.
            PluginVersion = System.Version.Parse(Regex.Replace(Version, "[A-Za-z -]", "")); //Strips out "-dev" from the end of a verison.
            UGCServiceType = TorchInstance.Config.UgcServiceType;

            PluginStorageDir = StoragePath;
            Log.Warn("Initilizing Nexus " + UGCServiceType.ToString());
            var ConfigPath = Path.Combine(PluginStorageDir, "NexusSync.cfg");
            // Must come before anything below reads Config: the sector-wipe warning, the socket
            // address, ports and server ID all come from it.
            _config = SharedPersistent<Settings>.Load(ConfigPath, true);

            ServerInstance = (TorchServer)torch;
            var PluginManager = Torch.Managers.GetManager<PluginManager>();

            _pm = torch.Managers.GetManager<PatchManager>();
            // This context is passed to Patcher further down, so patches registered later go
            // through it.
            _context = _pm.AcquireContext();

            var Manager = Torch.Managers.GetManager<TorchSessionManager>();

            if (Manager != null)
            {
                // Session lifecycle work, such as component init on Loaded and network teardown on
                // Unloaded, only happens through this handler.
                Manager.SessionStateChanged += SessionChanged;
            }

            if (Config.WipeGridsInIncorrectSectorsOnStartup)
            {
                Log.Error("YOU ARE WIPING ALL GRIDS ON SERVER STARTUP THAT ARE NOT IN THE CORRECT SECTOR!");
            }

            //Initilze NetMQ CLient Connection
            Subscriber = new SubscriptionRecieved();
            // The publisher starts its own background task in the constructor; anything published
            // before it connects waits in the static queue.
            Socket = new Sockets($"{Config.ControllerIP}:{Config.PublisherPort}", Config.ServerID);

            // Order matters: the patch context is handed over before components start and patches
            // are initialized, and the subscriber socket created above must exist before
            // StartRecieving adds it to the poller.
            Utilities.Patcher.InitilizePatcherContext(_context);
            ScriptCompiler.InitilizeScriptCompiler();
            this.ModAPI = new PluginAPISync(this);
            ComponentBase.StartNexusComponents();
            ComponentBase.InitilizeAllPatches();
            SubscriptionRecieved.StartRecieving();
        }

        /// <summary>
        /// CurrentSession is overwritten on every state change, including Unloading and Unloaded;
        /// any state other than Loaded leaves ServerRunning false.
        /// </summary>
        private void SessionChanged(ITorchSession session, TorchSessionState state)
        {
            CurrentSession = session;
            switch (state)
            {
            case TorchSessionState.Loaded:
            {
                ServerRunning = true;

                // Uses the session's plugin manager rather than the one looked up in Init.
                var PluginManager = Torch.CurrentSession.Managers.GetManager<Torch.Managers.PluginManager>();
                PluginDependencyManager.InitPluginDependencyManager(PluginManager);

                ServerLoaded(session);
                break;
            }
            case TorchSessionState.Unloading:
            {
                ServerRunning = false;
                break;
            }
            case TorchSessionState.Unloaded:
            {
                DisposeSystems();
                ServerRunning = false;
                Log.Error("Fully unloaded the server (This is not an error)!");
                break;
            }
            default:
            {
                ServerRunning = false;
                break;
            }
            }
        }

        /// <summary>
        /// Runs only after a session reports Loaded and the plugin dependency manager has been set
        /// up.
        /// </summary>
        private void ServerLoaded(ITorchSession session)
        {
            ComponentBase.InitilizeAllComponents();
            CommandSync.InitilizeCommandQueue();
            var ProvideSectorInfo = new SectorInfoProvider();
        }

        public static void DisposeSystems()
        {
            CloseNetwork();
        }

        //Manually update.
        public override void Update()
        {
            // With Frame starting at 0, the first 60 calls only count up to 60 and the 61st runs
            // UpdateAll60 and resets, so components update once every 61 frames.
            if (Frame >= 60)
            {
                ComponentBase.UpdateAll60();
                Frame = 0;
            }
            else
            {
                Frame++;
            }
        }

        /// <summary>
        /// Stops the publisher loop, disposes the subscriber, closes components, then cleans up
        /// NetMQ without blocking. All steps share one try, so if one throws the later ones are
        /// skipped and the error is only logged.
        /// </summary>
        private static void CloseNetwork()
        {
            try
            {
                Log.Warn("Stopping Nexus Network Communications!");
                Socket.Dispose();
                Subscriber.Dispose();
                ComponentBase.CloseAllComponents();
                NetMQConfig.Cleanup(false);
            }
            catch (Exception e)
            {
                Log.Error(e);
            }
        }

        public static void KillServer()
        {
            try { 
            Log.Warn("Force-Killing Server!");
            CloseNetwork();
            // Relaunches the same entry executable with the current Torch config rendered as its
            // arguments, after setting WaitForPID to this process and TempAutostart on. If
            // CurrentSession is null or any step throws, the error is logged as fatal and the
            // process is not killed.
            var RestartCMD =  Assembly.GetEntryAssembly().Location;
            var tempCfg = (TorchConfig)CurrentSession.Torch.Config;
            var currentProcess = Process.GetCurrentProcess();
            tempCfg.WaitForPID = currentProcess.Id.ToString();
            tempCfg.TempAutostart = true;
            Process.Start(RestartCMD, tempCfg.ToString());

            Log.Info("Killing current Process!");

            // The network was closed first because Kill ends the process without running any
            // disposal.
            currentProcess.Kill();
            }catch (Exception e)
            {
                Log.Fatal(e);
            }
        }
    }
}
