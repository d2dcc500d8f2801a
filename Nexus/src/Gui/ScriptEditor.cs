/*
 * Provides an editor window for one Lua file at a time. Open resolves an asset path and loads the
 * file. DrawScriptEditor then edits the text in memory, marks it unsaved on each change, and
 * writes it to disk only when Save is pressed, while Reload reads the file again and discards
 * unsaved edits. All state is static, so opening another script replaces the current buffer
 * without saving it.
 */
using System.Numerics;
using ImGuiNET;
using Nexus.Functions;

namespace Nexus.Gui;

public static class ScriptEditor
{
    //state
    public static bool IsOpen = false;

    private static string scriptPath = "";
    private static string scriptText = "";
    private static string statusMessage = "";
    private static bool isDirty = false;

    public static void Open(string path)
    {
        scriptPath = LuaScriptManager.ResolveAssetPath(path);
        LoadScript();
        IsOpen = true;
    }

    public static void DrawScriptEditor()
    {
        if (!IsOpen)
        {
            return;
        }

        ImGui.Begin("Script Editor", ref IsOpen);

        if (string.IsNullOrWhiteSpace(scriptPath))
        {
            ImGui.Text("Double-click a Lua script in the Asset Manager to edit it.");
            ImGui.End();
            return;
        }

        ImGui.Text(Path.GetFileName(scriptPath));

        ImGui.SameLine();
        ImGui.TextDisabled(isDirty ? "Unsaved" : "Saved");

        if (ImGui.Button("Save"))
        {
            SaveScript();
        }

        ImGui.SameLine();

        if (ImGui.Button("Reload"))
        {
            LoadScript();
        }

        if (!string.IsNullOrWhiteSpace(statusMessage))
        {
            ImGui.SameLine();
            ImGui.Text(statusMessage);
        }

        ImGui.Separator();

        Vector2 size = ImGui.GetContentRegionAvail();

        // A minimum height of 120 keeps the text box usable when the window is very short.
        if (size.Y < 120)
        {
            size.Y = 120;
        }

        // The buffer is capped at 262144 bytes. AllowTabInput makes Tab insert a tab instead of
        // moving focus.
        if (ImGui.InputTextMultiline("##LuaScriptEditor", ref scriptText, 262144, size, ImGuiInputTextFlags.AllowTabInput))
        {
            isDirty = true;
            statusMessage = "";
        }

        ImGui.End();
    }

    private static void LoadScript()
    {
        if (!File.Exists(scriptPath))
        {
            // A missing file clears the buffer without marking it dirty, so pressing Save
            // afterwards creates the file with empty text.
            scriptText = "";
            statusMessage = "Script file missing.";
            isDirty = false;
            return;
        }

        scriptText = File.ReadAllText(scriptPath);
        statusMessage = "Loaded.";
        isDirty = false;
    }

    private static void SaveScript()
    {
        if (string.IsNullOrWhiteSpace(scriptPath))
        {
            return;
        }

        // Path.GetDirectoryName returns null for a root path, in which case "." is used instead.
        // The directory is created first so that saving into a folder that does not exist yet does
        // not fail.
        Directory.CreateDirectory(Path.GetDirectoryName(scriptPath) ?? ".");
        File.WriteAllText(scriptPath, scriptText);
        statusMessage = "Saved.";
        isDirty = false;
    }
}
