/*
 * Provides button-panel press handlers: custom data "Website:<url>" opens that URL in the pressing
 * player's Steam overlay, and single spawn-pad presses are passed on to SpawnPads.
 */
using Nexus.DataStructures;
using Nexus.Utilities;
using NLog;
using Sandbox.Game;
using Sandbox.Game.Multiplayer;
using Sandbox.Game.Replication;
using Sandbox.Game.World;
using SpaceEngineers.Game.Entities.Blocks;
using System;
using System.Collections.Concurrent;
using System.Text.RegularExpressions;
using VRage.Game.ModAPI;
using VRage.Utils;

namespace Nexus.Lobby
{
    public partial class CustomButtons : ComponentBase
    {
        private static readonly NLog.Logger Log = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Lazily matches the text between square brackets, without the brackets:
        /// "[Website:x][Pad]" gives "Website:x" and "Pad".
        /// </summary>
        public const string Regex = @"(?<=\[).+?(?=\])";
        public CustomButtons()
        {
            // Registers CustomButtons.ActivateButton to run after each
            // MyButtonPanel.ActivateButton call.
            Patcher.SuffixPatch<MyButtonPanel>(nameof(MyButtonPanel.ActivateButton), nameof(CustomButtons.ActivateButton));
        }


        private static void websiteURL(string customData, ulong SteamID, long playerID)
        {
            string PlayerName = MySession.Static.Players.TryGetIdentityNameFromSteamId(SteamID);

            if (!customData.StartsWith("Website:"))
                return;

            string prefix = "Website:";
            // "Website:example.com" leaves "example.com"; a bare "Website:" leaves an empty string
            // and returns below.
            string URLstring = customData.Substring(prefix.Length);

            if (string.IsNullOrEmpty(URLstring))
                return;

            // Whitelisted URLs open directly; any other URL is passed through Steam's link filter
            // page instead.
            if (Sandbox.Graphics.GUI.MyGuiSandbox.IsUrlWhitelisted(URLstring) == true)
            {
                MyVisualScriptLogicProvider.OpenSteamOverlay(URLstring, playerID);
            }
            else
            {
                MyVisualScriptLogicProvider.OpenSteamOverlay("https://steamcommunity.com/linkfilter/?url=" + URLstring, playerID);
            }
        }

        private static void SingleSpawnPad(MyButtonPanel panel, ulong SteamID, long playerID)
        {
            SpawnPads.ButtonClicked(panel, SteamID, playerID);
        }
    }
}
