using System;
using System.Numerics;
using Raylib_cs;

namespace Nexus.Rendering;

/// <summary>
/// Provides a simple fly camera for the editor scene viewport.
/// </summary>
public static class EditorCamera
{
  /// <summary>
  /// The current Raylib camera used while rendering the editor scene.
  /// </summary>
  public static Camera3D Camera = new()
  {
    Position = new Vector3(6.0f, 4.0f, 6.0f),
    Target = Vector3.Zero,
    Up = Vector3.UnitY,
    FovY = 60.0f,
    Projection = CameraProjection.Perspective
  };

  private const float MouseSensitivity = 0.003f;
  private const float MoveSpeed = 8.0f;
  /// <summary>
  /// The first Update rebuilds Target from yaw and pitch, so the initial Target only lasts until
  /// then.
  /// </summary>
  private static float yaw = -3.0f * MathF.PI / 4.0f;
  private static float pitch = -0.35f;
  private static bool wasLooking;

  /// <summary>
  /// Updates the editor camera from mouse and keyboard input.
  /// Movement is only active while right mouse is held so shortcuts and text editing stay usable.
  /// </summary>
  /// <param name="canControl">True when the viewport should be allowed to control the camera.</param>
  public static void Update(bool canControl)
  {
    bool isLooking = canControl && Raylib.IsMouseButtonDown(MouseButton.Right);

    if (isLooking && !wasLooking)
    {
      Raylib.DisableCursor();
      // Discards the delta caused by capturing the cursor, so the view does not jump on the first
      // look frame.
      Raylib.GetMouseDelta();
    }
    else if (!isLooking && wasLooking)
    {
      Raylib.EnableCursor();
    }

    wasLooking = isLooking;

    if (!isLooking)
    {
      // Target is refreshed even without input, so outside changes to Position keep the view
      // direction.
      UpdateTarget();
      return;
    }

    Vector2 mouseDelta = Raylib.GetMouseDelta();
    yaw += mouseDelta.X * MouseSensitivity;
    pitch -= mouseDelta.Y * MouseSensitivity;
    // Staying within ±1.5 rad keeps forward away from straight up, where the cross product with
    // UnitY below would be zero.
    pitch = Math.Clamp(pitch, -1.5f, 1.5f);

    Vector3 forward = GetForward();
    // For a forward of (0, 0, 1) this gives (1, 0, 0), the camera's left side, so D subtracts it
    // and A adds it.
    Vector3 right = Vector3.Normalize(Vector3.Cross(Vector3.UnitY, forward));
    Vector3 movement = Vector3.Zero;

    if (Raylib.IsKeyDown(KeyboardKey.W))
    {
      movement += forward;
    }
    if (Raylib.IsKeyDown(KeyboardKey.S))
    {
      movement -= forward;
    }
    if (Raylib.IsKeyDown(KeyboardKey.D))
    {
      movement -= right;
    }
    if (Raylib.IsKeyDown(KeyboardKey.A))
    {
      movement += right;
    }
    if (Raylib.IsKeyDown(KeyboardKey.E) || Raylib.IsKeyDown(KeyboardKey.Space))
    {
      movement += Vector3.UnitY;
    }
    if (Raylib.IsKeyDown(KeyboardKey.Q))
    {
      movement -= Vector3.UnitY;
    }

    if (movement.LengthSquared() > 0.0f)
    {
      // Normalizing keeps diagonal movement the same speed. At 60 fps, 8 units per second is about
      // 0.13 units per frame.
      Camera.Position += Vector3.Normalize(movement) * MoveSpeed * Raylib.GetFrameTime();
    }

    UpdateTarget();
  }

  /// <summary>
  /// Gets the normalized camera look direction from yaw and pitch.
  /// </summary>
  private static Vector3 GetForward()
  {
    return Vector3.Normalize(new Vector3(
      MathF.Cos(pitch) * MathF.Cos(yaw),
      MathF.Sin(pitch),
      MathF.Cos(pitch) * MathF.Sin(yaw)));
  }

  /// <summary>
  /// Rebuilds the render camera target from its position and yaw/pitch state.
  /// </summary>
  private static void UpdateTarget()
  {
    Camera.Target = Camera.Position + GetForward();
    Camera.Up = Vector3.UnitY;
  }
}
