/*
 * Draws the editor's main menu bar and the two modal dialogs it opens, all from static state, once
 * per frame through DrawTopBar. Menu items only set flags, fill form fields or call managers;
 * OpenRequestedPopups turns the flags into OpenPopup calls after the menu bar has closed. Both
 * dialogs are then drawn every frame but only show while their popup is open. New Project and
 * Project Settings share one form and one set of fields, and projectDialogMode picks the title,
 * the button label and the SaveManager call. QuitRequested is a public flag that the frame loop
 * reads.
 */
using System;
using ImGuiNET;
using Nexus.Functions;
using Nexus.Variables;
using Raylib_cs;

namespace Nexus.Gui;

public class TopBar
{
    // ==========================================================
    // Private Fields
    // ==========================================================

    private static bool shouldOpenProjectDialog = false;
    /// <summary>
    /// Set by the Quit item and never reset here.
    /// </summary>
    public static bool QuitRequested = false;
    private static bool shouldOpenLoadProjectDialog = false;
    /// <summary>
    /// Picks both the form's behaviour and the popup title used to open and draw it.
    /// </summary>
    private static ProjectDialogMode projectDialogMode = ProjectDialogMode.NewProject;

    /// <summary>
    /// Form buffers that InputText edits in place; OpenProjectDialog fills or resets them each time
    /// the form opens.
    /// </summary>
    private static string projectName = "Untitled Project";
    private static string projectIcon = "";
    private static string projectVersion = "0.1.0";
    private static string projectAuthor = "";
    /// <summary>
    /// Shared by the Save item and both dialogs; OpenProjectDialog clears it, but opening Load
    /// Project does not, so that dialog can show the last message.
    /// </summary>
    private static string statusMessage = "";
    /// <summary>
    /// Refreshed only when Load Project is clicked, so projects saved while the dialog is open are
    /// not listed.
    /// </summary>
    private static ProjectSummary[] projects = Array.Empty<ProjectSummary>();

    private enum ProjectDialogMode
    {
        NewProject,
        ProjectSettings
    }

    // ==========================================================
    // Public Functions
    // ==========================================================

    public static void DrawTopBar()
    {
        // ==========================================================
        // Draw the main ImGui menu bar
        // ==========================================================

        if (ImGui.BeginMenuBar())
        {
            // Menus appear left to right in this order, and EndMenuBar runs only when BeginMenuBar
            // succeeded.
            DrawFileMenu();
            DrawEditMenu();
            DrawWindowMenu();
            DrawPlayModeControls();
            ImGui.EndMenuBar();
        }

        // Popups are opened at this level, outside the menu bar, so OpenPopup and the
        // BeginPopupModal calls below use the same ID stack and the titles match.
        OpenRequestedPopups();
        DrawProjectDialog();
        DrawLoadProjectDialog();
    }

    private static void DrawFileMenu()
    {
        // ==========================================================
        // File-level project commands
        // ==========================================================

        if (!ImGui.BeginMenu("File"))
            return;

        if (ImGui.MenuItem("Load Project"))
        {
            // The project list is loaded when the item is clicked, not on every frame.
            projects = SaveManager.GetProjects();
            shouldOpenLoadProjectDialog = true;
        }

        if (ImGui.MenuItem("New Project"))
        {
            OpenProjectDialog(ProjectDialogMode.NewProject);
        }

        if (ImGui.MenuItem("Save Project"))
        {
            // With no project open, Save falls back to the New Project form.
            if (SaveManager.HasOpenProject)
            {
                SaveManager.SaveCurrentProject();
                statusMessage = "Saved " + SaveManager.CurrentProject?.Name;
            }
            else
            {
                OpenProjectDialog(ProjectDialogMode.NewProject);
            }
        }

        ImGui.Separator();
        if (ImGui.MenuItem("Quit"))
        {
            // Only asks the frame loop to stop, as closing the window mid-frame crashes the draw
            // calls after it; the rest of this frame's ImGui calls still run, so EndMenu must stay.
            QuitRequested = true;
        }
        ImGui.EndMenu();
    }

    private static void DrawEditMenu()
    {
        // ==========================================================
        // Edit project metadata after a project exists
        // ==========================================================

        if (ImGui.BeginMenu("Edit"))
        {
            // The item is greyed out and cannot be clicked while no project is open.
            if (ImGui.MenuItem("Project Settings", "", false, SaveManager.HasOpenProject))
            {
                OpenProjectDialog(ProjectDialogMode.ProjectSettings);
            }
            ImGui.EndMenu();
        }
    }

    private static void DrawWindowMenu()
    {
        // ==========================================================
        // Control panel visibility flags stored on each editor window
        // ==========================================================

        if (ImGui.BeginMenu("Window"))
        {
            // Each item toggles its window's IsOpen flag directly through the ref.
            ImGui.MenuItem("Asset Manager", "", ref AssetManager.IsOpen);
            ImGui.MenuItem("Scene", "", ref SceneViewport.IsOpen);
            ImGui.MenuItem("Properties", "", ref Properties.IsOpen);
            ImGui.MenuItem("Scene Settings", "", ref SceneSettings.IsOpen);
            ImGui.MenuItem("Script Editor", "", ref ScriptEditor.IsOpen);
            ImGui.MenuItem("Actor Editor", "", ref ActorEditor.IsOpen);
            ImGui.MenuItem("Console", "", ref ConsoleWindow.IsOpen);
            ImGui.MenuItem("Lua Help", "", ref LuaHelpWindow.IsOpen);
            ImGui.EndMenu();
        }
    }

    private static void DrawPlayModeControls()
    {
        // ==========================================================
        // Runtime controls live beside the editor menus
        // ==========================================================

        ImGui.Separator();

        string buttonLabel = PlayModeManager.IsPlaying ? "Stop" : "Play";
        // The selected flag marks the item while playing, so it reads as an active Stop toggle.
        if (ImGui.MenuItem(buttonLabel, "", PlayModeManager.IsPlaying))
        {
            PlayModeManager.TogglePlayMode();
        }

        ImGui.TextDisabled(PlayModeManager.StatusMessage);
    }

    private static void OpenProjectDialog(ProjectDialogMode mode)
    {
        // ==========================================================
        // Choose whether to create a fresh project or edit metadata
        // ==========================================================

        projectDialogMode = mode;

        // Settings mode with no current project falls back to the New Project defaults.
        if (mode == ProjectDialogMode.ProjectSettings && SaveManager.CurrentProject != null)
        {
            ProjectData currentProject = SaveManager.CurrentProject;
            projectName = currentProject.Name;
            projectIcon = currentProject.Icon;
            projectVersion = currentProject.Version;
            projectAuthor = currentProject.Author;
        }
        else
        {
            projectName = "Untitled Project";
            projectIcon = "";
            projectVersion = "0.1.0";
            projectAuthor = "";
        }

        statusMessage = "";
        shouldOpenProjectDialog = true;
    }

    private static void OpenRequestedPopups()
    {
        // ==========================================================
        // OpenPopup must be called outside the menu item that requests it
        // ==========================================================

        if (shouldOpenProjectDialog)
        {
            // The title is read from projectDialogMode, just as DrawProjectDialog reads it, so
            // both use the same popup ID.
            ImGui.OpenPopup(GetProjectDialogTitle());
            shouldOpenProjectDialog = false;
        }

        if (shouldOpenLoadProjectDialog)
        {
            ImGui.OpenPopup("Load Project");
            shouldOpenLoadProjectDialog = false;
        }
    }

    private static string GetProjectDialogTitle()
    {
        return projectDialogMode == ProjectDialogMode.ProjectSettings ? "Project Settings" : "New Project";
    }

    private static void DrawProjectDialog()
    {
        // ==========================================================
        // Shared form for New Project and Project Settings
        // ==========================================================

        bool projectDialogOpen = true;
        // The open flag starts at true each frame and is not kept between frames; passing it gives
        // the modal a close button.
        if (!ImGui.BeginPopupModal(GetProjectDialogTitle(), ref projectDialogOpen, ImGuiWindowFlags.AlwaysAutoResize))
            return;

        // InputText limits are 128 for the name, 8 for the icon, 64 for the version and 128 for
        // the author.
        ImGui.InputText("Name", ref projectName, 128);
        ImGui.InputText("Icon", ref projectIcon, 8);
        ImGui.Text("Leave icon empty to use the first letter and a random color.");
        ImGui.InputText("Version", ref projectVersion, 64);
        ImGui.InputText("Author", ref projectAuthor, 128);

        if (!string.IsNullOrWhiteSpace(statusMessage))
        {
            ImGui.Separator();
            ImGui.Text(statusMessage);
        }

        ImGui.Separator();

        if (ImGui.Button(projectDialogMode == ProjectDialogMode.ProjectSettings ? "Apply" : "Create"))
        {
            // Built from the form fields whichever mode is active; only the SaveManager call below
            // differs.
            ProjectData projectData = SaveManager.CreateProjectData(projectName, projectIcon, projectVersion, projectAuthor);

            if (projectDialogMode == ProjectDialogMode.ProjectSettings)
            {
                SaveManager.SaveProjectSettings(projectData);
                // The name is read back from CurrentProject after saving, and the ?. gives an
                // empty name if it is null.
                statusMessage = "Updated " + SaveManager.CurrentProject?.Name;
            }
            else
            {
                SaveManager.CreateNewProject(projectData);
                statusMessage = "Created " + projectData.Name;
            }

            // The dialog closes after either action, whatever the save or create call did.
            ImGui.CloseCurrentPopup();
        }

        ImGui.SameLine();
        if (ImGui.Button("Cancel"))
        {
            ImGui.CloseCurrentPopup();
        }

        ImGui.EndPopup();
    }

    private static void DrawLoadProjectDialog()
    {
        // ==========================================================
        // Load an existing project from the saved project list
        // ==========================================================

        bool loadProjectOpen = true;
        if (!ImGui.BeginPopupModal("Load Project", ref loadProjectOpen, ImGuiWindowFlags.AlwaysAutoResize))
            return;

        // With no projects, the search folder is shown so the user can see where projects are
        // expected.
        if (projects.Length == 0)
        {
            ImGui.Text("No saved projects found.");
            ImGui.Text(SaveManager.ProjectsRoot);
        }
        else
        {
            foreach (ProjectSummary project in projects)
            {
                if (ImGui.Selectable(project.Name + "  " + project.Version))
                {
                    // On failure the popup stays open and the error is shown below the list.
                    if (SaveManager.LoadProject(project.Path))
                    {
                        statusMessage = "Loaded " + project.Name;
                        ImGui.CloseCurrentPopup();
                    }
                    else
                    {
                        statusMessage = "Could not load " + project.Name;
                    }
                }

                if (!string.IsNullOrWhiteSpace(project.Author))
                {
                    ImGui.Text("Author: " + project.Author);
                }
            }
        }

        // Also shows messages left over from the Save item or the project form.
        if (!string.IsNullOrWhiteSpace(statusMessage))
        {
            ImGui.Separator();
            ImGui.Text(statusMessage);
        }

        ImGui.Separator();

        if (ImGui.Button("Close"))
        {
            ImGui.CloseCurrentPopup();
        }

        ImGui.EndPopup();
    }
}
