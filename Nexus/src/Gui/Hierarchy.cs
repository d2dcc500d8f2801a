/*
 * Draws the editor's scene tree window and edits the entity world in EditorVariables.world through
 * it. Each entity is identified by its string component, and parenting is stored as a parent name
 * in ParentComponent. Because of that, the tree is rebuilt every frame by matching names: root
 * entities are drawn first, and each node recurses into the entities that name it as their parent.
 * The selection, the copy clipboard, the drag source and the pending rename live in static fields
 * that persist across frames. Context menu actions and drag-and-drop change components directly or
 * through ParentManager, and several of them then save the project through SaveManager.
 */
using System.Numerics;
using ImGuiNET;
using Nexus.Functions;
using Nexus.Variables;
using SimpleECS;

namespace Nexus.Gui;

public class Hierarchy
{
    /// <summary>
    /// Handle of the current selection. It is default when nothing is selected, which callers can
    /// test as false.
    /// </summary>
    public static Entity SelectedEntity => selectedEntity;
    /// <summary>
    /// Returns an empty string when nothing is selected or when the selected entity carries no
    /// string name.
    /// </summary>
    public static string SelectedEntityName => selectedEntity && selectedEntity.Has<string>()
        ? selectedEntity.Get<string>()
        : "";

    private static Entity selectedEntity;
    /// <summary>
    /// Snapshot taken by Copy. It stays null until the first Copy, which keeps Paste disabled. It
    /// is built from fresh component values, so pasting still works after the source entity is
    /// changed or deleted.
    /// </summary>
    private static EntityCopyData clipboardEntity;
    /// <summary>
    /// Name of the node being dragged, or empty when no drag is in progress. HandleDragParenting
    /// sets it, and any left-button release clears it.
    /// </summary>
    private static string draggedEntityName = "";
    /// <summary>
    /// The rename target is remembered by name, not by handle, and is looked up again when the
    /// Rename button is pressed.
    /// </summary>
    private static string renameTargetName = "";
    private static string renameValue = "";
    /// <summary>
    /// Set inside a node's context menu and consumed later in the same frame by DrawRenamePopup.
    /// </summary>
    private static bool shouldOpenRenamePopup;

    public static void ClearSelection()
    {
        selectedEntity = default;
    }

    /// <summary>
    /// Selects the first entity, in world enumeration order, whose name equals entityName. With two
    /// entities named "Cube", the one enumerated first wins. A blank name or no match clears the
    /// selection and returns false.
    /// </summary>
    public static bool SelectByName(string entityName)
    {
        if (string.IsNullOrWhiteSpace(entityName))
        {
            ClearSelection();
            return false;
        }

        foreach (Entity entity in EditorVariables.world.GetEntities())
        {
            if (!entity || !entity.Has<string>())
                continue;

            if (entity.Get<string>() == entityName)
            {
                selectedEntity = entity;
                return true;
            }
        }

        ClearSelection();
        return false;
    }

    public static void DrawHierarchy()
    {
        // Snapshot taken once per frame. Building it also gives every live entity a
        // ParentComponent, which GetParentName relies on.
        List<Entity> entities = GetEntities();

        ImGui.Begin("Hierarchy");
        ImGui.TextDisabled("Drag one entity onto another to parent it.");

        foreach (Entity entity in entities)
        {
            // Only roots start the recursion, so a parented entity is drawn inside its parent's
            // node rather than at the top level.
            if (entity && IsRootEntity(entity))
                DrawEntityNode(entity, entities);
        }

        // Releasing over empty space cancels the drag, so a stale name cannot parent on a later
        // click. Checked once after all nodes, so the node under the mouse sees the release first.
        if (!ImGui.IsMouseDown(ImGuiMouseButton.Left))
            draggedEntityName = "";

        // Drawn once per frame at the window's root, where its OpenPopup is issued too; drawn per
        // node, every root node would draw the same modal again.
        DrawRenamePopup();

        if (ImGui.Button("Add Actor"))
        {
            // Tries "Actor", then "Actor [1]", "Actor [2]" and so on. For example, with "Actor"
            // and "Actor [1]" present, the loop runs three times and picks "Actor [2]". Names are
            // checked against this frame's snapshot list.
            string baseName = "Actor";
            int copyNumber = 0;
            string newName = baseName;

            while (true)
            {
                bool exists = false;

                foreach (Entity other in entities)
                {
                    if (!other)
                        continue;

                    if (other.Has<string>() && other.Get<string>() == newName)
                    {
                        exists = true;
                        break;
                    }
                }

                if (!exists)
                    break;

                copyNumber++;
                newName = $"{baseName} [{copyNumber}]";
            }

            // The new actor gets the full component set with an empty parent, so it shows up as a
            // root, and it becomes the selection.
            Entity newEntity = EditorVariables.world.CreateEntity();

            newEntity.Set<string>(newName);
            newEntity.Set(new SceneObjectComponent
            {
                Kind = "Actor"
            });
            newEntity.Set(new ParentComponent());
            newEntity.Set(new TransformComponent());
            newEntity.Set(new MaterialComponent());
            newEntity.Set(new RenderMeshComponent());
            newEntity.Set(new ScriptComponent());
            newEntity.Set(new CustomComponent());

            selectedEntity = newEntity;
        }

        if (ImGui.Button("Add Camera"))
        {
            // Same unique-name search as Add Actor, using "Camera" as the base name.
            string baseName = "Camera";
            int copyNumber = 0;
            string newName = baseName;

            while (true)
            {
                bool exists = false;

                foreach (Entity other in entities)
                {
                    if (!other)
                        continue;

                    if (other.Has<string>() && other.Get<string>() == newName)
                    {
                        exists = true;
                        break;
                    }
                }

                if (!exists)
                    break;

                copyNumber++;
                newName = $"{baseName} [{copyNumber}]";
            }

            Entity newEntity = EditorVariables.world.CreateEntity();

            newEntity.Set<string>(newName);
            newEntity.Set(new SceneObjectComponent
            {
                Kind = "Camera"
            });
            newEntity.Set(new ParentComponent());
            // The camera starts at this position instead of the default transform, and it is the
            // only created kind that also gets a CameraComponent.
            newEntity.Set(new TransformComponent
            {
                X = 0,
                Y = 2,
                Z = -6
            });
            newEntity.Set(new MaterialComponent());
            newEntity.Set(new RenderMeshComponent());
            newEntity.Set(new CameraComponent());
            newEntity.Set(new ScriptComponent());
            newEntity.Set(new CustomComponent());

            selectedEntity = newEntity;
        }

        ImGui.End();
    }

    /// <summary>
    /// Collects every entity that tests true. As a side effect, it adds an empty ParentComponent to
    /// any entity that lacks one.
    /// </summary>
    private static List<Entity> GetEntities()
    {
        List<Entity> entities = new();

        foreach (Entity entity in EditorVariables.world.GetEntities())
        {
            if (!entity)
                continue;

            EnsureParentComponent(entity);
            entities.Add(entity);
        }

        return entities;
    }

    /// <summary>
    /// Draws one tree node and its subtree, handling selection, drag-parenting, the context menu
    /// and double-click for that node. Children are found by scanning the whole list for matching
    /// parent names.
    /// </summary>
    private static void DrawEntityNode(Entity entity, List<Entity> entities)
    {
        string entityName = GetEntityName(entity);
        bool hasChildren = HasChildren(entityName, entities);
        bool isSelected = entity.Equals(selectedEntity);

        ImGuiTreeNodeFlags flags =
            ImGuiTreeNodeFlags.OpenOnArrow |
            ImGuiTreeNodeFlags.SpanAvailWidth;

        // A leaf with NoTreePushOnOpen pushes nothing onto the tree stack. That is why TreePop
        // below runs only when hasChildren and open are both true; popping after a leaf would
        // unbalance the stack.
        if (!hasChildren)
            flags |= ImGuiTreeNodeFlags.Leaf | ImGuiTreeNodeFlags.NoTreePushOnOpen;

        if (isSelected)
            flags |= ImGuiTreeNodeFlags.Selected;

        // Only the text before "##" is displayed. The ID is built from the name, so it changes
        // when the entity is renamed.
        bool open = ImGui.TreeNodeEx(entityName + "##hierarchy_" + entityName, flags);

        // These checks query the item just submitted, so they must come right after TreeNodeEx and
        // before any child nodes are drawn.
        if (ImGui.IsItemClicked())
            selectedEntity = entity;

        HandleDragParenting(entity);

        DrawContextMenu(entity);

        // A double-click selects the node and hands the entity to ActorEditor.Open.
        if (ImGui.IsItemHovered() && ImGui.IsMouseDoubleClicked(ImGuiMouseButton.Left))
        {
            selectedEntity = entity;
            ActorEditor.Open(entity);
        }

        if (hasChildren && open)
        {
            // Each child recurses in turn, so the depth of drawing follows the parent-name chain.
            foreach (Entity child in entities)
            {
                if (GetParentName(child) == entityName)
                    DrawEntityNode(child, entities);
            }

            ImGui.TreePop();
        }
    }

    /// <summary>
    /// Right-click menu for one node. Opening it also makes that node the selection.
    /// </summary>
    private static void DrawContextMenu(Entity entity)
    {
        string entityName = GetEntityName(entity);

        // The popup ID includes the entity name, so each node gets its own menu.
        if (ImGui.BeginPopupContextItem("Hierarchy Context##" + entityName))
        {
            selectedEntity = entity;

            if (ImGui.MenuItem("Duplicate"))
            {
                // Creates a single entity, without copying any children. The copy keeps the
                // original's parent name, so it lands beside the original. For example, "Cube"
                // becomes "Cube Copy", or "Cube Copy 1" if that name is taken.
                Entity duplicated = CreateEntityFromCopy(
                    CopyEntity(entity),
                    GetAvailableName(entityName + " Copy")
                );

                selectedEntity = duplicated;
                SaveManager.SaveCurrentProject();
            }

            if (ImGui.MenuItem("Copy"))
                clipboardEntity = CopyEntity(entity);

            // Each paste rebuilds from the same snapshot. Pasting a copied "Cube" twice while
            // "Cube" still exists gives "Cube 1" and then "Cube 2".
            if (ImGui.MenuItem("Paste", "", false, clipboardEntity != null))
            {
                Entity pasted = CreateEntityFromCopy(
                    clipboardEntity,
                    GetAvailableName(clipboardEntity.Name)
                );

                selectedEntity = pasted;
                SaveManager.SaveCurrentProject();
            }

            // The destroyed entity must not be used by the items below, so the method returns
            // right away. EndPopup is still called because BeginPopupContextItem returned true.
            if (ImGui.MenuItem("Delete"))
            {
                DeleteEntity(entity);
                ImGui.EndPopup();
                return;
            }

            if (ImGui.BeginMenu("Parent"))
            {
                List<string> validNames = ParentManager.GetValidParentNames(entity);

                foreach (string validName in validNames)
                {
                    if (ImGui.MenuItem(validName))
                        ParentManager.SetParent(entity, validName);
                }

                ImGui.EndMenu();
            }

            if (ImGui.MenuItem("Unparent"))
                ParentManager.ClearParent(entity);

            // Choosing a listed entity makes this entity its parent, which is the reverse
            // direction of the Parent menu.
            if (ImGui.BeginMenu("Child"))
            {
                List<string> validNames = ParentManager.GetValidChildNames(entity);

                foreach (string validName in validNames)
                {
                    if (ImGui.MenuItem(validName))
                        ParentManager.SetParentByName(validName, entityName);
                }

                ImGui.EndMenu();
            }

            // Only records the target and raises the flag; the modal itself is opened by
            // DrawRenamePopup.
            if (ImGui.MenuItem("Rename"))
            {
                renameTargetName = entityName;
                renameValue = entityName;
                shouldOpenRenamePopup = true;
            }

            ImGui.EndPopup();
        }
    }

    /// <summary>
    /// Opens the modal when the flag is set, then applies or discards the typed name. Both buttons
    /// reset the stored name and value.
    /// </summary>
    private static void DrawRenamePopup()
    {
        if (shouldOpenRenamePopup)
        {
            ImGui.OpenPopup("Rename Entity");
            shouldOpenRenamePopup = false;
        }

        // Passing popupIsOpen by ref gives the modal a close button. BeginPopupModal returns false
        // while the modal is not open, so on most frames the method stops here.
        bool popupIsOpen = true;

        if (!ImGui.BeginPopupModal("Rename Entity", ref popupIsOpen, ImGuiWindowFlags.AlwaysAutoResize))
            return;

        // 128 is the size of the input buffer.
        ImGui.InputText("Name", ref renameValue, 128);

        if (ImGui.Button("Rename"))
        {
            // The target is looked up by its old name. If no entity has that name any more,
            // nothing changes, but the popup still closes and resets.
            Entity target = ParentManager.FindEntityByName(renameTargetName);

            if (target)
            {
                // A blank or whitespace-only entry becomes "Entity".
                string newName = string.IsNullOrWhiteSpace(renameValue)
                    ? "Entity"
                    : renameValue;

                target.Set<string>(newName);
                // Without this step, children still naming the old name would be shown as roots by
                // IsRootEntity.
                ParentManager.RenameParentReferences(renameTargetName, newName);
                selectedEntity = target;
                SaveManager.SaveCurrentProject();
            }

            renameTargetName = "";
            renameValue = "";
            ImGui.CloseCurrentPopup();
        }

        ImGui.SameLine();

        if (ImGui.Button("Cancel"))
        {
            renameTargetName = "";
            renameValue = "";
            ImGui.CloseCurrentPopup();
        }

        ImGui.EndPopup();
    }

    /// <summary>
    /// Snapshots an entity by building fresh component values field by field. Any missing component
    /// becomes a default value. Camera is the exception and stays null when absent, so
    /// CreateEntityFromCopy can tell there is no camera to add. The Scripts list is copied into a
    /// new list.
    /// </summary>
    private static EntityCopyData CopyEntity(Entity entity)
    {
        EntityCopyData copy = new()
        {
            Name = GetEntityName(entity),
            SceneObject = entity.Has<SceneObjectComponent>()
                ? new SceneObjectComponent
                {
                    Kind = entity.Get<SceneObjectComponent>().Kind
                }
                : new SceneObjectComponent(),
            Parent = entity.Has<ParentComponent>()
                ? new ParentComponent
                {
                    ParentName = entity.Get<ParentComponent>().ParentName
                }
                : new ParentComponent(),
            Transform = entity.Has<TransformComponent>()
                ? new TransformComponent
                {
                    X = entity.Get<TransformComponent>().X,
                    Y = entity.Get<TransformComponent>().Y,
                    Z = entity.Get<TransformComponent>().Z,
                    RotationX = entity.Get<TransformComponent>().RotationX,
                    RotationY = entity.Get<TransformComponent>().RotationY,
                    RotationZ = entity.Get<TransformComponent>().RotationZ,
                    ScaleX = entity.Get<TransformComponent>().ScaleX,
                    ScaleY = entity.Get<TransformComponent>().ScaleY,
                    ScaleZ = entity.Get<TransformComponent>().ScaleZ
                }
                : new TransformComponent(),
            Material = entity.Has<MaterialComponent>()
                ? new MaterialComponent
                {
                    Name = entity.Get<MaterialComponent>().Name
                }
                : new MaterialComponent(),
            RenderMesh = entity.Has<RenderMeshComponent>()
                ? new RenderMeshComponent
                {
                    Mesh = entity.Get<RenderMeshComponent>().Mesh
                }
                : new RenderMeshComponent(),
            Camera = entity.Has<CameraComponent>()
                ? new CameraComponent
                {
                    IsMain = entity.Get<CameraComponent>().IsMain,
                    Fov = entity.Get<CameraComponent>().Fov
                }
                : null,
            Script = entity.Has<ScriptComponent>()
                ? new ScriptComponent
                {
                    Name = entity.Get<ScriptComponent>().Name,
                    Scripts = new List<string>(entity.Get<ScriptComponent>().Scripts)
                }
                : new ScriptComponent(),
            Custom = entity.Has<CustomComponent>()
                ? new CustomComponent
                {
                    Name = entity.Get<CustomComponent>().Name
                }
                : new CustomComponent()
        };

        return copy;
    }

    /// <summary>
    /// Builds a new entity from a snapshot under the given name, copying the values again. Because
    /// of this, the snapshot is never shared with the entity and can be pasted any number of times.
    /// </summary>
    private static Entity CreateEntityFromCopy(EntityCopyData copy, string name)
    {
        Entity entity = EditorVariables.world.CreateEntity();

        entity.Set<string>(name);
        entity.Set(new SceneObjectComponent
        {
            Kind = copy.SceneObject.Kind
        });
        entity.Set(new ParentComponent
        {
            ParentName = copy.Parent.ParentName
        });
        entity.Set(new TransformComponent
        {
            X = copy.Transform.X,
            Y = copy.Transform.Y,
            Z = copy.Transform.Z,
            RotationX = copy.Transform.RotationX,
            RotationY = copy.Transform.RotationY,
            RotationZ = copy.Transform.RotationZ,
            ScaleX = copy.Transform.ScaleX,
            ScaleY = copy.Transform.ScaleY,
            ScaleZ = copy.Transform.ScaleZ
        });
        entity.Set(new MaterialComponent
        {
            Name = copy.Material.Name
        });
        entity.Set(new RenderMeshComponent
        {
            Mesh = copy.RenderMesh.Mesh
        });

        // A CameraComponent is added only when the source had one.
        if (copy.Camera != null)
        {
            entity.Set(new CameraComponent
            {
                IsMain = copy.Camera.IsMain,
                Fov = copy.Camera.Fov
            });
        }

        // A new list is created so that the snapshot and every paste each own their own Scripts
        // list.
        entity.Set(new ScriptComponent
        {
            Name = copy.Script.Name,
            Scripts = new List<string>(copy.Script.Scripts)
        });
        entity.Set(new CustomComponent
        {
            Name = copy.Custom.Name
        });

        return entity;
    }

    /// <summary>
    /// Destroys one entity, detaches its children, drops it from the selection and saves the
    /// project.
    /// </summary>
    private static void DeleteEntity(Entity entity)
    {
        string entityName = GetEntityName(entity);

        // Children naming the deleted entity get an empty parent name. They become roots and are
        // not adopted by a later entity that takes the same name.
        foreach (Entity other in EditorVariables.world.GetEntities())
        {
            if (!other || !other.Has<ParentComponent>())
                continue;

            ParentComponent parent = other.Get<ParentComponent>();

            if (parent.ParentName == entityName)
            {
                parent.ParentName = "";
                other.Set(parent);
            }
        }

        // Clears the selection so it does not keep a destroyed handle.
        if (entity.Equals(selectedEntity))
            selectedEntity = default;

        entity.Destroy();
        SaveManager.SaveCurrentProject();
    }

    /// <summary>
    /// Returns requestedName if no entity has it; otherwise appends a counter starting at 1. For
    /// example, "Cube Copy" becomes "Cube Copy 1" and then "Cube Copy 2". A blank request starts
    /// from "Entity".
    /// </summary>
    private static string GetAvailableName(string requestedName)
    {
        string baseName = string.IsNullOrWhiteSpace(requestedName)
            ? "Entity"
            : requestedName;

        string candidateName = baseName;
        int copyNumber = 1;

        while (ParentManager.FindEntityByName(candidateName))
        {
            candidateName = $"{baseName} {copyNumber}";
            copyNumber++;
        }

        return candidateName;
    }

    /// <summary>
    /// Called once per node. It records the node as the drag source while it is dragged, and on
    /// release over another node it parents the source to that node.
    /// </summary>
    private static void HandleDragParenting(Entity targetEntity)
    {
        string targetName = GetEntityName(targetEntity);

        // The name is recorded on every frame the held node is being dragged.
        if (ImGui.IsItemActive() && ImGui.IsMouseDragging(ImGuiMouseButton.Left))
            draggedEntityName = targetName;

        // AllowWhenBlockedByActiveItem is needed because the dragged node stays the active item
        // and would otherwise block hover detection on the drop target.
        if (!string.IsNullOrWhiteSpace(draggedEntityName) &&
            ImGui.IsItemHovered(ImGuiHoveredFlags.AllowWhenBlockedByActiveItem) &&
            ImGui.IsMouseReleased(ImGuiMouseButton.Left))
        {
            // Dropping a node onto itself changes nothing but still ends the drag.
            if (draggedEntityName != targetName)
                SetParent(draggedEntityName, targetName);

            draggedEntityName = "";
        }
    }

    /// <summary>
    /// Sets childName's parent to parentName and saves. It does nothing if the child is not found
    /// or if the link would close a loop.
    /// </summary>
    private static void SetParent(string childName, string parentName)
    {
        Entity childEntity = FindEntityByName(childName);

        if (!childEntity || WouldCreateCycle(childName, parentName))
            return;

        ParentComponent parent = childEntity.Has<ParentComponent>()
            ? childEntity.Get<ParentComponent>()
            : new ParentComponent();

        parent.ParentName = parentName;
        childEntity.Set(parent);

        SaveManager.SaveCurrentProject();
    }

    /// <summary>
    /// Walks up from the proposed parent through stored parent names. For example, if A is B's
    /// parent and A is dropped on B, the walk visits B and then A, which equals the child, so it
    /// returns true. It returns false when the chain reaches a blank or unknown name.
    /// </summary>
    private static bool WouldCreateCycle(string childName, string parentName)
    {
        string checkedName = parentName;

        while (!string.IsNullOrWhiteSpace(checkedName))
        {
            if (checkedName == childName)
                return true;

            Entity checkedEntity = FindEntityByName(checkedName);

            if (!checkedEntity)
                return false;

            checkedName = GetParentName(checkedEntity);
        }

        return false;
    }

    /// <summary>
    /// An entity counts as a root when its parent name is blank or matches no existing entity, so
    /// entities with dangling parent names still appear at the top level.
    /// </summary>
    private static bool IsRootEntity(Entity entity)
    {
        return string.IsNullOrWhiteSpace(GetParentName(entity)) ||
               !FindEntityByName(GetParentName(entity));
    }

    /// <summary>
    /// Linear scan that returns true at the first entity naming entityName as its parent.
    /// </summary>
    private static bool HasChildren(string entityName, List<Entity> entities)
    {
        foreach (Entity entity in entities)
        {
            if (GetParentName(entity) == entityName)
                return true;
        }

        return false;
    }

    /// <summary>
    /// Returns the first entity in world order with that exact name. If none is found, it returns
    /// default, which callers test as false.
    /// </summary>
    private static Entity FindEntityByName(string entityName)
    {
        foreach (Entity entity in EditorVariables.world.GetEntities())
        {
            if (entity && entity.Has<string>() && entity.Get<string>() == entityName)
                return entity;
        }

        return default;
    }

    /// <summary>
    /// Entities without a string component are shown and matched as "Entity".
    /// </summary>
    private static string GetEntityName(Entity entity)
    {
        return entity.Has<string>() ? entity.Get<string>() : "Entity";
    }

    /// <summary>
    /// Ensures the component exists before Get reads it. Returns an empty string for a handle that
    /// tests false.
    /// </summary>
    private static string GetParentName(Entity entity)
    {
        EnsureParentComponent(entity);
        return entity ? entity.Get<ParentComponent>().ParentName : "";
    }

    private static void EnsureParentComponent(Entity entity)
    {
        if (entity && !entity.Has<ParentComponent>())
            entity.Set(new ParentComponent());
    }

    /// <summary>
    /// Detached snapshot used by Copy, Paste and Duplicate. A null Camera marks a source without a
    /// camera.
    /// </summary>
    private class EntityCopyData
    {
        public string Name { get; set; } = "";
        public SceneObjectComponent SceneObject { get; set; } = new();
        public ParentComponent Parent { get; set; } = new();
        public TransformComponent Transform { get; set; } = new();
        public MaterialComponent Material { get; set; } = new();
        public RenderMeshComponent RenderMesh { get; set; } = new();
        public CameraComponent? Camera { get; set; }
        public ScriptComponent Script { get; set; } = new();
        public CustomComponent Custom { get; set; } = new();
    }
}
