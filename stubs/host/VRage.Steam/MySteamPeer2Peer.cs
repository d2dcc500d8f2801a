// Stand-in for the game's VRage.Steam assembly: only MySteamPeer2Peer, which the Nexus plug-in finds
// by name ("VRage.Steam.MySteamPeer2Peer, VRage.Steam") and patches. Sent packets are recorded.
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using VRage.GameServices;

namespace VRage.Steam
{
    public class MySteamPeer2Peer
    {
        public readonly List<(ulong RemoteUser, byte[] Data)> SentPackets = new List<(ulong, byte[])>();

        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool SendPacket(ulong remoteUser, byte[] data, int byteCount, MyP2PMessageEnum msgType, int channel)
        {
            var copy = new byte[byteCount];
            System.Array.Copy(data, copy, byteCount);
            lock (SentPackets) SentPackets.Add((remoteUser, copy));
            return true;
        }
    }
}
