/*
 * Tests for the Nexus editor, run strictly one after another because the assembly attribute turns
 * off xUnit's parallel execution. Most tests create a fresh project through SaveManager, which
 * also becomes the editor's current project and world, and then work on EditorVariables.world
 * through ParentManager, LuaScriptManager, PlayModeManager and Hierarchy. Each test's project
 * folders are recorded and deleted in Dispose. The last test runs the real program loop on the
 * test thread while a background task raises the quit flag.
 */
using ImGuiNET;
using Nexus.Functions;
using Nexus.Gui;
using Nexus.Variables;
using SimpleECS;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Editor.Tests;

// The editor keeps its world and open project in statics, so every test opens its own project.
public class EditorTests : IDisposable
{
    /// <summary>
    /// xUnit builds a new instance for every test, so this list holds only the folders made by the
    /// current test.
    /// </summary>
    private readonly List<string> projectPaths = new();

    /// <summary>
    /// The first 8 hex digits of a new GUID are appended, so "Save" becomes something like
    /// "Save_1a2b3c4d" and no two runs share a folder; the path is read back from SaveManager
    /// because CreateNewProject makes the new project current.
    /// </summary>
    private string NewProject(string name = "Test")
    {
        SaveManager.CreateNewProject(SaveManager.CreateProjectData(name + "_" + Guid.NewGuid().ToString("N")[..8], "", "", "tester"));
        projectPaths.Add(SaveManager.CurrentProjectPath!);
        return SaveManager.CurrentProjectPath!;
    }

    /// <summary>
    /// Builds an entity in the editor's current world with the component set a scene object has
    /// here: its name as a string component, the scene marker, an empty parent, a transform with
    /// only X set and an empty script list. FindEntityByName finds it through that string.
    /// </summary>
    private static Entity AddActor(string name, float x = 0)
    {
        Entity entity = EditorVariables.world.CreateEntity();
        entity.Set(name);
        entity.Set(new SceneObjectComponent());
        entity.Set(new ParentComponent());
        entity.Set(new TransformComponent { X = x });
        entity.Set(new ScriptComponent());
        return entity;
    }

    /// <summary>
    /// Runs after each test and deletes every project folder it made, with all its contents.
    /// </summary>
    public void Dispose()
    {
        foreach (string path in projectPaths)
            Directory.Delete(path, true);
    }

    [Fact]
    public void SimpleEcs_KeepsComponentsAcrossMovesAndInvalidatesDestroyedHandles()
    {
        World world = World.Create("ecs");
        Assert.Empty(world.GetEntities());
        // A default Entity handle converts to false, the same as a destroyed one.
        Assert.False(default(Entity));

        Entity a = world.CreateEntity(), b = world.CreateEntity(), c = world.CreateEntity();
        foreach ((Entity e, string n) in new[] { (a, "a"), (b, "b"), (c, "c") })
            e.Set(n);
        a.Set(new TransformComponent { X = 1 });
        Assert.True(a.Has<TransformComponent>() && a.Get<string>() == "a" && a.Get<TransformComponent>().X == 1);
        Assert.False(b.Has<TransformComponent>());
        Assert.Null(b.Get<TransformComponent>());

        // GetEntities returns a copy: the entity created next is not added to the array already
        // taken.
        Entity[] snapshot = world.GetEntities();
        world.CreateEntity();
        Assert.Equal(new[] { a, b, c }, snapshot);

        // Once destroyed, the handle reads as false and has no components, and Set on it does not
        // bring it back. A later CreateEntity gives a handle that differs from it and carries no
        // leftover string.
        b.Destroy();
        Assert.False(b);
        Assert.False(b.Has<string>());
        Assert.Equal("c", c.Get<string>());
        b.Set("ghost");
        Entity reused = world.CreateEntity();
        Assert.False(b);
        Assert.False(reused.Has<string>());
        Assert.NotEqual(b, reused);
        Assert.True(a.Equals((object)snapshot[0]));
        Assert.Equal(new[] { "a", "c" }, world.GetEntities().Where(e => e.Has<string>()).Select(e => e.Get<string>()));
        // Creating a world under a name already used gives an empty world, not the earlier one.
        Assert.Empty(World.Create("ecs").GetEntities());
    }

    [Fact]
    public void SaveManager_CreatesSavesAndLoadsProject()
    {
        string path = NewProject("Save");
        Assert.True(File.Exists(Path.Combine(path, "project.nexus.json")));
        Assert.True(File.Exists(Path.Combine(path, "Scenes", "Main.NexusScene")));
        Assert.True(Directory.Exists(Path.Combine(path, "Assets", "Scripts")));
        // A new project starts with exactly one entity, "Base Plane".
        Assert.Equal(new[] { "Base Plane" }, EditorVariables.world.GetEntities().Select(e => e.Get<string>()));

        Entity actor = AddActor("Hero", 3);
        actor.Set(new CameraComponent { Fov = 45 });
        actor.Get<ScriptComponent>().Scripts.Add("Scripts/a.lua");
        SaveManager.SaveCurrentProject();
        // The world is replaced so that the assertions below can only pass if LoadProject rebuilds
        // the scene from disk.
        EditorVariables.world = World.Create("other");

        Assert.True(SaveManager.LoadProject(path));
        Entity loaded = ParentManager.FindEntityByName("Hero");
        Assert.Equal(3, loaded.Get<TransformComponent>().X);
        Assert.Equal(45, loaded.Get<CameraComponent>().Fov);
        Assert.Equal(new[] { "Scripts/a.lua" }, loaded.Get<ScriptComponent>().Scripts);
        Assert.False(ParentManager.FindEntityByName("Base Plane").Has<CameraComponent>());
        Assert.Contains(SaveManager.GetProjects(), p => p.Path == path);
        // A folder with no project in it makes LoadProject return false.
        Assert.False(SaveManager.LoadProject(Path.Combine(path, "missing")));

        // A damaged scene file falls back to the scene kept in the project file.
        File.WriteAllText(Path.Combine(path, "Scenes", "Main.NexusScene"), "{\"SceneEntities\": [");
        Assert.True(SaveManager.LoadProject(path));
        Assert.True(ParentManager.FindEntityByName("Hero"));

        // Creating a second project with the same name does not overwrite the first; the folder
        // gets the suffix "_1".
        string name = SaveManager.CurrentProject!.Name;
        SaveManager.CreateNewProject(SaveManager.CreateProjectData(name, "", "", ""));
        projectPaths.Add(SaveManager.CurrentProjectPath!);
        Assert.Equal(path + "_1", SaveManager.CurrentProjectPath);
    }

    [Fact]
    public void ParentManager_RefusesCyclesAndFollowsRenames()
    {
        NewProject("Parent");
        Entity a = AddActor("A"), b = AddActor("B"), c = AddActor("C");

        // After this B is a child of A, and C a child of B; parenting A to C would close the loop
        // A→C→B→A and is refused, as is parenting A to itself.
        Assert.True(ParentManager.SetParent(b, "A"));
        Assert.True(ParentManager.SetParentByName("C", "B"));
        Assert.False(ParentManager.SetParent(a, "C"));
        Assert.False(ParentManager.SetParent(a, "A"));
        Assert.DoesNotContain("C", ParentManager.GetValidParentNames(a));
        Assert.DoesNotContain("A", ParentManager.GetValidChildNames(c));
        Assert.Contains("B", ParentManager.GetValidParentNames(a).Concat(ParentManager.GetValidChildNames(a)));

        // Renaming A to Z also updates B, which refers to its parent by name.
        ParentManager.RenameParentReferences("A", "Z");
        Assert.Equal("Z", ParentManager.GetParentName(b));
        ParentManager.ClearParent(c);
        Assert.Equal("", ParentManager.GetParentName(c));
    }

    [Fact]
    public void LuaScriptManager_RewritesOnlyTheVariableLine()
    {
        NewProject("Lua");
        string created = LuaScriptManager.CreateScript("Mover");
        // A new script comes from a template that declares these three variables in this order; a
        // second script with the same name gets "_1".
        Assert.Equal(new[] { "enabled", "speed", "displayName" }, LuaScriptManager.GetVariables(created).Select(v => v.Name));
        Assert.EndsWith("Mover_1.lua", LuaScriptManager.CreateScript("Mover"));

        // Only "speed" and "target" are read back: the function assignment and the line ending in
        // a comment are not taken as variables, while a leading indent and "local" are accepted.
        File.WriteAllText(created, "  local speed = 5\ntarget = entityRef(\"A\")\nf = function() end\nnote = 1 -- x\n");
        List<LuaVariable> variables = LuaScriptManager.GetVariables(created);
        Assert.Equal(new[] { "speed", "target" }, variables.Select(v => v.Name));
        Assert.Equal(LuaVariableKind.EntityReference, variables[1].Kind);
        Assert.Equal("A", variables[1].EntityName);

        // Each update replaces only that variable's value, keeping the indent and "local";
        // FormatEntityReference escapes the quote in the name, and the other lines stay as they
        // were.
        LuaScriptManager.UpdateVariable(created, variables[0], "9");
        LuaScriptManager.UpdateVariable(created, variables[1], LuaScriptManager.FormatEntityReference("B\"x"));
        Assert.Equal(new[] { "  local speed = 9", "target = entityRef(\"B\\\"x\")", "f = function() end", "note = 1 -- x" }, File.ReadAllLines(created));
        // Script paths are stored relative to the project's Assets folder, and ResolveAssetPath
        // turns them back into the full path.
        Assert.Equal("Scripts/Mover.lua", LuaScriptManager.ToAssetRelativePath(created));
        Assert.Equal(created, LuaScriptManager.ResolveAssetPath("Scripts/Mover.lua"));
    }

    [Fact]
    public void PlayMode_RunsScriptsEachFrameAndStopRestoresScene()
    {
        string path = NewProject("Play");
        File.WriteAllText(Path.Combine(path, "Assets", "Scripts", "move.lua"),
            "step = 1\nfunction update(dt)\n  entity.transform.x = entity.transform.x + step\n  other = entityRef(\"Other\")\n  other.name = \"Renamed\"\nend\n");
        // broken.lua does not parse and missing.lua does not exist, so only move.lua loads, hence
        // "Loaded 1 script".
        File.WriteAllText(Path.Combine(path, "Assets", "Scripts", "broken.lua"), "function update(");
        Entity hero = AddActor("Hero", 1);
        hero.Get<ScriptComponent>().Scripts.AddRange(new[] { "Scripts/broken.lua", "Scripts/move.lua", "Scripts/missing.lua" });
        AddActor("Other");
        Hierarchy.SelectByName("Hero");

        PlayModeManager.Play();
        Assert.True(PlayModeManager.IsPlaying);
        Assert.Contains("Loaded 1 script", PlayModeManager.StatusMessage);
        // Each Update runs update once and adds step to X, so two frames take X from 1 to 3.
        PlayModeManager.Update();
        PlayModeManager.Update();
        Assert.Equal(3, ParentManager.FindEntityByName("Hero").Get<TransformComponent>().X);
        Assert.True(ParentManager.FindEntityByName("Renamed"));

        // Stop restores the scene as it was before Play: X back to 1, "Other" under its old name,
        // and the selection kept.
        PlayModeManager.Stop();
        Assert.False(PlayModeManager.IsPlaying);
        Assert.Equal(1, ParentManager.FindEntityByName("Hero").Get<TransformComponent>().X);
        Assert.True(ParentManager.FindEntityByName("Other"));
        Assert.Equal("Hero", Hierarchy.SelectedEntityName);
    }

    [Fact]
    public void Editor_OpensWindowRendersFramesAndQuits()
    {
        NewProject("Window");
        AddActor("Hero").Set(new RenderMeshComponent { Mesh = "Box" });
        // The layout file is deleted so the final assertion can only read a file written by this
        // run.
        File.Delete("imgui.ini");
        TopBar.QuitRequested = false;
        // The loop runs on this thread; the quit flag the File menu sets is raised from another one
        // once ImGui has drawn 30 frames (or after 30 s).
        Task.Run(() =>
        {
            // The context is checked first, since GetFrameCount needs a live ImGui context.
            for (int i = 0; i < 600 && (ImGui.GetCurrentContext() == IntPtr.Zero || ImGui.GetFrameCount() < 30); i++)
                Thread.Sleep(50);
            TopBar.QuitRequested = true;
        });

        // Main blocks on this thread until the quit flag is raised.
        Nexus.Program.Main();

        // Reset so that later runs of Main do not quit at once.
        TopBar.QuitRequested = false;
        // ImGui writes its window layout on shutdown, after drawing the panels.
        Assert.Contains("[Window][Hierarchy]", File.ReadAllText("imgui.ini"));
    }
}
