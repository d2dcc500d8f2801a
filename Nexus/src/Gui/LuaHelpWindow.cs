/*
 * Shows a closable help window describing the Lua scripting API. The text is fixed and is not read
 * from the scripting runtime. Each section is a collapsing header that starts open, and rows use
 * one shared layout helper that puts the name and the description on the same line. Visibility is
 * controlled by the public IsOpen flag.
 */
using ImGuiNET;

namespace Nexus.Gui;

public static class LuaHelpWindow
{
    /// <summary>
    /// Other code sets this to true to show the window. The close button sets it back to false
    /// through the ref passed to Begin.
    /// </summary>
    public static bool IsOpen = false;

    public static void DrawLuaHelp()
    {
        // When closed, nothing is submitted, so the window vanishes on the frame after its close
        // button is pressed.
        if (!IsOpen)
            return;

        // End below is called unconditionally, matching this Begin call whatever Begin returns.
        ImGui.Begin("Lua Help", ref IsOpen);

        ImGui.Text("Nexus Lua");
        ImGui.Separator();

        ImGui.TextWrapped("Lua scripts run when you press Play. Every attached script slot gets its own runtime instance, so adding the same script twice runs it twice.");

        DrawLifecycle();
        DrawGlobals();
        DrawInputApi();
        DrawEntityApi();
        DrawExample();

        ImGui.End();
    }

    /// <summary>
    /// Each section returns early when its header is collapsed, which skips drawing its rows.
    /// </summary>
    private static void DrawLifecycle()
    {
        if (!ImGui.CollapsingHeader("Lifecycle", ImGuiTreeNodeFlags.DefaultOpen))
            return;

        ImGui.BulletText("Top-level code runs once when Play starts.");
        ImGui.BulletText("update(deltaTime) runs every frame while Play is active.");
        ImGui.BulletText("Update(deltaTime) also works if you prefer uppercase.");
    }

    private static void DrawGlobals()
    {
        if (!ImGui.CollapsingHeader("Globals", ImGuiTreeNodeFlags.DefaultOpen))
            return;

        // log and print are described with the same effect, so either can be used.
        DrawApiRow("log(value)", "Writes a [LUA] message to the Console window.");
        DrawApiRow("print(value)", "Also writes a [LUA] message to the Console window.");
        DrawApiRow("deltaTime", "Seconds since the last frame.");
        DrawApiRow("time", "Seconds since the engine started.");
        DrawApiRow("entity", "The object this script instance is attached to.");
        // The quotes around Name are escaped so they appear literally in the displayed signature.
        DrawApiRow("entityRef(\"Name\")", "Creates an entity variable that can be assigned in Properties.");
        DrawApiRow("input", "Keyboard and mouse helpers while Play is active.");
        DrawApiRow("mouse", "Mouse helpers with lock, unlock, position, and delta.");
    }

    private static void DrawInputApi()
    {
        if (!ImGui.CollapsingHeader("Input", ImGuiTreeNodeFlags.DefaultOpen))
            return;

        DrawApiRow("input.keyDown(\"W\")", "True while a key is held.");
        DrawApiRow("input.keyPressed(\"Space\")", "True on the frame a key is pressed.");
        DrawApiRow("input.keyReleased(\"A\")", "True on the frame a key is released.");
        DrawApiRow("input.mouseDown(\"Left\")", "True while a mouse button is held.");
        DrawApiRow("input.mousePressed(\"Right\")", "True on the frame a mouse button is pressed.");
        DrawApiRow("input.mouseReleased(\"Middle\")", "True on the frame a mouse button is released.");
        DrawApiRow("input.mouseX()", "Current mouse X position.");
        DrawApiRow("input.mouseY()", "Current mouse Y position.");
        DrawApiRow("input.mouseDeltaX()", "Mouse movement on X since the last frame.");
        DrawApiRow("input.mouseDeltaY()", "Mouse movement on Y since the last frame.");

        // The mouse table rows are listed under the Input header, next to the matching input
        // functions.
        DrawApiRow("mouse.lock()", "Locks and hides the cursor.");
        DrawApiRow("mouse.unlock()", "Unlocks and shows the cursor.");
        DrawApiRow("mouse.locked", "True when the cursor is locked.");
        DrawApiRow("mouse.unlocked", "True when the cursor is unlocked.");
        DrawApiRow("mouse.x()", "Current mouse X position.");
        DrawApiRow("mouse.y()", "Current mouse Y position.");
        DrawApiRow("mouse.deltaX()", "Mouse movement on X since the last frame.");
        DrawApiRow("mouse.deltaY()", "Mouse movement on Y since the last frame.");
    }

    private static void DrawEntityApi()
    {
        if (!ImGui.CollapsingHeader("Entity", ImGuiTreeNodeFlags.DefaultOpen))
            return;

        // Rows below document the per-entity fields exposed to scripts; rotations are described as
        // degrees.
        DrawApiRow("entity.name", "Read or change the object name.");
        DrawApiRow("entity.kind", "Read or change the object type, like Actor or Plane.");
        DrawApiRow("entity.material", "Read or change the material name.");
        DrawApiRow("entity.renderMesh", "Read or change the render mesh, like Box or Sphere.");
        DrawApiRow("entity.customComponent", "Read the custom component label.");
        DrawApiRow("entity.transform.x", "Read or change X.");
        DrawApiRow("entity.transform.y", "Read or change Y.");
        DrawApiRow("entity.transform.z", "Read or change Z.");
        DrawApiRow("entity.transform.rotationX", "Read or change X rotation in degrees.");
        DrawApiRow("entity.transform.rotationY", "Read or change Y rotation in degrees.");
        DrawApiRow("entity.transform.rotationZ", "Read or change Z rotation in degrees.");
        DrawApiRow("entity.transform.scaleX", "Read or change X scale.");
        DrawApiRow("entity.transform.scaleY", "Read or change Y scale.");
        DrawApiRow("entity.transform.scaleZ", "Read or change Z scale.");
        // Placed last in this section, this row pairs with the entityRef entry under Globals.
        DrawApiRow("target = entityRef(\"Cube\")", "Use this at the top of a script to make an entity dropdown in Properties.");
    }

    private static void DrawExample()
    {
        if (!ImGui.CollapsingHeader("Example", ImGuiTreeNodeFlags.DefaultOpen))
            return;

        // This is a verbatim string, so its doubled quotes display as single quotes and its line
        // breaks are kept. TextUnformatted shows the script exactly as written.
        ImGui.TextUnformatted(
@"speed = 2

target = entityRef("""")

log(""started "" .. entity.name)

function update(dt)
    if target.valid then
        target.transform.rotationY = target.transform.rotationY + 30 * dt
    end

    if input.keyDown(""D"") then
        entity.transform.x = entity.transform.x + speed * dt
    end

    if input.mouseDown(""Right"") then
        mouse.lock()
        entity.transform.rotationY = entity.transform.rotationY + mouse.deltaX() * 0.1
    else
        mouse.unlock()
    end
end");
    }

    /// <summary>
    /// Draws a bullet with the API name, then places the description on the same line at x offset
    /// 220 within the window, wrapping at the window edge.
    /// </summary>
    private static void DrawApiRow(string name, string description)
    {
        ImGui.BulletText(name);
        ImGui.SameLine(220);
        ImGui.TextWrapped(description);
    }
}
