using System.Numerics;
using ImGuiNET;

namespace Nexus.Gui;

public static class Theme
{
    /// <summary>
    /// Takes 0..255 channels and scales them to ImGui's 0..1 floats; alpha defaults to opaque.
    /// </summary>
    private static Vector4 Color(int r, int g, int b, int a = 255)
    {
        return new Vector4(r / 255f, g / 255f, b / 255f, a / 255f);
    }
}
