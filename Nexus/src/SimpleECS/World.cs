using SimpleECS.Internal;

namespace SimpleECS;

/// <summary>
/// A container of entities. Every Create call makes a new, empty world; nothing is shared between
/// worlds, so replacing a world drops all of its entities at once.
/// </summary>
public class World
{
	internal readonly World_Info info;

	World(string name)
	{
		info = new World_Info(name);
	}

	public string Name => info.name;

	public static World Create(string name)
	{
		return new World(name);
	}

	public Entity CreateEntity()
	{
		return info.CreateEntity();
	}

	/// <summary>
	/// A copy of the live entities in creation order, so callers may add components, create or
	/// destroy entities while they walk it.
	/// </summary>
	public Entity[] GetEntities()
	{
		return info.entities.ToArray();
	}
}
