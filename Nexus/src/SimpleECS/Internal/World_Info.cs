namespace SimpleECS.Internal;

/// <summary>
/// The storage behind a World: one Entity_Info per slot, the free slots for reuse, the live
/// entities in creation order and the archetypes, starting with the one of no components.
/// </summary>
public class World_Info
{
	internal readonly string name;
	internal Entity_Info[] entity_data = new Entity_Info[16];
	internal readonly List<Entity> entities = new();
	internal readonly Archetype_Info empty_archetype;
	readonly List<Archetype_Info> archetypes = new();
	readonly Stack<int> free_indices = new();
	int next_index;

	internal World_Info(string name)
	{
		this.name = name;
		empty_archetype = new Archetype_Info(this, []);
		archetypes.Add(empty_archetype);
	}

	internal Entity CreateEntity()
	{
		int index;
		if (free_indices.Count > 0)
			index = free_indices.Pop();
		else
		{
			index = next_index++;
			if (index == entity_data.Length)
				Array.Resize(ref entity_data, index * 2);
			// Versions start at 1, so a slot never matches a handle with the default version 0.
			entity_data[index].version = 1;
		}

		Entity entity = new(this, index, entity_data[index].version);
		entity_data[index].world_info = this;
		entity_data[index].arch_info = empty_archetype;
		entity_data[index].arch_index = empty_archetype.Add(entity);
		entities.Add(entity);
		return entity;
	}

	internal void DestroyEntity(Entity entity)
	{
		ref Entity_Info info = ref entity_data[entity.Index];
		RemoveFromArchetype(info.arch_info, info.arch_index);
		// Moving the version on turns every handle to this slot false before the slot is reused.
		info.version++;
		info.arch_info = null!;
		free_indices.Push(entity.Index);
		entities.Remove(entity);
	}

	/// <summary>
	/// Copies the entity's components that the target archetype also holds, then frees its row in
	/// the old archetype.
	/// </summary>
	internal void MoveToArchetype(Entity entity, Archetype_Info target)
	{
		ref Entity_Info info = ref entity_data[entity.Index];
		int new_index = target.Add(entity);
		foreach (KeyValuePair<Type, Component_Pool> pool in info.arch_info.pools)
		{
			if (target.pools.TryGetValue(pool.Key, out Component_Pool? target_pool))
				pool.Value.CopyTo(info.arch_index, target_pool, new_index);
		}
		RemoveFromArchetype(info.arch_info, info.arch_index);
		info.arch_info = target;
		info.arch_index = new_index;
	}

	internal Archetype_Info GetArchetype(HashSet<Type> types)
	{
		foreach (Archetype_Info archetype in archetypes)
		{
			if (archetype.types.SetEquals(types))
				return archetype;
		}

		Archetype_Info created = new(this, types);
		archetypes.Add(created);
		return created;
	}

	void RemoveFromArchetype(Archetype_Info archetype, int arch_index)
	{
		// The archetype fills the hole with its last row, whose entity then has a new row index.
		Entity moved = archetype.RemoveAt(arch_index);
		if (moved.IsValid())
			entity_data[moved.Index].arch_index = arch_index;
	}
}
