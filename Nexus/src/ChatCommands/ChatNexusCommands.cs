/*
 * Handles the in-game "nexus" chat commands for a multi-server setup. Sector commands read the
 * sector tree in RegionHandler, and with a flag they push GPS markers to the caller through
 * GpsSync. Player commands combine the cross-server online list from OnlineServerSync with local
 * faction data from MySession. Transfer commands hand a player or everyone to PlayerTransport.
 * Faction-chat commands build a FactionChatMessage and let it publish itself. Replies go back
 * through Context.Respond, or as a Torch mod dialog when the caller is an in-game player.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Nexus.BoundarySystem;
using Nexus.Commands;
using Nexus.Config;
using Nexus.Lobby;
using Nexus.Sync;
using NLog;
using Sandbox.Game.SessionComponents;
using Sandbox.Game.World;
using Sandbox.ModAPI;
using Torch.Commands;
using Torch.Commands.Permissions;
using Torch.Mod.Messages;
using Torch.Mod;
using VRage.Game;
using VRage.Game.ModAPI;
using VRageMath;
using System.Threading;


namespace Nexus.ChatCommands
{
    [Category("nexus")]
    public class ChatNexusCommands : CommandModule
    {
        private static readonly Logger Log = LogManager.GetLogger("NexusChat");
        /// <summary>
        /// Reads Main.Config on every access, so a command always sees whatever settings object
        /// Main currently holds.
        /// </summary>
        private static Settings Config => Main.Config;
        /// <summary>
        /// Casts the hosting plugin to Main; this throws if the module is registered by a different
        /// plugin type.
        /// </summary>
        private Main Plugin => (Main)Context.Plugin;

        /// <summary>
        /// Builds one reply listing every sector except plain space types, and can also send one
        /// GPS marker per listed sector to the caller.
        /// </summary>
        [Command("getsectors", "Lists all sectors in the current world")]
        [Permission(MyPromoteLevel.None)]
        public void GetSectors(bool AddGps = false)
        {
            // Every sector command here does nothing unless this server is SyncedSectored.
            if (Config.ServerType != Server.ServerType.SyncedSectored)
                return;

            // GPS markers are refused on the lobby server; the command replies and returns without
            // listing any sectors.
            if (ServerInitilizer.IsLobbyServer && AddGps) {
                AddGps = false;
                Context.Respond("Cannot send GPS markers in lobby!");
                return;
            }

            StringBuilder sb = new StringBuilder();
            foreach (var sector in RegionHandler.Sectors)
            {
                // Space and GeneralSpaceSector nodes are skipped for both the text list and the
                // GPS markers.
                if (sector.Data.SectorType == SectorTypes.Space || sector.Data.SectorType == SectorTypes.GeneralSpaceSector)
                    continue;

                // Each kept sector adds one line of the form "Name - CustomDescription".
                var message = $"{sector.Data.Name} - {sector.Data.CustomDescription}";
                sb.AppendLine(message);

                if (AddGps)
                {
                    var nameDisplay = $"{sector.Data.Name} - (R:{sector.Data.Radius}km)";
                    StringBuilder GPSDescription = new StringBuilder();
                    GPSDescription.AppendLine($"Parent Sector: {sector.Parent.Data.Name}");
                    // Child names are appended with a leading space, so children A and B give "Sub
                    // Sectors: A B", and a leaf gives "Sub Sectors:".
                    string ChildNodes = $"Sub Sectors:";
                    foreach (var child in sector.Children)
                    {
                        ChildNodes += $" {child.Data.Name}";
                    }
                    GPSDescription.AppendLine(ChildNodes);

                    GPSDescription.AppendLine();

                    GPSDescription.AppendLine("Description: " + sector.Data.CustomDescription);
                    // The marker sits at the sector centre and goes only to the calling player's
                    // identity.
                    GpsSync.SendGps(sector.Data.GetCenter(), nameDisplay, GPSDescription.ToString(), Context.Player.IdentityId);
                }
                    
            }

            // Everything is sent as one reply; if no sector qualifies, the reply is empty.
            Context.Respond(sb.ToString());
        }

        [Command("getsector", "Gets your current sector")]
        [Permission(MyPromoteLevel.None)]
        public void GetSector(bool AddGps = false)
        {
            if (Config.ServerType != Server.ServerType.SyncedSectored)
                return;

            // Maps the player's position to sector data, then searches the tree for the node
            // holding equal data, so the parent and child links are available below.
            var currentSector = RegionHandler.Sectors.FindTreeNode(x => x.Data.Equals(RegionHandler.GetSector(Context.Player.GetPosition())));
            string message = $"You are in: {currentSector.Data.Name}";
            Context.Respond(message);

            // Unlike getsectors, only the Space type is excluded here, so a GeneralSpaceSector can
            // still get a marker.
            if (currentSector.Data.SectorType != SectorTypes.Space)
            { 
                if (AddGps)
                {
                    var nameDisplay = $"{currentSector.Data.Name} - (R:{currentSector.Data.Radius}km)";
                    StringBuilder GPSDescription = new StringBuilder();
                    GPSDescription.AppendLine($"Parent Sector: {currentSector.Parent.Data.Name}");
                    string ChildNodes = $"Sub Sectors:";
                    foreach (var child in currentSector.Children)
                    {
                        ChildNodes += $" {child.Data.Name}";
                    }
                    GPSDescription.AppendLine(ChildNodes);

                    GPSDescription.AppendLine("");

                    GPSDescription.Append("Description: " + currentSector.Data.CustomDescription);
                    GpsSync.SendGps(currentSector.Data.GetCenter(), nameDisplay, GPSDescription.ToString(), Context.Player.IdentityId);
                }
            }
        }

        [Command("lobby", "Sends you to the lobby")]
        [Permission(MyPromoteLevel.None)]
        public void GotoLobby(string cancel = "")
        {
            // Transfers only when the lobby sector's server ID appears among the servers
            // OnlineServerSync reports as online; otherwise the player just gets a message.
            if (OnlineServerSync.OnlineServers.Any(x => x.ServerID == RegionHandler.LobbySector.ServerID))
            {
                PlayerTransport.SendPlayerTo(Context.Player.SteamUserId, RegionHandler.LobbySector);
                Context.Respond("Sending you to lobby! Do: [!nexus lobby cancel] to cancel your request");
            }
            else
            {
                Context.Respond("Lobby is currently Offline!");
            }
            
        }

        [Command("players", "Lists all online players")]
        [Permission(MyPromoteLevel.None)]
        public void ListPlayers()
        {
            StringBuilder onlinePlayers = new StringBuilder();
            // Iterates players online on every synced server, not only this one, but looks their
            // factions up in this server's session.
            foreach(var player in OnlineServerSync.GetAllOnlinePlayers())
            {
                var faction = MySession.Static.Factions.GetPlayerFaction(player.IdentityID);
                if(faction != null)
                {
                    // A faction member is shown as "[TAG]:Name", and a player without a faction as
                    // "[]:Name".
                    onlinePlayers.AppendLine($"[{faction.Tag}]:{player.PlayerName}");
                    continue;
                }

                onlinePlayers.AppendLine($"[]:{player.PlayerName}");
            }

            // A console caller has no Player, so it gets plain text; an in-game caller gets a
            // dialog window instead.
            if(Context.Player == null)
                Context.Respond(onlinePlayers.ToString());
            else
            {
                // The dialog is sent only when a real Steam ID (above zero) is available to
                // address it.
                if (Context?.Player?.SteamUserId > 0)
                    Torch.Mod.ModCommunication.SendMessageTo(new DialogMessage("List of Online Players", null, onlinePlayers.ToString()), Context.Player.SteamUserId);
            }
        }

        [Command("players faction", "Lists all faction members online")]
        [Permission(MyPromoteLevel.None)]
        public void ListFactionMembers()
        {
            if (Context.Player == null)
                return;

            // The caller's own faction defines the filter; players outside it are skipped below.
            var faction = MySession.Static.Factions.GetPlayerFaction(Context.Player.IdentityId);
            if(faction == null)
            {
                Context.Respond("Your are not in a faction!");
                return;
            }

            StringBuilder onlinePlayers = new StringBuilder();
            foreach (var player in OnlineServerSync.GetAllOnlinePlayers())
            {
                if (!faction.IsMember(player.IdentityID))
                    continue;

                // The IsMember check above ensures this dictionary lookup finds the identity.
                var member = faction.Members[player.IdentityID];
                    
                // Founder is tested before Leader, so a founder who is also a leader is listed as
                // Founder.
                if (member.IsFounder)
                    onlinePlayers.AppendLine($"[Founder]:{player.PlayerName}");
                else if(member.IsLeader)
                    onlinePlayers.AppendLine($"[Leader]:{player.PlayerName}");
                else
                    onlinePlayers.AppendLine($"[Member]:{player.PlayerName}");

            }

            if (Context.Player == null)
                Context.Respond(onlinePlayers.ToString());
            else
            {
                if (Context?.Player?.SteamUserId > 0)
                    Torch.Mod.ModCommunication.SendMessageTo(new DialogMessage("List of Online Faction Members", null, onlinePlayers.ToString()), Context.Player.SteamUserId);
            }

        }

        [Command("ver", "Gets the nexus version")]
        [Permission(MyPromoteLevel.None)]
        public void GetVersion()
        {
            StringBuilder sb = new StringBuilder();
            sb.AppendLine("Nexus " + Plugin.Version);
            sb.AppendLine("Author: Garrerio");

            Context.Respond(sb.ToString());
        }

        [Command("switch", "Switch your server to the designated serverID")]
        [Permission(MyPromoteLevel.Admin)]
        public void Switch(int serverID)
        {
            // ID 0 and console callers are ignored silently, because the transfer needs the
            // caller's Steam ID.
            if(serverID == 0 || Context.Player == null)
                return;

            Server server = RegionHandler.GetServer(serverID);

            // An unknown server ID also returns without any reply.
            if (server == null)
                return;

            PlayerTransport.SendPlayerTo(Context.Player.SteamUserId, server);
        }

        [Command("switchall", "Transfers all online players to target serverID")]
        [Permission(MyPromoteLevel.Admin)]
        public void SwitchAll(int serverID, bool saveLocation = false)
        {
            // The in-game-caller check applies here too, even though the transfer covers all
            // players.
            if(serverID == 0 || Context.Player == null)
                return;

            Server server = RegionHandler.GetServer(serverID);

            if (server == null)
                return;

            // Passes the numeric ID rather than the looked-up Server; the lookup above only checks
            // that the ID exists. saveLocation is forwarded unchanged.
            PlayerTransport.SendAllPlayers(serverID, saveLocation);
        }

        [Command("identity", "Transfers all online players to target serverID")]
        [Permission(MyPromoteLevel.None)]
        public void getIdentity()
        {
            if (Context.Player == null)
                return;

            // Replies with the caller's numeric identity ID under the author name "Nexus".
            Context.Respond(Context.Player.IdentityId.ToString(), "Nexus");
        }

        [Command("factionchat", "Gets or sets your faction chat interface")]
        [Permission(MyPromoteLevel.None)]
        public void FactionInvite(ulong DiscordUserID)
        {

            if (true)
            {
                var faction = MySession.Static.Factions.GetPlayerFaction(Context.Player.IdentityId);
                if(faction == null)
                {
                    Context.Respond("You are not in a faction!");
                    return;
                }

                // Only the faction founder may request a link; the founder ID sent below comes
                // from the faction, not the caller.
                if (!faction.IsFounder(Context.Player.IdentityId))
                {
                    Context.Respond("You must be a Founder to connect a faction chat to discord!");
                    return;
                }

                Context.Respond("Connecting to discord and authenticating...");
                // The message publishes itself inside RequestFactionChatLink, so the command
                // creates no further reply once the request is sent.
                var message = new FactionChatMessage();
                message.RequestFactionChatLink(DiscordUserID, faction.FounderId, faction.Tag, faction.FactionId);
            }
        }

        [Command("factionchat reset", "Disconnects your faction chat from your discord")]
        [Permission(MyPromoteLevel.None)]
        public void ResetFactionChat()
        {
            var faction = MySession.Static.Factions.GetPlayerFaction(Context.Player.IdentityId);
            if (faction == null)
            {
                Context.Respond("You are not in a faction!");
                return;
            }

            // Same founder rule as linking; removal is requested by faction ID alone.
            if (!faction.IsFounder(Context.Player.IdentityId))
            {
                Context.Respond("You must be a Founder to connect a faction chat to discord!");
                return;
            }

            var message = new FactionChatMessage();
            message.RemoveFactionLink(faction.FactionId);
        }

        [Command("factionchat breaklink", "Disconnects your factions discord link")]
        [Permission(MyPromoteLevel.Admin)]
        public void ResetFactionChat(string FactionTag)
        {
            // Admin variant: finds the faction by tag, so no faction membership or founder check
            // applies.
            var faction = MySession.Static.Factions.TryGetFactionByTag(FactionTag);
            if(faction == null)
            {
                Context.Respond("Could not find faction by tag: " + FactionTag);
                return;
            }

            var message = new FactionChatMessage();
            message.RemoveFactionLink(faction.FactionId);
            Context.Respond("Breaking faction chat link!");
        }

        [Command("factionchat addwhitelist", "Adds the specified faction to the whitelist")]
        [Permission(MyPromoteLevel.Admin)]
        public void AddWhitelist(string Tag)
        {
            var faction = MySession.Static.Factions.TryGetFactionByTag(Tag);
            if (faction == null)
            {
                Context.Respond("Could not find faction by tag: " + Tag);
                return;
            }

            var message = new FactionChatMessage();
            // The whitelist request is published with the tag the admin typed, after checking that
            // the tag matches an existing faction.
            message.AddWhitelist(Tag, faction.FactionId);
            Context.Respond($"Added {Tag} to faction whitelist");
        }

        [Command("factionchat removewhitelist", "removes the faction from the whitelist")]
        [Permission(MyPromoteLevel.Admin)]
        public void RemoveWhitelist(string Tag)
        {
            var faction = MySession.Static.Factions.TryGetFactionByTag(Tag);
            if (faction == null)
            {
                Context.Respond("Could not find faction by tag: " + Tag);
                return;
            }

            var message = new FactionChatMessage();
            // Removal is keyed by the tag only; the faction lookup above just confirms that the
            // tag exists.
            message.RemoveWhitelist(Tag);
            Context.Respond($"Removed {Tag} to faction whitelist");
        }

        /// <summary>
        /// Schedules count lightning strikes at random points 500 m from Center, one every 1.5 s,
        /// blocking the calling thread the whole time. With the default 500 strikes, that is 750
        /// seconds.
        /// </summary>
        public void Test(Vector3D Center, int count = 500)
        {
            try
            {
                int Radius = 500;
                for(int i = 0; i < count; i++)
                {
                    Log.Info(i);
                    // Each strike is created on the game thread, because the weather component is
                    // touched there; the loop thread only schedules and sleeps.
                    MyAPIGateway.Utilities.InvokeOnGameThread(() =>
                    {
                        Vector3D Point = GetRandomPointInSphere(Center, Radius);
                        var strike = new MyObjectBuilder_WeatherLightning();
                        // These strike settings are fixed for every bolt; only the position
                        // varies.
                        strike.MaxLife = 7;
                        strike.BoltLength = 200;
                        strike.BoltRadius = 10;
                        strike.BoltParts = 4;
                        strike.ExplosionRadius = 10;

                        MySession.Static.GetComponent<MySectorWeatherComponent>().CreateLightning(Point, strike, true);
                        
                        
                    });

                    Thread.Sleep(1500);
                }

                
            }
            catch(Exception e)
            {
                // Catches only exceptions raised while scheduling or sleeping; an exception inside
                // a queued game-thread action happens later, outside this try.
                Log.Error(e);
            }
        }

        /// <summary>
        /// Returns a point at exactly Radius from Center, not inside the sphere. A fresh Random is
        /// created on each call.
        /// </summary>
        public Vector3D GetRandomPointInSphere(Vector3D Center, int Radius)
        {
            
            // uniformly sampled point on the surface of a sphere
            // (http://mathworld.wolfram.com/SpherePointPicking.html)
            Random rd = new Random();

            double u = rd.NextDouble();  // uniform selection on the interval [0, 1]
            double v = rd.NextDouble(); // uniform selection on the interval [0, 1]

            double theta = 2 * Math.PI * u;
            // Taking acos of a uniform value in [-1, 1] makes cos(phi) uniform, which keeps points
            // from bunching at the poles.
            double phi = Math.Acos(2 * v - 1);

            // Example: u = 0.25 and v = 0.5 give theta = π/2 and phi = π/2, so with Radius 500 the
            // point is (Center.X, Center.Y + 500, Center.Z).
            double x = Center.X + Radius * Math.Sin(phi) * Math.Cos(theta);
            double y = Center.Y + Radius * Math.Sin(phi) * Math.Sin(theta);
            double z = Center.Z + Radius * Math.Cos(phi);

            return new Vector3D(x, y, z);
        }
    }
}
