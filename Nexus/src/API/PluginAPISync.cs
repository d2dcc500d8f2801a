/*
 * Scans each mod assembly passed through MyScriptManager.AddAssembly for types named NexusAPI, and
 * attaches Harmony postfixes to their known methods using same-named static methods from
 * NexusServerSideAPI. It also forwards cross-server ModAPI messages from the pub/sub layer into
 * the local game. An instance does both only while IsAPIEnabled is true, and it passes the Main
 * plugin to NexusServerSideAPI. Incoming messages are filtered by sender, pause state and target
 * server before they go to MyAPIGateway.Multiplayer. Controller addon configs are read from
 * Config.ServerConfig, and CallRecievedAddonConfigs raises AddonConfigsRecieved.
 */
using System;
using System.Linq;
using System.Reflection;
using HarmonyLib;
using NLog;
using Sandbox;
using Sandbox.Game.World;
using Sandbox.ModAPI;
using VRage.Game;
using VRage.Utils;
using Nexus.PubSub;
using Nexus.Utilities;

namespace Nexus.API
{
    //Required patching and event subscription to sync with Nexus
    public class PluginAPISync
    {
        /// <summary>
        /// Raised with a null sender and null arguments, so handlers get no data from the event
        /// itself.
        /// </summary>
        public static event EventHandler ?AddonConfigsRecieved;

        static readonly Logger Log = LogManager.GetCurrentClassLogger();
        /// <summary>
        /// One Harmony instance with the id "NexusAPI", shared by every PatchMethod call.
        /// </summary>
        static readonly Harmony Patcher = new("NexusAPI");
        static Nexus.Config.Settings Config => Main.Config;

        /// <summary>
        /// Read only in the constructor, so setting it to false after an instance exists does not
        /// undo the patch or the subscription.
        /// </summary>
        public static bool IsAPIEnabled = true;

        public PluginAPISync(Main MainPlugin)
        {
            // When disabled, neither the patch nor the subscription is set up, and
            // NexusServerSideAPI.Plugin is not assigned here.
            if (!IsAPIEnabled) return;

            ApplyPluginAPIPatch();

            //Set the class properties
            NexusServerSideAPI.Plugin = MainPlugin;

            //Subscribe to the ModAPI messages
            SubscriptionRecieved.SubscribeToTopic(DataStructures.SubsriptionType.MessageType.ModAPI, SubscriptionRecieved_ModAPI);
        }

        void SubscriptionRecieved_ModAPI(PubSub.Message e)
        {
            //Ignore messages sent from this server, and any message while the game is paused
            if (e.FromServerID == Config.ServerID || MySandboxGame.IsPaused)
                return;

            // Without a multiplayer API there is nowhere to forward the message, so it is dropped.
            if (MyAPIGateway.Multiplayer is null)
                return;

            // Deserialization or forwarding errors are logged and swallowed, so one bad message
            // does not stop later ones.
            try
            {
                //Get the message
                var Message = Utility.Deserialize<NexusAPI.CrossServerMessage>(e.Data);
                // A null result is dropped. After that, a ToServerID of 0 is a broadcast: server 3
                // accepts targets 0 or 3 and ignores 5.
                if (Message is null) return;

                //Check if the message is meant for us, or is sent to all clients
                if (Message.ToServerID != 0 && Message.ToServerID != Config.ServerID) return;

                //Pass the message on to the mod's message handler
                MyAPIGateway.Multiplayer.SendMessageToServer(Message.UniqueMessageID, Message.Message);
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        void ApplyPluginAPIPatch() //Patches the ModAPI to fetch it
        {
            // The type array selects the AddAssembly overload taking (MyModContext, MyStringId,
            // Assembly). CompileSuffix takes the same parameters in the same order.
            Utilities.Patcher.SuffixPatch<MyScriptManager>("AddAssembly", [ typeof(MyModContext), typeof(MyStringId), typeof(Assembly) ], nameof(CompileSuffix));
        }

        static void CompileSuffix(MyModContext context, MyStringId myStringId, Assembly assembly)
        {
            GetNexusClass(assembly, context);
        }

        static void GetNexusClass(Assembly Mod, MyModContext context) //Adds patching to any mod that contains the NexusAPI class
        {
            // Matches on the simple type name only, in any namespace, so each matching type in the
            // mod is patched.
            var NexusAPIs = Mod.GetTypes().Where(x => x.Name == "NexusAPI");

            foreach (var NexusAPI in NexusAPIs)
            {
                Log.Warn($"Mod: {context.ModName} is running NexusModAPI!");
                ApplyPatching(NexusAPI, context.ModId);
            }
        }

        /// <summary>
        /// PatchMethod logs and skips any method it cannot find, so a mod with an older API still
        /// gets the methods it has. The bool results are ignored.
        /// </summary>
        static void ApplyPatching(Type NexusAPI, string ModID) ///Applies patches to the methods in the NexusAPI, if the methods are found.
        {
            PatchMethod(NexusAPI, "IsRunningNexus");
            PatchMethod(NexusAPI, "IsPlayerOnline");
            PatchMethod(NexusAPI, "GetSectorsObject");
            PatchMethod(NexusAPI, "GetAllOnlinePlayersObject");
            PatchMethod(NexusAPI, "GetAllOnlineServersObject");
            PatchMethod(NexusAPI, "GetAllServersObject");
            PatchMethod(NexusAPI, "GetThisServerObject");
            PatchMethod(NexusAPI, "BackupGrid");
            PatchMethod(NexusAPI, "SendMessageToServer");
            PatchMethod(NexusAPI, "SendMessageToAllServers");
            PatchMethod(NexusAPI, "GetServerIDFromPosition");
            PatchMethod(NexusAPI, "IsServerOnline");
            PatchMethod(NexusAPI, "SendChatMessageToDiscord");
            PatchMethod(NexusAPI, "SendEmbedMessageToDiscord");
            Log.Info("Mod Patching Complete for " + ModID);
        }

        static bool PatchMethod(Type NexusAPI, string MethodName)
        {
            try
            {
                // Searches public, non-public, static and instance members. If the name is
                // overloaded, GetMethod throws AmbiguousMatchException, and the catch below logs
                // it.
                var TargetInfo = NexusAPI.GetMethod(MethodName, BindingFlags.Public | BindingFlags.Instance | BindingFlags.Static | BindingFlags.NonPublic);

                if (TargetInfo is null)
                {
                    Log.Warn($"Unable to find {MethodName} in {NexusAPI.Assembly.FullName}! \n This could just mean the mod needs to be updated to latest NexusAPI.");
                    return false;
                }

                // Harmony runs the postfix after the mod's method. The postfix is the
                // NexusServerSideAPI method with the same name, so each name in ApplyPatching
                // needs a counterpart there.
                Patcher.Patch(TargetInfo, postfix: new HarmonyMethod(GetAPIMethod(MethodName)));

                return true;
            }
            catch (Exception ex)
            {
                Log.Error("Error Patching " + MethodName + " in " + NexusAPI.Assembly.FullName + "! \n " + ex.ToString());
            }

            return false;
        }

        static MethodInfo GetAPIMethod(string v)
        {
            // Only static methods are searched, because Harmony postfixes must be static.
            return typeof(NexusServerSideAPI).GetMethod(v, BindingFlags.Public | BindingFlags.Static | BindingFlags.NonPublic);
        }

        void MessageHandler(byte[] obj)
        {
        }

        public static void CallRecievedAddonConfigs() //Calls an event when Addon Configs are recieved
        {
            AddonConfigsRecieved?.Invoke(null, null);
        }

        public static bool GetControllerAddonConfig(string Name, out byte[] Data)
        {
            Data = null;

            // Returns false with Data null when no server config is loaded or it holds no addon
            // configs.
            if (Config.ServerConfig == null || Config.ServerConfig.ControllerAddonConfgis.Count == 0)
                return false;

            Log.Info($"AddonConfigs: {Config.ServerConfig.ControllerAddonConfgis.Count}");

            // Returns true only when Name is a key, with Data set to that entry's bytes.
            if (!Config.ServerConfig.ControllerAddonConfgis.TryGetValue(Name, out Data))
                return false;

            return true;
        }
    }
}
