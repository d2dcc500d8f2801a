/*
 * Draws the editor's Properties window for whichever entity Hierarchy currently selects, with one
 * collapsible section per component kind. Each frame DrawProperties first gives the entity any
 * missing default components, so the section drawers can read them without checking. Each drawer
 * then copies component values into ImGui widgets and, only when a widget reports an edit, writes
 * the component back with Set and saves the whole project through SaveManager. Dropdown sections
 * share GetIndex and the fixed name tables at the end, and store the chosen string rather than its
 * index, while the script section also reads and rewrites variables inside the attached Lua files
 * through LuaScriptManager.
 */
using System.Numerics;
using ImGuiNET;
using Nexus.Functions;
using Nexus.Variables;
using SimpleECS;

namespace Nexus.Gui;

public static class Properties
{
    //state
    public static bool IsOpen = true;

    public static void DrawProperties()
    {
        if (!IsOpen)
        {
            return;
        }

        ImGui.Begin("Properties", ref IsOpen);

        Entity entity = Hierarchy.SelectedEntity;

        // The Entity's bool conversion is false for an empty selection, so in that case no
        // component is read below.
        if (!entity)
        {
            ImGui.Text("Select an entity to edit its properties.");
            // End has to be called before this early return as well, or the Begin above would be
            // left unpaired.
            ImGui.End();

            return;
        }

        // This must run before the drawers, because DrawTransform, DrawMaterial, DrawRendering,
        // DrawScripts and DrawCustomComponents call Get without checking Has first.
        EnsureEditableComponents(entity);
        DrawName(entity);
        DrawParenting(entity);
        DrawTransform(entity);
        DrawRendering(entity);
        DrawCamera(entity);
        DrawMaterial(entity);
        DrawScripts(entity);
        DrawCustomComponents(entity);

        ImGui.End();
    }

    private static void DrawName(Entity entity)
    {
        // The name is kept as a plain string component, and an entity without one is shown as
        // "Entity".
        string oldName = entity.Has<string>() ? entity.Get<string>() : "Entity";
        string name = oldName;

        if (ImGui.InputText("Name", ref name, 128))
        {
             // A blank or whitespace-only name is replaced by "Entity", so clearing the field
             // renames the entity to that default rather than leaving it unnamed.
             string newName = string.IsNullOrWhiteSpace(name) ? "Entity" : name;

             // A name already used by another entity is not applied, so its children keep their
             // parent.
             if (newName != oldName && ParentManager.FindEntityByName(newName))
             {
                 return;
             }

             // InputText reports a change on every keystroke, so typing a new name renames and
             // saves once per character. RenameParentReferences is given both strings so that
             // references made by name follow the entity.
             entity.Set(newName);
             ParentManager.RenameParentReferences(oldName, newName);
             SaveManager.SaveCurrentProject();
        }
    }

    private static void DrawParenting(Entity entity)
    {
        if (!ImGui.CollapsingHeader("Parenting", ImGuiTreeNodeFlags.DefaultOpen))
        {
            return;
        }

        ParentManager.EnsureParentComponent(entity);

        string parentName = ParentManager.GetParentName(entity);

        ImGui.Text("Parent: " + (string.IsNullOrWhiteSpace(parentName) ? "None" : parentName));

        if (ImGui.Button("Child This"))
        {
            // OpenPopup only marks the popup as open. Its contents are drawn by the BeginPopup
            // block below, which runs every frame and shows nothing while the popup is closed, so
            // the two id strings must match exactly.
            ImGui.OpenPopup("Child This To Parent");
        }

        ImGui.SameLine();

        if (ImGui.Button("Unparent"))
        {
            ParentManager.ClearParent(entity);
        }

        if (ImGui.BeginPopup("Child This To Parent"))
        {
            // ParentManager supplies the list of allowed parents. Choosing one sets the parent and
            // closes the popup in the same frame.
            foreach (string candidate in ParentManager.GetValidParentNames(entity))
            {
                if (ImGui.Selectable(candidate))
                {
                    ParentManager.SetParent(entity, candidate);
                    ImGui.CloseCurrentPopup();
                }
            }

            ImGui.EndPopup();
        }
    }

    private static void DrawTransform(Entity entity)
    {
        if (!ImGui.CollapsingHeader("Transform", ImGuiTreeNodeFlags.DefaultOpen))
        {
            return;
        }

        TransformComponent transform = entity.Get<TransformComponent>();

        // The fields are copied into locals so that each one can be passed by ref to DrawFloatRow.
        // The component is written back and the project saved only when at least one row reports
        // an edit.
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

        // This label only reflects whether a parent name exists; the same nine values are edited
        // either way.
        ImGui.TextDisabled(string.IsNullOrWhiteSpace(ParentManager.GetParentName(entity)) ? "World transform" : "Local transform");
        ImGui.Text("Position");

        // The id argument keeps the X, Y and Z rows of each group distinct. For example, position
        // X gets the id "##properties_X_drag" while rotation X gets "##propertiesRotation_X_drag";
        // if the ids were equal, ImGui would treat them as one widget.
        changed |= DrawFloatRow("X", ref x, "properties");
        changed |= DrawFloatRow("Y", ref y, "properties");
        changed |= DrawFloatRow("Z", ref z, "properties");

        ImGui.Text("Rotation");

        changed |= DrawFloatRow("X", ref rotationX, "propertiesRotation");
        changed |= DrawFloatRow("Y", ref rotationY, "propertiesRotation");
        changed |= DrawFloatRow("Z", ref rotationZ, "propertiesRotation");

        ImGui.Text("Scale");

        changed |= DrawFloatRow("X", ref scaleX, "propertiesScale");
        changed |= DrawFloatRow("Y", ref scaleY, "propertiesScale");
        changed |= DrawFloatRow("Z", ref scaleZ, "propertiesScale");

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

            entity.Set(transform);
            SaveManager.SaveCurrentProject();
        }
    }

    /// <summary>
    /// Draws one labelled row with a drag field and a typed field that both edit the same value,
    /// and returns true if either of them changed it this frame.
    /// </summary>
    private static bool DrawFloatRow(string label, ref float value, string id)
    {
        bool changed = false;

        ImGui.Text(label);
        // SameLine(24) puts the fields at a fixed x offset, so the rows line up with one another.
        ImGui.SameLine(24);

        ImGui.PushItemWidth(120);
        // The "##" prefix hides the label and leaves only the id. Dragging changes the value by
        // 0.1 for each pixel the mouse moves.
        changed |= ImGui.DragFloat("##" + id + "_" + label + "_drag", ref value, 0.1f);
        ImGui.PopItemWidth();

        ImGui.SameLine();

        ImGui.PushItemWidth(90);
        // Both fields take the same ref, so a value changed by the drag field appears in this
        // input field in the same frame.
        changed |= ImGui.InputFloat("##" + id + "_" + label + "_input", ref value);
        ImGui.PopItemWidth();

        return changed;
    }

    private static void DrawMaterial(Entity entity)
    {
        if (!ImGui.CollapsingHeader("Material", ImGuiTreeNodeFlags.DefaultOpen))
        {
            return;
        }

        MaterialComponent material = entity.Get<MaterialComponent>();
        // GetIndex falls back to 0, so a stored name that is not in Materials, such as "Glass",
        // displays as "Default" but is not overwritten until the user picks an entry.
        int selected = GetIndex(Materials, material.Name);

        ImGui.Text("Material");

        if (ImGui.Combo("##MaterialDropdown", ref selected, Materials, Materials.Length))
        {
            material.Name = Materials[selected];
            entity.Set(material);
            SaveManager.SaveCurrentProject();
        }
    }
 private static void DrawRendering(Entity entity)
    {
        if (!ImGui.CollapsingHeader("Rendering", ImGuiTreeNodeFlags.DefaultOpen))
        {
            return;
        }

        RenderMeshComponent render = entity.Get<RenderMeshComponent>();
        // This uses the same fallback as the material dropdown: an unknown mesh string shows as
        // "None", which is index 0.
        int selected = GetIndex(RenderMeshes, render.Mesh);

        if (ImGui.Combo("Render Mesh", ref selected, RenderMeshes, RenderMeshes.Length))
        {
            render.Mesh = RenderMeshes[selected];
            entity.Set(render);
            SaveManager.SaveCurrentProject();
        }
    }

    private static void DrawCamera(Entity entity)
    {
        // Camera is the only section that appears just when the component already exists, because
        // EnsureEditableComponents never adds a CameraComponent.
        if (!entity.Has<CameraComponent>())
        {
            return;
        }

        if (!ImGui.CollapsingHeader("Camera", ImGuiTreeNodeFlags.DefaultOpen))
        {
            return;
        }

        CameraComponent camera = entity.Get<CameraComponent>();
        bool isMain = camera.IsMain;
        float fov = camera.Fov;
        bool changed = false;

        changed |= ImGui.Checkbox("Main Camera", ref isMain);
        changed |= ImGui.InputFloat("FOV", ref fov);

        if (changed)
        {
            camera.IsMain = isMain;
            // FOV has a lower bound of 1 but no upper bound, so typing 0.5 or -30 stores 1, while
            // 500 is kept as typed.
            camera.Fov = fov < 1f ? 1f : fov;
            entity.Set(camera);
            SaveManager.SaveCurrentProject();
        }
    }

    private static void DrawScripts(Entity entity)
    {
        if (!ImGui.CollapsingHeader("Scripts", ImGuiTreeNodeFlags.DefaultOpen))
        {
            return;
        }

        ScriptComponent script = entity.Get<ScriptComponent>();

        ImGui.Text("Drop Lua scripts here or press Add Script.");
        // The button serves only as a drop target, and its own click result is ignored. While the
        // mouse is over it, a script handed over by a drop is taken from AssetManager and
        // attached.
        ImGui.Button("Scripts Drop Area", new Vector2(-1, 36));

        if (ImGui.IsItemHovered())
        {
            // This is called on every hovered frame, and a null or blank result means no script is
            // waiting.
            string scriptPath = AssetManager.ConsumeDroppedScript();

            if (!string.IsNullOrWhiteSpace(scriptPath))
            {
                AddScript(entity, scriptPath);
                // AddScript fetches and sets the component on its own, so script is fetched again
                // here so that the list below includes the new path.
                script = entity.Get<ScriptComponent>();
            }
        }

        if (ImGui.Button("Add Script"))
        {
            ImGui.OpenPopup("Add Script");
        }

        // Like the parenting popup, this is drawn every frame so that it can appear once the
        // button above opens it.
        DrawAddScriptPopup(entity);

        if (script.Scripts.Count == 0)
        {
            ImGui.Text("No scripts attached.");
            return;
        }

        for (int i = 0; i < script.Scripts.Count; i++)
        {
            string resolvedPath = LuaScriptManager.ResolveAssetPath(script.Scripts[i]);
            // Stored paths are asset-relative. A path that does not resolve to an existing file is
            // shown exactly as stored, so a missing script stays visible and can still be removed.
            string displayName = File.Exists(resolvedPath) ? LuaScriptManager.GetDisplayName(resolvedPath) : script.Scripts[i];

            // Appending "##script" and the index keeps two entries with the same display name
            // distinct.
            if (ImGui.TreeNode(displayName + "##script" + i))
            {
                if (ImGui.Button("Remove##script" + i))
                {
                    // After RemoveAt the later indices shift, so the loop stops at once. TreePop
                    // is called first because the break skips the TreePop at the end of this node.
                    script.Scripts.RemoveAt(i);
                    entity.Set(script);
                    SaveManager.SaveCurrentProject();
                    ImGui.TreePop();
                    break;
                }

                // Passing the index keeps the variable widget ids unique for each attached script,
                // even when the same file is attached twice.
                DrawScriptVariables(resolvedPath, i);
                ImGui.TreePop();
            }
        }
    }

    private static void DrawAddScriptPopup(Entity entity)
    {
        if (!ImGui.BeginPopup("Add Script"))
        {
            return;
        }

        string[] scriptPaths = LuaScriptManager.GetScripts();

        if (scriptPaths.Length == 0)
        {
            ImGui.Text("No Lua scripts found.");
        }

        foreach (string scriptPath in scriptPaths)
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
        ScriptComponent script = entity.Get<ScriptComponent>();
        // The path is stored in the asset-relative form that ResolveAssetPath turns back into a
        // file path when drawing. There is no duplicate check, so adding the same script twice
        // lists it twice.
        string assetPath = LuaScriptManager.ToAssetRelativePath(scriptPath);

        script.Scripts.Add(assetPath);
        script.Name = script.Scripts.Count == 0 ? "None" : "Lua Scripts";
        entity.Set(script);
        SaveManager.SaveCurrentProject();
    }

    private static void DrawScriptVariables(string scriptPath, int scriptIndex)
    {
        if (!ImGui.CollapsingHeader("Script Variables##" + scriptIndex, ImGuiTreeNodeFlags.DefaultOpen))
        {
            return;
        }

        if (!File.Exists(scriptPath))
        {
            ImGui.Text("Script file missing.");
            return;
        }

        // GetVariables is called again on every frame the section is open, and nothing is cached
        // here.
        System.Collections.Generic.List<LuaVariable> variables = LuaScriptManager.GetVariables(scriptPath);

        if (variables.Count == 0)
        {
            ImGui.Text("No editable variables found.");
            return;
        }

        foreach (LuaVariable variable in variables)
        {
            if (variable.Kind == LuaVariableKind.EntityReference)
            {
                DrawEntityVariable(scriptPath, variable, scriptIndex);
                continue;
            }

            string value = variable.Value;
            // The line index is added to the hidden id next to the script index, so two variables
            // with the same name on different lines get separate widgets.
            string label = variable.Name + "##" + scriptIndex + "_" + variable.LineIndex;

            if (ImGui.InputText(label, ref value, 256))
            {
                // Each edit passes the whole current text to UpdateVariable, together with the
                // LuaVariable it was read from.
                LuaScriptManager.UpdateVariable(scriptPath, variable, value);
            }
        }
    }

    private static void DrawEntityVariable(string scriptPath, LuaVariable variable, int scriptIndex)
    {
        // The name list starts with an empty entry. A reference that matches no entity therefore
        // shows as blank at index 0, and picking that entry writes the formatted form of an empty
        // name.
        string[] entityNames = GetEntityNames();
        int selected = GetIndex(entityNames, variable.EntityName);
        string label = "##entityVariable_" + scriptIndex + "_" + variable.LineIndex;

        ImGui.Text(variable.Name);
        // Text followed by SameLine(120) puts the variable name to the left of a combo that has no
        // label, aligned at x 120.
        ImGui.SameLine(120);

        if (ImGui.Combo(label, ref selected, entityNames, entityNames.Length))
        {
            LuaScriptManager.UpdateVariable(scriptPath, variable, LuaScriptManager.FormatEntityReference(entityNames[selected]));
        }
    }
 private static void DrawCustomComponents(Entity entity)
    {
        if (!ImGui.CollapsingHeader("Custom Components", ImGuiTreeNodeFlags.DefaultOpen))
        {
            return;
        }

        CustomComponent custom = entity.Get<CustomComponent>();
        // As with materials, the single chosen custom component is stored as its display string.
        int selected = GetIndex(CustomComponents, custom.Name);

        if (ImGui.Combo("Component", ref selected, CustomComponents, CustomComponents.Length))
        {
            custom.Name = CustomComponents[selected];
            entity.Set(custom);
            SaveManager.SaveCurrentProject();
        }
    }

    /// <summary>
    /// Adds a default-constructed component only where one is missing, so existing values are never
    /// reset. It runs on every frame while an entity is selected, but it writes only on the first
    /// frame that entity is shown.
    /// </summary>
    private static void EnsureEditableComponents(Entity entity)
    {
        if (!entity.Has<SceneObjectComponent>())
        {
            SceneObjectComponent sceneObject = new SceneObjectComponent();
            entity.Set(sceneObject);
        }

        if (!entity.Has<TransformComponent>())
        {
            TransformComponent transform = new TransformComponent();
            entity.Set(transform);
        }

        if (!entity.Has<MaterialComponent>())
        {
            MaterialComponent material = new MaterialComponent();
            entity.Set(material);
        }

        if (!entity.Has<ParentComponent>())
        {
            ParentComponent parent = new ParentComponent();
            entity.Set(parent);
        }

        if (!entity.Has<RenderMeshComponent>())
        {
            RenderMeshComponent render = new RenderMeshComponent();
            entity.Set(render);
        }

        if (!entity.Has<ScriptComponent>())
        {
            ScriptComponent script = new ScriptComponent();
            entity.Set(script);
        }

        if (!entity.Has<CustomComponent>())
        {
            CustomComponent custom = new CustomComponent();
            entity.Set(custom);
        }
    }

    /// <summary>
    /// Runs a linear search for the first exact, case-sensitive match and returns 0 when none is
    /// found. For example, GetIndex(Materials, "Metal") is 3 and GetIndex(Materials, "metal") is 0.
    /// </summary>
    private static int GetIndex(string[] values, string value)
    {
        for (int i = 0; i < values.Length; i++)
        {
            if (values[i] == value)
            {
                return i;
            }
        }

        return 0;
    }

    /// <summary>
    /// Choices are saved as strings, not indices, so reordering a table keeps saved choices.
    /// Renaming an entry makes saved uses of the old string display as index 0.
    /// </summary>
    private static readonly string[] Materials =
    {
        "Default",
        "Grid",
        "Matte",
        "Metal"
    };
private static readonly string[] RenderMeshes =
    {
        "None",
        "Box",
        "Sphere",
        "Cylinder",
        "Cone"
    };

    private static readonly string[] CustomComponents =
    {
        "None",
        "Box Collider",
        "Rigidbody",
        "Light"
    };

    /// <summary>
    /// The list is rebuilt on each call from every live entity that has a string name. Invalid or
    /// unnamed entities are skipped, duplicate names are kept, and the empty first entry stands for
    /// no entity.
    /// </summary>
    private static string[] GetEntityNames()
    {
        System.Collections.Generic.List<string> entityNames = new System.Collections.Generic.List<string> { "" };

        foreach (Entity entity in EditorVariables.world.GetEntities())
        {
            if (!entity || !entity.Has<string>())
            {
                continue;
            }

            entityNames.Add(entity.Get<string>());
        }

        return entityNames.ToArray();
    }
}
