using Nexus.Rendering;
using Raylib_cs;
using rlImGui_cs;

namespace Nexus;

/// <summary>
/// Starts the editor: Renderer.Render opens the window and runs the frame loop until the window is
/// closed, then ImGui and the window are shut down.
/// </summary>
public static class Program
{
    public static void Main()
    {
        // log.txt and imgui.ini are written to the working folder; keeping it beside the executable
        // puts them with the Projects folder instead of wherever the editor was started from.
        Directory.SetCurrentDirectory(AppContext.BaseDirectory);
        Renderer.Render();
        rlImGui.Shutdown();
        Raylib.CloseWindow();
    }
}
