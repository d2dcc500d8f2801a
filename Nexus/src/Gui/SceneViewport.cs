/*
 * Shows the scene inside an ImGui window by rendering it into a raylib render texture sized to the
 * window's content area. DrawSceneViewport recreates the texture when that size changes and
 * records whether the image is hovered. RenderToTexture then draws the scene into the texture
 * using the stored size and hover state, so it needs an earlier DrawSceneViewport call to have a
 * texture at all, and Shutdown releases the texture.
 */
using System.Numerics;
using ImGuiNET;
using Raylib_cs;

namespace Nexus.Gui;

public static class SceneViewport
{
    //state
    public static bool IsOpen = true;
    public static bool IsHovered { get; private set; }

    private static RenderTexture2D sceneTexture;
    private static int textureWidth;
    private static int textureHeight;

    public static void DrawSceneViewport()
    {
        if (!IsOpen)
        {
            return;
        }

        ImGui.Begin("Scene", ref IsOpen, ImGuiWindowFlags.NoScrollbar | ImGuiWindowFlags.NoScrollWithMouse);

        Vector2 available = ImGui.GetContentRegionAvail();

        // Both sizes are clamped to at least 1, so a collapsed or very small window never asks
        // raylib for a texture that is 0 pixels wide or high.
        int width = Math.Max(1, (int)available.X);
        int height = Math.Max(1, (int)available.Y);

        EnsureTexture(width, height);

        if (Raylib.IsRenderTextureValid(sceneTexture))
        {
            // The V coordinates passed below are swapped because OpenGL render textures are stored
            // bottom-up; without the swap the scene would appear upside down.
            nint texture = (nint)sceneTexture.Texture.Id;

            ImGui.Image(
                texture,
                new Vector2(width, height),
                new Vector2(0, 1),
                new Vector2(1, 0)
            );

            // This hover flag is the one RenderToTexture passes to RenderScene.
            IsHovered = ImGui.IsItemHovered();
        }
        else
        {
            ImGui.Text("Scene viewport is not ready.");
            IsHovered = ImGui.IsWindowHovered();
        }

        ImGui.End();
    }

    public static void RenderToTexture()
    {
        if (!IsOpen || !Raylib.IsRenderTextureValid(sceneTexture))
        {
            return;
        }

        Raylib.BeginTextureMode(sceneTexture);
        Nexus.Scene.Scene.RenderScene(IsHovered, textureWidth, textureHeight);
        Raylib.EndTextureMode();
    }

    public static void Shutdown()
    {
        if (Raylib.IsRenderTextureValid(sceneTexture))
        {
            Raylib.UnloadRenderTexture(sceneTexture);
            sceneTexture = default;
        }
    }

    private static void EnsureTexture(int width, int height)
    {
        // The texture is recreated only when the size changes. For example, resizing from 800x600
        // to 801x600 frees the old texture and loads a new one.
        if (Raylib.IsRenderTextureValid(sceneTexture) &&
            textureWidth == width &&
            textureHeight == height)
        {
            return;
        }

        if (Raylib.IsRenderTextureValid(sceneTexture))
        {
            Raylib.UnloadRenderTexture(sceneTexture);
        }

        sceneTexture = Raylib.LoadRenderTexture(width, height);
        textureWidth = width;
        textureHeight = height;
    }
}
