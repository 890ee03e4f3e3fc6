namespace Observer
{
    /// <summary>
    /// Marks an object that may publish on an event channel; the publisher is the source of what
    /// it publishes.
    /// </summary>
    public interface IPublisher
    {
    }
}
