// Stand-in for rlImGui-cs (the Dear ImGui back end for Raylib-cs, namespace rlImGui_cs), which is not
// served as a package. It carries only what the Nexus editor calls: Setup, Begin, End, Shutdown and
// ImageButtonSize. ImGui texture ids are raw OpenGL texture ids, as the editor passes them.
using System.Numerics;
using ImGuiNET;
using Raylib_cs;

namespace rlImGui_cs;

public static class rlImGui
{
    private static Texture2D fontTexture;

    private static readonly (KeyboardKey Raylib, ImGuiKey ImGui)[] KeyMap =
    {
        (KeyboardKey.Tab, ImGuiKey.Tab), (KeyboardKey.Left, ImGuiKey.LeftArrow), (KeyboardKey.Right, ImGuiKey.RightArrow),
        (KeyboardKey.Up, ImGuiKey.UpArrow), (KeyboardKey.Down, ImGuiKey.DownArrow), (KeyboardKey.PageUp, ImGuiKey.PageUp),
        (KeyboardKey.PageDown, ImGuiKey.PageDown), (KeyboardKey.Home, ImGuiKey.Home), (KeyboardKey.End, ImGuiKey.End),
        (KeyboardKey.Insert, ImGuiKey.Insert), (KeyboardKey.Delete, ImGuiKey.Delete), (KeyboardKey.Backspace, ImGuiKey.Backspace),
        (KeyboardKey.Space, ImGuiKey.Space), (KeyboardKey.Enter, ImGuiKey.Enter), (KeyboardKey.Escape, ImGuiKey.Escape),
        (KeyboardKey.KpEnter, ImGuiKey.KeypadEnter), (KeyboardKey.A, ImGuiKey.A), (KeyboardKey.C, ImGuiKey.C),
        (KeyboardKey.V, ImGuiKey.V), (KeyboardKey.X, ImGuiKey.X), (KeyboardKey.Y, ImGuiKey.Y), (KeyboardKey.Z, ImGuiKey.Z),
        (KeyboardKey.LeftControl, ImGuiKey.LeftCtrl), (KeyboardKey.RightControl, ImGuiKey.RightCtrl),
        (KeyboardKey.LeftShift, ImGuiKey.LeftShift), (KeyboardKey.RightShift, ImGuiKey.RightShift),
        (KeyboardKey.LeftAlt, ImGuiKey.LeftAlt), (KeyboardKey.RightAlt, ImGuiKey.RightAlt),
        (KeyboardKey.LeftSuper, ImGuiKey.LeftSuper), (KeyboardKey.RightSuper, ImGuiKey.RightSuper),
    };

    private static readonly (KeyboardKey Left, KeyboardKey Right, ImGuiKey Mod)[] ModMap =
    {
        (KeyboardKey.LeftControl, KeyboardKey.RightControl, ImGuiKey.ImGuiMod_Ctrl),
        (KeyboardKey.LeftShift, KeyboardKey.RightShift, ImGuiKey.ImGuiMod_Shift),
        (KeyboardKey.LeftAlt, KeyboardKey.RightAlt, ImGuiKey.ImGuiMod_Alt),
        (KeyboardKey.LeftSuper, KeyboardKey.RightSuper, ImGuiKey.ImGuiMod_Super),
    };

    /// <summary>
    /// Creates the ImGui context and uploads the font atlas. Needs an open Raylib window.
    /// </summary>
    public static void Setup(bool darkTheme = true, bool enableDocking = false)
    {
        ImGui.CreateContext();
        ImGuiIOPtr io = ImGui.GetIO();
        if (darkTheme)
            ImGui.StyleColorsDark();
        else
            ImGui.StyleColorsLight();
        if (enableDocking)
            io.ConfigFlags |= ImGuiConfigFlags.DockingEnable;

        io.Fonts.AddFontDefault();
        io.Fonts.GetTexDataAsRGBA32(out IntPtr pixels, out int width, out int height);
        Image image = new()
        {
            Width = width,
            Height = height,
            Mipmaps = 1,
            Format = PixelFormat.UncompressedR8G8B8A8
        };
        unsafe { image.Data = (void*)pixels; }
        fontTexture = Raylib.LoadTextureFromImage(image);
        Raylib.SetTextureFilter(fontTexture, TextureFilter.Bilinear);
        io.Fonts.SetTexID((nint)fontTexture.Id);
        io.Fonts.ClearTexData();
    }

    /// <summary>
    /// Feeds this frame's window size, time and input to ImGui and starts the ImGui frame.
    /// </summary>
    public static void Begin()
    {
        ImGuiIOPtr io = ImGui.GetIO();
        io.DisplaySize = new Vector2(Raylib.GetScreenWidth(), Raylib.GetScreenHeight());
        float frameTime = Raylib.GetFrameTime();
        io.DeltaTime = frameTime > 0 ? frameTime : 1f / 60f;

        // While the cursor is captured (fly camera, locked mouse) ImGui keeps the last position, so
        // the hovered panel stays hovered.
        if (!Raylib.IsCursorHidden())
        {
            Vector2 mouse = Raylib.GetMousePosition();
            io.AddMousePosEvent(mouse.X, mouse.Y);
        }
        io.AddMouseButtonEvent(0, Raylib.IsMouseButtonDown(MouseButton.Left));
        io.AddMouseButtonEvent(1, Raylib.IsMouseButtonDown(MouseButton.Right));
        io.AddMouseButtonEvent(2, Raylib.IsMouseButtonDown(MouseButton.Middle));
        Vector2 wheel = Raylib.GetMouseWheelMoveV();
        if (wheel != Vector2.Zero)
            io.AddMouseWheelEvent(wheel.X, wheel.Y);

        // A key pressed and released within one frame is only seen in the pressed queue; ImGui gets
        // the press now and the release as a later event.
        for (int key = Raylib.GetKeyPressed(); key != 0; key = Raylib.GetKeyPressed())
        {
            foreach ((KeyboardKey left, KeyboardKey right, ImGuiKey mod) in ModMap)
            {
                if ((int)left == key || (int)right == key)
                    io.AddKeyEvent(mod, true);
            }
            foreach ((KeyboardKey raylibKey, ImGuiKey imguiKey) in KeyMap)
            {
                if ((int)raylibKey == key)
                    io.AddKeyEvent(imguiKey, true);
            }
        }
        foreach ((KeyboardKey raylibKey, ImGuiKey imguiKey) in KeyMap)
            io.AddKeyEvent(imguiKey, Raylib.IsKeyDown(raylibKey));
        foreach ((KeyboardKey left, KeyboardKey right, ImGuiKey mod) in ModMap)
            io.AddKeyEvent(mod, Raylib.IsKeyDown(left) || Raylib.IsKeyDown(right));

        for (int c = Raylib.GetCharPressed(); c != 0; c = Raylib.GetCharPressed())
            io.AddInputCharacter((uint)c);

        ImGui.NewFrame();
    }

    /// <summary>
    /// Ends the ImGui frame and draws its lists with Rlgl into the current Raylib frame.
    /// </summary>
    public static void End()
    {
        ImGui.Render();
        RenderDrawData(ImGui.GetDrawData());
    }

    public static void Shutdown()
    {
        Raylib.UnloadTexture(fontTexture);
        fontTexture = default;
        ImGui.DestroyContext();
    }

    public static bool ImageButtonSize(string name, Texture2D image, Vector2 size)
    {
        return ImGui.ImageButton(name, (nint)image.Id, size);
    }

    private static void RenderDrawData(ImDrawDataPtr drawData)
    {
        Rlgl.DrawRenderBatchActive();
        Rlgl.DisableBackfaceCulling();

        for (int n = 0; n < drawData.CmdListsCount; n++)
        {
            ImDrawListPtr list = drawData.CmdListsRange[n];
            for (int c = 0; c < list.CmdBuffer.Size; c++)
            {
                ImDrawCmdPtr cmd = list.CmdBuffer[c];
                if (cmd.UserCallback != IntPtr.Zero)
                    continue;

                Vector4 clip = cmd.ClipRect - new Vector4(drawData.DisplayPos, drawData.DisplayPos.X, drawData.DisplayPos.Y);
                if (clip.Z <= clip.X || clip.W <= clip.Y)
                    continue;
                Raylib.BeginScissorMode((int)clip.X, (int)clip.Y, (int)(clip.Z - clip.X), (int)(clip.W - clip.Y));
                DrawTriangles(list, cmd);
                Raylib.EndScissorMode();
            }
        }

        Rlgl.SetTexture(0);
        Rlgl.EnableBackfaceCulling();
    }

    private static void DrawTriangles(ImDrawListPtr list, ImDrawCmdPtr cmd)
    {
        uint textureId = (uint)cmd.TextureId;
        Rlgl.Begin(DrawMode.Triangles);
        // The texture is set after Begin, so it belongs to this draw call and not the last one.
        Rlgl.SetTexture(textureId);

        for (int i = 0; i < cmd.ElemCount; i++)
        {
            // A full batch is flushed mid-command; the texture has to be set again afterwards.
            if (i % 3 == 0 && Rlgl.CheckRenderBatchLimit(3))
            {
                Rlgl.Begin(DrawMode.Triangles);
                Rlgl.SetTexture(textureId);
            }

            ushort index = list.IdxBuffer[(int)cmd.IdxOffset + i];
            ImDrawVertPtr vertex = list.VtxBuffer[(int)cmd.VtxOffset + index];
            uint color = vertex.col;
            Rlgl.Color4ub((byte)color, (byte)(color >> 8), (byte)(color >> 16), (byte)(color >> 24));
            Rlgl.TexCoord2f(vertex.uv.X, vertex.uv.Y);
            Rlgl.Vertex2f(vertex.pos.X, vertex.pos.Y);
        }

        Rlgl.End();
        Rlgl.DrawRenderBatchActive();
    }
}
