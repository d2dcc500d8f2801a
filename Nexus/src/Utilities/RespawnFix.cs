/*
 * Hooks the Steam peer-to-peer send method with a prefix that lets a packet through only when its
 * recipient is a known network client, and offers an admin chat command that flips a static Enable
 * flag. The hook is installed when a RespawnFix instance is constructed, through the shared patch
 * context in Patcher. The Steam type and the network writer fields are looked up by reflection
 * when the class is first used.
 */
using Sandbox.Engine.Networking;
using Sandbox.Game.World;
using System;
using System.Collections.Concurrent;
using System.Reflection;
using System.Text;
using VRage.Game.ModAPI;
using VRage.GameServices;
using Torch.Commands;
using Torch.Commands.Permissions;
using Sandbox.Game.Multiplayer;

namespace Nexus.Utilities
{
    public class RespawnFix
    {
        private static readonly NLog.Logger Log = NLog.LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Resolved by name; Type.GetType returns null if that assembly is not loaded, and the
        /// constructor then throws when it calls GetMethod.
        /// </summary>
        public static readonly Type MySteamPeer2Peer = Type.GetType("VRage.Steam.MySteamPeer2Peer, VRage.Steam");
        private static FieldInfo PacketsToSend = typeof(MyNetworkWriter).GetField("m_packetsToSend", BindingFlags.Static | BindingFlags.NonPublic);
        private static FieldInfo PacketsTmp = typeof(MyNetworkWriter).GetField("m_packetsTmp");

        /// <summary>
        /// Read by SendPacket together with a stack-trace check for SetPlayerDead; flipped by the
        /// ptoggle command.
        /// </summary>
        public static bool Enable = false;

        public RespawnFix()
        {
            var echo = MySteamPeer2Peer.GetMethod("SendPacket", BindingFlags.Public | BindingFlags.Instance);
            // The patch manager binds prefix parameters to the target's arguments by name, so the
            // prefix's parameter names must match SendPacket's.
            Patcher.ctx.GetPattern(echo).Prefixes.Add(Method(nameof(SendSteamPack)));
        }

        private static MethodInfo Method(string v) =>
            typeof(RespawnFix).GetMethod(v, BindingFlags.Public | BindingFlags.Static | BindingFlags.NonPublic);

        private static void SendPacket(MyNetworkWriter.MyPacketDescriptor packet)
        {
            var trace = Environment.StackTrace;
            if (Enable && trace.Contains("SetPlayerDead"))
            {
                var _packetsToSend = ((ConcurrentQueue<MyNetworkWriter.MyPacketDescriptor>)PacketsToSend.GetValue(null));
                var recipiants = new StringBuilder();
                foreach (var r in packet.Recipients)
                    recipiants.Append(r.Value);
            }
        }

        /// <summary>
        /// The Sync.Clients lookup decides the outcome: packets for a Steam user with no connected
        /// client are dropped, and all others go through unchanged.
        /// </summary>
        private static bool SendSteamPack(ulong remoteUser, byte[] data, int byteCount, MyP2PMessageEnum msgType, int channel)
        {
            if (!Sandbox.Game.Multiplayer.Sync.Clients.TryGetClient(remoteUser, out MyNetworkClient client))
            {
                return false; //Harmony skip original
            }
            else
                return true;
        }
    }

    [Category("nexus")]
    public class PacketTracerCommands : CommandModule
    {
        [Command("ptoggle", "Toggles Packet Tracing")]
        [Permission(MyPromoteLevel.Admin)]
        public void TogglePacketTracing()
        {
            // Only the Enable flag changes; the reply reports its new state.
            RespawnFix.Enable = !RespawnFix.Enable;

            if (RespawnFix.Enable)
            {
                Context.Respond("Packet1 tracing is now Enabled");
            }
            else
            {
                Context.Respond("Packet1 tracing is now Disabled");
            }
        }
    }
}
