/*
 * Keeps a parent–child hierarchy among the entities in EditorVariables.world, linking them by name
 * rather than by entity handle. An entity's name is its string component, and its ParentComponent
 * stores its parent's name, with an empty name meaning no parent. Each lookup scans every entity
 * and takes the first name match, so duplicate names resolve to whichever entity the world yields
 * first. SetParent rejects self and cycle assignments through WouldCreateCycle, which follows
 * parent names upward, before writing and saving. When an entity is renamed,
 * RenameParentReferences keeps its children pointing at it but does not save.
 */
using System.Collections.Generic;
using SimpleECS;
using Nexus.Variables;

namespace Nexus.Functions;

public static class ParentManager
{
    // ==========================================================
    // Public Entity Lookup Functions
    // ==========================================================

    public static string GetEntityName(Entity entity)
    {
        // ==========================================================
        // Shared display-name lookup for hierarchy UI and validation
        // ==========================================================

        return entity && entity.Has<string>() ? entity.Get<string>() : "Entity";
    }

    /// <summary>
    /// Reading a parent has a side effect: entities without a ParentComponent are given one first.
    /// </summary>
    public static string GetParentName(Entity entity)
    {
        // ==========================================================
        // Entities created before parenting still fall back to no parent
        // ==========================================================

        EnsureParentComponent(entity);
        return entity && entity.Has<ParentComponent>() ? entity.Get<ParentComponent>().ParentName : "";
    }

    public static void EnsureParentComponent(Entity entity)
    {
        // Only valid entities without the component are changed; an existing ParentComponent is
        // never replaced.
        if (entity && !entity.Has<ParentComponent>())
        {
            entity.Set<ParentComponent>(new ParentComponent());
        }
    }

    public static Entity FindEntityByName(string entityName)
    {
        // A linear scan on every call; unnamed entities never match, even though GetEntityName
        // shows them as "Entity".
        foreach (Entity entity in EditorVariables.world.GetEntities())
        {
            if (entity && entity.Has<string>() && entity.Get<string>() == entityName)
            {
                return entity;
            }
        }

        // The default Entity signals no match, and callers test it with the bool conversion.
        return default;
    }

    // ==========================================================
    // Dropdown Helpers
    // ==========================================================

    public static List<string> GetValidParentNames(Entity child)
    {
        var options = new List<string>();
        string childName = GetEntityName(child);
        foreach (Entity entity in EditorVariables.world.GetEntities())
        {
            if (!entity || entity.Equals(child))
            {
                continue;
            }

            string parentName = GetEntityName(entity);
            // An entity is offered as a parent unless its parent chain reaches the child: if A is
            // a child of B, A is left out of B's options.
            if (!WouldCreateCycle(childName, parentName))
            {
                options.Add(parentName);
            }
        }

        return options;
    }

    public static List<string> GetValidChildNames(Entity parent)
    {
        var options = new List<string>();
        string parentName = GetEntityName(parent);
        foreach (Entity entity in EditorVariables.world.GetEntities())
        {
            if (!entity || entity.Equals(parent))
            {
                continue;
            }

            string childName = GetEntityName(entity);
            // The same check with the roles swapped: an entity is offered as a child unless the
            // parent's own chain already reaches it, so its ancestors are excluded.
            if (!WouldCreateCycle(childName, parentName))
            {
                options.Add(childName);
            }
        }

        return options;
    }

    // ==========================================================
    // Parent Assignment Functions
    // ==========================================================

    public static bool SetParent(Entity child, string parentName)
    {
        // ==========================================================
        // Validate every UI-exposed parent assignment before writing
        // ==========================================================

        if (!child)
        {
            return false;
        }

        string childName = GetEntityName(child);
        // An empty parentName passes both checks and clears the parent, just as ClearParent does.
        if (childName == parentName || WouldCreateCycle(childName, parentName))
        {
            return false;
        }

        // Reuses the existing component so its other fields are kept, then writes it back with
        // Set.
        ParentComponent parent = child.Has<ParentComponent>() ? child.Get<ParentComponent>() : new ParentComponent();
        parent.ParentName = parentName;
        child.Set<ParentComponent>(parent);
        // Every successful assignment saves the whole project at once.
        SaveManager.SaveCurrentProject();
        return true;
    }

    public static bool SetParentByName(string childName, string parentName)
    {
        // An unknown child name gives a default entity, which SetParent rejects by returning
        // false.
        return SetParent(FindEntityByName(childName), parentName);
    }

    public static void ClearParent(Entity child)
    {
        if (!child)
        {
            return;
        }

        ParentComponent parent = child.Has<ParentComponent>() ? child.Get<ParentComponent>() : new ParentComponent();
        parent.ParentName = "";
        child.Set<ParentComponent>(parent);
        SaveManager.SaveCurrentProject();
    }

    public static void RenameParentReferences(string oldName, string newName)
    {
        // Blank names and renames to the same name are ignored.
        if (string.IsNullOrWhiteSpace(oldName) || string.IsNullOrWhiteSpace(newName) || oldName == newName)
        {
            return;
        }

        foreach (Entity entity in EditorVariables.world.GetEntities())
        {
            if (!entity || !entity.Has<ParentComponent>())
            {
                continue;
            }

            // Only direct children are updated, and nothing is saved here; callers must save.
            ParentComponent parent = entity.Get<ParentComponent>();
            if (parent.ParentName == oldName)
            {
                parent.ParentName = newName;
                entity.Set<ParentComponent>(parent);
            }
        }
    }

    /// <summary>
    /// Example: C's parent is B and B's parent is A. Making A a child of C starts at C, moves to B,
    /// then to A, which equals the child, so this returns true. A chain that reaches an empty name
    /// or an unknown entity returns false.
    /// </summary>
    private static bool WouldCreateCycle(string childName, string parentName)
    {
        // ==========================================================
        // Walk the candidate parent chain; if it reaches the child, assignment is invalid
        // ==========================================================

        string currentName = parentName;
        while (!string.IsNullOrWhiteSpace(currentName))
        {
            if (currentName == childName)
            {
                return true;
            }

            Entity current = FindEntityByName(currentName);
            if (!current)
            {
                return false;
            }
            // GetParentName may add a ParentComponent to each ancestor it visits.
            currentName = GetParentName(current);
        }

        return false;
    }
}
