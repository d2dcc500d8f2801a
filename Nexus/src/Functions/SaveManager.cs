/*
 * Saves projects and scenes as JSON on disk and rebuilds the editor's ECS world from them. All
 * methods share three pieces of static state: the open project, its folder and the current scene
 * file. CreateNewProject or LoadProject must set that state first; scene methods return early
 * without it. Saving copies the live world's entities into CurrentProject.Scene, writes the scene
 * file, then writes project.nexus.json, which embeds the same scene. Loading replaces
 * EditorVariables.world with a new world and fills it from full per-entity records, or from a
 * plain name list when there are no records.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.Json;
using Nexus.Variables;
using SimpleECS;

namespace Nexus.Functions;

public static class SaveManager
{
	/// <summary>
	/// One shared generator, used by EnsureProjectIcon to pick icon colors.
	/// </summary>
	private static readonly Random Random = new();
	/// <summary>
	/// Indented output is used for both project files and scene files written here.
	/// </summary>
	private static readonly JsonSerializerOptions JsonOptions = new()
	{
		WriteIndented = true
	};
	/// <summary>
	/// GetProjects looks for files with exactly this name at any depth under ProjectsRoot.
	/// </summary>
	private const string ProjectFileName = "project.nexus.json";
	public const string SceneFileExtension = ".NexusScene";

	public static ProjectData? CurrentProject { get; private set; }
	public static string? CurrentProjectPath { get; private set; }
	public static string? CurrentScenePath { get; private set; }

	/// <summary>
	/// Projects are kept beside the executable and resolved again on each access.
	/// </summary>
	public static string ProjectsRoot => Path.Combine(AppContext.BaseDirectory, "Projects");
	/// <summary>
	/// Null until a project path is set; callers fall back to the same folder layout with ??.
	/// </summary>
	public static string? CurrentAssetsPath => CurrentProjectPath == null ? null : Path.Combine(CurrentProjectPath, "Assets");
	public static string? CurrentScenesPath => CurrentProjectPath == null ? null : Path.Combine(CurrentProjectPath, "Scenes");
	public static bool HasOpenProject => CurrentProject != null && !string.IsNullOrWhiteSpace(CurrentProjectPath);

	/// <summary>
	/// A blank name or version falls back to a default, but icon and author are trimmed directly,
	/// so they must not be null. Example: name "  demo " with a blank icon gives Name "demo", Icon
	/// "D" and a random color.
	/// </summary>
	public static ProjectData CreateProjectData(string name, string icon, string version, string author)
	{
		ProjectData project = new()
		{
			Name = string.IsNullOrWhiteSpace(name) ? "Untitled Project" : name.Trim(),
			Icon = icon.Trim(),
			Version = string.IsNullOrWhiteSpace(version) ? "0.1.0" : version.Trim(),
			Author = author.Trim()
		};
		EnsureProjectIcon(project);
		return project;
	}

	/// <summary>
	/// The order matters: the project path must be set before CurrentScenesPath can resolve, and
	/// the new world must exist before the base plane is added to it. If "Demo" already exists as a
	/// folder, the project goes into "Demo_1".
	/// </summary>
	public static void CreateNewProject(ProjectData project)
	{
		CurrentProject = project;
		CurrentProjectPath = GetAvailableProjectPath(project.Name);
		EditorVariables.world = World.Create(project.Name);
		CurrentProject.Scene.Skybox.Enabled = true;
		CreateBasePlaneEntity();
		// The scene path is set before saving, so SaveCurrentProject also writes Main.NexusScene.
		CurrentScenePath = Path.Combine(CurrentScenesPath ?? CurrentProjectPath, "Main.NexusScene");
		SaveCurrentProject();
	}

	public static void SaveCurrentProject()
	{
		// Nothing is written during play mode, so runtime changes to the world never reach disk.
		if (PlayModeManager.IsPlaying)
			return;

		if (CurrentProject == null || string.IsNullOrWhiteSpace(CurrentProjectPath))
			return;

		EnsureProjectIcon(CurrentProject);
		// The folders are created again on every save, so a deleted folder comes back.
		Directory.CreateDirectory(CurrentProjectPath);
		Directory.CreateDirectory(CurrentAssetsPath ?? Path.Combine(CurrentProjectPath, "Assets"));
		Directory.CreateDirectory(LuaScriptManager.ScriptsPath ?? Path.Combine(CurrentProjectPath, "Assets", "Scripts"));
		Directory.CreateDirectory(CurrentScenesPath ?? Path.Combine(CurrentProjectPath, "Scenes"));
		// The world must be copied into the scene data first, because SaveCurrentScene writes
		// CurrentProject.Scene exactly as it stands.
		CurrentProject.Scene.SceneEntities = GetSceneEntities();
		CurrentProject.Scene.Entities = GetEntityNames();
		SaveCurrentScene();
		string json = JsonSerializer.Serialize(CurrentProject, JsonOptions);
		File.WriteAllText(Path.Combine(CurrentProjectPath, ProjectFileName), json);
	}

	/// <summary>
	/// Only the editable metadata is copied. A blank name or version keeps the old value, while
	/// icon and author are taken even when blank. A blank icon is then regenerated by
	/// EnsureProjectIcon with a new random color, which replaces the IconColor just copied.
	/// </summary>
	public static void SaveProjectSettings(ProjectData project)
	{
		if (CurrentProject == null || string.IsNullOrWhiteSpace(CurrentProjectPath))
			return;

		CurrentProject.Name = string.IsNullOrWhiteSpace(project.Name) ? CurrentProject.Name : project.Name.Trim();
		CurrentProject.Icon = project.Icon.Trim();
		CurrentProject.Version = string.IsNullOrWhiteSpace(project.Version) ? CurrentProject.Version : project.Version.Trim();
		CurrentProject.Author = project.Author.Trim();
		CurrentProject.IconColor = project.IconColor;
		EnsureProjectIcon(CurrentProject);
		SaveCurrentProject();
	}

	/// <summary>
	/// Returns false, with state unchanged, when the project file is missing or deserializes to
	/// null. Malformed JSON makes the deserializer throw rather than return false.
	/// </summary>
	public static bool LoadProject(string projectPath)
	{
		string filePath = Path.Combine(projectPath, ProjectFileName);
		if (!File.Exists(filePath))
			return false;

		string json = File.ReadAllText(filePath);
		ProjectData? project = JsonSerializer.Deserialize<ProjectData>(json);
		if (project == null)
			return false;

		EnsureProjectIcon(project);
		CurrentProject = project;
		CurrentProjectPath = projectPath;
		Directory.CreateDirectory(CurrentAssetsPath ?? Path.Combine(CurrentProjectPath, "Assets"));
		Directory.CreateDirectory(LuaScriptManager.ScriptsPath ?? Path.Combine(CurrentProjectPath, "Assets", "Scripts"));
		Directory.CreateDirectory(CurrentScenesPath ?? Path.Combine(CurrentProjectPath, "Scenes"));
		// The first file that Directory.GetFiles returns is loaded, and that order is not defined.
		// Passing false skips the pre-load save, so the world is not written before it is rebuilt.
		string[] sceneFiles = GetSceneFiles();
		if (sceneFiles.Length > 0 && LoadScene(sceneFiles[0], saveCurrentSceneBeforeLoad: false))
			return true;

		// Fallback: the scene embedded in project.nexus.json is used. With no scene path,
		// SaveCurrentScene writes nothing until a scene is created or loaded.
		CurrentScenePath = null;
		LoadSceneData(project.Scene);
		return true;
	}

	/// <summary>
	/// Returns an empty array when no project is open, and creates the Scenes folder when it is
	/// missing.
	/// </summary>
	public static string[] GetSceneFiles()
	{
		if (CurrentScenesPath == null)
			return [];

		Directory.CreateDirectory(CurrentScenesPath);
		return Directory.GetFiles(CurrentScenesPath, "*" + SceneFileExtension, SearchOption.TopDirectoryOnly);
	}

	/// <summary>
	/// Returns "" when no project is open. The name is sanitized and made unique: "Level" becomes
	/// Level.NexusScene, or Level_1.NexusScene if that file exists. The new file starts with a base
	/// plane in both entity lists. Because it is loaded with false, the scene open before is not
	/// saved before the switch.
	/// </summary>
	public static string CreateScene(string sceneName)
	{
		if (CurrentProject == null || CurrentScenesPath == null)
			return "";

		Directory.CreateDirectory(CurrentScenesPath);
		string fileName = SanitizeFileName(string.IsNullOrWhiteSpace(sceneName) ? "New Scene" : sceneName);
		string scenePath = GetAvailableScenePath(fileName);
		ProjectSceneData sceneData = new();
		sceneData.Skybox.Enabled = true;
		sceneData.SceneEntities.Add(CreateBasePlaneData());
		sceneData.Entities.Add("Base Plane");
		File.WriteAllText(scenePath, JsonSerializer.Serialize(sceneData, JsonOptions));
		LoadScene(scenePath, saveCurrentSceneBeforeLoad: false);
		return scenePath;
	}

	public static bool LoadScene(string scenePath, bool saveCurrentSceneBeforeLoad = true)
	{
		if (CurrentProject == null || !File.Exists(scenePath))
			return false;

		// The save happens only when switching to a different file. Reloading the same scene would
		// otherwise overwrite that file with the live world before reading it, and the reload
		// would do nothing.
		if (saveCurrentSceneBeforeLoad && ShouldSaveBeforeSceneSwitch(scenePath))
			SaveCurrentProject();

		string json = File.ReadAllText(scenePath);
		ProjectSceneData? sceneData;
		// Only JsonException is caught; IO errors from reading the file propagate.
		try
		{
			sceneData = JsonSerializer.Deserialize<ProjectSceneData>(json);
		}
		catch (JsonException)
		{
			return false;
		}
		if (sceneData == null)
			return false;

		// The path is set before the world is rebuilt, so the save that follows rewrites this
		// scene file and project.nexus.json from the loaded entities.
		CurrentScenePath = scenePath;
		LoadSceneData(sceneData);
		SaveCurrentProject();
		return true;
	}

	/// <summary>
	/// Compares full paths without regard to case, so "scenes/A.NexusScene" and
	/// "Scenes/a.NexusScene" count as the same file. Returns false when no scene is current.
	/// </summary>
	private static bool ShouldSaveBeforeSceneSwitch(string nextScenePath)
	{
		if (string.IsNullOrWhiteSpace(CurrentScenePath))
			return false;

		string currentPath = Path.GetFullPath(CurrentScenePath);
		string nextPath = Path.GetFullPath(nextScenePath);
		return !currentPath.Equals(nextPath, StringComparison.OrdinalIgnoreCase);
	}

	/// <summary>
	/// Refreshes CurrentProject.Scene from the world and returns it as JSON without writing to
	/// disk; RestoreSceneSnapshot accepts this string.
	/// </summary>
	public static string CaptureCurrentSceneJson()
	{
		if (CurrentProject == null)
			return "";

		CurrentProject.Scene.SceneEntities = GetSceneEntities();
		CurrentProject.Scene.Entities = GetEntityNames();
		return JsonSerializer.Serialize(CurrentProject.Scene, JsonOptions);
	}

	/// <summary>
	/// Rebuilds the world from a snapshot. The JSON is written to scenePath only when that path is
	/// not blank; otherwise CurrentScenePath stays as it was. project.nexus.json is not rewritten
	/// here.
	/// </summary>
	public static bool RestoreSceneSnapshot(string scenePath, string sceneJson)
	{
		if (CurrentProject == null || string.IsNullOrWhiteSpace(sceneJson))
			return false;

		ProjectSceneData? sceneData = JsonSerializer.Deserialize<ProjectSceneData>(sceneJson);
		if (sceneData == null)
			return false;

		if (!string.IsNullOrWhiteSpace(scenePath))
		{
			string? directory = Path.GetDirectoryName(scenePath);
			if (!string.IsNullOrWhiteSpace(directory))
				Directory.CreateDirectory(directory);
			File.WriteAllText(scenePath, sceneJson);
			CurrentScenePath = scenePath;
		}

		LoadSceneData(sceneData);
		return true;
	}

	/// <summary>
	/// Every project.nexus.json under the root counts, however deep. The summary's Path is the
	/// folder that holds the file, which is the form LoadProject expects.
	/// </summary>
	public static ProjectSummary[] GetProjects()
	{
		Directory.CreateDirectory(ProjectsRoot);
		List<ProjectSummary> projects = [];

		foreach (string filePath in Directory.GetFiles(ProjectsRoot, ProjectFileName, SearchOption.AllDirectories))
		{
			try
			{
				string json = File.ReadAllText(filePath);
				ProjectData? project = JsonSerializer.Deserialize<ProjectData>(json);
				if (project == null)
					continue;

				projects.Add(new ProjectSummary
				{
					Name = project.Name,
					Version = project.Version,
					Author = project.Author,
					Path = Path.GetDirectoryName(filePath) ?? ProjectsRoot
				});
			}
			catch
			{
				// Ignore invalid project files in the selection screen.
			}
		}

		return projects.ToArray();
	}

	/// <summary>
	/// Acts only when the icon is blank, so an existing icon keeps its stored color.
	/// </summary>
	private static void EnsureProjectIcon(ProjectData project)
	{
		if (!string.IsNullOrWhiteSpace(project.Icon))
			return;

		project.Icon = GetProjectInitial(project.Name);
		project.IconColor = ProjectColor.Random(Random);
	}

	/// <summary>
	/// Example: " nexus" gives "N", and a blank name gives "U" from "Untitled Project".
	/// </summary>
	private static string GetProjectInitial(string name)
	{
		string cleanName = string.IsNullOrWhiteSpace(name) ? "Untitled Project" : name.Trim();
		return cleanName[0].ToString().ToUpperInvariant();
	}

	/// <summary>
	/// The suffix always goes on the base name: if Demo and Demo_1 exist, the result is Demo_2, not
	/// Demo_1_1.
	/// </summary>
	private static string GetAvailableProjectPath(string projectName)
	{
		Directory.CreateDirectory(ProjectsRoot);

		string fileName = SanitizeFileName(projectName);
		string projectPath = Path.Combine(ProjectsRoot, fileName);
		int suffix = 1;

		while (Directory.Exists(projectPath))
		{
			projectPath = Path.Combine(ProjectsRoot, $"{fileName}_{suffix}");
			suffix++;
		}

		return projectPath;
	}

	/// <summary>
	/// Same numbering as project folders, but it checks files and falls back to ProjectsRoot when
	/// no project path is set.
	/// </summary>
	private static string GetAvailableScenePath(string sceneName)
	{
		string scenesPath = CurrentScenesPath ?? ProjectsRoot;
		string scenePath = Path.Combine(scenesPath, sceneName + SceneFileExtension);
		int suffix = 1;

		while (File.Exists(scenePath))
		{
			scenePath = Path.Combine(scenesPath, $"{sceneName}_{suffix}{SceneFileExtension}");
			suffix++;
		}

		return scenePath;
	}

	/// <summary>
	/// Every character invalid in file names becomes '_', so "A/B" becomes "A_B". A blank name
	/// becomes "Untitled Project", even for scenes.
	/// </summary>
	private static string SanitizeFileName(string name)
	{
		string cleanName = string.IsNullOrWhiteSpace(name) ? "Untitled Project" : name.Trim();
		foreach (char invalidChar in Path.GetInvalidFileNameChars())
			cleanName = cleanName.Replace(invalidChar, '_');

		return cleanName;
	}

	private static List<string> GetEntityNames()
	{
		List<string> entities = [];
		foreach (Entity entity in EditorVariables.world.GetEntities())
		{
			// Entities that convert to false are skipped, in both this list and the full records.
			if (!entity)
				continue;

			entities.Add(entity.Has<string>() ? entity.Get<string>() : "Entity");
		}

		return entities;
	}

	/// <summary>
	/// A missing component is replaced by its default, so every record is complete. The camera is
	/// recorded only when the entity really has one, so a null Camera means "no camera".
	/// </summary>
	private static List<SceneEntityData> GetSceneEntities()
	{
		List<SceneEntityData> entities = [];
		foreach (Entity entity in EditorVariables.world.GetEntities())
		{
			if (!entity)
				continue;

			TransformComponent transform = entity.Has<TransformComponent>() ? entity.Get<TransformComponent>() : new TransformComponent();
			MaterialComponent material = entity.Has<MaterialComponent>() ? entity.Get<MaterialComponent>() : new MaterialComponent();
			RenderMeshComponent renderMesh = entity.Has<RenderMeshComponent>() ? entity.Get<RenderMeshComponent>() : new RenderMeshComponent();
			CameraComponent camera = entity.Has<CameraComponent>() ? entity.Get<CameraComponent>() : new CameraComponent { IsMain = false };
			ScriptComponent script = entity.Has<ScriptComponent>() ? entity.Get<ScriptComponent>() : new ScriptComponent();
			CustomComponent custom = entity.Has<CustomComponent>() ? entity.Get<CustomComponent>() : new CustomComponent();
			SceneObjectComponent sceneObject = entity.Has<SceneObjectComponent>() ? entity.Get<SceneObjectComponent>() : new SceneObjectComponent();
			ParentComponent parent = entity.Has<ParentComponent>() ? entity.Get<ParentComponent>() : new ParentComponent();

			entities.Add(new SceneEntityData
			{
				Name = entity.Has<string>() ? entity.Get<string>() : "Entity",
				Kind = sceneObject.Kind,
				Parent = parent.ParentName,
				Transform = transform,
				Material = material.Name,
				RenderMesh = renderMesh.Mesh,
				Camera = entity.Has<CameraComponent>() ? camera : null,
				Script = script.Name,
				Scripts = new List<string>(script.Scripts),
				CustomComponent = custom.Name
			});
		}

		return entities;
	}

	/// <summary>
	/// Loads the name-only list: each entity gets default components. Kind is "Plane" only for the
	/// exact name "Base Plane", and no entity gets a camera.
	/// </summary>
	private static void LoadEntities(List<string> entityNames)
	{
		foreach (string name in entityNames)
		{
			Entity entity = EditorVariables.world.CreateEntity();
			entity.Set(in name);
			SceneObjectComponent sceneObject = new() { Kind = name == "Base Plane" ? "Plane" : "Actor" };
			entity.Set(in sceneObject);
			ParentComponent parent = new();
			entity.Set(in parent);
			TransformComponent transform = new();
			entity.Set(in transform);
			MaterialComponent material = new();
			entity.Set(in material);
			RenderMeshComponent renderMesh = new();
			entity.Set(in renderMesh);
			ScriptComponent script = new();
			entity.Set(in script);
			CustomComponent custom = new();
			entity.Set(in custom);
		}
	}

	/// <summary>
	/// Callers must check that CurrentProject is not null. The old world is replaced, not merged
	/// into. The full records are used whenever any exist, and the name list only when there are
	/// none.
	/// </summary>
	private static void LoadSceneData(ProjectSceneData sceneData)
	{
		CurrentProject!.Scene = sceneData;
		EditorVariables.world = World.Create(CurrentProject!.Name);
		if (sceneData.SceneEntities.Count > 0)
		{
			LoadSceneEntities(sceneData.SceneEntities);
		}
		else
		{
			LoadEntities(sceneData.Entities);
		}
	}

	private static void LoadSceneEntities(List<SceneEntityData> sceneEntities)
	{
		foreach (SceneEntityData data in sceneEntities)
		{
			Entity entity = EditorVariables.world.CreateEntity();
			string name = string.IsNullOrWhiteSpace(data.Name) ? "Entity" : data.Name;
			entity.Set(in name);
			SceneObjectComponent sceneObject = new() { Kind = string.IsNullOrWhiteSpace(data.Kind) ? "Actor" : data.Kind };
			entity.Set(in sceneObject);
			// Parents are stored by name; a null parent becomes an empty string.
			ParentComponent parent = new() { ParentName = data.Parent ?? "" };
			entity.Set(in parent);
			TransformComponent transform = data.Transform ?? new TransformComponent();
			entity.Set(in transform);
			MaterialComponent material = new() { Name = string.IsNullOrWhiteSpace(data.Material) ? "Default" : data.Material };
			entity.Set(in material);
			RenderMeshComponent renderMesh = new() { Mesh = string.IsNullOrWhiteSpace(data.RenderMesh) ? "None" : data.RenderMesh };
			entity.Set(in renderMesh);
			// A record with Kind "Camera" but no camera data gets a default camera: IsMain true,
			// Fov 60.
			if (data.Camera != null || data.Kind == "Camera")
			{
				CameraComponent camera = data.Camera ?? new CameraComponent();
				entity.Set(in camera);
			}
			ScriptComponent script = new()
			{
				Name = string.IsNullOrWhiteSpace(data.Script) ? "None" : data.Script,
				Scripts = data.Scripts ?? []
			};
			entity.Set(in script);
			CustomComponent custom = new() { Name = string.IsNullOrWhiteSpace(data.CustomComponent) ? "None" : data.CustomComponent };
			entity.Set(in custom);
		}
	}

	/// <summary>
	/// Writes CurrentProject.Scene without reading the world, so it saves only what the caller
	/// copied in beforehand.
	/// </summary>
	private static void SaveCurrentScene()
	{
		if (CurrentProject == null || string.IsNullOrWhiteSpace(CurrentScenePath))
			return;

		string? directory = Path.GetDirectoryName(CurrentScenePath);
		if (!string.IsNullOrWhiteSpace(directory))
			Directory.CreateDirectory(directory);

		string json = JsonSerializer.Serialize(CurrentProject.Scene, JsonOptions);
		File.WriteAllText(CurrentScenePath, json);
	}

	/// <summary>
	/// Builds the same plane that CreateBasePlaneData describes, so new projects and new scenes
	/// start alike.
	/// </summary>
	private static void CreateBasePlaneEntity()
	{
		Entity entity = EditorVariables.world.CreateEntity();
		string name = "Base Plane";
		entity.Set(in name);
		SceneObjectComponent sceneObject = new() { Kind = "Plane" };
		entity.Set(in sceneObject);
		ParentComponent parent = new();
		entity.Set(in parent);
		TransformComponent transform = new();
		entity.Set(in transform);
		MaterialComponent material = new() { Name = "Default" };
		entity.Set(in material);
		RenderMeshComponent renderMesh = new() { Mesh = "None" };
		entity.Set(in renderMesh);
		ScriptComponent script = new();
		entity.Set(in script);
		CustomComponent custom = new();
		entity.Set(in custom);
	}

	private static SceneEntityData CreateBasePlaneData()
	{
		return new SceneEntityData
		{
			Name = "Base Plane",
			Kind = "Plane",
			Parent = "",
			Transform = new TransformComponent(),
			Material = "Default",
			RenderMesh = "None",
			Script = "None",
			Scripts = [],
			CustomComponent = "None"
		};
	}
}
