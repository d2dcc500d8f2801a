/*
 * Declares two kinds of Lua variable: a plain value or an entity reference.
 */
namespace Nexus.Functions;

public enum LuaVariableKind
{
	Value,
	EntityReference
}
