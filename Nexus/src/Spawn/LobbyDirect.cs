/*
 * Sends every listed player to one fixed server address and then empties the list. When
 * NexusDirect is set, the address must match a registered server for a direct transfer; otherwise
 * each client gets a join message for that address. Zero IDs are skipped.
 */
using Torch.Mod;
using Torch.Mod.Messages;
using System.Collections.Generic;
using System.Linq;
using Nexus;
using Nexus.BoundarySystem;

namespace Spawn;

public class LobbyDirect
{
    bool NexusDirect = true;
    string IP = "203.0.113.54:27033"; // IP of your Lobby-Server

    public void LobbySpawn(ref List<ulong>ContainedPlayers, string CustomData = null)
    {

        if (NexusDirect)
        {
            // The match needs IP and the address plus port to be identical strings.
            var TargetNexusServer = RegionHandler.Servers.FirstOrDefault(x => string.Equals(x.IPAddress + ":" + x.Port, IP));
            if (TargetNexusServer == null)
            {
                // With no matching server nobody is moved, and the list keeps its entries.
                return;
            }
            foreach (var SteamID in ContainedPlayers)
            {
                if (SteamID == 0)
                {
                    continue;
                }
                PlayerTransport.SendPlayerTo(SteamID, TargetNexusServer);
            }
        }
        else
        {
            foreach (var SteamID in ContainedPlayers)
            {
                if (SteamID == 0)
                {
                    continue;
                }
                ModCommunication.SendMessageTo(new JoinServerMessage(IP), SteamID);
            }
        }
        ContainedPlayers.Clear();
    }
}
