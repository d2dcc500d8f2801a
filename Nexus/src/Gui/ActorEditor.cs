/*
 * An ImGui window for editing one ECS entity at a time. The entity is held in a static field, set
 * by Open or OpenByName, and entities are identified by their string component, which serves as
 * their name. Each frame, DrawActorEditor first gives the entity default components so every
 * section can call Get<T> without checking. It then draws the preview and the detail sections in a
 * fixed order. Most section edits copy a component struct out, change it, write it back with Set
 * and call SaveManager.SaveCurrentProject; parenting and script variables go through ParentManager
 * and LuaScriptManager instead.
 */
using ImGuiNET;
using Nexus.Functions;
using Nexus.Variables;
using SimpleECS;
using System.Collections.Generic;
using System.IO;
using System.Numerics;
using Raylib_cs;

namespace Nexus.Gui;

public static class ActorEditor
{
    /// <summary>
    /// Passed by ref to ImGui.Begin, so the window's close button sets it to false, and
    /// DrawActorEditor draws nothing while it is false.
    /// </summary>
    public static bool IsOpen = false;

    /// <summary>
    /// These arrays are both the combo items and the exact strings stored in components, so a
    /// stored value must match an entry to be shown as selected.
    /// </summary>
    private static readonly string[] ObjectKinds = new[] { "Actor", "Plane", "Camera" };
    private static readonly string[] Materials = new[] { "Default", "Grid", "Matte", "Metal" };
    private static readonly string[] RenderMeshes = new[] { "None", "Box", "Sphere", "Cylinder", "Cone" };
    private static readonly string[] CustomComponents = new[] { "None", "Box Collider", "Rigidbody", "Light" };

    /// <summary>
    /// A default Entity converts to false, which is how the window and OpenActorName detect that
    /// nothing is selected.
    /// </summary>
    private static Entity actor;

    /// <summary>
    /// Returns an empty string when no live entity is selected or the entity has no name.
    /// </summary>
    public static string OpenActorName => actor && actor.Has<string>() ? actor.Get<string>() : "";

    public static void Open(Entity entity)
    {
        actor = entity;
        IsOpen = true;
    }

    public static void ClearActor()
    {
        actor = default;
    }

    /// <summary>
    /// Linear scan with the first match winning, so with duplicate names the earlier entity in
    /// GetEntities order is opened. A blank name or a miss clears the selection but leaves IsOpen
    /// unchanged, so an open window falls back to the hint text.
    /// </summary>
    public static bool OpenByName(string entityName)
    {
        if (string.IsNullOrWhiteSpace(entityName))
        {
            ClearActor();
            return false;
        }

        foreach (Entity entity in EditorVariables.world.GetEntities())
        {
            if (!entity || !entity.Has<string>())
                continue;

            if (entity.Get<string>() == entityName)
            {
                Open(entity);
                return true;
            }
        }

        ClearActor();
        return false;
    }

    public static void DrawActorEditor()
    {
        if (!IsOpen)
            return;

        // Every path after Begin must reach ImGui.End, including the early return below.
        ImGui.Begin("Actor Editor", ref IsOpen);

        if (!actor)
        {
            ImGui.Text("Double-click an actor in the Hierarchy to edit it.");
            ImGui.End();
            return;
        }

        // Must run before drawing, because DrawPreview and most sections call Get<T> on these
        // components without checking Has first.
        EnsureEditableComponents(actor);
        DrawPreview(actor);
        DrawDetails(actor);
        ImGui.End();
    }

    private static void DrawPreview(Entity entity)
    {
        string name = entity.Has<string>() ? entity.Get<string>() : "Entity";
        var sceneObject = entity.Get<SceneObjectComponent>();

        ImGui.Text(name);
        ImGui.TextDisabled(sceneObject.Kind);

        // Fills the available width at a fixed height of 130; the button serves only as a box, and
        // its click result is ignored.
        Vector2 previewSize = new Vector2(ImGui.GetContentRegionAvail().X, 130);
        ImGui.Button("Actor Preview", previewSize);
        ImGui.TextDisabled("Preview viewport placeholder");
        ImGui.Separator();
    }

    /// <summary>
    /// The order sets the layout. DrawObjectType runs before DrawCamera, so a camera component
    /// added by switching the type shows in the same frame.
    /// </summary>
    private static void DrawDetails(Entity entity)
    {
        DrawName(entity);
        DrawParenting(entity);
        DrawObjectType(entity);
        DrawTransform(entity);
        DrawRendering(entity);
        DrawCamera(entity);
        DrawMaterial(entity);
        DrawScripts(entity);
        DrawCustomComponents(entity);
    }

    private static void DrawName(Entity entity)
    {
        // An entity with no name is shown as "Entity", and clearing the field also stores
        // "Entity".
        string oldName = entity.Has<string>() ? entity.Get<string>() : "Entity";
        string name = oldName;

        // InputText reports a change on each edited keystroke, so each keystroke can rename,
        // update parent references and save. Intermediate text that matches an existing name is
        // refused and reverts next frame, because the field is reloaded from the component. For
        // example, with "Tree" present, backspacing "Tree2" to "Tree" is dropped.
        if (ImGui.InputText("Name", ref name, 128))
        {
            string newName = string.IsNullOrWhiteSpace(name) ? "Entity" : name;

            // A name already used by another entity is not applied, so its children keep their
            // parent.
            if (newName != oldName && ParentManager.FindEntityByName(newName))
                return;

            entity.Set(newName);
            // Passes both names so parent references stored under the old name can be carried over
            // to the new one.
            ParentManager.RenameParentReferences(oldName, newName);
            SaveManager.SaveCurrentProject();
        }
    }

    private static void DrawParenting(Entity entity)
    {
        if (!ImGui.CollapsingHeader("Parenting", ImGuiTreeNodeFlags.DefaultOpen))
            return;

        // Ensures the parent component exists before its name is read or changed below.
        ParentManager.EnsureParentComponent(entity);

        string parentName = ParentManager.GetParentName(entity);
        ImGui.Text("Parent: " + (string.IsNullOrWhiteSpace(parentName) ? "None" : parentName));

        // The popup ID string must match the one passed to BeginPopup below, or the popup never
        // opens.
        if (ImGui.Button("Child This"))
            ImGui.OpenPopup("Actor Editor Child This To Parent");

        ImGui.SameLine();
        if (ImGui.Button("Unparent"))
            ParentManager.ClearParent(entity);

        if (ImGui.BeginPopup("Actor Editor Child This To Parent"))
        {
            // Candidates come from ParentManager; picking one sets the parent and closes the popup
            // in the same frame.
            foreach (string validParent in ParentManager.GetValidParentNames(entity))
            {
                if (ImGui.Selectable(validParent))
                {
                    ParentManager.SetParent(entity, validParent);
                    ImGui.CloseCurrentPopup();
                }
            }

            ImGui.EndPopup();
        }
    }

    private static void DrawObjectType(Entity entity)
    {
        var sceneObject = entity.Get<SceneObjectComponent>();
        // An unrecognised stored Kind displays as "Actor" (index 0), but is only overwritten if
        // the user picks a type.
        int index = GetIndex(ObjectKinds, sceneObject.Kind);

        if (ImGui.Combo("Actor Type", ref index, ObjectKinds, ObjectKinds.Length))
        {
            sceneObject.Kind = ObjectKinds[index];
            entity.Set(in sceneObject);

            // Switching to Camera adds a CameraComponent if it is missing. Switching away does not
            // remove it, so the Camera section keeps showing.
            if (sceneObject.Kind == "Camera" && !entity.Has<CameraComponent>())
            {
                CameraComponent camera = new CameraComponent();
                entity.Set(in camera);
            }

            SaveManager.SaveCurrentProject();
        }
    }

    private static void DrawTransform(Entity entity)
    {
        if (!ImGui.CollapsingHeader("Transform", ImGuiTreeNodeFlags.DefaultOpen))
            return;

        // All nine values are copied to locals and written back together only if any row changed,
        // giving one Set and one save per edited frame.
        var transform = entity.Get<TransformComponent>();
        float x = transform.X;
        float y = transform.Y;
        float z = transform.Z;
        float rotationX = transform.RotationX;
        float rotationY = transform.RotationY;
        float rotationZ = transform.RotationZ;
        float scaleX = transform.ScaleX;
        float scaleY = transform.ScaleY;
        float scaleZ = transform.ScaleZ;
        bool changed = false;

        // Only the label depends on parenting; the values are stored the same way either way.
        ImGui.TextDisabled(string.IsNullOrWhiteSpace(ParentManager.GetParentName(entity)) ? "World transform" : "Local transform");

        ImGui.Text("Position");
        // The id prefix differs per group, so the three "X" rows get distinct ImGui IDs, such as
        // "##actorEditor_X_drag" versus "##actorEditorRotation_X_drag".
        changed |= DrawFloatRow("X", ref x, "actorEditor");
        changed |= DrawFloatRow("Y", ref y, "actorEditor");
        changed |= DrawFloatRow("Z", ref z, "actorEditor");

        ImGui.Text("Rotation");
        changed |= DrawFloatRow("X", ref rotationX, "actorEditorRotation");
        changed |= DrawFloatRow("Y", ref rotationY, "actorEditorRotation");
        changed |= DrawFloatRow("Z", ref rotationZ, "actorEditorRotation");

        ImGui.Text("Scale");
        changed |= DrawFloatRow("X", ref scaleX, "actorEditorScale");
        changed |= DrawFloatRow("Y", ref scaleY, "actorEditorScale");
        changed |= DrawFloatRow("Z", ref scaleZ, "actorEditorScale");

        if (changed)
        {
            transform.X = x;
            transform.Y = y;
            transform.Z = z;
            transform.RotationX = rotationX;
            transform.RotationY = rotationY;
            transform.RotationZ = rotationZ;
            transform.ScaleX = scaleX;
            transform.ScaleY = scaleY;
            transform.ScaleZ = scaleZ;
            entity.Set(in transform);
            SaveManager.SaveCurrentProject();
        }
    }

    /// <summary>
    /// Draws a drag field and a typed field bound to the same value and returns true if either
    /// changed it this frame.
    /// </summary>
    private static bool DrawFloatRow(string label, ref float value, string id)
    {
        bool changed = false;

        ImGui.Text(label);
        // Fixed x offset of 24 aligns the fields after the one-letter labels.
        ImGui.SameLine(24);

        ImGui.PushItemWidth(120);
        // Dragging changes the value by 0.1 per pixel of mouse movement.
        changed |= ImGui.DragFloat($"##{id}_{label}_drag", ref value, 0.1f);
        ImGui.PopItemWidth();

        ImGui.SameLine();
        ImGui.PushItemWidth(90);
        changed |= ImGui.InputFloat($"##{id}_{label}_input", ref value);
        ImGui.PopItemWidth();

        return changed;
    }

    private static void DrawMaterial(Entity entity)
    {
        if (!ImGui.CollapsingHeader("Material", ImGuiTreeNodeFlags.DefaultOpen))
            return;

        var material = entity.Get<MaterialComponent>();
        // An unknown material name shows as "Default" until a new one is chosen.
        int materialIndex = GetIndex(Materials, material.Name);

        if (ImGui.Combo("Material", ref materialIndex, Materials, Materials.Length))
        {
            material.Name = Materials[materialIndex];
            entity.Set(in material);
            SaveManager.SaveCurrentProject();
        }
    }

    private static void DrawRendering(Entity entity)
    {
        if (!ImGui.CollapsingHeader("Rendering", ImGuiTreeNodeFlags.DefaultOpen))
            return;

        var renderMesh = entity.Get<RenderMeshComponent>();
        int meshIndex = GetIndex(RenderMeshes, renderMesh.Mesh);

        if (ImGui.Combo("Render Mesh", ref meshIndex, RenderMeshes, RenderMeshes.Length))
        {
            renderMesh.Mesh = RenderMeshes[meshIndex];
            entity.Set(in renderMesh);
            SaveManager.SaveCurrentProject();
        }
    }

    private static void DrawCamera(Entity entity)
    {
        // The section is skipped entirely unless a CameraComponent exists, because
        // EnsureEditableComponents does not add one.
        if (!entity.Has<CameraComponent>())
            return;

        if (!ImGui.CollapsingHeader("Camera", ImGuiTreeNodeFlags.DefaultOpen))
            return;

        var camera = entity.Get<CameraComponent>();
        bool isMain = camera.IsMain;
        float fov = camera.Fov;
        bool changed = false;

        changed |= ImGui.Checkbox("Main Camera", ref isMain);
        changed |= ImGui.InputFloat("FOV", ref fov);

        if (changed)
        {
            camera.IsMain = isMain;
            // FOV is clamped to at least 1, so typing 0 or -5 stores 1; there is no upper bound.
            camera.Fov = fov < 1 ? 1 : fov;
            entity.Set(in camera);
            SaveManager.SaveCurrentProject();
        }
    }

    private static void DrawScripts(Entity entity)
    {
        if (!ImGui.CollapsingHeader("Scripts", ImGuiTreeNodeFlags.DefaultOpen))
            return;

        var script = entity.Get<ScriptComponent>();

        ImGui.Text("Drop Lua scripts here or press Add Script.");
        // Width -1 stretches the button across the remaining width so it can act as a drop target.
        ImGui.Button("Scripts Drop Area", new Vector2(-1, 36));

        // A dropped script is consumed only while this area is hovered. The component is then
        // fetched again, because the earlier copy predates AddScript.
        if (ImGui.IsItemHovered())
        {
            string droppedScript = AssetManager.ConsumeDroppedScript();
            if (!string.IsNullOrWhiteSpace(droppedScript))
            {
                AddScript(entity, droppedScript);
                script = entity.Get<ScriptComponent>();
            }
        }

        if (ImGui.Button("Add Script"))
            ImGui.OpenPopup("Actor Editor Add Script");

        DrawAddScriptPopup(entity);

        if (script.Scripts.Count == 0)
        {
            ImGui.Text("No scripts attached.");
            return;
        }

        for (int i = 0; i < script.Scripts.Count; i++)
        {
            // Stored paths are asset-relative and are resolved to full paths for file checks and
            // the editor. A missing file shows its stored path instead of a display name.
            string fullPath = LuaScriptManager.ResolveAssetPath(script.Scripts[i]);
            string scriptName = File.Exists(fullPath) ? LuaScriptManager.GetDisplayName(fullPath) : script.Scripts[i];

            // The index suffix keeps tree node IDs distinct when the same script is attached
            // twice, since AddScript does not reject duplicates.
            if (ImGui.TreeNode($"{scriptName}##actorEditorScript{i}"))
            {
                if (ImGui.Button($"Open Script##actorEditorScript{i}"))
                    ScriptEditor.Open(fullPath);

                ImGui.SameLine();
                if (ImGui.Button($"Remove##actorEditorScript{i}"))
                {
                    // After RemoveAt the later indexes shift, so drawing stops for this frame.
                    // TreePop is still called so the tree push and pop stay balanced.
                    script.Scripts.RemoveAt(i);
                    entity.Set(in script);
                    SaveManager.SaveCurrentProject();
                    ImGui.TreePop();
                    return;
                }

                DrawScriptVariables(fullPath, i);
                ImGui.TreePop();
            }
        }
    }

    private static void DrawAddScriptPopup(Entity entity)
    {
        if (!ImGui.BeginPopup("Actor Editor Add Script"))
            return;

        // Called on every frame the popup is open, so the list reflects scripts added or removed
        // on disk.
        string[] scripts = LuaScriptManager.GetScripts();

        if (scripts.Length == 0)
            ImGui.Text("No Lua scripts found.");

        foreach (string scriptPath in scripts)
        {
            if (ImGui.Selectable(LuaScriptManager.GetDisplayName(scriptPath)))
            {
                AddScript(entity, scriptPath);
                ImGui.CloseCurrentPopup();
            }
        }

        ImGui.EndPopup();
    }

    private static void AddScript(Entity entity, string scriptPath)
    {
        var script = entity.Get<ScriptComponent>();
        // Stored relative to the assets folder; DrawScripts resolves it back with
        // ResolveAssetPath.
        string relativePath = LuaScriptManager.ToAssetRelativePath(scriptPath);
        script.Scripts.Add(relativePath);
        script.Name = script.Scripts.Count == 0 ? "None" : "Lua Scripts";
        entity.Set(in script);
        SaveManager.SaveCurrentProject();
    }

    private static void DrawScriptVariables(string scriptPath, int scriptIndex)
    {
        // The script index in the ID keeps each attached script's header state separate.
        if (!ImGui.CollapsingHeader($"Script Variables##actorEditor{scriptIndex}", ImGuiTreeNodeFlags.DefaultOpen))
            return;

        if (!File.Exists(scriptPath))
        {
            ImGui.Text("Script file missing.");
            return;
        }

        var variables = LuaScriptManager.GetVariables(scriptPath);

        if (variables.Count == 0)
        {
            ImGui.Text("No editable variables found.");
            return;
        }

        foreach (var variable in variables)
        {
            // Entity references get a combo of entity names. Every other variable is a text field
            // whose raw text goes to UpdateVariable on each edit.
            if (variable.Kind == LuaVariableKind.EntityReference)
            {
                DrawEntityVariable(scriptPath, variable, scriptIndex);
                continue;
            }

            string value = variable.Value;

            // Script index plus LineIndex keeps IDs unique when two scripts declare a variable
            // with the same name.
            if (ImGui.InputText($"{variable.Name}##actorEditor{scriptIndex}_{variable.LineIndex}", ref value, 256))
                LuaScriptManager.UpdateVariable(scriptPath, variable, value);
        }
    }

    private static void DrawEntityVariable(string scriptPath, LuaVariable variable, int scriptIndex)
    {
        // Index 0 is the leading empty name, so an unset or unknown EntityName shows as blank.
        string[] entityNames = GetEntityNames();
        int selectedIndex = GetIndex(entityNames, variable.EntityName);

        ImGui.Text(variable.Name);
        ImGui.SameLine(120);

        if (ImGui.Combo($"##actorEditorEntityVariable_{scriptIndex}_{variable.LineIndex}", ref selectedIndex, entityNames, entityNames.Length))
            LuaScriptManager.UpdateVariable(scriptPath, variable, LuaScriptManager.FormatEntityReference(entityNames[selectedIndex]));
    }

    private static void DrawCustomComponents(Entity entity)
    {
        if (!ImGui.CollapsingHeader("Custom Components", ImGuiTreeNodeFlags.DefaultOpen))
            return;

        var custom = entity.Get<CustomComponent>();
        int selectedIndex = GetIndex(CustomComponents, custom.Name);

        if (ImGui.Combo("Component", ref selectedIndex, CustomComponents, CustomComponents.Length))
        {
            custom.Name = CustomComponents[selectedIndex];
            entity.Set(in custom);
            SaveManager.SaveCurrentProject();
        }
    }

    /// <summary>
    /// Runs every frame but only calls Set for components that are absent, so existing values are
    /// never reset. CameraComponent is left out on purpose here and is added only by choosing the
    /// Camera type.
    /// </summary>
    private static void EnsureEditableComponents(Entity entity)
    {
        if (!entity.Has<SceneObjectComponent>())
        {
            SceneObjectComponent sceneObject = new SceneObjectComponent();
            entity.Set(in sceneObject);
        }

        if (!entity.Has<TransformComponent>())
        {
            TransformComponent transform = new TransformComponent();
            entity.Set(in transform);
        }

        if (!entity.Has<MaterialComponent>())
        {
            MaterialComponent material = new MaterialComponent();
            entity.Set(in material);
        }

        if (!entity.Has<ParentComponent>())
        {
            ParentComponent parent = new ParentComponent();
            entity.Set(in parent);
        }

        if (!entity.Has<RenderMeshComponent>())
        {
            RenderMeshComponent renderMesh = new RenderMeshComponent();
            entity.Set(in renderMesh);
        }

        if (!entity.Has<ScriptComponent>())
        {
            ScriptComponent script = new ScriptComponent();
            entity.Set(in script);
        }

        if (!entity.Has<CustomComponent>())
        {
            CustomComponent custom = new CustomComponent();
            entity.Set(in custom);
        }
    }

    /// <summary>
    /// Linear search that returns 0 on a miss, so GetIndex(Materials, "Glass") is 0 and shows
    /// "Default"; a null value also gives 0.
    /// </summary>
    private static int GetIndex(string[] values, string value)
    {
        for (int i = 0; i < values.Length; i++)
        {
            if (values[i] == value)
                return i;
        }

        return 0;
    }

    private static string[] GetEntityNames()
    {
        // The leading empty string is the "no entity" choice at index 0.
        List<string> names = new List<string> { "" };

        foreach (Entity entity in EditorVariables.world.GetEntities())
        {
            if (entity && entity.Has<string>())
                names.Add(entity.Get<string>());
        }

        return names.ToArray();
    }
}
