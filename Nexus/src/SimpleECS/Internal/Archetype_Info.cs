namespace SimpleECS.Internal;

/// <summary>
/// Holds every entity with one exact set of component types, one packed array per type. Rows are
/// kept dense: removing a row moves the last row into its place.
/// </summary>
public class Archetype_Info
{
	internal readonly World_Info world_info;
	internal readonly HashSet<Type> types;
	internal readonly Dictionary<Type, Component_Pool> pools = new();
	readonly Dictionary<Type, Archetype_Info> with_edges = new();
	Entity[] entities = new Entity[8];
	int count;

	internal Archetype_Info(World_Info world_info, IEnumerable<Type> types)
	{
		this.world_info = world_info;
		this.types = new HashSet<Type>(types);
		foreach (Type type in this.types)
			pools[type] = (Component_Pool)Activator.CreateInstance(typeof(Component_Pool<>).MakeGenericType(type))!;
	}

	internal bool Has(Type type) => types.Contains(type);

	internal Component_Pool<T> Pool<T>() => (Component_Pool<T>)pools[typeof(T)];

	/// <summary>
	/// The archetype of this set of types plus one more, remembered after the first look-up.
	/// </summary>
	internal Archetype_Info With(Type type)
	{
		if (!with_edges.TryGetValue(type, out Archetype_Info? target))
		{
			target = world_info.GetArchetype(new HashSet<Type>(types) { type });
			with_edges[type] = target;
		}
		return target;
	}

	internal int Add(Entity entity)
	{
		if (count == entities.Length)
		{
			Array.Resize(ref entities, count * 2);
			foreach (Component_Pool pool in pools.Values)
				pool.Resize(count * 2);
		}
		entities[count] = entity;
		return count++;
	}

	/// <summary>
	/// Returns the entity that was moved into the freed row, or default when the last row was removed.
	/// </summary>
	internal Entity RemoveAt(int index)
	{
		int last = --count;
		Entity moved = default;
		if (index != last)
		{
			moved = entities[last];
			entities[index] = moved;
			foreach (Component_Pool pool in pools.Values)
				pool.CopyTo(last, pool, index);
		}
		entities[last] = default;
		foreach (Component_Pool pool in pools.Values)
			pool.Clear(last);
		return moved;
	}
}

internal abstract class Component_Pool
{
	internal abstract void Resize(int size);
	internal abstract void CopyTo(int from, Component_Pool target, int to);
	internal abstract void Clear(int index);
}

/// <summary>
/// Starts at the archetype's first capacity and grows with it.
/// </summary>
internal sealed class Component_Pool<T> : Component_Pool
{
	internal T[] values = new T[8];

	internal override void Resize(int size) => Array.Resize(ref values, size);

	internal override void CopyTo(int from, Component_Pool target, int to) => ((Component_Pool<T>)target).values[to] = values[from];

	internal override void Clear(int index) => values[index] = default!;
}
