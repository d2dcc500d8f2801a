/*
 * Manages the Lua scripts in the open project's Assets/Scripts folder and exposes their simple
 * assignments as editable variables. GetScripts and CreateScript list and create the .lua files.
 * GetVariables reads one file line by line and keeps each plain assignment with its zero-based
 * line index. UpdateVariable later uses that index to rewrite the same line, so a file must not
 * gain or lose lines between the two calls. Entity links are stored as entityRef("Name") values,
 * and script paths are saved relative to Assets and resolved back to full paths.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;

namespace Nexus.Functions;

public static class LuaScriptManager
{
    // ==========================================================
    // Public Properties
    // ==========================================================

    // Path to the Scripts folder in the project's 'Assets' folder.
    public static string? ScriptsPath => SaveManager.CurrentAssetsPath is null
        ? null
        : Path.Combine(SaveManager.CurrentAssetsPath, "Scripts");

    // ==========================================================
    // Private Static Fields
    // ==========================================================

    private static readonly Regex VariableRegex = new Regex(
        "^(?<indent>\\s*)(?<local>local\\s+)?(?<name>[A-Za-z_][A-Za-z0-9_]*)\\s*=\\s*(?<value>.+?)\\s*$",
        RegexOptions.Compiled);

    /// <summary>
    /// Anchored at both ends, so the whole value must be a single entityRef call with a
    /// double-quoted argument: entityRef( "Player" ) matches with entity Player, but
    /// entityRef("Player") .. x does not.
    /// </summary>
    private static readonly Regex EntityReferenceRegex = new Regex(
        "^entityRef\\s*\\(\\s*\"(?<entity>[^\"]*)\"\\s*\\)\\s*$",
        RegexOptions.Compiled);

    // ==========================================================
    // Public Functions
    // ==========================================================

    public static string[] GetScripts()
    {
        // ==========================================================
        // Return all Lua files from the current project's Scripts folder
        // ==========================================================

        if (ScriptsPath is null)
        {
            // With no project open this returns an empty array rather than null, so callers can
            // loop over the result without a check.
            return Array.Empty<string>();
        }
        // This does nothing if the folder exists, and it stops GetFiles from throwing on a fresh
        // project that has no Scripts folder yet.
        Directory.CreateDirectory(ScriptsPath);
        // Returns full paths of the .lua files directly in Scripts; subfolders are ignored.
        return Directory.GetFiles(ScriptsPath, "*.lua", SearchOption.TopDirectoryOnly);
    }

    public static string CreateScript(string scriptName)
    {
        // ==========================================================
        // Create a simple variable-only Lua script in the project
        // ==========================================================

        if (ScriptsPath is null)
        {
            // An empty string means no project is open, so callers must check it before using it
            // as a path.
            return "";
        }

        Directory.CreateDirectory(ScriptsPath);

        // Blank names become NewScript, and characters that are invalid in file names become
        // underscores.
        string safeName = SanitizeFileName(string.IsNullOrWhiteSpace(scriptName) ? "NewScript" : scriptName);
        string scriptPath = Path.Combine(ScriptsPath, safeName + ".lua");
        int index = 1;

        // Picks the first free name: if Enemy.lua exists it tries Enemy_1.lua, then Enemy_2.lua,
        // and so on, so an existing script is never overwritten.
        while (File.Exists(scriptPath))
        {
            scriptPath = Path.Combine(ScriptsPath, safeName + "_" + index + ".lua");
            index++;
        }

        // The starter body holds three plain assignments, so GetVariables will at once return
        // enabled, speed and displayName.
        string script =
            "-- Nexus Lua Script\nenabled = true\nspeed = 5\ndisplayName = \"New Script\"\n";
        File.WriteAllText(scriptPath, script);
        return scriptPath;
    }

    public static List<LuaVariable> GetVariables(string scriptPath)
    {
        // ==========================================================
        // Only plain single-line assignments are editable
        // ==========================================================

        var variables = new List<LuaVariable>();
        // A missing file gives an empty list, not an exception.
        if (!File.Exists(scriptPath))
        {
            return variables;
        }

        string[] lines = File.ReadAllLines(scriptPath);
        for (int i = 0; i < lines.Length; i++)
        {
            // VariableRegex takes optional leading whitespace, an optional "local ", an
            // identifier, "=", and the rest of the line without trailing spaces; "  local speed =
            // 5 " gives indent "  ", name speed, value 5. Indented lines match as well as
            // top-level ones.
            Match match = VariableRegex.Match(lines[i]);
            if (!match.Success || IsComplexValue(match.Groups["value"].Value))
            {
                continue;
            }

            // The value is trimmed before Kind and EntityName are derived from it. EntityName
            // stays empty unless the value is an entityRef call, and LineIndex is the zero-based
            // line that UpdateVariable rewrites.
            variables.Add(new LuaVariable
            {
                Name = match.Groups["name"].Value,
                Value = match.Groups["value"].Value.Trim(),
                Kind = GetVariableKind(match.Groups["value"].Value.Trim()),
                EntityName = GetEntityReferenceName(match.Groups["value"].Value.Trim()),
                LineIndex = i
            });
        }

        return variables;
    }

    public static void UpdateVariable(string scriptPath, LuaVariable variable, string newValue)
    {
        // ==========================================================
        // Rewrites a single variable line and preserves the original indent/local prefix
        // ==========================================================

        if (!File.Exists(scriptPath))
        {
            return;
        }

        string[] lines = File.ReadAllLines(scriptPath);
        // An index outside the file, for example after the script was shortened, quietly does
        // nothing.
        if (variable.LineIndex < 0 || variable.LineIndex >= lines.Length)
        {
            return;
        }

        // The line is matched again so that its current indent and local prefix are kept; if it is
        // no longer an assignment, nothing is written.
        Match match = VariableRegex.Match(lines[variable.LineIndex]);
        if (!match.Success)
        {
            return;
        }

        string localPrefix = match.Groups["local"].Success ? match.Groups["local"].Value : "";
        // The name comes from the variable, not the line, and newValue is written verbatim, so
        // callers must pass valid Lua such as a FormatEntityReference result or a quoted string.
        // Spacing is normalized: "\tlocal speed=5" with newValue 10 becomes "\tlocal speed = 10".
        lines[variable.LineIndex] = match.Groups["indent"].Value + localPrefix + variable.Name + " = " + newValue;
        // The whole file is rewritten, and every other line is written back as it was read.
        File.WriteAllLines(scriptPath, lines);
    }

    /// <summary>
    /// For example, Player becomes entityRef("Player"), and a name containing a quote or backslash
    /// is escaped first.
    /// </summary>
    public static string FormatEntityReference(string entityName)
    {
        // ==========================================================
        // Creates the Lua expression stored in entity-reference variables
        // ==========================================================

        return "entityRef(\"" + EscapeLuaString(entityName) + "\")";
    }

    /// <summary>
    /// For example, a full path ending in Scripts/Enemy.lua gives Enemy.
    /// </summary>
    public static string GetDisplayName(string scriptPath)
    {
        // ==========================================================
        // The actor properties panel shows file names, not full paths
        // ==========================================================

        return Path.GetFileNameWithoutExtension(scriptPath);
    }

    /// <summary>
    /// With no project open, the full path is returned unchanged; otherwise a script inside
    /// Assets/Scripts becomes Scripts/Name.lua with the platform's separator.
    /// </summary>
    public static string ToAssetRelativePath(string scriptPath)
    {
        // ==========================================================
        // Converts a full script path to an Assets-relative path for saving
        // ==========================================================

        if (SaveManager.CurrentAssetsPath is null)
        {
            return scriptPath;
        }
        return Path.GetRelativePath(SaveManager.CurrentAssetsPath, scriptPath);
    }

    /// <summary>
    /// Rooted paths pass through unchanged, so both full and relative stored paths resolve.
    /// </summary>
    public static string ResolveAssetPath(string scriptPath)
    {
        // ==========================================================
        // Resolves an Assets-relative script path to a full filesystem path
        // ==========================================================

        if (Path.IsPathRooted(scriptPath) || SaveManager.CurrentAssetsPath is null)
        {
            return scriptPath;
        }
        return Path.Combine(SaveManager.CurrentAssetsPath, scriptPath);
    }

    // ==========================================================
    // Private Static Functions
    // ==========================================================

    private static bool IsComplexValue(string value)
    {
        // ==========================================================
        // Tables, functions and values with comments are not editable
        // ==========================================================

        string trimmed = value.Trim();
        // Any "--" in the value, even one inside a string literal, hides that variable from the
        // editor.
        return trimmed.StartsWith("{") || trimmed.StartsWith("function") || trimmed.Contains("--");
    }

    private static LuaVariableKind GetVariableKind(string value)
    {
        // ==========================================================
        // UI uses this to choose plain text vs entity-reference widgets
        // ==========================================================

        return EntityReferenceRegex.IsMatch(value) ? LuaVariableKind.EntityReference : LuaVariableKind.Value;
    }

    private static string GetEntityReferenceName(string value)
    {
        // ==========================================================
        // Captures the target name from entityRef("Name")
        // ==========================================================

        Match match = EntityReferenceRegex.Match(value);
        // Returns an empty string for any value that is not an entityRef call.
        return match.Success ? match.Groups["entity"].Value : "";
    }

    /// <summary>
    /// Backslashes are doubled before quotes are escaped, so the backslash added before each quote
    /// is not doubled again: a"b becomes a\"b, not a\\"b.
    /// </summary>
    private static string EscapeLuaString(string value)
    {
        // ==========================================================
        // Prevents entity names from breaking the generated Lua string literal
        // ==========================================================

        return value.Replace("\\", "\\\\").Replace("\"", "\\\"");
    }

    private static string SanitizeFileName(string name)
    {
        // ==========================================================
        // Script names become file names, so strip filesystem-hostile characters
        // ==========================================================

        string safeName = string.IsNullOrWhiteSpace(name) ? "NewScript" : name.Trim();
        // Each platform-specific invalid character becomes an underscore; My/Script becomes
        // My_Script.
        foreach (char c in Path.GetInvalidFileNameChars())
        {
            safeName = safeName.Replace(c, '_');
        }
        return safeName;
    }
}

/// <summary>
/// Snapshot of one editable assignment as read by GetVariables; it goes stale if the file's lines
/// change afterwards.
/// </summary>
public class LuaVariable
{
    // ==========================================================
    // Properties
    // ==========================================================

    public string Name { get; set; } = "";
    public string Value { get; set; } = "";
    public LuaVariableKind Kind { get; set; } = LuaVariableKind.Value;
    public string EntityName { get; set; } = "";
    /// <summary>
    /// Zero-based index into the file's lines at read time.
    /// </summary>
    public int LineIndex { get; set; }
}
