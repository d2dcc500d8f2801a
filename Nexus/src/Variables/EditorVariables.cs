using SimpleECS;
using Raylib_cs;

namespace Nexus.Variables{

  /// <summary>
  /// EditorVariables houdt de ECS-wereld, motornaam, motorversie en motorkleur bij.
  /// </summary>
  public class EditorVariables{
    /// <summary>
    /// Created once when the type is first touched; every scene query and render pass reads this
    /// single world.
    /// </summary>
    public static World world = SimpleECS.World.Create("Nexus");
    public static string EngineName = "Nexus Engine 1";
    public static string EngineVersion = "0.1.0";
    public static Color EngineColor = Color.SkyBlue;
  }
}
