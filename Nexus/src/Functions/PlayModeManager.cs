/*
 * Runs the editor's play mode. Starting it saves the project, snapshots the scene and editor
 * selection, then loads each Lua script file that ScriptComponent lists and that exists on disk
 * into its own MoonSharp runtime bound to its entity. Each frame, Update copies the entity's ECS
 * data into Lua tables, calls the script's update function, and writes the changed values back
 * into the components. Stopping drops all runtimes, releases the cursor and restores the captured
 * scene and editor state. Play and Stop share the static snapshot fields, so Stop restores
 * something only after a Play.
 */
using System;
using System.Collections.Generic;
using System.IO;
using MoonSharp.Interpreter;
using Nexus.Gui;
using Nexus.Logging;
using Nexus.Variables;
using Raylib_cs;
using SimpleECS;

namespace Nexus.Functions
{
    public static class PlayModeManager
    {
        /// <summary>
        /// Holds one entry per script file per entity, so an entity with three scripts gets three
        /// independent runtimes. Both Play and Stop clear it, so no instance outlives a play
        /// session.
        /// </summary>
        private static readonly List<LuaScriptInstance> scriptInstances = new();
        /// <summary>
        /// Holds the last status text. Load failures, update errors and every Lua print or log call
        /// overwrite it, so it shows whichever happened most recently.
        /// </summary>
        private static string statusMessage = "Stopped.";
        /// <summary>
        /// CaptureSceneState fills these snapshot fields and RestoreSceneState consumes them. An
        /// empty JSON string means there is nothing to restore.
        /// </summary>
        private static string prePlayScenePath = "";
        private static string prePlaySceneJson = "";
        private static string prePlaySelectedEntityName = "";
        private static string prePlayActorEditorName = "";
        private static bool prePlayActorEditorWasOpen;
        /// <summary>
        /// Cursor state shared by every script runtime. A lock in one script appears in each mouse
        /// table the next time that table is refreshed.
        /// </summary>
        private static bool mouseLocked;

        public static bool IsPlaying { get; private set; }
        public static string StatusMessage => statusMessage;

        public static void TogglePlayMode()
        {
            if (IsPlaying)
                Stop();
            else
                Play();
        }

        public static void Play()
        {
            // Saving and capturing happen before any script runs, so both hold the edited scene
            // rather than values changed by scripts.
            SaveManager.SaveCurrentProject();
            CaptureSceneState();
            scriptInstances.Clear();

            int loaded = 0;
            foreach (Entity entity in EditorVariables.world.GetEntities())
            {
                // Skips entities that test false or carry no ScriptComponent.
                if (!entity || !entity.Has<ScriptComponent>())
                    continue;

                ScriptComponent component = entity.Get<ScriptComponent>();
                foreach (string scriptPath in component.Scripts)
                {
                    string resolvedPath = LuaScriptManager.ResolveAssetPath(scriptPath);
                    // A missing file is logged and skipped, and the loop goes on. The final status
                    // line below replaces this message, so it stays visible only in the log.
                    if (!File.Exists(resolvedPath))
                    {
                        statusMessage = "Missing script: " + scriptPath;
                        Log.Warn(statusMessage);
                        continue;
                    }

                    // Counts only instances whose file ran without an exception. For example, two
                    // scripts found with one throwing gives "Loaded 1".
                    if (CreateScriptInstance(entity, resolvedPath))
                        loaded++;
                }
            }

            // Play mode is entered even when no script loaded.
            IsPlaying = true;
            statusMessage =
                $"Playing. Loaded {loaded} script instance(s).";
            Log.Info(statusMessage);
        }

        public static void Stop()
        {
            // Clearing the list releases every runtime and its entity references. The cursor is
            // then re-enabled in case a script locked it.
            scriptInstances.Clear();
            UnlockMouse();
            RestoreSceneState();
            IsPlaying = false;
            statusMessage = "Stopped.";
            Log.Info("Play mode stopped.");
        }

        private static void CaptureSceneState()
        {
            prePlayScenePath = SaveManager.CurrentScenePath ?? "";
            prePlaySceneJson = SaveManager.CaptureCurrentSceneJson();
            prePlaySelectedEntityName = Hierarchy.SelectedEntityName;
            prePlayActorEditorName = ActorEditor.OpenActorName;
            prePlayActorEditorWasOpen = ActorEditor.IsOpen;
        }

        private static void RestoreSceneState()
        {
            // With no snapshot the selection and actor editor are left untouched too. This happens
            // when Stop runs twice in a row, because the fields are cleared below.
            if (string.IsNullOrWhiteSpace(prePlaySceneJson))
                return;

            SaveManager.RestoreSceneSnapshot(prePlayScenePath, prePlaySceneJson);
            Hierarchy.SelectByName(prePlaySelectedEntityName);

            if (prePlayActorEditorWasOpen)
                ActorEditor.OpenByName(prePlayActorEditorName);
            else
                ActorEditor.ClearActor();

            // Clearing the snapshot makes restoring a one-shot action per Play.
            prePlayScenePath = "";
            prePlaySceneJson = "";
            prePlaySelectedEntityName = "";
            prePlayActorEditorName = "";
            prePlayActorEditorWasOpen = false;
        }

        public static void Update()
        {
            if (!IsPlaying)
                return;

            // Both values are Raylib seconds: the last frame's duration and the time since the
            // window opened.
            float deltaTime = Raylib.GetFrameTime();
            float time = (float)Raylib.GetTime();

            // Instances run in load order. RunUpdate catches each instance's errors, so one
            // failing script does not stop the rest.
            foreach (LuaScriptInstance instance in scriptInstances)
                RunUpdate(instance, deltaTime, time);
        }

        private static bool CreateScriptInstance(Entity entity, string scriptPath)
        {
            try
            {
                List<LuaEntityReference> entityReferences = new();
                Script runtime = CreateRuntime(entity, entityReferences);
                // Globals are seeded before DoFile so that top-level script code sees deltaTime as
                // 0 and a real time value.
                runtime.Globals["deltaTime"] = 0f;
                runtime.Globals["time"] = (float)Raylib.GetTime();
                runtime.DoFile(scriptPath);

                // Any changes the top-level code made to the entity table are written back at
                // once, before the first frame.
                ApplyEntityTable(entity, runtime);
                scriptInstances.Add(new LuaScriptInstance
                {
                    Entity = entity,
                    ScriptPath = scriptPath,
                    Runtime = runtime,
                    EntityReferences = entityReferences
                });
                return true;
            }
            catch (Exception ex)
            {
                // On any exception the instance is not added, so its runtime and references are
                // discarded. Only the file name is reported.
                statusMessage =
                    Path.GetFileName(scriptPath) + " failed: " + ex.Message;
                Log.Error(statusMessage);
                return false;
            }
        }

        private static Script CreateRuntime(
            Entity entity,
            List<LuaEntityReference> entityReferences)
        {
            // Each runtime uses MoonSharp's hard-sandbox core-module preset. print is then rebound
            // so that script output goes to the editor log.
            Script runtime = new Script(CoreModules.Preset_HardSandbox);
            runtime.Globals["print"] = (Action<DynValue>)LogLuaValue;
            runtime.Globals["log"] = (Action<DynValue>)LogLuaValue;
            runtime.Globals["input"] = CreateInputTable(runtime);
            runtime.Globals["mouse"] = CreateMouseTable(runtime);
            // entityRef closes over this runtime and this instance's reference list. Each call for
            // a found entity adds a tracked table, so two calls with the same name give two
            // tables, and both are refreshed and applied every frame.
            runtime.Globals["entityRef"] = (Func<string, Table>)(entityName =>
                CreateEntityReference(runtime, entityName, entityReferences));
            runtime.Globals["entity"] = CreateEntityTable(runtime, entity);
            return runtime;
        }

        private static Table CreateInputTable(Script runtime)
        {
            Table input = new Table(runtime);
            // Key and button names go through NormalizeInputName. An unknown name returns false
            // instead of throwing.
            input["keyDown"] = (Func<string, bool>)IsKeyDown;
            input["keyPressed"] = (Func<string, bool>)IsKeyPressed;
            input["keyReleased"] = (Func<string, bool>)IsKeyReleased;
            input["mouseDown"] = (Func<string, bool>)IsMouseDown;
            input["mousePressed"] = (Func<string, bool>)IsMousePressed;
            input["mouseReleased"] = (Func<string, bool>)IsMouseReleased;
            input["mouseX"] = (Func<double>)GetMouseX;
            input["mouseY"] = (Func<double>)GetMouseY;
            input["mouseDeltaX"] = (Func<double>)GetMouseDeltaX;
            input["mouseDeltaY"] = (Func<double>)GetMouseDeltaY;
            return input;
        }

        private static Table CreateMouseTable(Script runtime)
        {
            Table mouse = new Table(runtime);
            // lock and unlock refresh this table's flags at once. Other runtimes see the change
            // when RefreshMouseTable next runs for them.
            mouse["lock"] = (Action)(() =>
            {
                LockMouse();
                UpdateMouseState(mouse);
            });
            mouse["unlock"] = (Action)(() =>
            {
                UnlockMouse();
                UpdateMouseState(mouse);
            });
            mouse["x"] = (Func<double>)GetMouseX;
            mouse["y"] = (Func<double>)GetMouseY;
            mouse["deltaX"] = (Func<double>)GetMouseDeltaX;
            mouse["deltaY"] = (Func<double>)GetMouseDeltaY;
            UpdateMouseState(mouse);
            return mouse;
        }

        private static void RefreshMouseTable(Script runtime)
        {
            // Looks the table up again by name because the script may have replaced the global. A
            // value that is not a table is left alone.
            DynValue mouseValue = runtime.Globals.Get("mouse");
            if (mouseValue.Type == DataType.Table)
                UpdateMouseState(mouseValue.Table);
        }

        private static void UpdateMouseState(Table mouse)
        {
            // Two flags let scripts test either state. They are always opposites.
            mouse["locked"] = mouseLocked;
            mouse["unlocked"] = !mouseLocked;
        }

        private static Table CreateEntityTable(Script runtime, Entity entity)
        {
            Table entityTable = new Table(runtime);
            PopulateEntityTable(entityTable, entity);
            return entityTable;
        }

        private static Table CreateEntityReference(
            Script runtime,
            string entityName,
            List<LuaEntityReference> entityReferences)
        {
            // A name that is not found still gets a table, marked valid = false. That table is not
            // tracked, so it is never refreshed or written back, even if an entity with that name
            // appears later.
            Entity entity = FindEntityByName(entityName);
            Table entityTable = new Table(runtime);

            if (entity)
            {
                PopulateEntityTable(entityTable, entity);
                entityReferences.Add(new LuaEntityReference
                {
                    Entity = entity,
                    Table = entityTable
                });
            }
            else
            {
                PopulateMissingEntityTable(entityTable, entityName);
            }

            return entityTable;
        }

        private static void PopulateEntityTable(Table entityTable, Entity entity)
        {
            // Adds default components so that each Get below finds one. This changes the entity
            // itself, not just the table.
            EnsureScriptableComponents(entity);

            TransformComponent transform = entity.Get<TransformComponent>();
            MaterialComponent material = entity.Get<MaterialComponent>();
            RenderMeshComponent mesh = entity.Has<RenderMeshComponent>()
                ? entity.Get<RenderMeshComponent>()
                : new RenderMeshComponent();
            CustomComponent custom = entity.Get<CustomComponent>();
            SceneObjectComponent sceneObject = entity.Get<SceneObjectComponent>();

            Table transformTable = new Table(entityTable.OwnerScript);
            transformTable["x"] = transform.X;
            transformTable["y"] = transform.Y;
            transformTable["z"] = transform.Z;
            transformTable["rotationX"] = transform.RotationX;
            transformTable["rotationY"] = transform.RotationY;
            transformTable["rotationZ"] = transform.RotationZ;
            transformTable["scaleX"] = transform.ScaleX;
            transformTable["scaleY"] = transform.ScaleY;
            transformTable["scaleZ"] = transform.ScaleZ;

            // Clearing reuses the same Table object, which matters for reference tables kept
            // across frames. Keys a script added are wiped, and every field is replaced with
            // current ECS data.
            entityTable.Clear();
            entityTable["valid"] = true;
            // An entity without a string component reports "Entity". ApplyEntityTableToEntity
            // writes any string name back, so such an entity gains the name "Entity" after its
            // first apply.
            entityTable["name"] = entity.Has<string>()
                ? entity.Get<string>()
                : "Entity";
            entityTable["kind"] = sceneObject.Kind;
            entityTable["material"] = material.Name;
            entityTable["renderMesh"] = mesh.Mesh;
            // customComponent is exported here, but ApplyEntityTableToEntity never reads it back.
            entityTable["customComponent"] = custom.Name;
            entityTable["transform"] = transformTable;
        }

        private static void PopulateMissingEntityTable(Table entityTable, string entityName)
        {
            Table transformTable = new Table(entityTable.OwnerScript);
            // Defaults are a zero position and rotation with unit scale.
            transformTable["x"] = 0f;
            transformTable["y"] = 0f;
            transformTable["z"] = 0f;
            transformTable["rotationX"] = 0f;
            transformTable["rotationY"] = 0f;
            transformTable["rotationZ"] = 0f;
            transformTable["scaleX"] = 1f;
            transformTable["scaleY"] = 1f;
            transformTable["scaleZ"] = 1f;

            entityTable.Clear();
            entityTable["valid"] = false;
            entityTable["name"] = entityName;
            entityTable["kind"] = "";
            entityTable["material"] = "";
            entityTable["renderMesh"] = "";
            entityTable["customComponent"] = "";
            entityTable["transform"] = transformTable;
        }
        private static void RunUpdate(LuaScriptInstance instance, float deltaTime, float time)
        {
            // Instances whose entity no longer tests true are skipped without an error but stay in
            // the list.
            if (!instance.Entity)
                return;

            try
            {
                instance.Runtime.Globals["deltaTime"] = deltaTime;
                instance.Runtime.Globals["time"] = time;
                // A fresh entity table is built each frame, so values a script stored on the
                // previous frame's table are lost. Per-frame state must live in other globals.
                instance.Runtime.Globals["entity"] = CreateEntityTable(instance.Runtime, instance.Entity);
                RefreshMouseTable(instance.Runtime);
                RefreshEntityReferences(instance);

                DynValue update = instance.Runtime.Globals.Get("update");
                // Either update or Update is accepted. The lowercase name wins if both are
                // functions.
                if (update.Type != DataType.Function)
                    update = instance.Runtime.Globals.Get("Update");

                if (update.Type == DataType.Function)
                {
                    // deltaTime is passed as the argument as well as set as the global.
                    instance.Runtime.Call(update, deltaTime);
                    RefreshMouseTable(instance.Runtime);
                    // Write-back happens only after a call that did not throw. The instance's own
                    // entity is applied first and its references second, so a reference to the
                    // same entity overwrites the entity table's values.
                    ApplyEntityTable(instance.Entity, instance.Runtime);
                    ApplyEntityReferences(instance);
                }
            }
            catch (Exception ex)
            {
                // The error is logged and the instance stays in the list, so a script that throws
                // every frame logs every frame.
                statusMessage =
                    Path.GetFileName(instance.ScriptPath) + " update failed: " + ex.Message;
                Log.Error(statusMessage);
            }
        }

        private static void ApplyEntityTable(Entity entity, Script runtime)
        {
            // Reads the global again, so a table the script assigned to entity is the one applied.
            // A value that is not a table writes nothing.
            DynValue entityValue = runtime.Globals.Get("entity");
            if (entityValue.Type != DataType.Table)
                return;

            Table entityTable = entityValue.Table;
            ApplyEntityTableToEntity(entity, entityTable);
        }

        private static void ApplyEntityTableToEntity(Entity entity, Table entityTable)
        {
            EnsureScriptableComponents(entity);

            // Each field is written back only when it has the expected Lua type. For example,
            // entity.material = 5 is ignored and the component keeps its name.
            if (entityTable.Get("name").Type == DataType.String)
                entity.Set<string>(entityTable.Get("name").String);

            if (entityTable.Get("kind").Type == DataType.String)
            {
                SceneObjectComponent sceneObject = entity.Get<SceneObjectComponent>();
                sceneObject.Kind = entityTable.Get("kind").String;
                entity.Set(sceneObject);
            }

            if (entityTable.Get("material").Type == DataType.String)
            {
                MaterialComponent material = entity.Get<MaterialComponent>();
                material.Name = entityTable.Get("material").String;
                entity.Set(material);
            }

            if (entityTable.Get("renderMesh").Type == DataType.String)
            {
                RenderMeshComponent mesh = entity.Has<RenderMeshComponent>()
                    ? entity.Get<RenderMeshComponent>()
                    : new RenderMeshComponent();
                mesh.Mesh = entityTable.Get("renderMesh").String;
                entity.Set(mesh);
            }

            DynValue transformValue = entityTable.Get("transform");
            if (transformValue.Type == DataType.Table)
            {
                Table transformTable = transformValue.Table;
                TransformComponent transform = entity.Get<TransformComponent>();
                // A missing or non-numeric key keeps the current component value, so a script can
                // set only transform.x and leave the rest unchanged.
                transform.X = GetTableFloat(transformTable, "x", transform.X);
                transform.Y = GetTableFloat(transformTable, "y", transform.Y);
                transform.Z = GetTableFloat(transformTable, "z", transform.Z);
                transform.RotationX = GetTableFloat(transformTable, "rotationX", transform.RotationX);
                transform.RotationY = GetTableFloat(transformTable, "rotationY", transform.RotationY);
                transform.RotationZ = GetTableFloat(transformTable, "rotationZ", transform.RotationZ);
                transform.ScaleX = GetTableFloat(transformTable, "scaleX", transform.ScaleX);
                transform.ScaleY = GetTableFloat(transformTable, "scaleY", transform.ScaleY);
                transform.ScaleZ = GetTableFloat(transformTable, "scaleZ", transform.ScaleZ);
                entity.Set(transform);
            }
        }

        // Lua-created entity references are snapshots.  Before scripts run we copy
        // the current ECS data into offscreen Lua tables, and after scripts run any
        // valid table changes are written back to the original scene entity.
        private static void RefreshEntityReferences(LuaScriptInstance instance)
        {
            foreach (LuaEntityReference reference in instance.EntityReferences)
            {
                if (reference.Entity)
                    PopulateEntityTable(reference.Table, reference.Entity);
            }
        }

        private static void ApplyEntityReferences(LuaScriptInstance instance)
        {
            foreach (LuaEntityReference reference in instance.EntityReferences)
            {
                if (reference.Entity)
                    ApplyEntityTableToEntity(reference.Entity, reference.Table);
            }
        }

        /// <summary>
        /// Lua numbers are doubles and are narrowed to float. A string such as "1.5" is not
        /// converted and yields the fallback.
        /// </summary>
        private static float GetTableFloat(Table table, string key, float fallback)
        {
            DynValue value = table.Get(key);
            return value.Type == DataType.Number
                ? (float)value.Number
                : fallback;
        }

        private static void EnsureScriptableComponents(Entity entity)
        {
            if (!entity.Has<SceneObjectComponent>())
            {
                SceneObjectComponent sceneObject = new SceneObjectComponent();
                entity.Set(sceneObject);
            }

            if (!entity.Has<TransformComponent>())
            {
                TransformComponent transform = new TransformComponent();
                entity.Set(transform);
            }

            if (!entity.Has<MaterialComponent>())
            {
                MaterialComponent material = new MaterialComponent();
                entity.Set(material);
            }

            if (!entity.Has<RenderMeshComponent>())
            {
                RenderMeshComponent mesh = new RenderMeshComponent();
                entity.Set(mesh);
            }

            if (!entity.Has<CustomComponent>())
            {
                CustomComponent custom = new CustomComponent();
                entity.Set(custom);
            }
        }

        private static void LogLuaValue(DynValue value)
        {
            // Printed text also becomes the status message, so the latest print replaces any
            // earlier status.
            statusMessage = value.ToPrintString();
            Log.Lua(statusMessage);
        }

        private static bool IsKeyDown(string keyName)
        {
            return TryParseKey(keyName, out KeyboardKey key)
                && Raylib.IsKeyDown(key);
        }

        private static bool IsKeyPressed(string keyName)
        {
            return TryParseKey(keyName, out KeyboardKey key)
                && Raylib.IsKeyPressed(key);
        }

        private static bool IsKeyReleased(string keyName)
        {
            return TryParseKey(keyName, out KeyboardKey key)
                && Raylib.IsKeyReleased(key);
        }

        private static bool IsMouseDown(string buttonName)
        {
            return TryParseMouseButton(buttonName, out MouseButton button)
                && Raylib.IsMouseButtonDown(button);
        }

        private static bool IsMousePressed(string buttonName)
        {
            return TryParseMouseButton(buttonName, out MouseButton button)
                && Raylib.IsMouseButtonPressed(button);
        }

        private static bool IsMouseReleased(string buttonName)
        {
            return TryParseMouseButton(buttonName, out MouseButton button)
                && Raylib.IsMouseButtonReleased(button);
        }

        private static double GetMouseX()
        {
            // Raylib's integer cursor position is widened to double for Lua.
            return Raylib.GetMouseX();
        }

        private static double GetMouseY()
        {
            return Raylib.GetMouseY();
        }

        private static double GetMouseDeltaX()
        {
            // The delta is Raylib's cursor movement since the previous frame.
            return Raylib.GetMouseDelta().X;
        }

        private static double GetMouseDeltaY()
        {
            return Raylib.GetMouseDelta().Y;
        }

        private static void LockMouse()
        {
            mouseLocked = true;
            // DisableCursor hides and captures the cursor, and EnableCursor below reverses it.
            Raylib.DisableCursor();
        }

        private static void UnlockMouse()
        {
            mouseLocked = false;
            Raylib.EnableCursor();
        }

        private static Entity FindEntityByName(string entityName)
        {
            // A linear scan that returns the first entity testing true whose string component
            // matches exactly, case-sensitive. Otherwise it returns the default Entity, which
            // CreateEntityReference treats as not found.
            foreach (Entity entity in EditorVariables.world.GetEntities())
            {
                if (!entity || !entity.Has<string>())
                    continue;

                if (entity.Get<string>() == entityName)
                    return entity;
            }

            return default;
        }

        private static bool TryParseKey(string keyName, out KeyboardKey key)
        {
            string normalized = NormalizeInputName(keyName);
            // The parse ignores case. .NET Enum.TryParse also accepts numeric strings, so "65"
            // parses as the enum value 65.
            return Enum.TryParse(normalized, true, out key);
        }

        private static bool TryParseMouseButton(string buttonName, out MouseButton button)
        {
            string normalized = NormalizeInputName(buttonName);
            return Enum.TryParse(normalized, true, out button);
        }

        private static string NormalizeInputName(string name)
        {
            // Strips spaces, underscores and hyphens, so "Left Shift", "left_shift" and
            // "left-shift" become "LeftShift" or "leftshift". These compare equal under the
            // case-insensitive parse. Null or blank input becomes "", which fails to parse.
            return string.IsNullOrWhiteSpace(name)
                ? ""
                : name.Replace(" ", "").Replace("_", "").Replace("-", "");
        }

        /// <summary>
        /// Binds one script file to the entity it was attached to. EntityReferences collects each
        /// tracked table that entityRef returned to this runtime.
        /// </summary>
        private class LuaScriptInstance
        {
            // Runtime is a Lua global environment. Each script owns a MoonSharp
            // runtime, and the host provides binding tables as globals before
            // DoFile runs. For example, `mouse.lock()` works because the host
            // name-bound the object it owns into Lua's script environment.
            public Entity Entity { get; set; }
            public string ScriptPath { get; set; } = "";
            /// <summary>
            /// CreateScriptInstance's initializer replaces this default runtime.
            /// </summary>
            public Script Runtime { get; set; } = new Script();
            public List<LuaEntityReference> EntityReferences { get; set; } = new();
        }

        /// <summary>
        /// Pairs a found entity with the Lua table handed to the script, so the same table can be
        /// refreshed before and applied after each update.
        /// </summary>
        private class LuaEntityReference
        {
            public Entity Entity { get; set; }
            public Table Table { get; set; } = null;
        }
    }
}
