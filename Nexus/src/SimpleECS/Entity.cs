using SimpleECS.Internal;

namespace SimpleECS;

/// <summary>
/// A handle to an entity slot in a world. The handle keeps the slot's version from when it was made;
/// once the entity is destroyed the slot's version moves on and the handle converts to false.
/// </summary>
public readonly struct Entity : IEquatable<Entity>
{
	readonly World_Info? world_info;
	readonly int index;
	readonly int version;

	internal Entity(World_Info world_info, int index, int version)
	{
		this.world_info = world_info;
		this.index = index;
		this.version = version;
	}

	internal int Index => index;

	/// <summary>
	/// False for a default handle and for a handle whose entity has been destroyed.
	/// </summary>
	public bool IsValid()
	{
		return world_info != null && world_info.entity_data[index].version == version;
	}

	public static implicit operator bool(Entity entity) => entity.IsValid();

	public bool Has<T>()
	{
		return IsValid() && world_info!.entity_data[index].arch_info.Has(typeof(T));
	}

	/// <summary>
	/// Returns the stored component, or default when the entity is not valid or lacks one.
	/// </summary>
	public T Get<T>()
	{
		if (!Has<T>())
			return default!;
		ref Entity_Info info = ref world_info!.entity_data[index];
		return info.arch_info.Pool<T>().values[info.arch_index];
	}

	/// <summary>
	/// Stores the component, replacing one of the same type. A new type moves the entity into the
	/// archetype that holds its new set of types. Does nothing on an entity that is not valid.
	/// </summary>
	public void Set<T>(in T component)
	{
		if (!IsValid())
			return;
		if (!Has<T>())
			world_info!.MoveToArchetype(this, world_info.entity_data[index].arch_info.With(typeof(T)));
		ref Entity_Info info = ref world_info!.entity_data[index];
		info.arch_info.Pool<T>().values[info.arch_index] = component;
	}

	public void Destroy()
	{
		if (IsValid())
			world_info!.DestroyEntity(this);
	}

	public bool Equals(Entity other)
	{
		return world_info == other.world_info && index == other.index && version == other.version;
	}

	public override bool Equals(object? obj) => obj is Entity other && Equals(other);

	public override int GetHashCode() => HashCode.Combine(world_info, index, version);

	public override string ToString() => IsValid() ? $"Entity {index}:{version}" : "Entity (invalid)";
}
