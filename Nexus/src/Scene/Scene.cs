using System.Numerics;
using Raylib_cs;
using Nexus.Functions;
using Nexus.Rendering;

namespace Nexus.Scene;

/// <summary>
/// Handles rendering the live 3D scene shown by the scene viewport.
/// </summary>
public static class Scene{

  /// <summary>
  /// Renders the scene into the currently active Raylib render target.
  /// </summary>
  /// <param name="canControlCamera">True when the viewport is allowed to move the camera.</param>
  /// <param name="viewportWidth">The current viewport width in pixels.</param>
  /// <param name="viewportHeight">The current viewport height in pixels.</param>
  public static void RenderScene(bool canControlCamera, int viewportWidth, int viewportHeight)
  {
    // An enabled skybox also sets the clear color, so gaps around the sky sphere match it; with no
    // project loaded the engine color is used.
    Color backgroundColor = SaveManager.CurrentProject?.Scene.Skybox.Enabled == true
      ? SaveManager.CurrentProject.Scene.Skybox.Color.ToRaylibColor()
      : Nexus.Variables.EditorVariables.EngineColor;
    Raylib.ClearBackground(backgroundColor);

    // Runs in play mode too, with control off, so a held right-click look is released and the
    // cursor shown again when play starts.
    EditorCamera.Update(canControlCamera && !PlayModeManager.IsPlaying);
    Camera3D renderCamera = PlayModeManager.IsPlaying ? GetPlayCamera() : EditorCamera.Camera;

    Raylib.BeginMode3D(renderCamera);

    // Drawn first with depth writes off, so the entities and grid drawn after it always cover it.
    DrawSkybox(renderCamera);
    DrawSceneEntities();
    Raylib.DrawGrid(20, 1.0f);

    Raylib.EndMode3D();
  }

  /// <summary>
  /// Draws all visual ECS entities from the scene.
  /// </summary>
  private static void DrawSceneEntities()
  {
    foreach (SimpleECS.Entity entity in Nexus.Variables.EditorVariables.world.GetEntities())
    {
      // Skips entities that convert to false, such as default or destroyed handles, and anything
      // that is not a scene object.
      if (!entity || !entity.Has<SceneObjectComponent>())
      {
        continue;
      }

      SceneObjectComponent sceneObject = entity.Get<SceneObjectComponent>();
      // Missing components fall back to default instances, so a bare scene object still draws.
      TransformComponent transform = entity.Has<TransformComponent>() ? entity.Get<TransformComponent>() : new TransformComponent();
      MaterialComponent material = entity.Has<MaterialComponent>() ? entity.Get<MaterialComponent>() : new MaterialComponent();
      RenderMeshComponent renderMesh = entity.Has<RenderMeshComponent>() ? entity.Get<RenderMeshComponent>() : new RenderMeshComponent();
      Vector3 position = GetWorldPosition(entity);

      // Kind matching is exact and case-sensitive; any other kind is drawn as a render mesh.
      if (sceneObject.Kind == "Plane")
      {
        DrawPlane(position, transform);
      }
      else if (sceneObject.Kind == "Camera")
      {
        DrawCameraGizmo(position);
      }
      else
      {
        DrawRenderMesh(renderMesh.Mesh, position, transform, material);
      }
    }
  }

  /// <summary>
  /// Returns the active gameplay camera, falling back to the editor camera when no main camera exists.
  /// </summary>
  private static Camera3D GetPlayCamera()
  {
    // The first main camera found in world order wins; camera entities without a transform are
    // ignored.
    foreach (SimpleECS.Entity entity in Nexus.Variables.EditorVariables.world.GetEntities())
    {
      if (!entity || !entity.Has<CameraComponent>() || !entity.Has<TransformComponent>())
      {
        continue;
      }

      CameraComponent camera = entity.Get<CameraComponent>();
      if (!camera.IsMain)
      {
        continue;
      }

      Vector3 position = GetWorldPosition(entity);
      TransformComponent transform = entity.Get<TransformComponent>();
      Vector3 forward = GetForward(transform);
      return new Camera3D
      {
        Position = position,
        Target = position + forward,
        Up = Vector3.UnitY,
        FovY = camera.Fov,
        Projection = CameraProjection.Perspective
      };
    }

    // With no usable main camera, play mode renders from the editor camera.
    return EditorCamera.Camera;
  }

  /// <summary>
  /// Draws a simple camera object marker in the editor.
  /// </summary>
  private static void DrawCameraGizmo(Vector3 position)
  {
    // The marker is hidden in play mode so it never shows in the game view.
    if (PlayModeManager.IsPlaying)
    {
      return;
    }

    Raylib.DrawCubeWires(position, 0.5f, 0.3f, 0.35f, Color.Yellow);
    // The direction line always points along world +Z and ignores the entity's rotation.
    Raylib.DrawLine3D(position, position + Vector3.UnitZ, Color.Yellow);
  }

  /// <summary>
  /// Draws a plane entity centered at its transform position.
  /// </summary>
  /// <param name="position">The plane entity position.</param>
  /// <param name="transform">The plane transform.</param>
  private static void DrawPlane(Vector3 position, TransformComponent transform)
  {
    // Push and pop keep this entity's transform from leaking into later draws.
    Rlgl.PushMatrix();
    ApplyTransform(position, transform);
    // Drawn at the origin because ApplyTransform has already moved the matrix; the 20 by 20 size
    // is scaled by the transform.
    Raylib.DrawPlane(Vector3.Zero, new Vector2(20.0f, 20.0f), new Color(92, 110, 106, 255));
    Rlgl.PopMatrix();
  }

  /// <summary>
  /// Draws a mesh entity from its render mesh and transform.
  /// </summary>
  private static void DrawRenderMesh(string mesh, Vector3 position, TransformComponent transform, MaterialComponent material)
  {
    Color color = GetMaterialColor(material.Name);
    Rlgl.PushMatrix();
    ApplyTransform(position, transform);

    // Meshes not listed here draw nothing, though the matrix is still pushed and popped.
    switch (mesh)
    {
      case "Box":
        Raylib.DrawCube(Vector3.Zero, 1.0f, 1.0f, 1.0f, color);
        break;
      case "Sphere":
        Raylib.DrawSphere(Vector3.Zero, 0.5f, color);
        break;
      case "Cylinder":
        Raylib.DrawCylinder(Vector3.Zero, 0.5f, 0.5f, 1.0f, 24, color);
        break;
      case "Cone":
        // A cone is a cylinder whose top radius is zero.
        Raylib.DrawCylinder(Vector3.Zero, 0.0f, 0.5f, 1.0f, 24, color);
        break;
    }

    Rlgl.PopMatrix();
  }

  /// <summary>
  /// Applies position and rotation/scale transform values to the current rlgl matrix stack.
  /// </summary>
  private static void ApplyTransform(Vector3 position, TransformComponent transform)
  {
    // The matrix stack applies these to vertices in reverse, so scale comes first, then Z, Y and X
    // rotation in degrees, then translation.
    Rlgl.Translatef(position.X, position.Y, position.Z);
    Rlgl.Rotatef(transform.RotationX, 1.0f, 0.0f, 0.0f);
    Rlgl.Rotatef(transform.RotationY, 0.0f, 1.0f, 0.0f);
    Rlgl.Rotatef(transform.RotationZ, 0.0f, 0.0f, 1.0f);
    Rlgl.Scalef(transform.ScaleX, transform.ScaleY, transform.ScaleZ);
  }

  /// <summary>
  /// Calculates the forward vector from a transform's pitch and yaw rotation.
  /// </summary>
  private static Vector3 GetForward(TransformComponent transform)
  {
    // RotationX sets the vertical tilt and RotationY the heading; both zero gives forward (0, 0,
    // 1), and RotationX 90 gives (0, -1, 0).
    float yaw = transform.RotationX * (MathF.PI / 180.0f);
    float pitch = transform.RotationY * (MathF.PI / 180.0f);
    Vector3 forward = new Vector3(
      MathF.Cos(yaw) * MathF.Sin(pitch),
      -MathF.Sin(yaw),
      MathF.Cos(yaw) * MathF.Cos(pitch));
    // A zero vector would turn into NaN when normalized, so +Z is used instead.
    return forward == Vector3.Zero ? Vector3.UnitZ : Vector3.Normalize(forward);
  }

  /// <summary>
  /// Computes the displayed world position for an entity, including parent offsets.
  /// </summary>
  private static Vector3 GetWorldPosition(SimpleECS.Entity entity)
  {
    // Each query starts with a fresh visited set, so results do not carry over between entities.
    return GetWorldPosition(entity, []);
  }

  /// <summary>
  /// Recursively computes the parent-inclusive world position.
  /// </summary>
  private static Vector3 GetWorldPosition(SimpleECS.Entity entity, HashSet<string> visited)
  {
    if (!entity)
    {
      return Vector3.Zero;
    }

    // Unnamed entities are not tracked. A parent is always found by name, so every ancestor can
    // still be caught by the loop check.
    string entityName = entity.Has<string>() ? entity.Get<string>() : "";
    // A repeated name ends the walk. With A parented to B and B parented to A, A's position is
    // B.local plus A.local.
    if (!string.IsNullOrWhiteSpace(entityName) && !visited.Add(entityName))
    {
      return Vector3.Zero;
    }

    TransformComponent transform = entity.Has<TransformComponent>() ? entity.Get<TransformComponent>() : new TransformComponent();
    Vector3 localPosition = new Vector3(transform.X, transform.Y, transform.Z);
    if (!entity.Has<ParentComponent>())
    {
      return localPosition;
    }

    // Only positions add up; a parent's rotation and scale do not affect its children.
    string parentName = entity.Get<ParentComponent>().ParentName;
    if (string.IsNullOrWhiteSpace(parentName))
    {
      return localPosition;
    }

    // An unknown parent name yields a default entity, which contributes zero, so only the local
    // position remains.
    return GetWorldPosition(FindEntityByName(parentName), visited) + localPosition;
  }

  /// <summary>
  /// Finds an ECS entity by its ObjectName component.
  /// </summary>
  private static SimpleECS.Entity FindEntityByName(string entityName)
  {
    foreach (SimpleECS.Entity entity in Nexus.Variables.EditorVariables.world.GetEntities())
    {
      // With duplicate names, the first match in world order is treated as the parent.
      if (entity && entity.Has<string>() && entity.Get<string>() == entityName)
      {
        return entity;
      }
    }

    return default;
  }

  /// <summary>
  /// Converts a material component name into a Raylib draw color.
  /// </summary>
  private static Color GetMaterialColor(string material)
  {
    // Unknown or empty material names get the light grey default.
    return material switch
    {
      "Grid" => new Color(80, 160, 220, 255),
      "Matte" => new Color(140, 150, 155, 255),
      "Metal" => new Color(190, 195, 205, 255),
      _ => new Color(220, 220, 225, 255)
    };
  }

  /// <summary>
  /// Draws the optional project skybox around the camera.
  /// </summary>
  /// <param name="renderCamera">The camera currently being used for rendering.</param>
  private static void DrawSkybox(Camera3D renderCamera)
  {
    if (SaveManager.CurrentProject?.Scene.Skybox.Enabled != true)
    {
      return;
    }

    Color skyboxColor = SaveManager.CurrentProject.Scene.Skybox.Color.ToRaylibColor();

    // The 300-unit sphere is centered on the camera, so it always surrounds it. Culling is off so
    // its inner faces are visible from inside.
    Rlgl.DisableDepthMask();
    Rlgl.DisableBackfaceCulling();
    Raylib.DrawSphere(renderCamera.Position, 300.0f, skyboxColor);
    Rlgl.EnableBackfaceCulling();
    Rlgl.EnableDepthMask();
  }
}
