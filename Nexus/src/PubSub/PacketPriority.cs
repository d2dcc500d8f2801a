namespace Nexus.PubSub
{
    /// <summary>
    /// How urgent a published message is. Messages still leave in the order they were published.
    /// </summary>
    public enum PacketPriority
    {
        Low,
        Medium,
        High
    }
}
