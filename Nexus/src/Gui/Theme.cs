/*
 * Writes panel rounding and a colour palette into ImGui's shared style, which every window drawn
 * afterwards uses. Apply sets each value in place through the style pointer. Color turns 0..255
 * channel numbers into the floats ImGui stores, so the palette can be written as byte triples.
 */
using System.Numerics;
using ImGuiNET;

namespace Nexus.Gui;

public static class Theme
{
    /// <summary>
    /// Rounds the panels a little and recolours the dark style in the engine's blue-grey tones.
    /// Called once after rlImGui.Setup, before the first frame.
    /// </summary>
    public static void Apply()
    {
        // GetStyle returns a pointer to ImGui's live style, so the assignments below change it in
        // place; nothing is returned or kept here.
        ImGuiStylePtr style = ImGui.GetStyle();
        style.WindowRounding = 4f;
        style.FrameRounding = 3f;
        style.TabRounding = 3f;
        style.GrabRounding = 3f;

        // Colors is indexed by the ImGuiCol value cast to int; any colour not assigned below keeps
        // whatever value the style already had.
        RangeAccessor<Vector4> colors = style.Colors;
        colors[(int)ImGuiCol.Text] = Color(225, 230, 238);
        colors[(int)ImGuiCol.WindowBg] = Color(28, 32, 38);
        colors[(int)ImGuiCol.ChildBg] = Color(24, 28, 33);
        // An alpha of 245 is about 0.96, so popups are very slightly see-through.
        colors[(int)ImGuiCol.PopupBg] = Color(30, 34, 41, 245);
        colors[(int)ImGuiCol.Border] = Color(55, 62, 72);
        colors[(int)ImGuiCol.FrameBg] = Color(40, 46, 55);
        colors[(int)ImGuiCol.FrameBgHovered] = Color(52, 60, 72);
        colors[(int)ImGuiCol.FrameBgActive] = Color(60, 70, 84);
        colors[(int)ImGuiCol.TitleBg] = Color(22, 25, 30);
        colors[(int)ImGuiCol.TitleBgActive] = Color(34, 40, 50);
        colors[(int)ImGuiCol.MenuBarBg] = Color(24, 27, 32);
        colors[(int)ImGuiCol.Button] = Color(48, 84, 120);
        colors[(int)ImGuiCol.ButtonHovered] = Color(64, 108, 152);
        colors[(int)ImGuiCol.ButtonActive] = Color(78, 128, 178);
        colors[(int)ImGuiCol.Header] = Color(44, 72, 102);
        colors[(int)ImGuiCol.HeaderHovered] = Color(58, 94, 132);
        colors[(int)ImGuiCol.HeaderActive] = Color(70, 112, 156);
        colors[(int)ImGuiCol.Tab] = Color(32, 37, 45);
        colors[(int)ImGuiCol.TabHovered] = Color(64, 108, 152);
        colors[(int)ImGuiCol.TabActive] = Color(48, 84, 120);
        colors[(int)ImGuiCol.TabUnfocused] = Color(28, 32, 38);
        colors[(int)ImGuiCol.TabUnfocusedActive] = Color(40, 60, 84);
        colors[(int)ImGuiCol.CheckMark] = Color(135, 206, 235);
        colors[(int)ImGuiCol.SliderGrab] = Color(102, 191, 255);
        // An alpha of 170 is about 0.67, so the panel under the docking preview stays visible.
        colors[(int)ImGuiCol.DockingPreview] = Color(102, 191, 255, 170);
    }

    /// <summary>
    /// Takes 0..255 channels and scales them to ImGui's 0..1 floats; alpha defaults to opaque.
    /// </summary>
    private static Vector4 Color(int r, int g, int b, int a = 255)
    {
        // Example: Color(102, 191, 255) gives (0.4, 0.749, 1, 1).
        return new Vector4(r / 255f, g / 255f, b / 255f, a / 255f);
    }
}
