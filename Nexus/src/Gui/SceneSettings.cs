/*
 * Draws the Scene Settings window, which edits the current project's skybox toggle and colour and
 * saves the project after each change. Colours are stored as bytes from 0 to 255 and are converted
 * to and from the 0 to 1 floats that ImGui's colour editor uses.
 */
using System.Numerics;
using ImGuiNET;
using Nexus.Functions;
using Nexus.Variables;

namespace Nexus.Gui;

public static class SceneSettings
{
    //state
    public static bool IsOpen = true;

    public static void DrawSceneSettings()
    {
        if (!IsOpen)
        {
            return;
        }

        ImGui.Begin("Scene Settings", ref IsOpen);

        if (SaveManager.CurrentProject == null)
        {
            ImGui.Text("Open or create a project to edit scene settings.");
            ImGui.End();
            return;
        }

        ProjectSceneData scene = SaveManager.CurrentProject.Scene;

        bool enabled = scene.Skybox.Enabled;

        if (ImGui.Checkbox("Skybox", ref enabled))
        {
            scene.Skybox.Enabled = enabled;
            SaveManager.SaveCurrentProject();
        }

        Vector3 color = ToVector3(scene.Skybox.Color);
        if (ImGui.ColorEdit3("Skybox Color", ref color))
        {
            scene.Skybox.Color = FromVector3(color);
            SaveManager.SaveCurrentProject();
        }

        ImGui.End();
    }

    private static Vector3 ToVector3(ProjectColor color)
    {
        return new Vector3(color.R / 255f, color.G / 255f, color.B / 255f);
    }

    private static ProjectColor FromVector3(Vector3 color)
    {
        // Alpha is always written as 255, because only RGB is edited here.
        return new ProjectColor
        {
            R = ToByte(color.X),
            G = ToByte(color.Y),
            B = ToByte(color.Z),
            A = 255
        };
    }

    private static byte ToByte(float value)
    {
        // Out-of-range floats are clamped first, and the product is truncated rather than rounded:
        // 0.5 gives 127.5, which is stored as 127, and 1 gives 255.
        return (byte)(Math.Clamp(value, 0, 1) * 255);
    }
}
