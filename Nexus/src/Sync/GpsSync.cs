/*
 * Turns GPS coordinates found in synced chat messages into GPS markers for players on this server.
 * RecievedIncomingChatMessage ignores messages with author ID 0 and builds a description from a
 * localized prefix plus the author's name. It lets ScanChat pull the first parsable GPS token from
 * the text, then sends the marker according to the chat channel. SendGps separately pushes a
 * yellow, always-visible HUD marker to a single identity.
 */
using NLog;
using Sandbox.Definitions;
using Sandbox.Engine.Multiplayer;
using Sandbox.Game.Entities;
using Sandbox.Game.Gui;
using Sandbox.Game.Localization;
using Sandbox.Game.Screens.Helpers;
using Sandbox.Game.World;
using ServerNetwork.Sync;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using VRage;
using VRage.Game;
using VRage.Game.ModAPI;

namespace Nexus.Sync
{
    public static class GpsSync
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();
        public static bool AllowRequest = false;

        public static void RecievedIncomingChatMessage(ChatSyncMessage Message)
        {
            // An author ID of 0 stops processing before any parsing or sending happens.
            if (Message.AuthorSteamID == 0)
                return;


            var stringBuilder = new StringBuilder();
            // The description is the localized "from chat" prefix immediately followed by the
            // author's multiplayer member name.
            stringBuilder.Append(MyTexts.GetString(MySpaceTexts.TerminalTab_GPS_FromChatDescPrefix)).Append(MyMultiplayer.Static.GetMemberName(Message.AuthorSteamID));


            var myChatChannel = (ChatChannel)Message.MessageChannel;
            MyGps gps = ScanChat(Message.Message, stringBuilder.ToString());
            if (gps == null)
                return;


            // Global sends to every online player, Faction to the faction's online members, and
            // Private to the target identity. Any other channel sends nothing.
            if (myChatChannel == ChatChannel.Global)
            {
                foreach (MyPlayer player in MySession.Static.Players.GetOnlinePlayers())
                {
                    MySession.Static.Gpss.SendAddGpsRequest(player.Identity.IdentityId, ref gps, 0L, true);
                }
                return;
            }
            else if (myChatChannel == ChatChannel.Faction)
            {
                IMyFaction Faction = MySession.Static.Factions.TryGetFactionById(Message.Target);

                if (Faction == null)
                {
                    Log.Error("Faction target is null! " + Message.Target);
                    return;
                }

                // Online status is checked through each member's PlayerId, but the marker is sent
                // to the dictionary key.
                foreach (var member in Faction.Members)
                {

                    if (MySession.Static.Players.IsPlayerOnline(member.Value.PlayerId) == false)
                        continue;

                    MySession.Static.Gpss.SendAddGpsRequest(member.Key, ref gps, 0L, true);
                }
                return;
            }
            else if (myChatChannel == ChatChannel.Private)
            {
                MySession.Static.Gpss.SendAddGpsRequest(Message.Target, ref gps, 0L, true);
                return;
            }
        }

        public static MyGps ScanChat(string input, string desc = null)
        {
            // Captures a name of up to 32 non-colon characters, then three fields made of digits,
            // dots and minus signs. For example, "GPS:Base:100.456:-20:3.5:" gives the name "Base"
            // and coordinates (100.46, -20, 3.5) after rounding to two places.
            string myGPSpattern = @"GPS:([^:]{0,32}):([\d\.-]*):([\d\.-]*):([\d\.-]*):";

            foreach (Match gpsMatch in Regex.Matches(input, myGPSpattern))
            {
                string name = gpsMatch.Groups[1].Value;

                double x, y, z;
                try
                {
                    x = double.Parse(gpsMatch.Groups[2].Value, CultureInfo.InvariantCulture);
                    x = System.Math.Round(x, 2);

                    y = double.Parse(gpsMatch.Groups[3].Value, CultureInfo.InvariantCulture);
                    y = System.Math.Round(y, 2);

                    z = double.Parse(gpsMatch.Groups[4].Value, CultureInfo.InvariantCulture);
                    z = System.Math.Round(z, 2);
                }

                catch (System.SystemException)
                {
                    continue;
                }

                MyGps GPS = new MyGps() { Name = name, Description = desc, Coords = new VRageMath.Vector3D(x, y, z), ShowOnHud = false };
                // Recomputes the marker's hash from the name and coordinates just set.
                GPS.UpdateHash();

                // Only the first match that parses is returned. Null means the text held no usable
                // token.
                return GPS;
            }
            return null;
        }

        /// <summary>
        /// Unlike markers parsed from chat, this one is shown on the HUD, always visible and
        /// coloured yellow.
        /// </summary>
        public static void SendGps(VRageMath.Vector3D Position, string Name, string Description, long EntityID)
        {
            MyGps myGps = new MyGps();
            myGps.ShowOnHud = true;
            myGps.Coords = Position;
            myGps.Name = Name;
            myGps.Description = Description;
            myGps.AlwaysVisible = true;
            myGps.GPSColor = VRageMath.Color.Yellow;
            MySession.Static.Gpss.SendAddGpsRequest(EntityID, ref myGps, 0L, true);
        }
    }

}
