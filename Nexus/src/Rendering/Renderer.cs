/*
 * Opens the editor window and sets up ImGui with docking and the theme, then loops until the
 * window closes or the top bar asks to quit. Each frame updates play mode and renders the scene
 * texture, then draws the dock space and every panel between rlImGui.Begin and End.
 */
using Raylib_cs;
using rlImGui_cs;
using ImGuiNET;
using Nexus.Gui;
using Nexus.Variables;
using System.Numerics;


namespace Nexus.Rendering;
// Raylib is de renderer van mijn engine
public class Renderer
{
    public static void Render()
    {


        Raylib.SetConfigFlags(ConfigFlags.ResizableWindow);
        Raylib.InitWindow(1280, 720, EditorVariables.EngineName);
        // A Null exit key keeps Escape from closing the window.
        Raylib.SetExitKey(KeyboardKey.Null);
        rlImGui.Setup(darkTheme: true, enableDocking: true);
        Theme.Apply();
        ImGui.GetIO().ConfigFlags |= ImGuiConfigFlags.DockingEnable;

        while (!Raylib.WindowShouldClose() && !TopBar.QuitRequested)
        {
            Functions.PlayModeManager.Update();
            // The scene texture is filled before the window frame starts, so the viewport panel
            // drawn later shows this frame's image.
            SceneViewport.RenderToTexture();
            Raylib.BeginDrawing();
            Raylib.ClearBackground(EditorVariables.EngineColor);

            rlImGui.Begin();

            DrawDockSpace();

            // Hier tekenen wij onze elementen
            SceneViewport.DrawSceneViewport();
            Hierarchy.DrawHierarchy();
            AssetManager.DrawAssetManager();
            Properties.DrawProperties();
            SceneSettings.DrawSceneSettings();
            ScriptEditor.DrawScriptEditor();
            ActorEditor.DrawActorEditor();
            ConsoleWindow.DrawConsole();
            LuaHelpWindow.DrawLuaHelp();
            rlImGui.End();
            Raylib.EndDrawing();
        }

        SceneViewport.Shutdown();
    }


    private static void DrawDockSpace()
    {
        // These flags make a fixed, frameless, transparent host window that stays behind the
        // panels and cannot be docked, yet still carries the menu bar.
        ImGuiWindowFlags windowFlags =
          ImGuiWindowFlags.NoTitleBar |
          ImGuiWindowFlags.NoCollapse |
          ImGuiWindowFlags.NoResize |
          ImGuiWindowFlags.NoMove |
          ImGuiWindowFlags.NoBackground |
          ImGuiWindowFlags.NoBringToFrontOnFocus |
          ImGuiWindowFlags.NoNavFocus |
          ImGuiWindowFlags.NoDocking |
          ImGuiWindowFlags.MenuBar;

        var viewport = ImGui.GetMainViewport();
        ImGui.SetNextWindowPos(viewport.Pos);
        ImGui.SetNextWindowSize(viewport.Size);
        ImGui.SetNextWindowViewport(viewport.ID);

        ImGui.PushStyleVar(ImGuiStyleVar.WindowRounding, 0.0f);
        ImGui.PushStyleVar(ImGuiStyleVar.WindowBorderSize, 0.0f);
        ImGui.PushStyleVar(ImGuiStyleVar.WindowPadding, Vector2.Zero);
        ImGui.SetNextWindowBgAlpha(0.0f);

        ImGui.Begin("DockSpaceWindow", windowFlags);
        // The three style pushes only need to cover Begin, so they are popped right after it.
        ImGui.PopStyleVar(3);
        TopBar.DrawTopBar();

        uint dockspaceID = ImGui.GetID("MainDockSpace");
        // PassthruCentralNode keeps the empty central area see-through.
        ImGui.DockSpace(dockspaceID, Vector2.Zero, ImGuiDockNodeFlags.PassthruCentralNode);

        ImGui.End();
    }

}
