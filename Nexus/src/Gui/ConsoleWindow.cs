/*
 * Draws the console window: a Clear button, an Auto Scroll toggle, and a scrolling child region
 * that prints each log entry in a color picked by its level. DrawConsole returns at once while
 * IsOpen is false, and the window's close button sets IsOpen false.
 */
using ImGuiNET;
using Nexus.Logging;
using System.Numerics;

namespace Nexus.Gui
{
    public static class ConsoleWindow
    {
        /// <summary>
        /// Static, so the checkbox state persists between frames.
        /// </summary>
        private static bool autoScroll = true;

        public static bool IsOpen = true;

        // ======================
        // Console
        // ======================

        public static void DrawConsole()
        {
            if (!IsOpen)
                return;

            ImGui.Begin("Console", ref IsOpen);

            if (ImGui.Button("Clear"))
                Log.Clear();

            ImGui.SameLine();
            ImGui.Checkbox("Auto Scroll", ref autoScroll);

            ImGui.Separator();

            // The child takes all remaining space, so only the log area scrolls and the buttons
            // stay in place.
            Vector2 size = ImGui.GetContentRegionAvail();

            ImGui.BeginChild(
                "ConsoleScroll",
                size,
                false,
                ImGuiWindowFlags.HorizontalScrollbar
            );

            foreach (var entry in Log.GetEntries())
            {
                ImGui.PushStyleColor(ImGuiCol.Text, GetLevelColor(entry.Level));
                ImGui.TextUnformatted(entry.Formatted);
                ImGui.PopStyleColor();
            }

            // Scrolls to the bottom on every frame while enabled, which keeps the newest entry
            // visible and undoes any manual scroll up.
            if (autoScroll)
                ImGui.SetScrollHereY(1.0f);

            ImGui.EndChild();

            ImGui.End();
        }

        /// <summary>
        /// Matching is exact and case-sensitive; any other level string gets the near-white
        /// default.
        /// </summary>
        private static Vector4 GetLevelColor(string level)
        {
            return level switch
            {
                "WARN" => new Vector4(1.0f, 0.78f, 0.35f, 1.0f),
                "ERROR" => new Vector4(1.0f, 0.38f, 0.34f, 1.0f),
                "DEBUG" => new Vector4(0.55f, 0.75f, 1.0f, 1.0f),
                "LUA" => new Vector4(0.55f, 1.0f, 0.68f, 1.0f),
                _ => new Vector4(0.88f, 0.9f, 0.94f, 1.0f)
            };
        }
    }
}
