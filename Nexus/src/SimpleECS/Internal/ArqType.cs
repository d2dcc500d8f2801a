/*
 * Holds per-entity bookkeeping (world, archetype, index, version), and callback shapes for setting
 * a component (with old value, with entity, or new value only) or removing one.
 */
namespace SimpleECS.Internal;

public struct Entity_Info
{
	public World_Info world_info;
	public Archetype_Info arch_info;
	public int arch_index;
	public int version;
}

public delegate void SetComponentEvent<T>(Entity entity, T old_comp, ref T new_comp);
public delegate void SetComponentEventRefOnly<T>(Entity entity, ref T new_comp);
public delegate void SetComponentEventCompOnly<T>(ref T new_comp);

public delegate void RemoveComponentEvent<T>(Entity entity, T component);
public delegate void RemoveComponentEventCompOnly<T>(T component);
