/*
 * Draws an ImGui window that browses the open project's asset folder as a grid of icon tiles, and
 * lets the user create scenes, Lua scripts and folders. DrawAssetManager draws the toolbar, the
 * create dialog and the grid, in that order, each time it is called. Before that, it resets the
 * browsed folder when the project root changes or the folder is gone. Static fields carry state
 * between calls, such as the browsed folder, a pending create request, the status text and the
 * cached icons. A Lua script tile being dragged is exposed through DraggedScriptPath, which
 * ConsumeDroppedScript hands out and clears once the left button is released.
 */
using ImGuiNET;
using Nexus.Functions;
using Nexus.Logging;
using Raylib_cs;
using rlImGui_cs;
using System.Numerics;

namespace Nexus.Gui;

public static class AssetManager
{
    /// <summary>
    /// Kind of a grid tile; it picks the icon, the fallback label and what a double-click does.
    /// </summary>
    private enum AssetKind
    {
        Folder,
        Scene,
        LuaScript,
        File
    }

    /// <summary>
    /// What the Create Asset modal will make; set when an option in the Add popup is clicked.
    /// </summary>
    private enum CreateAssetKind
    {
        Scene,
        LuaScript,
        Folder
    }

    private class AssetItem
    {
        public string Name { get; set; } = "";
        public string Path { get; set; } = "";
        public AssetKind Kind { get; set; }
    }

    /// <summary>
    /// Folder shown in the grid; empty until the first draw sets it to the assets root.
    /// </summary>
    private static string currentPath = "";
    /// <summary>
    /// Root seen on the previous draw, so switching to another project sends currentPath back to
    /// the new root.
    /// </summary>
    private static string lastAssetsRoot = "";
    private static string newAssetName = "NewAsset";
    private static string statusMessage = "";
    private static CreateAssetKind createAssetKind = CreateAssetKind.Scene;
    /// <summary>
    /// Set inside the Add popup and acted on by DrawCreateAssetPopup, which opens the modal after
    /// the Add popup's scope has ended.
    /// </summary>
    private static bool shouldOpenCreateAssetPopup = false;
    private static Texture2D sceneIcon;
    private static Texture2D luaScriptIcon;
    private static Texture2D folderIcon;
    /// <summary>
    /// Each flag limits its icon to one load attempt, even when the file is missing and the cached
    /// texture stays default, so the disk is not checked every frame.
    /// </summary>
    private static bool triedLoadSceneIcon = false;
    private static bool triedLoadLuaScriptIcon = false;
    private static bool triedLoadFolderIcon = false;

    /// <summary>
    /// Path of the Lua script tile being dragged; it stays set until ConsumeDroppedScript takes it.
    /// </summary>
    public static string? DraggedScriptPath { get; private set; }

    /// <summary>
    /// Passed by ref to ImGui.Begin, so the window's close button sets it false and the window
    /// stops drawing.
    /// </summary>
    public static bool IsOpen = true;

    public static void DrawAssetManager()
    {
        if (!IsOpen)
            return;

        ImGui.Begin("Asset Manager", ref IsOpen);

        string assetsRoot = SaveManager.CurrentAssetsPath;

        if (!SaveManager.HasOpenProject || string.IsNullOrWhiteSpace(assetsRoot))
        {
            ImGui.Text("Open or create a project to manage assets.");
            ImGui.End();
            return;
        }

        // Recreates the root if it was removed, so the Directory listing calls below find an
        // existing folder.
        Directory.CreateDirectory(assetsRoot);

        // Falls back to the root on a project switch, on the first draw, or when the browsed
        // folder was deleted from outside.
        if (lastAssetsRoot != assetsRoot || string.IsNullOrWhiteSpace(currentPath) || !Directory.Exists(currentPath))
        {
            lastAssetsRoot = assetsRoot;
            currentPath = assetsRoot;
        }

        // The toolbar runs before DrawCreateAssetPopup, so a click in the Add popup opens the
        // modal in the same frame.
        DrawToolbar(assetsRoot);
        DrawCreateAssetPopup();
        DrawAssetGrid(assetsRoot);

        ImGui.End();
    }

    private static void DrawToolbar(string assetsRoot)
    {
        if (ImGui.Button("Add"))
            ImGui.OpenPopup("Add Asset");

        ImGui.SameLine();

        // Back is hidden at the root; from a subfolder it goes up one level, and a null parent
        // falls back to the root.
        if (currentPath != assetsRoot && ImGui.Button("Back"))
            currentPath = Directory.GetParent(currentPath)?.FullName ?? assetsRoot;

        ImGui.SameLine();

        // The grid is read from disk on every draw, so Refresh only has to reset currentPath when
        // that folder no longer exists.
        if (ImGui.Button("Refresh"))
            currentPath = Directory.Exists(currentPath) ? currentPath : assetsRoot;

        if (!string.IsNullOrWhiteSpace(statusMessage))
        {
            ImGui.SameLine();
            ImGui.Text(statusMessage);
        }

        // Each option draws its button and, when clicked, prepares the Create Asset modal.
        if (ImGui.BeginPopup("Add Asset"))
        {
            DrawAddAssetOption(CreateAssetKind.Scene, "Scene", "SceneIcon.png");
            DrawAddAssetOption(CreateAssetKind.LuaScript, "Lua Script", "LuaScript.png");
            DrawAddAssetOption(CreateAssetKind.Folder, "Folder", "FolderIcon.png");

            ImGui.EndPopup();
        }

        ImGui.Separator();
        // Shows the folder relative to the root, so root/Sprites/UI is displayed as
        // Assets/Sprites/UI.
        ImGui.Text(GetRelativeAssetPath(assetsRoot, currentPath));
        ImGui.Separator();
    }

    private static void DrawAddAssetOption(CreateAssetKind kind, string label, string iconFileName)
    {
        ImGui.BeginGroup();

        bool clicked = false;
        Texture2D icon = GetIcon(iconFileName);

        // A missing icon file leaves a default texture, which fails this check and gives a plain
        // text button.
        if (Raylib.IsTextureValid(icon))
            clicked = rlImGui.ImageButtonSize($"##Add{label}", icon, new Vector2(48, 48));
        else
            clicked = ImGui.Button(label, new Vector2(90, 28));

        ImGui.Text(label);
        ImGui.EndGroup();

        if (!clicked)
            return;

        createAssetKind = kind;

        // Seeds the name box with a default for the kind; the user can edit it in the modal.
        newAssetName = kind switch
        {
            CreateAssetKind.Scene => "New Scene",
            CreateAssetKind.LuaScript => "NewScript",
            CreateAssetKind.Folder => "New Folder",
            _ => "NewAsset"
        };

        statusMessage = "";
        shouldOpenCreateAssetPopup = true;
        ImGui.CloseCurrentPopup();
    }

    private static void DrawCreateAssetPopup()
    {
        if (shouldOpenCreateAssetPopup)
        {
            ImGui.OpenPopup("Create Asset");
            shouldOpenCreateAssetPopup = false;
        }

        // Passing isOpen gives the modal a close button; the value is not read afterwards.
        bool isOpen = true;
        if (!ImGui.BeginPopupModal("Create Asset", ref isOpen, ImGuiWindowFlags.AlwaysAutoResize))
            return;

        ImGui.Text($"Create {GetCreateAssetLabel(createAssetKind)}");
        // The text buffer holds at most 128 bytes.
        ImGui.InputText("Name", ref newAssetName, 128);

        if (ImGui.Button("Create"))
        {
            // Failures are reported only through statusMessage; the modal closes whether or not
            // creation worked.
            CreateSelectedAsset();
            ImGui.CloseCurrentPopup();
        }

        ImGui.SameLine();

        if (ImGui.Button("Cancel"))
            ImGui.CloseCurrentPopup();

        ImGui.EndPopup();
    }

    private static void DrawAssetGrid(string assetsRoot)
    {
        var assets = GetVisibleAssets(assetsRoot);

        if (assets.Count == 0)
        {
            ImGui.Text("No assets yet. Press Add to create one.");
            return;
        }

        float tileWidth = 96;
        float availableWidth = ImGui.GetContentRegionAvail().X;
        // With 400 pixels free, 400 / 96 gives 4 columns; Math.Max keeps one column when the
        // window is narrower than a tile.
        int columns = Math.Max(1, (int)(availableWidth / tileWidth));
        int column = 0;

        foreach (var asset in assets)
        {
            DrawAssetTile(asset);

            column++;

            // SameLine keeps tiles on one row until columns of them are placed, then the counter
            // resets so the next tile starts a new row.
            if (column < columns)
                ImGui.SameLine();
            else
                column = 0;
        }
    }

    /// <summary>
    /// Lists subfolders first, then files of the browsed folder; at the root it also appends the
    /// scenes from SaveManager and the scripts from LuaScriptManager.
    /// </summary>
    private static List<AssetItem> GetVisibleAssets(string assetsRoot)
    {
        List<AssetItem> assets = new();

        foreach (var directory in Directory.GetDirectories(currentPath))
        {
            // At the root, hides the folder whose path string exactly equals
            // LuaScriptManager.ScriptsPath.
            if (currentPath == assetsRoot && LuaScriptManager.ScriptsPath == directory)
                continue;

            assets.Add(new AssetItem
            {
                Name = Path.GetFileName(directory),
                Path = directory,
                Kind = AssetKind.Folder
            });
        }

        foreach (var file in Directory.GetFiles(currentPath))
            assets.Add(CreateAssetItem(file));

        if (currentPath == assetsRoot)
        {
            foreach (var scene in SaveManager.GetSceneFiles())
            {
                assets.Add(new AssetItem
                {
                    Name = Path.GetFileNameWithoutExtension(scene),
                    Path = scene,
                    Kind = AssetKind.Scene
                });
            }

            foreach (var script in LuaScriptManager.GetScripts())
            {
                assets.Add(new AssetItem
                {
                    Name = Path.GetFileNameWithoutExtension(script),
                    Path = script,
                    Kind = AssetKind.LuaScript
                });
            }
        }

        return assets;
    }

    /// <summary>
    /// Classifies by extension, ignoring case: .NexusScene becomes a scene and .lua a script, both
    /// named without the extension; anything else is a plain file that keeps its full name.
    /// </summary>
    private static AssetItem CreateAssetItem(string file)
    {
        string extension = Path.GetExtension(file);

        if (extension.Equals(".NexusScene", StringComparison.OrdinalIgnoreCase))
        {
            return new AssetItem
            {
                Name = Path.GetFileNameWithoutExtension(file),
                Path = file,
                Kind = AssetKind.Scene
            };
        }

        if (extension.Equals(".lua", StringComparison.OrdinalIgnoreCase))
        {
            return new AssetItem
            {
                Name = Path.GetFileNameWithoutExtension(file),
                Path = file,
                Kind = AssetKind.LuaScript
            };
        }

        return new AssetItem
        {
            Name = Path.GetFileName(file),
            Path = file,
            Kind = AssetKind.File
        };
    }

    private static void DrawAssetTile(AssetItem item)
    {
        ImGui.BeginGroup();

        bool clicked;
        Texture2D icon = GetAssetIcon(item);

        // The text after ## includes the path, so tiles with the same name in different folders
        // get distinct ImGui IDs.
        if (Raylib.IsTextureValid(icon))
            clicked = rlImGui.ImageButtonSize($"##{item.Kind}_{item.Path}", icon, new Vector2(64, 64));
        else
            clicked = ImGui.Button($"{GetFallbackLabel(item.Kind)}##{item.Path}", new Vector2(64, 64));

        // Records the path while a held script tile is dragged with the left button.
        if (item.Kind == AssetKind.LuaScript && ImGui.IsItemActive() && ImGui.IsMouseDragging(ImGuiMouseButton.Left))
            DraggedScriptPath = item.Path;

        // A double-click over the tile opens the asset; a plain click only updates the status
        // text.
        if (ImGui.IsItemHovered() && ImGui.IsMouseDoubleClicked(ImGuiMouseButton.Left))
            OpenAssetEditor(item);
        else if (clicked)
            SelectAsset(item);

        ImGui.TextWrapped(item.Name);
        ImGui.EndGroup();
    }

    private static void SelectAsset(AssetItem item)
    {
        switch (item.Kind)
        {
            case AssetKind.LuaScript:
                statusMessage = "Selected " + item.Name;
                break;

            default:
                statusMessage = item.Name;
                break;
        }
    }

    /// <summary>
    /// Folders become the browsed folder, scenes load through SaveManager, scripts open in
    /// ScriptEditor, and other files only show their name.
    /// </summary>
    private static void OpenAssetEditor(AssetItem item)
    {
        switch (item.Kind)
        {
            case AssetKind.Folder:
                currentPath = item.Path;
                break;

            case AssetKind.Scene:
                bool loaded = SaveManager.LoadScene(item.Path, true);
                statusMessage = loaded ? "Loaded " + item.Name : "Could not load " + item.Name;
                break;

            case AssetKind.LuaScript:
                ScriptEditor.Open(item.Path);
                statusMessage = "Opened " + item.Name;
                break;

            default:
                statusMessage = item.Name;
                break;
        }
    }

    /// <summary>
    /// Each branch treats an empty or whitespace path from the creator as a failure.
    /// </summary>
    private static void CreateSelectedAsset()
    {
        switch (createAssetKind)
        {
            case CreateAssetKind.Scene:
                string scenePath = SaveManager.CreateScene(newAssetName);
                statusMessage = string.IsNullOrWhiteSpace(scenePath)
                    ? "Could not create scene."
                    : "Created " + Path.GetFileNameWithoutExtension(scenePath);
                break;

            case CreateAssetKind.LuaScript:
                string scriptPath = LuaScriptManager.CreateScript(newAssetName);
                statusMessage = string.IsNullOrWhiteSpace(scriptPath)
                    ? "Could not create Lua script."
                    : "Created " + Path.GetFileNameWithoutExtension(scriptPath);
                break;

            case CreateAssetKind.Folder:
                string folder = CreateFolder(newAssetName);
                statusMessage = string.IsNullOrWhiteSpace(folder)
                    ? "Could not create folder."
                    : "Created " + Path.GetFileName(folder);
                break;
        }
    }

    /// <summary>
    /// Returns the dragged path only in a frame where the left button was released, clearing it at
    /// the same time; in other frames it returns null and keeps the drag.
    /// </summary>
    public static string? ConsumeDroppedScript()
    {
        if (!ImGui.IsMouseReleased(ImGuiMouseButton.Left))
            return null;

        string? path = DraggedScriptPath;
        DraggedScriptPath = null;
        return path;
    }

    /// <summary>
    /// Creates the folder inside the browsed folder and adds a numbered suffix on a clash: if New
    /// Folder and New Folder_1 exist, the result is New Folder_2.
    /// </summary>
    private static string CreateFolder(string folderName)
    {
        string safeName = SanitizeFileName(string.IsNullOrWhiteSpace(folderName) ? "New Folder" : folderName);
        string path = Path.Combine(currentPath, safeName);
        int suffix = 1;

        while (Directory.Exists(path))
        {
            path = Path.Combine(currentPath, $"{safeName}_{suffix}");
            suffix++;
        }

        Directory.CreateDirectory(path);
        return path;
    }

    /// <summary>
    /// Plain files get a default texture, so their tile falls back to a text button.
    /// </summary>
    private static Texture2D GetAssetIcon(AssetItem item)
    {
        return item.Kind switch
        {
            AssetKind.Folder => GetIcon("FolderIcon.png"),
            AssetKind.Scene => GetIcon("SceneIcon.png"),
            AssetKind.LuaScript => GetIcon("LuaScript.png"),
            _ => default
        };
    }

    /// <summary>
    /// Caches the three known icons after the first attempt; any other name is read from disk on
    /// every call.
    /// </summary>
    private static Texture2D GetIcon(string iconFileName)
    {
        if (string.IsNullOrWhiteSpace(iconFileName))
            return default;

        if (iconFileName == "SceneIcon.png")
        {
            if (!triedLoadSceneIcon)
            {
                triedLoadSceneIcon = true;
                sceneIcon = LoadIcon(iconFileName);
            }

            return sceneIcon;
        }

        if (iconFileName == "LuaScript.png")
        {
            if (!triedLoadLuaScriptIcon)
            {
                triedLoadLuaScriptIcon = true;
                luaScriptIcon = LoadIcon(iconFileName);
            }

            return luaScriptIcon;
        }

        if (iconFileName == "FolderIcon.png")
        {
            if (!triedLoadFolderIcon)
            {
                triedLoadFolderIcon = true;
                folderIcon = LoadIcon(iconFileName);
            }

            return folderIcon;
        }

        return LoadIcon(iconFileName);
    }

    private static Texture2D LoadIcon(string iconFileName)
    {
        // Icons are read from an Icons folder under the application's base directory.
        string iconPath = Path.Combine(AppContext.BaseDirectory, "Icons", iconFileName);

        return File.Exists(iconPath)
            ? Raylib.LoadTexture(iconPath)
            : default;
    }

    /// <summary>
    /// A path equal to the root gives "." and is shown as just Assets.
    /// </summary>
    private static string GetRelativeAssetPath(string assetsRoot, string path)
    {
        string relative = Path.GetRelativePath(assetsRoot, path);
        return relative == "." ? "Assets" : Path.Combine("Assets", relative);
    }

    private static string GetFallbackLabel(AssetKind kind)
    {
        return kind switch
        {
            AssetKind.Folder => "Folder",
            AssetKind.Scene => "Scene",
            AssetKind.LuaScript => "Lua",
            _ => "File"
        };
    }

    private static string GetCreateAssetLabel(CreateAssetKind kind)
    {
        return kind switch
        {
            CreateAssetKind.Scene => "Scene",
            CreateAssetKind.LuaScript => "Lua Script",
            CreateAssetKind.Folder => "Folder",
            _ => "Asset"
        };
    }

    /// <summary>
    /// Blank input becomes NewAsset; otherwise the name is trimmed and each character invalid in
    /// file names is replaced by an underscore, so a/b becomes a_b.
    /// </summary>
    private static string SanitizeFileName(string name)
    {
        string safeName = string.IsNullOrWhiteSpace(name) ? "NewAsset" : name.Trim();

        foreach (char invalid in Path.GetInvalidFileNameChars())
            safeName = safeName.Replace(invalid, '_');

        return safeName;
    }
}
