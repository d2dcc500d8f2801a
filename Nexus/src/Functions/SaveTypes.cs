/*
 * Defines the data written as project and scene JSON, and the component classes stored on
 * entities. ProjectData holds metadata and one ProjectSceneData. A scene holds a skybox plus two
 * entity lists: plain names, and full SceneEntityData records. Property initializers supply the
 * defaults kept for any field missing from the JSON.
 */
using System;
using System.Collections.Generic;
using SimpleECS;

namespace Nexus.Functions;

public class ProjectData
{
	public string Name { get; set; } = "Untitled Project";
	public string Icon { get; set; } = "";
	public ProjectColor IconColor { get; set; } = ProjectColor.Default;
	public string Version { get; set; } = "0.1.0";
	public string Author { get; set; } = "";
	public ProjectSceneData Scene { get; set; } = new();

	/// <summary>
	/// The lists are new, but their SceneEntityData items, the Transform and Camera inside them,
	/// and the Skybox are shared. Editing an entry or the skybox through the copy changes the
	/// original too.
	/// </summary>
	public ProjectData Copy()
	{
		return new ProjectData
		{
			Name = Name,
			Icon = Icon,
			IconColor = IconColor,
			Version = Version,
			Author = Author,
			Scene = new ProjectSceneData
			{
				Skybox = Scene.Skybox,
				Entities = new List<string>(Scene.Entities),
				SceneEntities = new List<SceneEntityData>(Scene.SceneEntities)
			}
		};
	}
}

public class ProjectSceneData
{
	public SkyboxData Skybox { get; set; } = new();
	public List<string> Entities { get; set; } = [];
	public List<SceneEntityData> SceneEntities { get; set; } = [];
}

public class SceneEntityData
{
	public string Name { get; set; } = "Entity";
	public string Kind { get; set; } = "Actor";
	public string Parent { get; set; } = "";
	public TransformComponent Transform { get; set; } = new();
	public string Material { get; set; } = "Default";
	public string RenderMesh { get; set; } = "None";
	/// <summary>
	/// Null means the entity has no camera; the loader also adds one when Kind is "Camera".
	/// </summary>
	public CameraComponent? Camera { get; set; }
	public string Script { get; set; } = "None";
	public List<string> Scripts { get; set; } = [];
	public string CustomComponent { get; set; } = "None";
}

public class SkyboxData
{
	public bool Enabled { get; set; } = true;
	public ProjectColor Color { get; set; } = new ProjectColor { R = 48, G = 62, B = 78, A = 255 };
}

public class ProjectSummary
{
	public string Name { get; set; } = "";
	public string Version { get; set; } = "";
	public string Author { get; set; } = "";
	public string Path { get; set; } = "";
}

public struct ProjectColor
{
	public byte R { get; set; }
	public byte G { get; set; }
	public byte B { get; set; }
	public byte A { get; set; }

	public static ProjectColor Default => new() { R = 70, G = 130, B = 180, A = 255 };

	/// <summary>
	/// Random.Next excludes its upper bound, so each channel falls in 40 to 229, and alpha is
	/// always 255.
	/// </summary>
	public static ProjectColor Random(System.Random random)
	{
		return new ProjectColor
		{
			R = (byte)random.Next(40, 230),
			G = (byte)random.Next(40, 230),
			B = (byte)random.Next(40, 230),
			A = 255
		};
	}

	public Raylib_cs.Color ToRaylibColor()
	{
		return new Raylib_cs.Color(R, G, B, A);
	}
}

public class SceneObjectComponent
{
	public string Kind { get; set; } = "Actor";
}

public class ParentComponent
{
	public string ParentName { get; set; } = "";
}

public class TransformComponent
{
	public float X { get; set; }
	public float Y { get; set; }
	public float Z { get; set; }
	public float RotationX { get; set; }
	public float RotationY { get; set; }
	public float RotationZ { get; set; }
	/// <summary>
	/// Scale defaults to 1, so a new transform leaves size unchanged.
	/// </summary>
	public float ScaleX { get; set; } = 1f;
	public float ScaleY { get; set; } = 1f;
	public float ScaleZ { get; set; } = 1f;
}

public class MaterialComponent
{
	public string Name { get; set; } = "Default";
}

public class RenderMeshComponent
{
	public string Mesh { get; set; } = "None";
}

public class CameraComponent
{
	public bool IsMain { get; set; } = true;
	public float Fov { get; set; } = 60f;
}

public class ScriptComponent
{
	public string Name { get; set; } = "None";
	public List<string> Scripts { get; set; } = [];
}

public class CustomComponent
{
	public string Name { get; set; } = "None";
}
