using Sandbox.Game.World;
using SpaceEngineers.Game.Entities.Blocks;

namespace Nexus.Lobby
{
    public partial class CustomButtons
    {
        /// <summary>
        /// Suffix on MyButtonPanel.ActivateButton. The text between square brackets in the pressed
        /// button's name picks the action: "[Website]" opens the URL in the panel's custom data,
        /// "[SpawnPad]" starts or cancels a spawn pad countdown. Other buttons are left alone.
        /// </summary>
        private static void ActivateButton(MyButtonPanel __instance, int index, long userIdentityId)
        {
            ulong SteamID = MySession.Static.Players.TryGetSteamId(userIdentityId);
            if (SteamID == 0)
                return;

            var Tag = System.Text.RegularExpressions.Regex.Match(__instance.GetButtonName(index) ?? "", Regex).Value;
            if (Tag.Equals("Website", System.StringComparison.OrdinalIgnoreCase))
                websiteURL(__instance.CustomData ?? "", SteamID, userIdentityId);
            else if (Tag.Equals("SpawnPad", System.StringComparison.OrdinalIgnoreCase))
                SingleSpawnPad(__instance, SteamID, userIdentityId);
        }
    }
}
